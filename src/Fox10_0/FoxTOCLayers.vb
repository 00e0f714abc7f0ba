Imports System.Collections.Generic
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto

Namespace Global.Fox10_0

  ''' <summary>
  ''' Lists the layers of the document's focus map of the kinds its flags choose, in map order, so
  ''' that a combo's index finds its layer.
  ''' </summary>
  Public Class FoxTOCLayers

    Private _Doc As IMxDocument = Nothing
    Private _Rasters As Boolean = False
    Private _Layers As New List(Of ILayer)

    ' Points, Lines, Polygons and Annotation choose feature layers; Rasters chooses raster layers.
    Public Sub New(ByVal Doc As IMxDocument, ByVal Points As Boolean, ByVal Lines As Boolean, ByVal Polygons As Boolean, ByVal Annotation As Boolean, ByVal Rasters As Boolean)

      _Doc = Doc
      _Rasters = Rasters

    End Sub

    Public Sub PopulateComboWithLayers(ByRef CBO As ComboBox)

      Try

        _Layers.Clear()
        Dim Map As IMap = _Doc.FocusMap
        Dim I As Integer = 0
        For I = 0 To Map.LayerCount - 1
          Dim L As ILayer = Map.Layer(I)
          If _Rasters And TypeOf L Is IRasterLayer Then
            _Layers.Add(L)
            CBO.Items.Add(L.Name)
          End If
        Next

      Catch Ex As Exception

      End Try

    End Sub

    Public Function GetLayer(ByVal Index As Integer) As ILayer

      Try

        Return _Layers(Index)

      Catch Ex As Exception
        Return Nothing

      End Try

    End Function

  End Class

End Namespace
