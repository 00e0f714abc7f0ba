' Stand-in for ArcObjects' ESRI.ArcGIS.esriSystem, Geometry, Framework, ArcMapUI, Carto and
' DataSourcesGDB: the application, its document and focus map with raster layers and standalone
' tables, and the file geodatabase workspace factory.
Imports System.IO
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster

Namespace ESRI.ArcGIS.esriSystem

  Public Class UID
    Public Property Value As Object
  End Class

  Public Interface IName
    Function Open() As Object
  End Interface

End Namespace

Namespace ESRI.ArcGIS.Geometry

  Public Interface ISpatialReference
  End Interface

End Namespace

Namespace ESRI.ArcGIS.Framework

  Public Interface IApplication
    ReadOnly Property Document As Object
    Property CurrentTool As Object
  End Interface

End Namespace

Namespace ESRI.ArcGIS.ArcMapUI

  Public Interface IMxDocument
    ReadOnly Property FocusMap As IMap
  End Interface

End Namespace

Namespace ESRI.ArcGIS.Carto

  Public Interface ILayer
    Property Name As String
    Property Visible As Boolean
  End Interface

  Public Interface IRasterLayer
    Inherits ILayer
    Sub CreateFromRaster(ByVal R As IRaster)
    ReadOnly Property Raster As IRaster
  End Interface

  Public Class RasterLayer
    Implements IRasterLayer, IGeoDataset

    Public Property Name As String = "" Implements ILayer.Name
    Public Property Visible As Boolean = True Implements ILayer.Visible
    Public ReadOnly Property Raster As IRaster Implements IRasterLayer.Raster

    Public Sub CreateFromRaster(ByVal R As IRaster) Implements IRasterLayer.CreateFromRaster
      _Raster = R
    End Sub

    Public ReadOnly Property SpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference Implements IGeoDataset.SpatialReference
      Get
        Return CType(_Raster, IGeoDataset).SpatialReference
      End Get
    End Property

  End Class

  Public Interface IStandaloneTable
    ReadOnly Property Name As String
    ReadOnly Property Table As ITable
  End Interface

  Public Class StandaloneTable
    Implements IStandaloneTable

    Friend Sub New(ByVal Name As String, ByVal T As ITable)
      _Name = Name
      _Table = T
    End Sub

    Public ReadOnly Property Name As String Implements IStandaloneTable.Name
    Public ReadOnly Property Table As ITable Implements IStandaloneTable.Table

  End Class

  Public Interface IMap
    Sub AddLayer(ByVal L As ILayer)
    ReadOnly Property LayerCount As Integer
    ReadOnly Property Layer(ByVal Index As Integer) As ILayer
  End Interface

  Public Interface IStandaloneTableCollection
    Sub AddStandaloneTable(ByVal T As IStandaloneTable)
    ReadOnly Property StandaloneTableCount As Integer
    ReadOnly Property StandaloneTable(ByVal Index As Integer) As IStandaloneTable
  End Interface

  Public Class Map
    Implements IMap, IStandaloneTableCollection

    Private ReadOnly _Layers As New List(Of ILayer)
    Private ReadOnly _Tables As New List(Of IStandaloneTable)

    Public Sub AddLayer(ByVal L As ILayer) Implements IMap.AddLayer
      _Layers.Add(L)
    End Sub

    Public ReadOnly Property LayerCount As Integer Implements IMap.LayerCount
      Get
        Return _Layers.Count
      End Get
    End Property

    Public ReadOnly Property Layer(ByVal Index As Integer) As ILayer Implements IMap.Layer
      Get
        Return _Layers(Index)
      End Get
    End Property

    Public Sub AddStandaloneTable(ByVal T As IStandaloneTable) Implements IStandaloneTableCollection.AddStandaloneTable
      _Tables.Add(T)
    End Sub

    Public ReadOnly Property StandaloneTableCount As Integer Implements IStandaloneTableCollection.StandaloneTableCount
      Get
        Return _Tables.Count
      End Get
    End Property

    Public ReadOnly Property StandaloneTable(ByVal Index As Integer) As IStandaloneTable Implements IStandaloneTableCollection.StandaloneTable
      Get
        Return _Tables(Index)
      End Get
    End Property

  End Class

End Namespace

Namespace ESRI.ArcGIS.DataSourcesGDB

  Friend Class WorkspaceName
    Implements IWorkspaceName, ESRI.ArcGIS.esriSystem.IName

    Private ReadOnly _Folder As String

    Friend Sub New(ByVal Folder As String)
      _Folder = Folder
    End Sub

    Public Function Open() As Object Implements ESRI.ArcGIS.esriSystem.IName.Open
      Return New Workspace(_Folder)
    End Function

  End Class

  <Global.System.Runtime.InteropServices.ProgId("esriDataSourcesGDB.FileGDBWorkspaceFactory")>
  Public Class FileGDBWorkspaceFactory
    Implements IWorkspaceFactory

    ' Makes the geodatabase folder; fails when it exists.
    Public Function Create(ByVal Path As String, ByVal Name As String, ByVal ConnectionProperties As Object, ByVal hWnd As Integer) As IWorkspaceName Implements IWorkspaceFactory.Create
      Dim Folder As String = IO.Path.Combine(Path, Name)
      If Directory.Exists(Folder) Then Throw New IOException("The geodatabase already exists: " & Folder)
      Directory.CreateDirectory(Folder)
      Return New WorkspaceName(Folder)
    End Function

  End Class

End Namespace
