' Starts the ArcMap stand-in with the add-in's manifest, as a user does, drives the Random Landscape
' dialog once it shows, and reads what a run leaves behind.
Imports System.IO
Imports System.Reflection
Imports System.Globalization
Imports ArcMapStandIn
Imports ESRI.ArcGIS.Geodatabase

Friend Module Host

  Friend Const Zones As String = "ncols 4
nrows 3
xllcorner 0
yllcorner 0
cellsize 1
NODATA_value -9999
1 1 2 2
1 -9999 2 3
3 3 3 3
"

  ' Writes the named files into a new folder and returns their paths.
  Friend Function Data(ParamArray NameText() As String) As String()
    Dim Dir As String = Path.Combine(Path.GetTempPath, Path.GetRandomFileName)
    Directory.CreateDirectory(Dir)
    Dim Files As New List(Of String)
    For I As Integer = 0 To NameText.Length - 1 Step 2
      Files.Add(Path.Combine(Dir, NameText(I)))
      File.WriteAllText(Files.Last, NameText(I + 1))
    Next
    Return Files.ToArray
  End Function

  ' Runs ArcMap on the files; Steps runs on the dialog, which is closed after.
  Friend Sub RunDialog(ByVal Files() As String, ByVal Steps As Action(Of Form))
    Dim Failure As Exception = Nothing
    Dim Shown As Boolean = False
    Using T As New Timer With {.Interval = 20}
      AddHandler T.Tick, Sub()
                           Dim F As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(X) X.Name = "frmRandomLandscape")
                           If F Is Nothing OrElse Not F.Visible Then Exit Sub
                           T.Stop()
                           Shown = True
                           Try
                             Steps(F)
                           Catch Ex As Exception
                             Failure = Ex
                           End Try
                           F.Close()
                         End Sub
      T.Start()
      ArcMapProgram.Main({Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Config.esriaddinx")}.Concat(Files).ToArray)
    End Using
    If Failure IsNot Nothing Then System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(Failure).Throw()
    Assert.True(Shown, "The Random Landscape dialog did not open.")
  End Sub

  Friend Function Ctl(Of T As Control)(ByVal F As Form, ByVal Name As String) As T
    Return DirectCast(F.Controls.Find(Name, True)(0), T)
  End Function

  Friend Function Items(ByVal CBO As ComboBox) As String()
    Return CBO.Items.Cast(Of String).ToArray
  End Function

  ' Chooses the first raster layer, the fields by name, the count and the folder, then presses OK.
  Friend Sub Run(ByVal F As Form, ByVal Dir As String, ByVal RasterZone As String, ByVal TableZone As String, ByVal ClassField As String, ByVal Weight As String, ByVal Count As Integer)
    Ctl(Of ComboBox)(F, "cboRaster").SelectedIndex = 0
    Ctl(Of ComboBox)(F, "cboRasterZoneField").SelectedItem = RasterZone
    If TableZone <> "" Then Ctl(Of ComboBox)(F, "cboTableZoneField").SelectedItem = TableZone
    Ctl(Of ComboBox)(F, "cboTableClassField").SelectedItem = ClassField
    Ctl(Of ComboBox)(F, "cboTableWeightField").SelectedItem = Weight
    Ctl(Of NumericUpDown)(F, "NumericUpDown1").Value = Count
    Ctl(Of TextBox)(F, "tbxDir").Text = Dir
    Assert.True(Ctl(Of Button)(F, "btnOK").Enabled)
    Ctl(Of Button)(F, "btnOK").PerformClick()
  End Sub

  Friend Function Log(ByVal F As Form) As String
    Return Ctl(Of TextBox)(F, "tbxMsg").Text
  End Function

  ' A private field of the dialog, such as its Reclass table or geodatabase.
  Friend Function FormField(Of T)(ByVal F As Form, ByVal Name As String) As T
    Return DirectCast(F.GetType.GetField(Name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(F), T)
  End Function

  ' The rows of a table, each a dictionary from field name to value.
  Friend Function Rows(ByVal T As ITable) As List(Of Dictionary(Of String, Object))
    Dim List As New List(Of Dictionary(Of String, Object))
    Dim Cur As ICursor = T.Search(Nothing, False)
    Dim R As IRow = Cur.NextRow
    Do Until R Is Nothing
      Dim D As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
      For I As Integer = 0 To T.Fields.FieldCount - 1
        D(T.Fields.Field(I).Name) = R.Value(I)
      Next
      List.Add(D)
      R = Cur.NextRow
    Loop
    Return List
  End Function

  ' The cells of an ESRI ASCII grid as the stand-in writes it, NaN for NoData.
  Friend Function Cells(ByVal AscPath As String) As Double()
    Return File.ReadAllLines(AscPath).Skip(6).SelectMany(Function(L) L.Split(" "c)).Select(Function(V) If(V = "-9999", Double.NaN, Double.Parse(V, CultureInfo.InvariantCulture))).ToArray
  End Function

End Module
