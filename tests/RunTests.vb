Imports System.IO
Imports ArcMapStandIn
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase

''' <summary>
''' Runs the whole Random Landscape process through the dialog's OK button and checks the Reclass
''' table, the layers added to the map, and the grids and CSV files written to the run folder.
''' </summary>
Public Class RunTests

  ' The zone of each cell of Zones, NaN for NoData.
  Private ReadOnly ZoneCells() As Double = {1, 1, 2, 2, 1, Double.NaN, 2, 3, 3, 3, 3, 3}

  Private Function Map() As IMap
    Return CType(ArcMapProgram.Application.Document, IMxDocument).FocusMap
  End Function

  ''' <summary>
  ''' Rows of the attribute table of the first band of the raster layer with this name, or Nothing
  ''' when no layer has that name.
  ''' </summary>
  Private Function LayerTable(ByVal Name As String) As List(Of Dictionary(Of String, Object))
    For I As Integer = 0 To Map.LayerCount - 1
      If Map.Layer(I).Name = Name Then Return Rows(CType(CType(Map.Layer(I), IRasterLayer).Raster, IRasterBandCollection).Item(0).AttributeTable)
    Next
    Return Nothing
  End Function

  <Fact>
  Public Sub RunWithoutZonesOrWeightsMakesEqualIntervals()
    Dim Files() As String = Data("zones.asc", Zones, "classes.csv", "Class
A
B
A
C
")
    Dim Dir As String = Path.GetDirectoryName(Files(0))
    ' RandomLandscape-1 and -2 already exist, so the run is expected to write into
    ' RandomLandscape-3, the first free number.
    Directory.CreateDirectory(Path.Combine(Dir, "RandomLandscape-1"))
    Directory.CreateDirectory(Path.Combine(Dir, "RandomLandscape-2"))
    RunDialog(Files, Sub(F)
                       ' No zones and no weights: each distinct class, in order of first
                       ' appearance (A, B, C), gets an equal share of -1 to 0.
                       Run(F, Dir, "", "", "Class", "", 2)
                       Dim RunDir As String = Path.Combine(Dir, "RandomLandscape-3")
                       Assert.Contains("Outputs are located at", File.ReadAllText(Path.Combine(RunDir, "log.txt")))
                       Assert.DoesNotContain("ERROR", Log(F))

                       Dim Reclass = Rows(FormField(Of ITable)(F, "_ReclassT"))
                       Assert.Equal({"A", "B", "C"}, Reclass.Select(Function(R) CStr(R("Classification"))))
                       ' With three classes each share is 1/3, so A spans -1 to -0.667, B spans
                       ' -0.667 to -0.333 and C spans -0.333 to 0.
                       Assert.Equal({-1.0, -0.666666667, -0.333333333}, Reclass.Select(Function(R) Math.Round(CDbl(R("Range_From")), 9)))
                       Assert.Equal({-0.666666667, -0.333333333, 0.0}, Reclass.Select(Function(R) Math.Round(CDbl(R("Range_To")), 9)))
                       ' The last upper bound must be exactly 0, not just 0 after rounding.
                       Assert.Equal(0.0, Reclass.Last()("Range_To"))
                       ' FromVal and ToVal are the negated bounds times 100000000, rounded: A's
                       ' Range_To of -0.666666667 gives FromVal 66666667, and its Range_From of -1
                       ' gives ToVal 100000000.
                       Assert.Equal({66666667, 33333333, 0}, Reclass.Select(Function(R) CInt(R("FromVal"))))
                       Assert.Equal({100000000, 66666667, 33333333}, Reclass.Select(Function(R) CInt(R("ToVal"))))

                       ' The map holds the input raster plus one hidden layer per landscape, named
                       ' RandomLandscape_1 and RandomLandscape_2 at indexes 1 and 2.
                       Assert.Equal(3, Map.LayerCount)
                       For N As Integer = 1 To 2
                         Assert.Equal("RandomLandscape_" & N, Map.Layer(N).Name)
                         Assert.False(Map.Layer(N).Visible)
                         Dim C() As Double = Cells(Path.Combine(RunDir, "RandomLandscape.gdb", "RandomLandscape_" & N & ".asc"))
                         For I As Integer = 0 To C.Length - 1
                           ' Each landscape has NoData exactly where the zone grid does.
                           Assert.Equal(Double.IsNaN(ZoneCells(I)), Double.IsNaN(C(I)))
                         Next
                         For Each R In LayerTable("RandomLandscape_" & N)
                           ' Every value in a landscape's attribute table is a Reclass ID, and its
                           ' CLASSIFICATION matches that record's class.
                           Assert.Equal(Reclass.First(Function(X) X("ID") = R("VALUE"))("Classification"), R("CLASSIFICATION"))
                         Next
                       Next
                     End Sub)
  End Sub

  <Fact>
  Public Sub RunWithWeightsSizesIntervalsByMeanPositiveWeight()
    ' A class's weight is the mean of its positive weights: A (2 and 4) gets 3, Bob's gets 1, and
    ' C, with only 0, is dropped; Bob's also keeps its apostrophe through the run.
    Dim Files() As String = Data("zones.asc", Zones, "classes.csv", "Class,Weight
A,2
Bob's,1
A,4
C,0
")
    RunDialog(Files, Sub(F)
                       Run(F, Path.GetDirectoryName(Files(0)), "", "", "Class", "Weight", 1)
                       Assert.DoesNotContain("ERROR", Log(F))
                       Dim Reclass = Rows(FormField(Of ITable)(F, "_ReclassT"))
                       Assert.Equal({"A", "Bob's"}, Reclass.Select(Function(R) CStr(R("Classification"))))
                       Assert.Equal({3.0, 1.0}, Reclass.Select(Function(R) CDbl(R("Weight"))))
                       ' Intervals are sized by weight over the total of 4: A spans -1 to -0.25
                       ' and Bob's spans -0.25 to 0, so A's FromVal is 0.25 × 100000000.
                       Assert.Equal({-0.25, 0.0}, Reclass.Select(Function(R) CDbl(R("Range_To"))))
                       Assert.Equal({25000000, 0}, Reclass.Select(Function(R) CInt(R("FromVal"))))
                       For Each R In LayerTable("RandomLandscape_1")
                         Assert.Equal(Reclass.First(Function(X) X("ID") = R("VALUE"))("Weight"), R("WEIGHT"))
                       Next
                     End Sub)
  End Sub

  <Fact>
  Public Sub RunWithZonesGivesEachZoneOnlyItsClasses()
    ' Zone 1 gets classes A and B, zone 2 gets B and C, and zone 3 gets none, which is expected
    ' only as a warning.
    Dim Files() As String = Data("zones.asc", Zones, "classes.csv", "Zone,Class
1,A
2,B
1,B
2,C
")
    Dim Dir As String = Path.GetDirectoryName(Files(0))
    RunDialog(Files, Sub(F)
                       Run(F, Dir, "VALUE", "Zone", "Class", "", 2)
                       Assert.Contains("Warning: zone without matching records in Random Class Table: 3", Log(F))
                       Assert.DoesNotContain("ERROR", Log(F))
                       Dim Reclass = Rows(FormField(Of ITable)(F, "_ReclassT"))
                       ' There is one Reclass record per zone and class pair, with the zone kept
                       ' as text.
                       Assert.Equal({"1", "1", "2", "2"}, Reclass.Select(Function(R) CStr(R("Zone"))))
                       Dim GDB As String = Path.Combine(Dir, "RandomLandscape-1", "RandomLandscape.gdb")
                       For N As Integer = 1 To 2
                         Dim C() As Double = Cells(Path.Combine(GDB, "RandomLandscape_" & N & ".asc"))
                         For Each I As Integer In Enumerable.Range(0, C.Length)
                           ' NaN fails both comparisons, so NoData cells join zone 3 cells in the
                           ' branch that expects NoData.
                           If ZoneCells(I) = 1 Or ZoneCells(I) = 2 Then
                             Assert.Equal(CStr(ZoneCells(I)), Reclass.First(Function(X) X("ID") = C(I))("Zone"))
                           Else
                             Assert.True(Double.IsNaN(C(I)))
                           End If
                         Next
                         For Each R In LayerTable("RandomLandscape_" & N)
                           Dim Row = Reclass.First(Function(X) X("ID") = R("VALUE"))
                           Assert.Equal(Row("Zone"), R("ZONE"))
                           ' SYMBOL joins zone and class, as in "1, A".
                           Assert.Equal(Row("Zone") & ", " & Row("Classification"), R("SYMBOL"))
                         Next
                       Next
                       Dim EDS As IEnumDataset = FormField(Of IWorkspace)(F, "_WS").Datasets(esriDatasetType.esriDTAny)
                       Dim Names As New List(Of String)
                       Dim DS As IDataset = EDS.Next
                       Do Until DS Is Nothing
                         Names.Add(DS.BrowseName)
                         DS = EDS.Next
                       Loop
                       ' The geodatabase holds the zone mask, both landscapes and the Reclass
                       ' table.
                       Assert.Equal({"Mask_Zones", "RandomLandscape_1", "RandomLandscape_2", "Reclass"}, Names.OrderBy(Function(S) S, StringComparer.Ordinal))
                       ' On disk each landscape has a grid and a CSV attribute table, the mask has
                       ' only a grid, and Reclass has no file.
                       Assert.Equal({"Mask_Zones.asc", "RandomLandscape_1.asc", "RandomLandscape_1.csv", "RandomLandscape_2.asc", "RandomLandscape_2.csv"}, Directory.GetFiles(GDB).Select(Function(P) Path.GetFileName(P)).OrderBy(Function(S) S, StringComparer.Ordinal))
                     End Sub)
  End Sub

  <Fact>
  Public Sub RunWithATextZoneFieldMasksEachZoneByItsValue()
    Dim Files() As String = Data("zones.asc", Zones, "classes.csv", "Zone,Class
b,A
a,B
")
    Dim Dir As String = Path.GetDirectoryName(Files(0))
    RunDialog(Files, Sub(F)
                       ' A text field NAME in the raster's attribute table: zone 1 is "b", zones 2 and 3 are "a".
                       Dim Band As IRasterBand = CType(CType(Map.Layer(0), IRasterLayer).Raster, IRasterBandCollection).Item(0)
                       Band.ComputeStatsAndHist()
                       Dim VAT As ITable = Band.AttributeTable
                       VAT.AddField(New Field With {.Name = "NAME", .Type = esriFieldType.esriFieldTypeString})
                       Dim Cur As ICursor = VAT.Search(Nothing, False)
                       Dim R As IRow = Cur.NextRow
                       Do Until R Is Nothing
                         ' VALUE 1 gets "b" and every other value gets "a", so zone 3 now matches
                         ' a class record too, and no cell but NoData is left without a class.
                         R.Value(VAT.Fields.FindField("NAME")) = If(CInt(R.Value(VAT.Fields.FindField("VALUE"))) = 1, "b", "a")
                         R = Cur.NextRow
                       Loop
                       Run(F, Dir, "NAME", "Zone", "Class", "", 1)
                       Assert.DoesNotContain("ERROR", Log(F))
                       Dim Reclass = Rows(FormField(Of ITable)(F, "_ReclassT"))
                       Dim C() As Double = Cells(Path.Combine(Dir, "RandomLandscape-1", "RandomLandscape.gdb", "RandomLandscape_1.asc"))
                       For I As Integer = 0 To C.Length - 1
                         If Double.IsNaN(ZoneCells(I)) Then
                           Assert.True(Double.IsNaN(C(I)))
                         Else
                           Dim ID As Double = C(I)
                           Assert.Equal(If(ZoneCells(I) = 1, "b", "a"), Reclass.First(Function(X) X("ID") = ID)("Zone"))
                         End If
                       Next
                     End Sub)
  End Sub

  <Fact>
  Public Sub AFailingStepIsLoggedAndNoLandscapeIsMade()
    ' Both records have an empty Class, and the run is expected to stop in PopulateReclassTable.
    Dim Files() As String = Data("zones.asc", Zones, "classes.csv", "Zone,Class
1,
2,
")
    Dim Dir As String = Path.GetDirectoryName(Files(0))
    RunDialog(Files, Sub(F)
                       Run(F, Dir, "VALUE", "Zone", "Class", "", 1)
                       ' The error is expected both in the dialog's message box and in the run
                       ' folder's log.txt.
                       For Each Text As String In {Log(F), File.ReadAllText(Path.Combine(Dir, "RandomLandscape-1", "log.txt"))}
                         Assert.Contains("ERROR" & vbCrLf & "Method:  PopulateReclassTable" & vbCrLf & "Message:  ", Text)
                         Assert.Contains("ERROR: unable to create random landscape", Text)
                       Next
                       ' Only the input raster remains on the map; no landscape layer is added.
                       Assert.Equal(1, Map.LayerCount)
                     End Sub)
  End Sub

End Class
