' Builds random categorical landscapes in ArcMap: the form collects a mask/zone raster layer, a
' standalone table of classes with optional zone and weight fields, an output folder and a
' repetition count, and Run then does all the work on the UI thread. Run creates a numbered folder
' holding log.txt and a file geodatabase. It turns the class table into a Reclass table whose
' integer FromVal/ToVal ranges give each class a share of the random range in proportion to its
' average weight, and in zone mode it splits that table into one table per zone. Each iteration
' draws a random integer raster over the mask, reclassifies it zone by zone through temporary
' masks, saves it as RandomLandscape_n, writes zone, class and weight labels into its attribute
' table and adds it to the map. Steps share state through fields, so Run's call order matters:
' _ZoneR, _VAT, _SAT, _ReclassT and _ZoneIDLookUp must be set before later steps read them.
Imports System
Imports System.IO
Imports System.Collections
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports Fox10_0
''' <summary>
''' Keeps all run state in fields and performs every geoprocessing step itself. Most methods catch
''' their own exceptions and either log them through LogError or swallow them, then return Nothing
''' or leave their output unset, so callers must check results rather than rely on exceptions.
''' </summary>
Public Class frmRandomLandscape

  Private _App As IApplication = Nothing
  Private _Doc As IMxDocument = Nothing
  Private _Map As IMap = Nothing
  Private _TOC As FoxTOCLayers = Nothing
  ''' <summary>
  ''' _ZoneR starts as the raster of the chosen layer. In zone mode Run replaces it with the saved
  ''' Mask_Zones raster, and from then on it sets the extent, cell size and mask of every model run
  ''' and random raster.
  ''' </summary>
  Private _ZoneR As IRaster = Nothing
  ''' <summary>
  ''' _RndR is the random integer raster of the current iteration; CreateRandomRaster rebuilds it on
  ''' each pass and ReclassifyRandomRaster reads it.
  ''' </summary>
  Private _RndR As IRaster = Nothing
  ''' <summary>
  ''' _RM and _RM_RAE are replaced by ResetMAO before every model run, so the RasterModel created
  ''' here serves only until the first ExecuteModel call.
  ''' </summary>
  Private _RM_RAE As IRasterAnalysisEnvironment = Nothing
  Private _RM As IRasterModel = New RasterModel
  Private _MessageStream As FileStream = Nothing
  Private _MessageStreamWriter As StreamWriter = Nothing
  ''' <summary>
  ''' Set by Run; while it is True, IsOK leaves btnOK alone, so changes made during the run (Run
  ''' rewrites tbxDir, which fires TextChanged) do not enable the button again.
  ''' </summary>
  Private _Running As Boolean = False
  Private _WS As IWorkspace = Nothing
  ''' <summary>
  ''' _SAT is the standalone table picked in cboTable and is refreshed by GetSAT; its rows supply
  ''' the classes and, optionally, the zones and weights.
  ''' </summary>
  Private _SAT As ITable = Nothing
  Private _SR As ISpatialReference = Nothing
  ''' <summary>
  ''' _ReclassT is the 'Reclass' table in the output geodatabase: one row per class and zone, with
  ''' ID equal to the row's OID, later extended with FromVal/ToVal.
  ''' </summary>
  Private _ReclassT As ITable = Nothing
  ''' <summary>
  ''' _VAT is the attribute table of the zone raster as read by GetRasterVAT; it supplies the zone
  ''' values and the VALUE that each zone maps to.
  ''' </summary>
  Private _VAT As ITable = Nothing
  ''' <summary>
  ''' Chosen by SATRequiresBrackets; when True, GetSATCursor wraps field names in square brackets
  ''' instead of double quotes.
  ''' </summary>
  Private _RequiresBrackets As Boolean = False
  Private _Batch As Boolean = False
  ''' <summary>
  ''' Maps 0, 1, 2, ... to zone values, in the order PopulateReclassTable first writes each zone.
  ''' The same index names the split table Reclass_Z{i} and the temporary raster Rnd_Z{i}, so the
  ''' keys must run without gaps from 0.
  ''' </summary>
  Private _ZoneIDLookUp As New SortedDictionary(Of Object, Object)

  ''' <summary>
  ''' Keeps the ArcMap application, its document and its focus map. Any failure here is swallowed,
  ''' which leaves these fields Nothing; later handlers then fail inside their own Try blocks.
  ''' </summary>
  Public Sub New(ByVal theApplication As IApplication)

    MyBase.New()

    Try

      InitializeComponent()

      _App = theApplication
      _Doc = CType(_App.Document, IMxDocument)
      _Map = _Doc.FocusMap

      _TOC = New FoxTOCLayers(_Doc, False, False, False, False, True)

    Catch Ex As Exception
    End Try

  End Sub

  Private Sub PopRasterCombo()

    Try

      ' Clearing first means a reload never duplicates entries. The combo index is later handed
      ' back to _TOC.GetLayer, so the combo must be filled in _TOC's own order.
      cboRaster.Items.Clear()
      _TOC.PopulateComboWithLayers(cboRaster)

    Catch Ex As Exception

    End Try

  End Sub

  Private Sub PopRasterFieldCombo()

    Try

      cboRasterZoneField.Items.Clear()

      If _ZoneR Is Nothing = False Then

        GetRasterVAT(_ZoneR, _VAT)
        ' The zone field choices come from the raster's attribute table, with rowid, OBJECTID and
        ' COUNT skipped whatever their case. The blank first entry means 'no zones' and is
        ' selected by default, which keeps the table zone field disabled.
        PopulateComboWithTableFields(cboRasterZoneField, _VAT, {esriFieldType.esriFieldTypeString, esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeSmallInteger}, {"rowid", "OBJECTID", "COUNT"}, {""})

        If cboRasterZoneField.Items.Count > 0 Then cboRasterZoneField.SelectedIndex = 0

      End If

    Catch Ex As Exception

    End Try

  End Sub

  ''' <summary>
  ''' Case-insensitive membership test used for the skip lists, so 'objectid' matches 'OBJECTID'. An
  ''' empty array gives False; a Nothing element makes ToLower throw, and that error is logged
  ''' before False is returned.
  ''' </summary>
  Private Function StringArrayContainsValue(ByVal Arr() As String, ByVal Name As String) As Boolean

    Try

      Dim Str As String = Nothing

      If Arr.Length = 0 Then Return False

      For Each Str In Arr
        If Str.ToLower = Name.ToLower Then Return True
      Next

      Return False

    Catch Ex As Exception
      LogError(Ex)
      Return False

    End Try

  End Function

  ''' <summary>
  ''' Exact match of a field type against the allowed list; an empty list allows no type.
  ''' </summary>
  Private Function RightFieldType(ByVal FieldTypes() As esriFieldType, ByVal T As esriFieldType) As Boolean

    Try

      Dim ft As esriFieldType = Nothing

      If FieldTypes.Length = 0 Then Return False

      For Each ft In FieldTypes
        If ft = T Then Return True
      Next

      Return False

    Catch Ex As Exception
      Return False

    End Try

  End Function

  ''' <summary>
  ''' Refills CBO with the AddValues strings first, so a blank entry sits at index 0, and then, in
  ''' table order, with each field whose type is allowed and whose name is not in SkipFields. If a
  ''' failure happens partway, the combo is left partly filled.
  ''' </summary>
  Private Sub PopulateComboWithTableFields(ByRef CBO As ComboBox, ByVal T As ITable, ByVal FieldTypes() As esriFieldType, ByVal SkipFields() As String, Optional ByVal AddValues() As String = Nothing)
    'FieldTypes: esriFieldTypeOID, esriFieldTypeString, esriFieldTypeDouble, esriFieldTypeInteger, esriFieldTypeSmallInteger

    Try

      CBO.Items.Clear()
      Dim I As Integer = 0
      Dim J As Integer = 0

      If AddValues Is Nothing = False Then
        If AddValues.Length > 0 Then
          For J = 0 To AddValues.Length - 1
            CBO.Items.Add(AddValues(J))
          Next
        End If
      End If

      For I = 0 To T.Fields.FieldCount - 1
        Dim Fld As IField = T.Fields.Field(I)
        Dim FN As String = Fld.Name
        Dim RFT As Boolean = RightFieldType(FieldTypes, Fld.Type)
        If RFT = True Then
          If StringArrayContainsValue(SkipFields, FN) = False Then
            CBO.Items.Add(FN)
          End If
        End If
      Next

    Catch Ex As Exception

    End Try

  End Sub

  Private Sub IsOK()

    Try

      Dim OK As Boolean = False
      ' The run needs a raster, a class table, a class field and a folder that already exists on
      ' disk; the weight field is optional.
      OK = cboRaster.SelectedIndex > -1 And cboTable.SelectedIndex > -1 And cboTableClassField.SelectedIndex > -1 And Directory.Exists(tbxDir.Text)

      ' Zone mode needs both sides of the match. Example: raster zone field REGION chosen while
      ' cboTableZoneField has no selection gives False. The blank entry counts as no zone field.
      If cboRasterZoneField.Text <> "" And cboTableZoneField.SelectedIndex = -1 Then OK = False
      If _Running = False Then btnOK.Enabled = OK

    Catch Ex As Exception

    End Try

  End Sub

  ''' <summary>
  ''' Lists the map's standalone tables in collection order; GetSAT depends on that order because it
  ''' turns cboTable.SelectedIndex back into a collection index. Selecting index 0 fires
  ''' cboTable_SelectedIndexChanged, which fills the three table field combos.
  ''' </summary>
  Private Sub PopAssignmentTable()

    Try

      cboTable.Items.Clear()
      cboTableZoneField.Items.Clear()
      cboTableClassField.Items.Clear()
      cboTableWeightField.Items.Clear()

      Dim STC As IStandaloneTableCollection = CType(_Map, IStandaloneTableCollection)
      If STC.StandaloneTableCount > 0 Then
        Dim I As Integer = 0
        For I = 0 To STC.StandaloneTableCount - 1
          cboTable.Items.Add(STC.StandaloneTable(I).Name)
        Next
        cboTable.SelectedIndex = 0
      End If

    Catch Ex As Exception

    End Try

  End Sub

  ''' <summary>
  ''' Fills the raster and table lists; their selection events then cascade into the field combos
  ''' and IsOK.
  ''' </summary>
  Private Sub frmRandomLandscape_Load(sender As Object, e As EventArgs) Handles Me.Load

    Try

      PopRasterCombo()
      PopAssignmentTable()

    Catch Ex As Exception

    End Try

  End Sub

  ''' <summary>
  ''' Reads the raster and spatial reference of the chosen layer. _SR becomes the output spatial
  ''' reference of every model run and random raster, and the zone field list is rebuilt for the new
  ''' raster.
  ''' </summary>
  Private Sub cboRaster_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboRaster.SelectedIndexChanged

    Try

      Dim RL As IRasterLayer = CType(_TOC.GetLayer(cboRaster.SelectedIndex), IRasterLayer)
      Dim GDS As IGeoDataset = CType(RL, IGeoDataset)
      _SR = GDS.SpatialReference

      _ZoneR = RL.Raster
      PopRasterFieldCombo()
      IsOK()

    Catch Ex As Exception

    End Try

  End Sub

  ''' <summary>
  ''' Enables the table zone field only when a real raster zone field is chosen. The blank first
  ''' entry or no selection greys it out, and IsOK then ignores the table zone field.
  ''' </summary>
  Private Sub cboRasterZoneField_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboRasterZoneField.SelectedIndexChanged

    Try

      If cboRasterZoneField.SelectedIndex > -1 Then
        If cboRasterZoneField.Text <> "" Then
          lblTableZoneField.Enabled = True
          lblTableZoneField.ForeColor = SystemColors.ControlText
          cboTableZoneField.Enabled = True
        Else
          lblTableZoneField.Enabled = False
          lblTableZoneField.ForeColor = SystemColors.InactiveCaptionText
          cboTableZoneField.Enabled = False
        End If
      Else
        lblTableZoneField.Enabled = False
        lblTableZoneField.ForeColor = SystemColors.InactiveCaptionText
        cboTableZoneField.Enabled = False
      End If

      IsOK()

    Catch Ex As Exception

    End Try

  End Sub

  ''' <summary>
  ''' Maps cboTable.SelectedIndex back to the standalone table at the same position. The guard
  ''' checks only the upper bound; if the lookup throws, the function returns Nothing and _SAT stays
  ''' Nothing from the first line.
  ''' </summary>
  Private Function GetSAT() As ITable

    Try

      _SAT = Nothing
      Dim T As ITable = Nothing
      Dim STC As IStandaloneTableCollection = CType(_Map, IStandaloneTableCollection)
      If STC.StandaloneTableCount >= cboTable.SelectedIndex + 1 Then
        Dim ST As IStandaloneTable = STC.StandaloneTable(cboTable.SelectedIndex)
        T = ST.Table
      End If
      _SAT = T
      Return T

    Catch Ex As Exception
      Return Nothing

    End Try

  End Function

  ''' <summary>
  ''' Rebuilds the zone, class and weight choices from the new table. The zone and class combos have
  ''' no blank entry and default to the first allowed field; the weight combo starts with a blank
  ''' entry, so weighting stays off until a field is picked.
  ''' </summary>
  Private Sub cboTable_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboTable.SelectedIndexChanged

    Try

      ' With no table selected, the field combos keep their old contents and only the OK state is
      ' refreshed.
      If cboTable.SelectedIndex = -1 Then IsOK() : Exit Sub

      Dim T As ITable = GetSAT()

      PopulateComboWithTableFields(cboTableZoneField, T, {esriFieldType.esriFieldTypeString, esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeSmallInteger}, {"rowid", "OBJECTID"})
      If cboTableZoneField.Items.Count > 0 Then cboTableZoneField.SelectedIndex = 0
      PopulateComboWithTableFields(cboTableClassField, T, {esriFieldType.esriFieldTypeString, esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeSmallInteger}, {"rowid", "OBJECTID"})
      If cboTableClassField.Items.Count > 0 Then cboTableClassField.SelectedIndex = 0
      PopulateComboWithTableFields(cboTableWeightField, T, {esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeSmallInteger, esriFieldType.esriFieldTypeDouble, esriFieldType.esriFieldTypeSingle}, {"rowid", "OBJECTID"}, {""})
      If cboTableWeightField.Items.Count > 0 Then cboTableWeightField.SelectedIndex = 0

      IsOK()

    Catch Ex As Exception

    End Try

  End Sub

  Private Sub cboTableZoneField_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboTableZoneField.SelectedIndexChanged

    Try

      IsOK()

    Catch Ex As Exception

    End Try

  End Sub

  Private Sub cboTableClassField_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboTableClassField.SelectedIndexChanged

    Try

      IsOK()

    Catch Ex As Exception

    End Try

  End Sub

  Private Sub cboTableWeightField_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboTableWeightField.SelectedIndexChanged

    Try

      IsOK()

    Catch Ex As Exception

    End Try

  End Sub

  ''' <summary>
  ''' A typed path counts only once Directory.Exists finds the folder, so partial paths keep OK
  ''' disabled.
  ''' </summary>
  Private Sub tbxDir_TextChanged(sender As Object, e As EventArgs) Handles tbxDir.TextChanged

    Try

      IsOK()

    Catch Ex As Exception

    End Try

  End Sub

  Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click

    Try

      Dim DR As DialogResult = DialogResult.Cancel
      ' The box is cleared before the dialog opens, so cancelling leaves no folder and OK
      ' disabled.
      tbxDir.Text = ""
      DR = FBD.ShowDialog()

      If DR = DialogResult.OK Then
        tbxDir.Text = FBD.SelectedPath
      End If

      IsOK()

    Catch Ex As Exception

    End Try

  End Sub

  ''' <summary>
  ''' Finds the first free name among RandomLandscape-1, -2, ... under the chosen folder and creates
  ''' that folder. Example: with -1 and -2 already present, -3 is created and returned. On failure
  ''' the error is logged and an empty string is returned.
  ''' </summary>
  Private Function UniqueFolder() As String

    Try

      Dim Cntr As Long = 0
      Dim Prefix As String = "RandomLandscape-"
      Cntr = 1

      Do While Directory.Exists(tbxDir.Text & "\" & Prefix & Cntr)
        Cntr += 1
      Loop

      Directory.CreateDirectory(tbxDir.Text & "\" & Prefix & Cntr)
      UniqueFolder = tbxDir.Text & "\" & Prefix & Cntr

    Catch Ex As Exception
      LogError(Ex)
      Return ""

    End Try

  End Function

  ''' <summary>
  ''' Creates a file geodatabase named DBName.gdb inside Path through the workspace factory and
  ''' opens it as a workspace; if any step fails, the error is logged and Nothing is returned.
  ''' </summary>
  Private Function CreateGeoDBWorkspace(ByVal Path As String, ByVal DBName As String) As IWorkspace
    'Path = output folder
    'DBName = name of the geodatabase

    Try

      Dim WSFACT As IWorkspaceFactory = CType(CreateObject("esriDataSourcesGDB.FileGDBWorkspaceFactory"), IWorkspaceFactory)

      Dim WSN As IWorkspaceName = WSFACT.Create(Path, DBName & ".gdb", Nothing, 0)

      Dim NM As IName = CType(WSN, IName)
      Dim WS As IWorkspace = CType(NM.Open, IWorkspace)

      Return WS

    Catch Ex As Exception
      LogError(Ex)
      Return Nothing

    End Try

  End Function

  ''' <summary>
  ''' Reads every row with a non-recycling cursor and keys a SortedList by the field value, so
  ''' duplicates collapse and the result is in ascending order; CalcReclassTable therefore handles
  ''' zones from smallest to largest. The values must be comparable with each other. Any error is
  ''' logged and Nothing is returned.
  ''' </summary>
  Public Function UniqueValuesTable(ByVal T As ITable, ByVal FN As String) As SortedList
    'The code returns a sorted list of input zones.

    Try

      Dim ZList As New SortedList

      '  Open a cursor and loop through zones.
      Dim Cur As ICursor = T.Search(Nothing, False)

      Dim InIdx As Integer = T.Fields.FindField(FN)
      Dim Rw As IRow = Nothing
      Rw = Cur.NextRow

      Do Until Rw Is Nothing
        Dim InZ As Object = Rw.Value(InIdx)
        If ZList.Contains(InZ) = False Then
          ZList.Add(InZ, InZ)
        End If
        Rw = Cur.NextRow()
      Loop

      '  Deallocate.
      Runtime.InteropServices.Marshal.ReleaseComObject(Cur)
      Return ZList

    Catch Ex As Exception
      LogError(Ex)
      Return Nothing

    End Try

  End Function

  ''' <summary>
  ''' Only the first band is read; any further bands are ignored.
  ''' </summary>
  Private Function GetRasterBand(ByVal R As IRaster) As IRasterBand

    Try

      Dim RBC As IRasterBandCollection = CType(R, IRasterBandCollection)
      Return RBC.Item(0)

    Catch Ex As Exception
      LogError(Ex)
      Return Nothing

    End Try

  End Function

  ''' <summary>
  ''' Statistics are computed first when the band has none. T is reset to Nothing, so a raster
  ''' without an attribute table gives Nothing rather than whatever table the caller passed in.
  ''' </summary>
  Private Sub GetRasterVAT(ByVal R As IRaster, ByRef T As ITable)
    'Pass the Analysis Mask_Zones as R.

    Try

      T = Nothing

      Dim RB As IRasterBand = GetRasterBand(R)

      Dim H As Boolean = False
      RB.HasStatistics(H)
      If H = False Then RB.ComputeStatsAndHist()
      Dim V As Boolean = False
      RB.HasTable(V)
      If V = True Then T = RB.AttributeTable

    Catch Ex As Exception
      LogError(Ex)

    End Try

  End Sub

  ''' <summary>
  ''' A fresh RasterModel on each call drops the bindings and script of the previous run. Extent and
  ''' cell size come from the intersection with R, and the output uses the spatial reference of the
  ''' chosen layer.
  ''' </summary>
  Private Sub ResetMAO(ByVal R As IRaster)
    'This method resets _RM and _RM_RAE

    Try

      _RM = New RasterModel
      _RM_RAE = CType(_RM, IRasterAnalysisEnvironment)

      _RM_RAE.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvIntersectionOf, R)
      _RM_RAE.SetCellSize(esriRasterEnvSettingEnum.esriRasterEnvIntersectionOf, R)
      _RM_RAE.OutSpatialReference = _SR

    Catch Ex As Exception
      LogError(Ex)

    End Try

  End Sub

  ''' <summary>
  ''' Runs everything on the UI thread and calls Application.DoEvents so the message tab repaints.
  ''' Order matters: the folder must exist before the log and the geodatabase, the zone raster must
  ''' be final before its VAT is read, and CalcReclassTable must fill _ZoneIDLookUp before
  ''' SplitTables and the iterations use it.
  ''' </summary>
  Private Sub Run()

    Try

      Dim OutS As ISaveAs = Nothing
      Dim OutRD As IRasterDataset = Nothing
      Dim Cntr As Integer = 0

      ' Shows the messages tab and locks the parameter tab so inputs cannot change during the run.
      TC.SelectTab(1)
      Application.DoEvents()

      tbxMsg.Clear()
      btnOK.Enabled = False
      tpParms.Enabled = False
      _Running = True
      Application.DoEvents()

      ' tbxDir is pointed at the new run folder before MakeOutputMessageFile, which builds its
      ' path from tbxDir, so log.txt is created inside that folder.
      Dim RnDir As String = UniqueFolder()
      tbxDir.Text = RnDir
      Application.DoEvents()

      MakeOutputMessageFile()
      AddMsg("Started: " & Now, False, True)
      AddMsg(" ", True, True)

      AddMsg("Input parameters:", True, True)
      AddMsg(vbTab & "Mask/Zone Raster Layer: ", True, True)
      AddMsg(vbTab & vbTab & "Raster Layer: " & cboRaster.Text, True, True)
      If cboRasterZoneField.Text <> "" Then
        AddMsg(vbTab & vbTab & "Zone Field: " & cboRasterZoneField.Text, True, True)
      Else
        AddMsg(vbTab & vbTab & "Zone Field: none", True, True)
      End If
      AddMsg(vbTab & "Random Class Table: ", True, True)
      AddMsg(vbTab & vbTab & "Table: " & cboTable.Text, True, True)
      ' The table zone field is logged only in zone mode, because outside zone mode it plays no
      ' part.
      If cboRasterZoneField.Text <> "" Then
        AddMsg(vbTab & vbTab & "Zone Field: " & cboTableZoneField.Text, True, True)
      Else
        AddMsg(vbTab & vbTab & "Zone Field: none", True, True)
      End If
      AddMsg(vbTab & vbTab & "Class Field: " & cboTableClassField.Text, True, True)
      If cboTableWeightField.Text <> "" Then
        AddMsg(vbTab & vbTab & "Weight Field: " & cboTableWeightField.Text, True, True)
      Else
        AddMsg(vbTab & vbTab & "Weight Field: none", True, True)
      End If
      AddMsg(vbTab & "Number of random landscapes: " & NumericUpDown1.Value, True, True)
      AddMsg(vbTab & "Output directory: " & tbxDir.Text, True, True)
      AddMsg(" ", True, True)

      AddMsg("Creating folder: " & RnDir, True, True)

      AddMsg("Creating geodatabase: " & RnDir & "\RandomLandscape.gdb", True, True)
      _WS = CreateGeoDBWorkspace(RnDir, "RandomLandscape")

      ' In zone mode the zone raster is rebuilt from the chosen zone field with Lookup and saved
      ' as Mask_Zones. From here on _ZoneR is that stored dataset, which the masks and models read
      ' later.
      If cboRasterZoneField.Text <> "" Then
        'Creating zone raster
        Dim RRO As IReclassOp = New RasterReclassOp
        AddMsg("Creating zone raster, zone field: " & cboRasterZoneField.Text, True, True)
        _ZoneR = CType(RRO.Lookup(CType(_ZoneR, IGeoDataset), cboRasterZoneField.Text), IRaster)
        AddMsg("Exporting zone raster: Mask_Zones", True, True)
        OutS = CType(_ZoneR, ISaveAs)
        OutRD = CType(OutS.SaveAs("Mask_Zones", _WS, "GDB"), IRasterDataset)
        _ZoneR = OutRD.CreateDefaultRaster

      End If

      'Create the Reclass table
      AddMsg("Creating reclass table", True, True)
      _ReclassT = CreateReclassTable("Reclass")

      AddMsg("Calculating reclass table values", True, True)
      ' Reads the zone table from the final _ZoneR, the selected class table and its
      ' field-delimiter style; CalcReclassTable uses all three.
      GetRasterVAT(_ZoneR, _VAT)
      GetSAT()
      SATRequiresBrackets()
      ' Cleared because PopulateReclassTable adds each zone it writes; entries left from an
      ' earlier run would shift the Reclass_Z indexes.
      _ZoneIDLookUp.Clear()
      CalcReclassTable()

      ' The per-zone tables Reclass_Z0, Reclass_Z1, ... exist only in zone mode;
      ' ReclassifyRandomRaster reads them by the same index.
      If cboRasterZoneField.Text <> "" Then
        AddMsg("Split reclass tables", True, True)
        SplitTables()
      End If

      ' Each iteration draws a new random raster while the reclass tables stay the same, so the
      ' landscapes differ only by chance.
      For Cntr = 1 To NumericUpDown1.Value

        AddMsg(" ", True, True)

        AddMsg("Iteration: " & Cntr & " of " & NumericUpDown1.Value, True, True)

        AddMsg("Creating random raster", True, True)
        _RndR = CreateRandomRaster()

        AddMsg("Reclassifying random raster", True, True)
        Dim RRR As IRaster = ReclassifyRandomRaster()

        ' A Nothing result stops all remaining iterations; landscapes already saved stay in the
        ' geodatabase and the map.
        If RRR Is Nothing Then
          AddMsg("", True, True)
          AddMsg("", True, True)
          AddMsg("ERROR: unable to create random landscape", True, True)
          Exit For
        End If

        ' Saved under a numbered name and then opened again from the geodatabase, so the map layer
        ' is built from the saved dataset.
        OutS = CType(RRR, ISaveAs)
        OutRD = CType(OutS.SaveAs("RandomLandscape_" & Cntr, _WS, "GDB"), IRasterDataset)
        RRR = OutRD.CreateDefaultRaster
        AddRasterToMap(RRR, "RandomLandscape_" & Cntr)

        'Remove unneeded datasets from _WS
        If Cntr = NumericUpDown1.Value Then
          ' Temporary datasets are removed by name prefix. 'Rnd_Z' removes Rnd_Z0 once
          ' RandomLandscape_n is saved. The split tables 'Reclass_Z*' go only after the last
          ' iteration, because every iteration needs them, and 'Reclass' itself survives because
          ' it does not start with 'reclass_z'.
          CleanUpGDB({"Reclass_Z", "M_", "Rnd_Z", "Z_"}, False)
        Else
          CleanUpGDB({"M_", "Rnd_Z", "Z_"}, False)
        End If
        ' Only the exact name 'Mask' is removed; Mask_Zones is kept because full matching compares
        ' the whole name.
        CleanUpGDB({"Mask"}, True)

      Next

      AddMsg("", True, True)
      AddMsg("", True, True)
      AddMsg("Finished: " & Now, True, True)
      AddMsg("", True, True)
      AddMsg("", True, True)
      AddMsg("Outputs are located at: " & vbCrLf & tbxDir.Text, True, True)
      PB1.Value = 0

      ' Closes log.txt at the normal end; the Catch below also closes the writer, so a run that
      ' stops early releases the file as well.
      _MessageStreamWriter.Close()
      Application.DoEvents()

    Catch Ex As Exception
      LogError(Ex)
      If (_MessageStreamWriter Is Nothing) = False Then _MessageStreamWriter.Close()

    End Try

  End Sub

  ''' <summary>
  ''' Walks every dataset in the output geodatabase and deletes those that match Names, ignoring
  ''' case. With Full False a name matches when it starts with an entry (Rnd_Z3 matches rnd_z); with
  ''' Full True it must equal an entry. Datasets that cannot be deleted are left in place, and
  ''' errors are swallowed.
  ''' </summary>
  Private Sub CleanUpGDB(ByVal Names() As String, ByVal Full As Boolean)

    Try

      Dim EDS As IEnumDataset = _WS.Datasets(esriDatasetType.esriDTAny)
      Dim DS As IDataset = EDS.Next

      Do While DS Is Nothing = False
        Dim I As Integer = 0

        For I = 0 To Names.Length - 1
          Dim N As String = Names(I).ToLower

          If Full = False And DS.BrowseName.ToLower.StartsWith(N) Then
            If DS.CanDelete Then DS.Delete()
          ElseIf Full = True And DS.BrowseName.ToLower = N Then
            If DS.CanDelete Then DS.Delete() : Exit For
          End If

        Next

        DS = EDS.Next
      Loop

    Catch Ex As Exception

    End Try

  End Sub

  Private Sub CreateMask(ByVal ZoneValue As Object)
    'ZoneValue is a value of the zone field, text or integer

    Try

      CleanUpGDB({"Mask"}, True)

      Dim RS() As IRaster = {_ZoneR}
      ' The Map Algebra compares the cells of _ZoneR with the VALUE of the zone's row in _VAT, so a
      ' text zone works too. Cells outside the zone become NoData. Mask is deleted first so SaveAs
      ' can reuse the name.
      Dim R As IRaster = ExecuteModel("[TempR] = Con([R1] == " & GetZoneIntegerVal(CStr(ZoneValue)) & ", 1)", RS, "TempR")
      Dim OutS As ISaveAs = CType(R, ISaveAs)
      ' Saved under the fixed name 'Mask' so that ReclassifyRandomRaster can open it again by name
      ' through GetRaster.
      OutS.SaveAs("Mask", _WS, "GDB")

    Catch Ex As Exception

    End Try

  End Sub

  Private Sub SplitTables()
    'Split reclass table into one table per zone

    Try

      Dim I As Integer = 0
      Dim IDIdx As Integer = _ReclassT.Fields.FindField("ID")
      Dim ZIdx As Integer = _ReclassT.Fields.FindField("Zone")
      Dim CIdx As Integer = _ReclassT.Fields.FindField("Classification")
      Dim FromIdx As Integer = _ReclassT.Fields.FindField("FromVal")
      Dim ToIdx As Integer = _ReclassT.Fields.FindField("ToVal")

      If _ZoneIDLookUp.Count > 0 Then

        For I = 0 To _ZoneIDLookUp.Count - 1
          ' Item(I) is a key lookup; it behaves like a position only because the keys run from 0
          ' to Count-1.
          Dim ZID As Object = _ZoneIDLookUp.Item(I)
          Dim QF As IQueryFilter = New QueryFilter
          ' Reclass stores zones as text, so the value is always quoted, whatever the type of the
          ' original zone field.
          QF.WhereClause = """Zone"" = '" & EscapeSQLText(ZID) & "'"
          Dim Cur As ICursor = _ReclassT.Search(QF, True)
          Dim Rw As IRow = Cur.NextRow
          If Rw Is Nothing = False Then

            Dim T As ITable = CreateSplitTable("Reclass_Z" & I)
            Dim NIDIdx As Integer = T.Fields.FindField("ID")
            Dim NZIdx As Integer = T.Fields.FindField("Zone")
            Dim NCIdx As Integer = T.Fields.FindField("Classification")
            Dim NFromIdx As Integer = T.Fields.FindField("FromVal")
            Dim NToIdx As Integer = T.Fields.FindField("ToVal")
            Do Until Rw Is Nothing
              Dim NRw As IRow = T.CreateRow
              NRw.Value(NIDIdx) = Rw.Value(IDIdx)
              NRw.Value(NZIdx) = Rw.Value(ZIdx)
              NRw.Value(NCIdx) = Rw.Value(CIdx)
              NRw.Value(NFromIdx) = Rw.Value(FromIdx)
              NRw.Value(NToIdx) = Rw.Value(ToIdx)
              NRw.Store()
              Rw = Cur.NextRow
            Loop
            Runtime.InteropServices.Marshal.ReleaseComObject(Cur)

          End If

          SetPBValue(PB1, I + 1, _ZoneIDLookUp.Count)

        Next

      End If

    Catch Ex As Exception

    End Try

  End Sub

  ''' <summary>
  ''' Finds a table in the output geodatabase by name, ignoring case, and returns Nothing when there
  ''' is none.
  ''' </summary>
  Private Function GetTable(ByVal TableName As String) As ITable

    Try

      Dim T As ITable = Nothing
      Dim EDS As IEnumDataset = _WS.Datasets(esriDatasetType.esriDTTable)
      Dim DS As IDataset = EDS.Next
      Dim RDS As IDataset = Nothing

      Do While DS Is Nothing = False
        If DS.BrowseName.ToLower = TableName.ToLower Then RDS = DS : Exit Do
        DS = EDS.Next
      Loop

      If RDS Is Nothing = False Then
        T = CType(RDS, ITable)
      End If

      Return T

    Catch Ex As Exception
      Return Nothing

    End Try

  End Function

  ''' <summary>
  ''' Matches raster datasets by CompleteName, lower-cased and cut at the first period, against
  ''' RasterName. The first match is opened as its default raster; if none matches, Nothing is
  ''' returned.
  ''' </summary>
  Private Function GetRaster(ByVal RasterName As String) As IRaster

    Try

      Dim R As IRaster = Nothing
      Dim EDS As IEnumDataset = _WS.Datasets(esriDatasetType.esriDTRasterDataset)
      Dim DS As IRasterDataset = CType(EDS.Next, IRasterDataset)
      Dim RDS As IRasterDataset = Nothing
      Dim BN As String = ""
      Dim I As Integer = -1

      Do While DS Is Nothing = False
        BN = DS.CompleteName.ToLower
        I = BN.IndexOf(".")
        If I >= 0 Then BN = BN.Substring(0, I)
        If BN = RasterName.ToLower Then RDS = DS : Exit Do
        DS = CType(EDS.Next, IRasterDataset)
      Loop

      If RDS Is Nothing = False Then
        R = RDS.CreateDefaultRaster
      End If

      GetRaster = R

    Catch Ex As Exception
      Return Nothing

    End Try

  End Function

  ''' <summary>
  ''' Turns the current random raster into class IDs with Reclass, using the FromVal/ToVal ranges
  ''' and the ID column, and then labels the output's attribute table. In zone mode each zone is
  ''' handled with its own split table, so the same random value can land in different classes in
  ''' different zones.
  ''' </summary>
  Private Function ReclassifyRandomRaster() As IRaster

    Try

      Dim T As ITable = Nothing
      Dim RRI As IRaster = Nothing
      Dim OutS As ISaveAs = Nothing
      Dim Cntr As Integer = 0
      Dim Cur As ICursor = Nothing
      Dim Rw As IRow = Nothing
      Dim ZoneCnt As Integer = 0

      If cboRasterZoneField.Text <> "" Then

        'Create the random landscape for each zone

        ZoneCnt = _ZoneIDLookUp.Count
        ' No registered zones means no class rows matched any zone; Run treats the Nothing result
        ' as a failure.
        If ZoneCnt = 0 Then
          'No zones.  Should have orginally run checks for zone field
          Return Nothing
        End If

        Dim RRI_Z As IRaster = Nothing
        For Cntr = 0 To ZoneCnt - 1
          Dim ZoneValue As Object = _ZoneIDLookUp(Cntr)

          ' Create a mask
          CreateMask(ZoneValue)
          ' Mask holds 1 inside the current zone and NoData everywhere else.
          Dim Msk As IRaster = GetRaster("Mask")

          ' Extract and save the random values that overlap with the current mask

          Dim arrRaster() As IRaster = {Msk, _RndR}
          ' Keeps random values only where the mask has data, so this zone's table reclassifies
          ' only this zone's cells.
          Dim ExtractedR As IRaster = ExecuteModel("[TempR] = Con(NOT IsNull([R1]),[R2])", arrRaster, "TempR")

          ' Reclassify the extracted raster to the re-classified values for the current mask

          Dim RT As ITable = GetTable("Reclass_Z" & Cntr)

          Dim RRO As IReclassOp = New RasterReclassOp
          RRI_Z = CType(RRO.Reclass(CType(ExtractedR, IGeoDataset), RT, "FromVal", "ToVal", "ID", False), IRaster)

          OutS = CType(RRI_Z, ISaveAs)
          ' Each zone's result is saved as Rnd_Z{i}; the result for zone 0 becomes the running
          ' mosaic.
          OutS.SaveAs("Rnd_Z" & Cntr, _WS, "GDB")

          ExtractedR = Nothing
          RRI_Z = Nothing

          ' From the second zone on, the mosaic keeps its existing cells and fills its NoData
          ' cells from the new zone. Example: after zones 0 and 1, Rnd_Z0 holds the classes of
          ' both zones.
          If Cntr > 0 Then

            Dim RDS_0 As IRaster = GetRaster("Rnd_Z0")
            Dim Rz As IRaster = GetRaster("Rnd_Z" & Cntr)

            Dim arrRaster_2() As IRaster = {RDS_0, Rz}
            Dim RDS_Acc As IRaster = ExecuteModel("[TempR] = Con(NOT IsNull([R1]), [R1], [R2])", arrRaster_2, "TempR")

            'DELETE PREV DATE SET and move current one
            OutS = CType(RDS_Acc, ISaveAs)
            ' The old references are dropped and every Rnd_Z* dataset is deleted before the
            ' combined raster is saved back as Rnd_Z0, so the name is free and only one Rnd_Z
            ' dataset remains after each pass.
            RDS_0 = Nothing
            arrRaster_2 = Nothing
            CleanUpGDB({"Rnd_Z"}, False)
            OutS.SaveAs("Rnd_Z0", _WS, "GDB")

          End If

          SetPBValue(PB1, Cntr + 1, ZoneCnt)

        Next

        ' After the last zone, Rnd_Z0 covers every zone and is the finished landscape.
        RRI = GetRaster("Rnd_Z0")

      Else
        ' Without zones, the single Reclass table classifies the whole random raster in one step.
        T = GetTable("Reclass")
        Dim RRO As IReclassOp = New RasterReclassOp
        RRI = CType(RRO.Reclass(CType(_RndR, IGeoDataset), T, "FromVal", "ToVal", "ID", False), IRaster)
      End If

      'Open a cursor on the output raster table and assign values.
      GetRasterVAT(RRI, T)

      ' The output's attribute table gets ZONE, CLASSIFICATION, WEIGHT and SYMBOL columns as the
      ' inputs allow. Each row's Value is a reclass ID, which is traced back to its row in
      ' _ReclassT.
      AddReclassFieldsToOutput(T)

      Dim ZIdx As Integer = T.Fields.FindField("Zone")
      Dim VIdx As Integer = T.Fields.FindField("Value")
      Dim WIdx As Integer = T.Fields.FindField("Weight")
      Dim CIdx As Integer = T.Fields.FindField("Classification")
      Dim SIdx As Integer = T.Fields.FindField("Symbol")

      Cur = T.Search(Nothing, True)
      Rw = Cur.NextRow
      Cntr = 0
      Dim Cnt As Integer = T.RowCount(Nothing)

      Do While Rw Is Nothing = False

        Cntr += 1
        ' Value is the ID written by PopulateReclassTable, which equals the OID of the Reclass
        ' row.
        Dim NewValue As Integer = CInt(Rw.Value(VIdx))
        Dim NewZone As String = ""
        Dim NewClassification As String = ""
        Dim NewWeight As Double = 0.0
        Dim NewFromVal As Double = 0.0
        Dim NewToVal As Double = 0.0

        FindReclassValue(NewValue, NewZone, NewClassification, NewWeight, NewFromVal, NewToVal)

        ' Zone and SYMBOL exist only in zone mode. SYMBOL joins zone and class, for example
        ' 'North, Forest', and is cut to 254 characters when it is longer than 255.
        If ZIdx <> -1 Then
          Rw.Value(ZIdx) = NewZone
          Dim SymbolTxt As String = NewZone & ", " & NewClassification
          If SymbolTxt.Length > 255 Then SymbolTxt = SymbolTxt.Substring(0, 254)
          Rw.Value(SIdx) = SymbolTxt
        End If
        If WIdx <> -1 Then Rw.Value(WIdx) = NewWeight
        Rw.Value(CIdx) = NewClassification

        Rw.Store()

        SetPBValue(PB1, Cntr, Cnt)
        Rw = Cur.NextRow
      Loop

      Runtime.InteropServices.Marshal.ReleaseComObject(Cur)

      Return RRI

    Catch Ex As Exception
      LogError(Ex)
      Return Nothing

    End Try

  End Function

  ''' <summary>
  ''' Looks up the Reclass row whose ID equals Value. When no row matches, the ByRef arguments keep
  ''' the caller's values; a missing Zone column gives an empty zone, and a missing Weight column
  ''' gives -1.
  ''' </summary>
  Private Sub FindReclassValue(ByVal Value As Integer, ByRef Zone As String, ByRef Classification As String, ByRef Weight As Double, ByRef FromVal As Double, ByRef ToVal As Double)

    Try

      Dim QF As IQueryFilter = New QueryFilter
      QF.WhereClause = """ID"" = " & Value
      Dim Cur As ICursor = _ReclassT.Search(QF, True)
      Dim Rw As IRow = Cur.NextRow
      Dim ZIdx As Integer = _ReclassT.Fields.FindField("Zone")
      Dim CIdx As Integer = _ReclassT.Fields.FindField("Classification")
      Dim ToIdx As Integer = _ReclassT.Fields.FindField("ToVal")
      Dim FromIdx As Integer = _ReclassT.Fields.FindField("FromVal")
      Dim WIdx As Integer = _ReclassT.Fields.FindField("Weight")

      If Rw Is Nothing = False Then
        If ZIdx <> -1 Then
          Zone = CStr(Rw.Value(ZIdx))
        Else
          Zone = ""
        End If
        If WIdx <> -1 Then
          Weight = CDbl(Rw.Value(WIdx))
        Else
          Weight = -1
        End If
        Classification = CStr(Rw.Value(CIdx))
        FromVal = CDbl(Rw.Value(FromIdx))
        ToVal = CDbl(Rw.Value(ToIdx))
      End If

      Runtime.InteropServices.Marshal.ReleaseComObject(Cur)

    Catch Ex As Exception
      LogError(Ex)

    End Try

  End Sub

  ''' <summary>
  ''' Adds ZONE and SYMBOL only in zone mode and WEIGHT only when a weight field is chosen, matching
  ''' the columns of CreateReclassTable; CLASSIFICATION is always added.
  ''' </summary>
  Private Sub AddReclassFieldsToOutput(ByRef T As ITable)
    'This will add appropriate reclass fields to the output raster table

    Try

      Dim Fld As IField = Nothing
      Dim FldE As IFieldEdit = Nothing

      If cboRasterZoneField.Text <> "" Then
        Fld = New Field
        FldE = CType(Fld, IFieldEdit)
        FldE.Name = "ZONE"
        FldE.Type = esriFieldType.esriFieldTypeString
        FldE.Length = 255
        T.AddField(Fld)
      End If

      Fld = New Field
      FldE = CType(Fld, IFieldEdit)
      FldE.Name = "CLASSIFICATION"
      FldE.Type = esriFieldType.esriFieldTypeString
      FldE.Length = 255
      T.AddField(Fld)

      If cboTableWeightField.Text <> "" Then
        Fld = New Field
        FldE = CType(Fld, IFieldEdit)
        FldE.Name = "WEIGHT"
        FldE.Type = esriFieldType.esriFieldTypeDouble
        T.AddField(Fld)
      End If

      If cboRasterZoneField.Text <> "" Then
        Fld = New Field
        FldE = CType(Fld, IFieldEdit)
        FldE.Name = "SYMBOL"
        FldE.Type = esriFieldType.esriFieldTypeString
        FldE.Length = 255
        T.AddField(Fld)
      End If

    Catch Ex As Exception
      LogError(Ex)

    End Try

  End Sub

  ''' <summary>
  ''' Builds one Con step: cells inside the zone (when zones are used) whose R2 value lies in
  ''' [FromVal, ToVal) get ReclassVal, and all other cells keep R2. IsLast turns '&lt;' into '&lt;='
  ''' so the top class also takes its upper bound. Example: Zone 2, value 7, range 0 to 25000000,
  ''' IsLast True gives ([R2] &lt;= 25000000).
  ''' </summary>
  Private Function GetMapAlgebraReclassExpression(ByVal Zone As Integer, ByVal ReclassVal As Integer, ByVal FromVal As Double, ByVal ToVal As Double, ByVal IsLast As Boolean) As String
    'E.G. RDS1 = Con((Mask_Zones == 3) & (RDS >= 2.7) & (RDS < 6.2),10,0)

    Try

      Dim Str As String = ""

      If cboRasterZoneField.Text <> "" Then
        Str = "[TempR] = Con(([R1] == " & Zone & ") AND ([R2] >= " & FromVal & ") AND ([R2] < " & ToVal & "), " & ReclassVal & ", [R2])"
      Else
        Str = "[TempR] = Con(([R2] >= " & FromVal & ") AND ([R2] < " & ToVal & "), " & ReclassVal & ", [R2])"
      End If
      If IsLast = True Then Str = Str.Replace("<", "<=")
      Return Str

    Catch Ex As Exception
      LogError(Ex)
      Return Nothing

    End Try

  End Function

  ''' <summary>
  ''' Reads _VAT row by row for the row whose zone field text equals Zone, ignoring case, and
  ''' returns that row's VALUE. It returns -1 when no row matches or on error, and 1 when no zone
  ''' field is chosen.
  ''' </summary>
  Private Function GetZoneIntegerVal(ByVal Zone As String) As Integer

    Try

      Dim I As Integer = -1

      If cboRasterZoneField.Text <> "" Then
        Dim FI As Integer = _VAT.Fields.FindField(cboRasterZoneField.Text)
        Dim IDIDX As Integer = _VAT.Fields.FindField("VALUE")
        Dim Cur As ICursor = _VAT.Search(Nothing, True)
        Dim Rw As IRow = Cur.NextRow
        Do While Rw Is Nothing = False
          Dim S As String = CStr(Rw.Value(FI))
          If Zone.ToLower = S.ToLower Then
            I = CInt(Rw.Value(IDIDX))
            Exit Do
          End If
          Rw = Cur.NextRow()
        Loop
        Runtime.InteropServices.Marshal.ReleaseComObject(Cur)
      Else
        I = 1
      End If

      Return I

    Catch Ex As Exception
      LogError(Ex)
      Return -1

    End Try

  End Function

  ''' <summary>
  ''' Shows Count/Total as a percentage limited to 0-100. CInt rounds, so 1 of 3 shows 33 and 2 of 3
  ''' shows 67; a Total of 0 resets the bar to 0. DoEvents lets the bar repaint during the long run
  ''' on the UI thread.
  ''' </summary>
  Private Sub SetPBValue(ByRef PB As ProgressBar, ByVal Count As Long, ByVal Total As Long)

    Try

      Dim V As Integer = 0
      If Total = 0 Then PB.Value = V : Exit Sub
      V = CInt(Count / Total * 100)
      If V > 100 Then
        PB.Value = 100
      ElseIf V < 0 Then
        PB.Value = 0
      Else
        PB.Value = V
      End If
      Application.DoEvents()

    Catch Ex As Exception
      LogError(Ex)

    End Try

  End Sub

  ''' <summary>
  ''' In zone mode, calls PopulateReclassTable once for each distinct zone value of _VAT, in
  ''' ascending order; otherwise calls it once with no zone. FromToReclassRedo then runs once, after
  ''' every zone's rows exist.
  ''' </summary>
  Private Sub CalcReclassTable()
    'This sub calculates new minimum and maximum reclass values by class and writes
    ' to the reclass table

    Try

      If cboRasterZoneField.Text <> "" Then
        'Populate the reclass table zone by zone
        Dim I As Integer = _VAT.Fields.FindField(cboRasterZoneField.Text)
        Dim VFld As IField = _VAT.Fields.Field(I)
        Dim ZoneS As SortedList = UniqueValuesTable(_VAT, cboRasterZoneField.Text)
        Dim ZCntr As Integer = 0
        If ZoneS.Count > 0 Then
          For ZCntr = 0 To ZoneS.Count - 1
            Dim ZoneValue As Object = ZoneS.GetByIndex(ZCntr)

            PopulateReclassTable(ZoneValue)
            SetPBValue(PB1, ZCntr + 1, ZoneS.Count)
            Application.DoEvents()

          Next
        End If

      Else

        PopulateReclassTable(Nothing)

      End If

      FromToReclassRedo()

    Catch Ex As Exception
      LogError(Ex)

    End Try

  End Sub

  ''' <summary>
  ''' Adds integer FromVal and ToVal columns and fills them from Range_From/Range_To scaled by
  ''' -100,000,000, the same factor CreateRandomRaster uses for its random integers. Example with
  ''' four equal classes: the first class's -1 to -0.75 becomes FromVal 75,000,000 and ToVal
  ''' 100,000,000; the last class's -0.25 to 0 becomes 0 to 25,000,000.
  ''' </summary>
  Private Sub FromToReclassRedo()
    'This sub extends the work done by PopulateReclassTable by adjusting the From, To values.

    Try

      'Make the from to fields
      Dim F As IField = New Field
      Dim FE As IFieldEdit = CType(F, IFieldEdit)

      FE.Name = "FromVal"
      FE.Type = esriFieldType.esriFieldTypeInteger
      _ReclassT.AddField(F)

      F = New Field
      FE = CType(F, IFieldEdit)
      FE.Name = "ToVal"
      FE.Type = esriFieldType.esriFieldTypeInteger
      _ReclassT.AddField(F)

      'Fill the to values with large values from the existing range_to

      'Open a cursor on the reclass table and assign values.
      Dim Cur As ICursor = _ReclassT.Search(Nothing, True)
      Dim Rw As IRow = Cur.NextRow
      Dim RangeFIdx As Integer = _ReclassT.Fields.FindField("Range_From")
      Dim RangeTIdx As Integer = _ReclassT.Fields.FindField("Range_To")
      ' Range values lie between -1 and 0 and the factor is negative, so the scaled Range_To is
      ' the smaller number and goes into FromVal, and the scaled Range_From into ToVal.
      Dim FromIdx As Integer = _ReclassT.Fields.FindField("FromVal")
      Dim ToIdx As Integer = _ReclassT.Fields.FindField("ToVal")

      Do While Rw Is Nothing = False
        Dim RF As Double = CDbl(Rw.Value(RangeFIdx))
        Dim RT As Double = CDbl(Rw.Value(RangeTIdx))
        ' CLng rounds to the nearest integer, and each class starts at the exact double where the
        ' previous one ended, so neighbouring classes get the same boundary integer.
        Dim NRF As Long = CLng(RF * -100000000)
        Dim NRT As Long = CLng(RT * -100000000)
        Rw.Value(FromIdx) = NRT
        Rw.Value(ToIdx) = NRF
        Rw.Store()
        Rw = Cur.NextRow()
      Loop
      Runtime.InteropServices.Marshal.ReleaseComObject(Cur)

    Catch Ex As Exception

    End Try

  End Sub

  ''' <summary>
  ''' Doubles single quotes, so Lake's Edge becomes Lake''s Edge and can sit inside a quoted SQL
  ''' literal.
  ''' </summary>
  Private Function EscapeSQLText(ByVal Value As Object) As String
    Return CStr("" & Value).Replace("'", "''")
  End Function

  Private Sub SATRequiresBrackets()

    Try

      ' Reset on every call, so the result for an earlier table does not carry over.
      _RequiresBrackets = False
      Dim QF As IQueryFilter = New QueryFilter
      Dim Cur As ICursor = _SAT.Search(Nothing, True)
      Dim Rw As IRow = Cur.NextRow
      Dim I As Integer = _SAT.Fields.FindField(cboTableClassField.Text)
      Dim V As Object = Nothing
      If Rw Is Nothing = False Then
        V = Rw.Value(I)
      End If
      Runtime.InteropServices.Marshal.ReleaseComObject(Cur)

      ' Tests the delimiter style with the first row's class value, using a double-quoted field
      ' name first. A non-string value, including Nothing from an empty table, is inserted
      ' unquoted.
      If TypeOf (V) Is String Then
        QF.WhereClause = """" & cboTableClassField.Text & """ = '" & EscapeSQLText(V) & "'"
      Else
        QF.WhereClause = """" & cboTableClassField.Text & """ = " & V
      End If

      Dim C As Integer = 0

      Try
        C = _SAT.RowCount(QF)
      Catch Ex As Exception
        C = 0
      End Try

      If C > 0 Then Exit Sub

      If TypeOf (V) Is String Then
        QF.WhereClause = "[" & cboTableClassField.Text & "] = '" & EscapeSQLText(V) & "'"
      Else
        QF.WhereClause = "[" & cboTableClassField.Text & "] = " & V
      End If

      Try
        C = _SAT.RowCount(QF)
      Catch Ex As Exception
        C = 0
      End Try

      ' Only a bracketed query that counts at least one row sets the flag; if both queries fail or
      ' match nothing, it stays False.
      If C > 0 Then _RequiresBrackets = True

    Catch Ex As Exception
      LogError(Ex)

    End Try

  End Sub

  ''' <summary>
  ''' Builds a where clause from up to three parts joined with AND: the zone (zone mode only), the
  ''' class (only when Classification is given) and weight &gt; 0 (only when a weight field is
  ''' chosen). Example with text zone REGION, numeric class CLS and weight W, without brackets:
  ''' "REGION" = 'North' AND "CLS" = 5 AND "W" &gt; 0. With no parts, every row is returned.
  ''' </summary>
  Private Function GetSATCursor(ByVal Zone As Object, ByVal Classification As Object) As ICursor

    Try

      Dim SQ As IQueryFilter = New QueryFilter
      Dim IsText As Boolean = False
      Dim ZIdx As Integer = -1
      Dim ZFld As IField = Nothing
      Dim CIdx As Integer = -1
      Dim CFld As IField = Nothing

      If cboRasterZoneField.Text <> "" Then

        '  Create the query filter according the value of the 1st field

        ZIdx = _SAT.Fields.FindField(cboTableZoneField.Text)
        ZFld = _SAT.Fields.Field(ZIdx)
        IsText = ZFld.Type = esriFieldType.esriFieldTypeString

        If _RequiresBrackets = True Then
          If IsText = True Then
            SQ.WhereClause = "[" & cboTableZoneField.Text & "] = '" & EscapeSQLText(Zone) & "'"
          Else
            SQ.WhereClause = "[" & cboTableZoneField.Text & "] = " & Zone.ToString
          End If
        Else
          If IsText = True Then
            SQ.WhereClause = """" & cboTableZoneField.Text & """ = '" & EscapeSQLText(Zone) & "'"
          Else
            SQ.WhereClause = """" & cboTableZoneField.Text & """ = " & Zone.ToString
          End If
        End If

        ' Only the class-gathering call (no Classification) checks the zone's row count, so each
        ' zone warns at most once. The count is taken before the weight filter is added below.
        If Classification Is Nothing Then
          'Get the count of records available for this zone only
          Dim CT As Integer = _SAT.RowCount(SQ)
          If CT = 0 Then
            AddMsg("Warning: zone without matching records in Random Class Table: " & Zone, True, True)
          End If
        End If

      End If

      ' A zone clause already exists, so the class test is added with AND; in the ElseIf branch
      ' there is no zone clause, and the class test starts the clause.
      If SQ.WhereClause <> "" And Classification Is Nothing = False Then

        CIdx = _SAT.Fields.FindField(cboTableClassField.Text)
        CFld = _SAT.Fields.Field(CIdx)
        IsText = CFld.Type = esriFieldType.esriFieldTypeString

        If _RequiresBrackets = True Then
          If IsText = True Then
            SQ.WhereClause &= " AND [" & cboTableClassField.Text & "] = '" & EscapeSQLText(Classification) & "'"
          Else
            SQ.WhereClause &= " AND [" & cboTableClassField.Text & "] = " & Classification
          End If
        Else
          If IsText = True Then
            SQ.WhereClause &= " AND """ & cboTableClassField.Text & """ = '" & EscapeSQLText(Classification) & "'"
          Else
            SQ.WhereClause &= " AND """ & cboTableClassField.Text & """ = " & Classification
          End If
        End If

      ElseIf Classification Is Nothing = False Then

        CIdx = _SAT.Fields.FindField(cboTableClassField.Text)
        CFld = _SAT.Fields.Field(CIdx)
        IsText = CFld.Type = esriFieldType.esriFieldTypeString

        If _RequiresBrackets = True Then
          If IsText = True Then
            SQ.WhereClause &= "[" & cboTableClassField.Text & "] = '" & EscapeSQLText(Classification) & "'"
          Else
            SQ.WhereClause &= "[" & cboTableClassField.Text & "] = " & Classification
          End If
        Else
          If IsText = True Then
            SQ.WhereClause &= """" & cboTableClassField.Text & """ = '" & EscapeSQLText(Classification) & "'"
          Else
            SQ.WhereClause &= """" & cboTableClassField.Text & """ = " & Classification
          End If
        End If

      End If

      ' Rows with a weight of 0 or less never become classes and never count toward a class's
      ' average.
      If cboTableWeightField.Text <> "" Then
        If _RequiresBrackets = True Then
          If SQ.WhereClause = "" Then
            SQ.WhereClause = "[" & cboTableWeightField.Text & "] > 0 "
          Else
            SQ.WhereClause &= " AND [" & cboTableWeightField.Text & "] > 0 "
          End If
        Else
          If SQ.WhereClause = "" Then
            SQ.WhereClause = """" & cboTableWeightField.Text & """ > 0 "
          Else
            SQ.WhereClause &= " AND """ & cboTableWeightField.Text & """ > 0 "
          End If
        End If
      End If

      Dim C As ICursor = Nothing
      If SQ.WhereClause = "" Then
        C = _SAT.Search(Nothing, True)
      Else
        C = _SAT.Search(SQ, True)
      End If

      Return C

    Catch Ex As Exception
      LogError(Ex)
      Return Nothing

    End Try

  End Function

  ''' <summary>
  ''' Compares with late-bound '=', so a String class value matches equal text. An empty array
  ''' counts as containing anything; PopulateReclassTable calls this only once the array holds an
  ''' element.
  ''' </summary>
  Private Function ArrayContains(ByVal Obj As Object, ByVal Arr() As Object) As Boolean

    Try

      Dim F As Boolean = False
      Dim I As Integer = 0

      If Arr.Length = 0 Then Return True

      For I = 0 To Arr.Length - 1
        If Arr(I) = Obj Then
          F = True
          Exit For
        End If
      Next

      Return F

    Catch Ex As Exception
      LogError(Ex)
      Return False

    End Try

  End Function

  ''' <summary>
  ''' Builds the classes of one zone: collects distinct class values in first-seen order, gives each
  ''' a share (its average weight, or 1 each without weights), lays the shares end to end from -1 to
  ''' 0 and writes one Reclass row per class. A zone with no matching rows writes nothing and is not
  ''' registered in _ZoneIDLookUp.
  ''' </summary>
  Private Sub PopulateReclassTable(ByVal Zone As Object)
    'This function creates classifications for one zone.

    Try

      'Open the indicated zone, class, and optionally weight fields
      '  for joint cursor access to the appropriate records of the 
      '  Statistics Assignment Table

      Dim ClsA() As String = Nothing
      Dim ClsMin() As Double = Nothing
      Dim ClsMax() As Double = Nothing
      Dim Pcts() As Double = Nothing
      Dim WSum As Double = 0.0
      ' First pass: every qualifying row for this zone, with no class filter.
      Dim ClsC As ICursor = GetSATCursor(Zone, Nothing)
      Dim ClsR As IRow = ClsC.NextRow
      Dim ClsI As Integer = _SAT.Fields.FindField(cboTableClassField.Text)
      Dim WI As Integer = _SAT.Fields.FindField(cboTableWeightField.Text)
      Dim WV As Double = 0.0
      Dim RIDI As Integer = _ReclassT.Fields.FindField("ID")
      Dim RKeyI As Integer = _ReclassT.Fields.FindField("Zone")
      Dim RClsI As Integer = _ReclassT.Fields.FindField("Classification")
      Dim RWI As Integer = _ReclassT.Fields.FindField("Weight")
      Dim RMaxI As Integer = _ReclassT.Fields.FindField("Range_To")
      Dim RMinI As Integer = _ReclassT.Fields.FindField("Range_From")
      Dim Cntr As Integer = 0

      'Now we make an array of unique classification values.
      'Group by class name

      Do While ClsR Is Nothing = False

        ' Values are turned into text before grouping, so classes are compared as strings.
        Dim V As String = CStr(ClsR.Value(ClsI))

        If ClsA Is Nothing Then
          ReDim ClsA(0) : ReDim ClsMin(0) : ReDim ClsMax(0) : ReDim Pcts(0)
          ClsA(0) = V
        Else

          Dim DV As Boolean = Not ArrayContains(V, ClsA)

          If DV = True Then
            ' Only ClsA keeps its contents; the other arrays just grow alongside it because their
            ' values are filled in later.
            ReDim Preserve ClsA(ClsA.Length)
            ReDim ClsMax(ClsMax.Length)
            ReDim ClsMin(ClsMin.Length)
            ReDim Pcts(Pcts.Length)
            ClsA(ClsA.Length - 1) = V
          End If

        End If

        ClsR = ClsC.NextRow

      Loop

      'Close and release the class table

      Runtime.InteropServices.Marshal.ReleaseComObject(ClsC)

      'Loop through each of the unique classifications calculating
      '   minimums and maximums.

      If cboTableWeightField.Text <> "" And ClsA Is Nothing = False Then

        'Reclass based on weights.  Calculate new minimums and maximums
        '  according to relative contribution to the weight by class.

        'Loop through each of the unique classifications calculating
        '  the sum and average of the weights
        ' Use the sum to calculate total weight and the average to store for 
        '  each classification.

        Cntr = 0
        ' Second pass, one query per class: Pcts gets the mean of the class's weights and WSum
        ' adds up the means. Example: class A has weights 2 and 4 (mean 3) and class B has weight
        ' 1, so WSum is 4; A takes 3/4 of the range and B takes 1/4.
        For Cntr = 0 To ClsA.Length - 1
          ClsC = GetSATCursor(Zone, ClsA(Cntr))
          ClsR = ClsC.NextRow
          WV = 0
          Dim WC As Integer = 0
          Do Until ClsR Is Nothing
            WC += 1
            WV += ClsR.Value(WI)
            ClsR = ClsC.NextRow
          Loop
          If WC > 0 Then Pcts(Cntr) = WV / WC
          WSum += Pcts(Cntr)
          Runtime.InteropServices.Marshal.ReleaseComObject(ClsC)
        Next

      ElseIf ClsA Is Nothing = False Then

        'Reclass based on number of classifications.  Assume equal weights.

        Cntr = 0
        For Cntr = 0 To ClsA.Length - 1
          Pcts(Cntr) = 1
        Next
        ' Equal shares: with 4 classes, each gets 1/4.
        WSum = ClsA.Length
      End If

      '  Calculate the new From values.

      If ClsA Is Nothing = False Then

        Cntr = 0
        Dim LastMin As Double = -1
        'from      to      value
        ' 0         1/4     class 1           1/4
        ' 1/4       2/4     class 2           1/4
        ' 2/4       3/4     class 3           1/4
        ' 3/4       4/4     class 4           1/4

        'from      to      value
        '-1        0.25      class 1         1/4
        ' .25      .50       class 2         1/4
        ' .5       .75       class 3         1/4
        '.75       1.0       class 4         1/4

        'from      to      value
        '-1        0.3768      class 1       3768/10000
        '.3768     0.7536      class 2       3768/10000
        '.7536     1           class 3       2464/10000

        Dim Wt As Double = 0.0
        ' Classes are laid end to end from -1, each starting where the previous one ended. The
        ' last class always ends at exactly 0, which absorbs rounding; when WSum is 0, every class
        ' but the last gets an empty range. In the A/B example, A runs from -1 to -0.25 and B from
        ' -0.25 to 0.
        For Cntr = 0 To ClsA.Length - 1
          Wt = Pcts(Cntr)
          If Cntr = 0 Then ClsMin(Cntr) = -1.0 Else ClsMin(Cntr) = LastMin
          If Cntr = ClsA.Length - 1 Then
            ClsMax(Cntr) = 0
          ElseIf WSum > 0 Then
            ClsMax(Cntr) = LastMin + (Wt / WSum)
          Else
            ClsMax(Cntr) = LastMin
          End If
          LastMin = ClsMax(Cntr)
        Next

      End If

      If ClsA Is Nothing = False Then
        Cntr = 0

        For Cntr = 0 To ClsA.Length - 1

          Dim RRw As IRow = _ReclassT.CreateRow
          ' ID is the row's own OID, so it is unique across zones; Reclass writes these IDs into
          ' the output raster, and FindReclassValue reads them back.
          RRw.Value(RIDI) = RRw.OID
          If RKeyI <> -1 Then
            RRw.Value(RKeyI) = Zone
            ' The zone is registered once, at its first written row, with the next free index as
            ' its key.
            If _ZoneIDLookUp.ContainsValue(Zone) = False Then
              _ZoneIDLookUp.Add(_ZoneIDLookUp.Count, Zone)
            End If
          End If
          RRw.Value(RClsI) = ClsA(Cntr)
          RRw.Value(RMinI) = ClsMin(Cntr)
          RRw.Value(RMaxI) = ClsMax(Cntr)
          ' Weight stores the class's mean weight, not its share of the range.
          If RWI <> -1 Then RRw.Value(RWI) = Pcts(Cntr)
          RRw.Store()
        Next

      End If

      '  Deallocate
      Runtime.InteropServices.Marshal.ReleaseComObject(ClsC)

    Catch Ex As Exception
      LogError(Ex)

    End Try

  End Sub

  ''' <summary>
  ''' Creates the Reclass table in the output geodatabase. Zone and Weight columns exist only when a
  ''' zone or weight field is chosen, and other methods check FindField for -1 to tell which mode
  ''' applies. Range_From/Range_To hold the -1 to 0 shares; FromVal/ToVal are added later by
  ''' FromToReclassRedo.
  ''' </summary>
  Private Function CreateReclassTable(ByVal TableName As String) As ITable

    Try

      'Create a table with the following fields
      '  Zone
      '  Classification
      '  Weight
      '  Min
      '  Max
      Dim RT As ITable = Nothing
      Dim Flds As IFields = New Fields
      Dim FldsE As IFieldsEdit = CType(Flds, IFieldsEdit)
      Dim Fld As IField = New Field
      Dim FldE As IFieldEdit = CType(Fld, IFieldEdit)

      FldE.Name = "OID"
      FldE.Type = esriFieldType.esriFieldTypeOID
      FldsE.AddField(Fld)

      Fld = New Field
      FldE = CType(Fld, IFieldEdit)
      FldE.Name = "ID"
      FldE.Type = esriFieldType.esriFieldTypeInteger
      FldsE.AddField(Fld)

      If cboRasterZoneField.Text <> "" Then
        Fld = New Field
        FldE = CType(Fld, IFieldEdit)
        FldE.Name = "Zone"
        FldE.Type = esriFieldType.esriFieldTypeString
        FldE.Length = 255
        FldsE.AddField(Fld)
      End If

      Fld = New Field
      FldE = CType(Fld, IFieldEdit)
      FldE.Name = "Classification"
      FldE.Type = esriFieldType.esriFieldTypeString
      FldE.Length = 255
      FldsE.AddField(Fld)

      If cboTableWeightField.Text <> "" Then
        Fld = New Field
        FldE = CType(Fld, IFieldEdit)
        FldE.Name = "Weight"
        FldE.Type = esriFieldType.esriFieldTypeDouble
        FldE.Length = 255
        FldsE.AddField(Fld)
      End If

      '  Max and min
      Fld = New Field
      FldE = CType(Fld, IFieldEdit)
      FldE.Name = "Range_From"
      FldE.Type = esriFieldType.esriFieldTypeDouble
      FldsE.AddField(Fld)

      Fld = New Field
      FldE = CType(Fld, IFieldEdit)
      FldE.Name = "Range_To"
      FldE.Type = esriFieldType.esriFieldTypeDouble
      FldsE.AddField(Fld)

      Dim CLSID As ESRI.ArcGIS.esriSystem.UID = New ESRI.ArcGIS.esriSystem.UID
      CLSID.Value = "esriGeoDatabase.Object"
      Dim FWS As IFeatureWorkspace = CType(_WS, IFeatureWorkspace)
      RT = FWS.CreateTable(TableName, Flds, CLSID, Nothing, "")

      Return RT

    Catch Ex As Exception
      LogError(Ex)
      Return Nothing

    End Try

  End Function

  ''' <summary>
  ''' Same layout as Reclass, but with integer FromVal/ToVal in place of the ranges and no Weight
  ''' column, which is what Reclass in ReclassifyRandomRaster reads; SplitTables fills the rows.
  ''' </summary>
  Private Function CreateSplitTable(ByVal TableName As String) As ITable

    Try

      'Create a table
      Dim RS_Z As ITable = Nothing
      Dim Flds As IFields = New Fields
      Dim FldsE As IFieldsEdit = CType(Flds, IFieldsEdit)
      Dim Fld As IField = New Field
      Dim FldE As IFieldEdit = CType(Fld, IFieldEdit)

      FldE.Name = "OID"
      FldE.Type = esriFieldType.esriFieldTypeOID
      FldsE.AddField(Fld)

      Fld = New Field
      FldE = CType(Fld, IFieldEdit)
      FldE.Name = "ID"
      FldE.Type = esriFieldType.esriFieldTypeInteger
      FldsE.AddField(Fld)

      If cboRasterZoneField.Text <> "" Then
        Fld = New Field
        FldE = CType(Fld, IFieldEdit)
        FldE.Name = "Zone"
        FldE.Type = esriFieldType.esriFieldTypeString
        FldE.Length = 255
        FldsE.AddField(Fld)
      End If

      Fld = New Field
      FldE = CType(Fld, IFieldEdit)
      FldE.Name = "Classification"
      FldE.Type = esriFieldType.esriFieldTypeString
      FldE.Length = 255
      FldsE.AddField(Fld)

      '  Max and min
      Fld = New Field
      FldE = CType(Fld, IFieldEdit)
      FldE.Name = "FromVal"
      FldE.Type = esriFieldType.esriFieldTypeInteger
      FldsE.AddField(Fld)

      Fld = New Field
      FldE = CType(Fld, IFieldEdit)
      FldE.Name = "ToVal"
      FldE.Type = esriFieldType.esriFieldTypeInteger
      FldsE.AddField(Fld)

      Dim CLSID As ESRI.ArcGIS.esriSystem.UID = New ESRI.ArcGIS.esriSystem.UID
      CLSID.Value = "esriGeoDatabase.Object"
      Dim FWS As IFeatureWorkspace = CType(_WS, IFeatureWorkspace)
      RS_Z = FWS.CreateTable(TableName, Flds, CLSID, Nothing, "")

      Return RS_Z

    Catch Ex As Exception
      LogError(Ex)
      Return Nothing

    End Try

  End Function

  ''' <summary>
  ''' Adds each landscape as a hidden layer named N; failures are ignored, and the dataset stays in
  ''' the geodatabase.
  ''' </summary>
  Private Sub AddRasterToMap(ByVal R As IRaster, ByVal N As String)

    Try

      Dim RL As IRasterLayer = New RasterLayer
      RL.Name = N
      RL.Visible = False
      RL.CreateFromRaster(R)

      _Map.AddLayer(RL)

    Catch Ex As Exception

    End Try

  End Sub

  ''' <summary>
  ''' Draws a random raster over the zone raster's extent, cell size and mask, then scales it by
  ''' 100,000,000 and truncates it to integers, keeping only cells where _ZoneR has data. The
  ''' integers use the same scale as FromVal/ToVal, so they can be compared with the class ranges
  ''' directly.
  ''' </summary>
  Private Function CreateRandomRaster() As IRaster

    Try

      Dim RMO As IRasterMakerOp = New RasterMakerOp
      Dim RndR As IRaster = Nothing
      Dim RMO_RAE As IRasterAnalysisEnvironment = CType(RMO, IRasterAnalysisEnvironment)

      RMO_RAE.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvIntersectionOf, _ZoneR)
      RMO_RAE.SetCellSize(esriRasterEnvSettingEnum.esriRasterEnvIntersectionOf, _ZoneR)
      RMO_RAE.Mask = CType(_ZoneR, IGeoDataset)
      RMO_RAE.OutSpatialReference = _SR

      Dim RDSRnd As IRaster = Nothing
      ' Missing.Value is passed for MakeRandom's optional argument.
      RDSRnd = CType(RMO.MakeRandom(System.Reflection.Missing.Value), IRaster)
      Dim RS() As IRaster = {RDSRnd, _ZoneR}
      RndR = ExecuteModel("[TempR] = Con(NOT IsNull([R2]), Int([R1] * 100000000))", RS, "TempR")

      Return RndR

    Catch Ex As Exception
      LogError(Ex)
      Return Nothing

    End Try

  End Function

  ''' <summary>
  ''' Runs a Map Algebra script on a fresh model set to _ZoneR's extent and cell size. Rs(0) is
  ''' bound as R1, Rs(1) as R2, and so on, and the script must assign its result to
  ''' ReturnRasterName. An error during execution is logged and Nothing is returned, so callers must
  ''' check the result. Mask is applied only when one is given.
  ''' </summary>
  Private Function ExecuteModel(ByVal Script As String, ByRef Rs() As IRaster, ByVal ReturnRasterName As String, Optional ByVal Mask As IRaster = Nothing) As IRaster

    Try

      Dim ReturnR As IRaster = Nothing
      ResetMAO(_ZoneR)
      If Mask Is Nothing = False Then _RM_RAE.Mask = CType(Mask, IGeoDataset)
      Dim I As Integer = 0
      For I = 0 To Rs.Length - 1
        _RM.BindRaster(Rs(I), "R" & I + 1)
      Next

      _RM.Script = Script

      Try
        _RM.Execute()
        ReturnR = _RM.BoundRaster(ReturnRasterName)
      Catch Ex As Exception
        LogError(Ex)
      End Try

      Return ReturnR

    Catch Ex As Exception
      LogError(Ex)
      Return Nothing

    End Try

  End Function

  ''' <summary>
  ''' Run executes on the UI thread; the form stays responsive only through the DoEvents calls
  ''' inside it.
  ''' </summary>
  Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click

    Try

      Run()

    Catch Ex As Exception
      LogError(Ex)

    End Try

  End Sub

  ''' <summary>
  ''' Flushes after every line so log.txt stays current even if the run stops; before
  ''' MakeOutputMessageFile opens a writer, nothing is written.
  ''' </summary>
  Private Sub WriteMessage(ByVal str As String)
    Try

      If (_MessageStreamWriter Is Nothing) = False Then
        _MessageStreamWriter.WriteLine(str)
        _MessageStreamWriter.Flush()
      End If

    Catch Ex As Exception

    End Try

  End Sub

  ''' <summary>
  ''' Appends to the message box (or replaces its text when Append is False), scrolls to the end
  ''' and, when asked, copies the line to log.txt.
  ''' </summary>
  Private Sub AddMsg(ByVal Str As String, Optional ByVal Append As Boolean = True, Optional ByVal WriteToFile As Boolean = True)

    Try

      If Append = True Then
        tbxMsg.Text &= vbCrLf & Str
      Else
        tbxMsg.Text = Str
      End If
      tbxMsg.SelectionStart = tbxMsg.Text.Length
      tbxMsg.ScrollToCaret()
      tbxMsg.Refresh()
      If WriteToFile = True Then Call WriteMessage(Str)
      Application.DoEvents()

    Catch Ex As Exception

    End Try

  End Sub

  ''' <summary>
  ''' CreateNew refuses an existing file; the fresh folder from UniqueFolder normally avoids that.
  ''' On failure no new writer is set and the error is reported.
  ''' </summary>
  Private Sub MakeOutputMessageFile()

    Try

      _MessageStream = New FileStream(tbxDir.Text & "\log.txt", FileMode.CreateNew, FileAccess.Write)
      _MessageStreamWriter = New StreamWriter(_MessageStream)

    Catch Ex As Exception
      LogError(Ex)

    End Try

  End Sub

  ''' <summary>
  ''' Reports the method name of the last frame in the exception's stack trace (the method whose
  ''' Catch received it) together with the message through AddMsg, so errors appear in the text box
  ''' and in the log. Errors raised while logging are swallowed.
  ''' </summary>
  Private Sub LogError(ByVal E As Exception)

    Try

      Dim StackTrace As StackTrace = Nothing
      Dim StackFrame As StackFrame = Nothing
      Dim MthName As String = ""

      StackTrace = New System.Diagnostics.StackTrace(E)
      StackFrame = StackTrace.GetFrame(StackTrace.FrameCount - 1)
      MthName = StackFrame.GetMethod.Name

      Dim Msg As String = vbCrLf & "ERROR" & vbCrLf & _
                          "Method:  " & MthName & vbCrLf & _
                          "Message:  " & E.Message & vbCrLf

      AddMsg(Msg, True, True)

    Catch Ex As Exception

    End Try

  End Sub

End Class
