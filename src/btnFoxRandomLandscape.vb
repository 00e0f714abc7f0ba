''''Random Landscape button

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

''' <summary>
''' ArcMap add-in button that opens the random landscape dialog modally with the running
''' application, and is enabled only while an application exists.
''' </summary>
Public Class btnFoxRandomLandscape
    Inherits ESRI.ArcGIS.Desktop.AddIns.Button

    Public Sub New()

    End Sub

    Protected Overrides Sub OnClick()
        Dim frm As New frmRandomLandscape(My.ArcMap.Application)
        frm.ShowDialog()
        ' Runs only after the modal dialog closes, then clears the active ArcMap tool.
        My.ArcMap.Application.CurrentTool = Nothing
    End Sub

    Protected Overrides Sub OnUpdate()
        Enabled = My.ArcMap.Application IsNot Nothing
    End Sub

End Class
