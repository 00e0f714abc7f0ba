Imports System.IO
Imports System.Reflection
Imports ArcMapStandIn
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase

''' <summary>
''' Drives the add-in's dialog through RunDialog and checks what its controls list, enable and
''' select as choices change, without pressing OK.
''' </summary>
Public Class DialogTests

  ''' <summary>
  ''' A table with one record: Zone and Count hold whole numbers, Name and Class hold text, and
  ''' Weight is the only column with a fractional value.
  ''' </summary>
  Private Const Classes As String = "Zone,Name,Class,Weight,Count
1,North,A,2.5,3
"

  <Fact>
  Public Sub ButtonOpensTheDialogModallyOnlyWhileArcMapRuns()
    Dim Btn As New btnFoxRandomLandscape
    ' OnUpdate is not public, so it is called by reflection; with no ArcMap running, the button is
    ' expected to stay disabled.
    GetType(btnFoxRandomLandscape).GetMethod("OnUpdate", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Btn, Nothing)
    Assert.False(Btn.Enabled)

    Dim App As IApplication = Nothing
    ' App is kept outside the step so the tool set here can still be checked after ArcMap has
    ' exited.
    RunDialog(Data("zones.asc", Zones, "classes.csv", Classes), Sub(F)
                                                                   Assert.True(F.Modal)
                                                                   App = ArcMapProgram.Application
                                                                   App.CurrentTool = "Zoom In"
                                                                 End Sub)
    ' After the dialog closes and ArcMap exits, the tool set inside is expected to be cleared and
    ' ArcMapProgram.Application to be Nothing.
    Assert.Null(App.CurrentTool)
    Assert.Null(ArcMapProgram.Application)
  End Sub

  <Fact>
  Public Sub DialogListsTheMapsRasterLayersAndTables()
    ' Files are given as b, a, t2, t1, and the lists are expected in that same order rather than
    ' sorted, with the first table chosen at once.
    RunDialog(Data("b.asc", Zones, "a.asc", Zones, "t2.csv", Classes, "t1.csv", Classes), Sub(F)
                                                                                           Assert.Equal({"b", "a"}, Items(Ctl(Of ComboBox)(F, "cboRaster")))
                                                                                           Assert.Equal({"t2", "t1"}, Items(Ctl(Of ComboBox)(F, "cboTable")))
                                                                                           Assert.Equal(0, Ctl(Of ComboBox)(F, "cboTable").SelectedIndex)
                                                                                         End Sub)
  End Sub

  <Fact>
  Public Sub ChoosingARasterListsItsZoneFieldsAfterComputingStatistics()
    RunDialog(Data("a.asc", Zones, "b.asc", Zones), Sub(F)
                                                      Dim Map As IMap = CType(ArcMapProgram.Application.Document, IMxDocument).FocusMap
                                                      Dim Stats = Function(I As Integer) As Boolean
                                                                    Dim H As Boolean = False
                                                                    CType(CType(Map.Layer(I), IRasterLayer).Raster, IRasterBandCollection).Item(0).HasStatistics(H)
                                                                    Return H
                                                                  End Function
                                                      ' Statistics are expected only for the raster that
                                                      ' is chosen: layer 1 has none until it is selected,
                                                      ' and layer 0, never chosen, still has none after.
                                                      Assert.False(Stats(1))
                                                      Ctl(Of ComboBox)(F, "cboRaster").SelectedIndex = 1
                                                      Assert.True(Stats(1))
                                                      Assert.False(Stats(0))
                                                      ' The zone field list starts with a blank entry, and
                                                      ' that entry stays selected, so zones stay off until
                                                      ' a field is chosen.
                                                      Assert.Equal({"", "VALUE"}, Items(Ctl(Of ComboBox)(F, "cboRasterZoneField")))
                                                      Assert.Equal("", Ctl(Of ComboBox)(F, "cboRasterZoneField").SelectedItem)
                                                    End Sub)
  End Sub

  <Fact>
  Public Sub ChoosingARasterZoneFieldEnablesTheTableZoneField()
    RunDialog(Data("zones.asc", Zones, "classes.csv", Classes), Sub(F)
                                                                   Ctl(Of ComboBox)(F, "cboRaster").SelectedIndex = 0
                                                                   ' The table's zone field is enabled only while the
                                                                   ' raster has a zone field other than the blank one.
                                                                   Assert.False(Ctl(Of ComboBox)(F, "cboTableZoneField").Enabled)
                                                                   Ctl(Of ComboBox)(F, "cboRasterZoneField").SelectedItem = "VALUE"
                                                                   Assert.True(Ctl(Of ComboBox)(F, "cboTableZoneField").Enabled)
                                                                   Ctl(Of ComboBox)(F, "cboRasterZoneField").SelectedItem = ""
                                                                   Assert.False(Ctl(Of ComboBox)(F, "cboTableZoneField").Enabled)
                                                                 End Sub)
  End Sub

  <Fact>
  Public Sub ChoosingATableListsItsFieldsByType()
    RunDialog(Data("zones.asc", Zones, "classes.csv", Classes), Sub(F)
                                                                   ' Weight, the column holding 2.5, is left out of the
                                                                   ' zone and class lists; the weight list offers a
                                                                   ' blank entry, selected by default, then Zone,
                                                                   ' Weight and Count.
                                                                   Assert.Equal({"Zone", "Name", "Class", "Count"}, Items(Ctl(Of ComboBox)(F, "cboTableZoneField")))
                                                                   Assert.Equal({"Zone", "Name", "Class", "Count"}, Items(Ctl(Of ComboBox)(F, "cboTableClassField")))
                                                                   Assert.Equal({"", "Zone", "Weight", "Count"}, Items(Ctl(Of ComboBox)(F, "cboTableWeightField")))
                                                                   Assert.Equal("", Ctl(Of ComboBox)(F, "cboTableWeightField").SelectedItem)
                                                                 End Sub)
  End Sub

  <Fact>
  Public Sub OKNeedsLayerTableClassFolderAndAZoneFieldPair()
    ' Trace of OK: a folder alone leaves it disabled; adding a raster enables it, so a table and
    ' class field must already be chosen; a missing folder disables it; raster zone VALUE enables
    ' it, so the table zone field fills in on its own; clearing that field disables it; a blank
    ' raster zone drops the pair and enables OK again; clearing the class field disables it.
    Dim Files() As String = Data("zones.asc", Zones, "classes.csv", Classes)
    RunDialog(Files, Sub(F)
                       Dim OK As Button = Ctl(Of Button)(F, "btnOK")
                       Ctl(Of TextBox)(F, "tbxDir").Text = Path.GetDirectoryName(Files(0))
                       Assert.False(OK.Enabled)
                       Ctl(Of ComboBox)(F, "cboRaster").SelectedIndex = 0
                       Assert.True(OK.Enabled)
                       ' A folder that does not exist counts as no folder.
                       Ctl(Of TextBox)(F, "tbxDir").Text = Path.Combine(Path.GetDirectoryName(Files(0)), "missing")
                       Assert.False(OK.Enabled)
                       Ctl(Of TextBox)(F, "tbxDir").Text = Path.GetDirectoryName(Files(0))
                       Ctl(Of ComboBox)(F, "cboRasterZoneField").SelectedItem = "VALUE"
                       Assert.True(OK.Enabled)
                       Ctl(Of ComboBox)(F, "cboTableZoneField").SelectedIndex = -1
                       Assert.False(OK.Enabled)
                       Ctl(Of ComboBox)(F, "cboRasterZoneField").SelectedItem = ""
                       Assert.True(OK.Enabled)
                       Ctl(Of ComboBox)(F, "cboTableClassField").SelectedIndex = -1
                       Assert.False(OK.Enabled)
                     End Sub)
  End Sub

End Class
