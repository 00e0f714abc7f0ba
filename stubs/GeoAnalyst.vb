' Stand-in for ArcObjects' ESRI.ArcGIS.GeoAnalyst: the raster analysis environment, random rasters,
' Lookup and Reclass, and a raster model that runs the Map Algebra scripts the add-in writes.
Imports System.Text.RegularExpressions
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster

Namespace ESRI.ArcGIS.GeoAnalyst

  Public Enum esriRasterEnvSettingEnum
    esriRasterEnvIntersectionOf
  End Enum

  Public Interface IRasterAnalysisEnvironment
    Sub SetExtent(ByVal Setting As esriRasterEnvSettingEnum, Optional ByVal Provider As Object = Nothing, Optional ByVal SnapRaster As Object = Nothing)
    Sub SetCellSize(ByVal Setting As esriRasterEnvSettingEnum, Optional ByVal Provider As Object = Nothing)
    Property Mask As IGeoDataset
    Property OutSpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference
  End Interface

  Public Interface IRasterMakerOp
    Function MakeRandom(Optional ByVal Seed As Object = Nothing) As IGeoDataset
  End Interface

  Public Interface IReclassOp
    Function Lookup(ByVal Input As IGeoDataset, ByVal FieldName As String) As IGeoDataset
    Function Reclass(ByVal Input As IGeoDataset, ByVal Table As ITable, ByVal FromField As String, ByVal ToField As String, ByVal OutField As String, ByVal RetainMissing As Boolean) As IGeoDataset
  End Interface

  Public Interface IRasterModel
    Sub BindRaster(ByVal R As IRaster, ByVal Name As String)
    Property Script As String
    Sub Execute()
    Function BoundRaster(ByVal Name As String) As IRaster
  End Interface

  ' The environment of an operation: outputs lie on the grid of the extent and cell size rasters
  ' (else of the first input), NoData outside the mask.
  Public MustInherit Class RasterAnalysisEnvironment
    Implements IRasterAnalysisEnvironment

    Private _Extent As Raster = Nothing
    Private _CellSize As Raster = Nothing

    Public Property Mask As IGeoDataset Implements IRasterAnalysisEnvironment.Mask
    Public Property OutSpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference Implements IRasterAnalysisEnvironment.OutSpatialReference

    Public Sub SetExtent(ByVal Setting As esriRasterEnvSettingEnum, Optional ByVal Provider As Object = Nothing, Optional ByVal SnapRaster As Object = Nothing) Implements IRasterAnalysisEnvironment.SetExtent
      ' Setting and SnapRaster are ignored in this stub: the extent is the Provider raster's, or
      ' the first input's when Provider is Nothing, whereas in ArcObjects the setting decides
      ' whether Provider is used at all.
      _Extent = CType(Provider, Raster)
    End Sub

    Public Sub SetCellSize(ByVal Setting As esriRasterEnvSettingEnum, Optional ByVal Provider As Object = Nothing) Implements IRasterAnalysisEnvironment.SetCellSize
      ' Setting is ignored in this stub as well: the cell size is the Provider raster's, else the
      ' extent raster's, else the first input's.
      _CellSize = CType(Provider, Raster)
    End Sub

    Friend Function OutputGrid(ByVal First As Raster) As Grid
      Dim E As Grid = If(_Extent, First).Band.Grid
      Dim CS As Double = If(_CellSize, If(_Extent, First)).Band.Grid.CellSize
      Return New Grid(CInt(Math.Round(E.Cols * E.CellSize / CS)), CInt(Math.Round(E.Rows * E.CellSize / CS)), E.XLL, E.YLL, CS)
    End Function

    ' The cells of R at the centres of the output grid's cells.
    Friend Shared Function Sample(ByVal R As Raster, ByVal G As Grid) As Double()
      Dim Out(G.Cells.Length - 1) As Double
      For I As Integer = 0 To Out.Length - 1
        Out(I) = R.Band.Grid.ValueAt(G.CenterX(I), G.CenterY(I))
      Next
      Return Out
    End Function

    Friend Function Finish(ByVal G As Grid, ByVal Input As Raster) As Raster
      If Mask IsNot Nothing Then
        ' Only a raster works as a mask in this stub, because Mask is cast to Raster, whereas
        ' ArcObjects also accepts feature data as a mask.
        Dim M() As Double = Sample(CType(Mask, Raster), G)
        For I As Integer = 0 To G.Cells.Length - 1
          If Double.IsNaN(M(I)) Then G.Cells(I) = Double.NaN
        Next
      End If
      Return New Raster(New RasterBand(G, If(OutSpatialReference, If(Input Is Nothing, Nothing, Input.SpatialReference))))
    End Function

  End Class

  Public Class RasterMakerOp
    Inherits RasterAnalysisEnvironment
    Implements IRasterMakerOp

    Private Shared ReadOnly Unseeded As New Random

    ' Values from 0 up to 1; a whole-number seed repeats its draw.
    Public Function MakeRandom(Optional ByVal Seed As Object = Nothing) As IGeoDataset Implements IRasterMakerOp.MakeRandom
      Dim Rnd As Random = If(TypeOf Seed Is Integer, New Random(CInt(Seed)), Unseeded)
      Dim G As Grid = OutputGrid(Nothing)
      For I As Integer = 0 To G.Cells.Length - 1
        G.Cells(I) = Rnd.NextDouble
      Next
      Return Finish(G, Nothing)
    End Function

  End Class

  Public Class RasterReclassOp
    Inherits RasterAnalysisEnvironment
    Implements IReclassOp

    ' Each cell takes the field's value in its row of the value attribute table; a text field's
    ' values are numbered 1, 2... in ordinal order instead. Unless the field is VALUE, the output's
    ' attribute table carries it beside the values.
    Public Function Lookup(ByVal Input As IGeoDataset, ByVal FieldName As String) As IGeoDataset Implements IReclassOp.Lookup
      Dim R As Raster = CType(Input, Raster)
      If R.Band.Table Is Nothing Then R.Band.ComputeStatsAndHist()
      Dim T As Table = R.Band.Table
      Dim VI As Integer = T.Fields.FindField("VALUE")
      Dim FI As Integer = T.Fields.FindField(FieldName)
      If FI = -1 Then Throw New ArgumentException("Field not found: " & FieldName)
      Dim Texts As List(Of String) = T.Rows.Select(Function(Rw) Rw.Value(FI)).OfType(Of String).Distinct.OrderBy(Function(S) S, StringComparer.Ordinal).ToList
      Dim Map As New Dictionary(Of Double, Double)
      Dim FieldValues As New Dictionary(Of Double, Object)
      For Each Rw As Row In T.Rows
        Dim V As Object = Rw.Value(FI)
        Dim Code As Double = If(IsDBNull(V), Double.NaN, If(TypeOf V Is String, Texts.IndexOf(CStr(V)) + 1, CDbl(V)))
        Map(CDbl(Rw.Value(VI))) = Code
        FieldValues(Code) = V
      Next
      Dim G As Grid = OutputGrid(R)
      Dim Cells() As Double = Sample(R, G)
      For I As Integer = 0 To Cells.Length - 1
        If Not Map.TryGetValue(Cells(I), G.Cells(I)) Then G.Cells(I) = Double.NaN
      Next
      Dim Out As Raster = Finish(G, R)
      If Not String.Equals(FieldName, "VALUE", StringComparison.OrdinalIgnoreCase) Then
        Out.Band.ComputeStatsAndHist()
        Dim OT As Table = Out.Band.Table
        OT.AddField(Field.Make(T.Fields.Field(FI).Name, T.Fields.Field(FI).Type))
        For Each Rw As Row In OT.Rows
          Rw.Value(OT.Fields.FieldCount - 1) = FieldValues(CDbl(Rw.Value(OT.Fields.FindField("VALUE"))))
        Next
      End If
      Return Out
    End Function

    ' Each cell takes OutField of the first row with From <= value <= To.
    Public Function Reclass(ByVal Input As IGeoDataset, ByVal Table As ITable, ByVal FromField As String, ByVal ToField As String, ByVal OutField As String, ByVal RetainMissing As Boolean) As IGeoDataset Implements IReclassOp.Reclass
      Dim R As Raster = CType(Input, Raster)
      Dim Ranges As New List(Of Double())
      Dim FI As Integer = Table.Fields.FindField(FromField)
      Dim TI As Integer = Table.Fields.FindField(ToField)
      Dim OI As Integer = Table.Fields.FindField(OutField)
      Dim Cur As ICursor = Table.Search(Nothing, False)
      Dim Rw As IRow = Cur.NextRow
      Do Until Rw Is Nothing
        Ranges.Add({CDbl(Rw.Value(FI)), CDbl(Rw.Value(TI)), CDbl(Rw.Value(OI))})
        Rw = Cur.NextRow
      Loop
      Dim G As Grid = OutputGrid(R)
      Dim Cells() As Double = Sample(R, G)
      For I As Integer = 0 To Cells.Length - 1
        Dim V As Double = Cells(I)
        Dim Hit As Double() = Ranges.Find(Function(X) X(0) <= V And V <= X(1))
        G.Cells(I) = If(Hit IsNot Nothing, Hit(2), If(RetainMissing, V, Double.NaN))
      Next
      Return Finish(G, R)
    End Function

  End Class

  ' Runs "[Out] = expression" on the bound rasters, cell by cell. The expression may hold [Name],
  ' numbers, Con(c, a), Con(c, a, b), IsNull(x), NOT x, a == b, a * b, Int(x) and brackets.
  Public Class RasterModel
    Inherits RasterAnalysisEnvironment
    Implements IRasterModel

    Private ReadOnly _Bound As New Dictionary(Of String, Raster)(StringComparer.OrdinalIgnoreCase)
    Private _Tokens As List(Of String)
    Private _Pos As Integer
    Private _Inputs As Dictionary(Of String, Double())

    Public Property Script As String = "" Implements IRasterModel.Script

    Public Sub BindRaster(ByVal R As IRaster, ByVal Name As String) Implements IRasterModel.BindRaster
      _Bound(Name) = CType(R, Raster)
    End Sub

    Public Function BoundRaster(ByVal Name As String) As IRaster Implements IRasterModel.BoundRaster
      Return _Bound(Name)
    End Function

    Public Sub Execute() Implements IRasterModel.Execute
      Dim M As Match = Regex.Match(Script, "^\s*\[([^\]]+)\]\s*=(.*)$", RegexOptions.Singleline)
      If Not M.Success Then Throw New FormatException("Invalid script: " & Script)
      Dim First As Raster = _Bound.Values.FirstOrDefault
      Dim G As Grid = OutputGrid(First)
      _Inputs = New Dictionary(Of String, Double())(StringComparer.OrdinalIgnoreCase)
      For Each KV As KeyValuePair(Of String, Raster) In _Bound
        _Inputs(KV.Key) = Sample(KV.Value, G)
      Next
      _Tokens = Regex.Matches(M.Groups(2).Value, "\[[^\]]*\]|\d+(?:\.\d+)?|==|\w+|\S").Cast(Of Match).Select(Function(T) T.Value).ToList
      _Pos = 0
      Dim Expr As Func(Of Integer, Double) = ParseCompare()
      If _Pos < _Tokens.Count Then Throw New FormatException("Unexpected '" & _Tokens(_Pos) & "' in: " & Script)
      For I As Integer = 0 To G.Cells.Length - 1
        G.Cells(I) = Expr(I)
      Next
      _Bound(M.Groups(1).Value) = Finish(G, First)
    End Sub

    Private Function Peek() As String
      Return If(_Pos < _Tokens.Count, _Tokens(_Pos), "")
    End Function

    Private Sub Expect(ByVal T As String)
      If Peek() <> T Then Throw New FormatException("Expected '" & T & "' in: " & Script)
      _Pos += 1
    End Sub

    Private Function ParseCompare() As Func(Of Integer, Double)
      Dim L As Func(Of Integer, Double) = ParseProduct()
      If Peek() <> "==" Then Return L
      _Pos += 1
      Dim R As Func(Of Integer, Double) = ParseProduct()
      Return Function(I) If(Double.IsNaN(L(I)) Or Double.IsNaN(R(I)), Double.NaN, If(L(I) = R(I), 1, 0))
    End Function

    Private Function ParseProduct() As Func(Of Integer, Double)
      Dim L As Func(Of Integer, Double) = ParseUnary()
      Do While Peek() = "*"
        _Pos += 1
        Dim A As Func(Of Integer, Double) = L
        Dim B As Func(Of Integer, Double) = ParseUnary()
        L = Function(I) A(I) * B(I)
      Loop
      Return L
    End Function

    Private Function ParseUnary() As Func(Of Integer, Double)
      If Peek().ToUpper <> "NOT" Then Return ParsePrimary()
      _Pos += 1
      Dim A As Func(Of Integer, Double) = ParseUnary()
      Return Function(I) If(Double.IsNaN(A(I)), Double.NaN, If(A(I) = 0, 1, 0))
    End Function

    Private Function ParsePrimary() As Func(Of Integer, Double)
      Dim T As String = Peek()
      _Pos += 1
      Dim N As Double
      If Double.TryParse(T, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, N) Then Return Function(I) N
      If T.StartsWith("[") Then
        Dim Cells() As Double = Nothing
        If Not _Inputs.TryGetValue(T.Trim("["c, "]"c), Cells) Then Throw New FormatException("Unbound raster " & T & " in: " & Script)
        Return Function(I) Cells(I)
      End If
      If T = "(" Then
        Dim E As Func(Of Integer, Double) = ParseCompare()
        Expect(")")
        Return E
      End If
      Expect("(")
      Dim Args As New List(Of Func(Of Integer, Double)) From {ParseCompare()}
      Do While Peek() = ","
        _Pos += 1
        Args.Add(ParseCompare())
      Loop
      Expect(")")
      Dim X As Func(Of Integer, Double) = Args(0)
      Select Case T.ToUpper & "/" & Args.Count
        Case "ISNULL/1" : Return Function(I) If(Double.IsNaN(X(I)), 1, 0)
        Case "INT/1" : Return Function(I) Math.Truncate(X(I))
        Case "CON/2" : Return Function(I) If(Double.IsNaN(X(I)) OrElse X(I) = 0, Double.NaN, Args(1)(I))
        Case "CON/3" : Return Function(I) If(Double.IsNaN(X(I)), Double.NaN, If(X(I) <> 0, Args(1)(I), Args(2)(I)))
      End Select
      ' In this stub, any function other than these four, and any operator other than ==, * and
      ' NOT, ends in a FormatException, whereas ArcGIS Map Algebra supports many more.
      Throw New FormatException("Unknown function " & T & " in: " & Script)
    End Function

  End Class

End Namespace
