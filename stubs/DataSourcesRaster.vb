' Stand-in for ArcObjects' rasters (ESRI.ArcGIS.DataSourcesRaster and the raster interfaces of
' ESRI.ArcGIS.Geodatabase): cells with NoData on a grid, the band with its statistics and value
' attribute table, raster datasets of a workspace, and ESRI ASCII grid files.
Imports System.IO
Imports System.Globalization
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Geodatabase

  Public Interface IRaster
  End Interface

  Public Interface IRasterBand
    Sub HasStatistics(ByRef Has As Boolean)
    Sub ComputeStatsAndHist()
    Sub HasTable(ByRef Has As Boolean)
    ReadOnly Property AttributeTable As ITable
  End Interface

  Public Interface IRasterBandCollection
    Function Item(ByVal Index As Integer) As IRasterBand
  End Interface

  Public Interface IRasterDataset
    ReadOnly Property CompleteName As String
    Function CreateDefaultRaster() As IRaster
  End Interface

  Public Interface ISaveAs
    Function SaveAs(ByVal Name As String, ByVal Location As IWorkspace, ByVal Format As String) As IDataset
  End Interface

End Namespace

Namespace ESRI.ArcGIS.DataSourcesRaster

  ' Cells run row by row from the top; Double.NaN is NoData.
  Friend Class Grid

    Friend Cols As Integer
    Friend Rows As Integer
    Friend XLL As Double
    Friend YLL As Double
    Friend CellSize As Double
    Friend Cells() As Double

    Friend Sub New(ByVal Cols As Integer, ByVal Rows As Integer, ByVal XLL As Double, ByVal YLL As Double, ByVal CellSize As Double)
      Me.Cols = Cols : Me.Rows = Rows : Me.XLL = XLL : Me.YLL = YLL : Me.CellSize = CellSize
      ReDim Cells(Cols * Rows - 1)
    End Sub

    Friend ReadOnly Property IsWhole As Boolean
      Get
        Return Array.TrueForAll(Cells, Function(V) Double.IsNaN(V) OrElse V = Math.Floor(V))
      End Get
    End Property

    Friend Function CenterX(ByVal I As Integer) As Double
      Return XLL + ((I Mod Cols) + 0.5) * CellSize
    End Function

    Friend Function CenterY(ByVal I As Integer) As Double
      Return YLL + (Rows - (I \ Cols) - 0.5) * CellSize
    End Function

    ' The cell that holds the point, NoData outside the grid.
    Friend Function ValueAt(ByVal X As Double, ByVal Y As Double) As Double
      Dim C As Integer = CInt(Math.Floor((X - XLL) / CellSize))
      Dim R As Integer = CInt(Math.Floor((YLL + Rows * CellSize - Y) / CellSize))
      If C < 0 Or C >= Cols Or R < 0 Or R >= Rows Then Return Double.NaN
      Return Cells(R * Cols + C)
    End Function

    Friend Shared Function ReadAsc(ByVal Path As String) As Grid
      Dim Words As New Queue(Of String)(File.ReadAllText(Path).Split({" "c, vbTab, vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries))
      Dim Header As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)
      Do While Words.Count > 0 AndAlso Char.IsLetter(Words.Peek()(0))
        Dim Key As String = Words.Dequeue
        Header(Key) = Double.Parse(Words.Dequeue, CultureInfo.InvariantCulture)
      Loop
      Dim G As New Grid(CInt(Header("ncols")), CInt(Header("nrows")), 0, 0, Header("cellsize"))
      G.XLL = If(Header.ContainsKey("xllcorner"), Header("xllcorner"), Header("xllcenter") - G.CellSize / 2)
      G.YLL = If(Header.ContainsKey("yllcorner"), Header("yllcorner"), Header("yllcenter") - G.CellSize / 2)
      ' Without a NODATA_value line, no cell becomes NoData in this stub, so cells of -9999 stay
      ' as values; the ESRI ASCII grid format takes -9999 as the NoData value when the line is
      ' absent.
      Dim NoData As Double = If(Header.ContainsKey("NODATA_value"), Header("NODATA_value"), Double.NaN)
      For I As Integer = 0 To G.Cells.Length - 1
        Dim V As Double = Double.Parse(Words.Dequeue, CultureInfo.InvariantCulture)
        G.Cells(I) = If(V = NoData, Double.NaN, V)
      Next
      Return G
    End Function

    Friend Sub WriteAsc(ByVal Path As String)
      Dim IC As CultureInfo = CultureInfo.InvariantCulture
      Dim Lines As New List(Of String) From {"ncols " & Cols, "nrows " & Rows, "xllcorner " & XLL.ToString(IC), "yllcorner " & YLL.ToString(IC), "cellsize " & CellSize.ToString(IC), "NODATA_value -9999"}
      For R As Integer = 0 To Rows - 1
        Dim Vals(Cols - 1) As String
        For C As Integer = 0 To Cols - 1
          Dim V As Double = Cells(R * Cols + C)
          Vals(C) = If(Double.IsNaN(V), "-9999", V.ToString("R", IC))
        Next
        Lines.Add(String.Join(" ", Vals))
      Next
      File.WriteAllLines(Path, Lines)
    End Sub

  End Class

  ' The single band of a raster: its cells, statistics and value attribute table.
  Friend Class RasterBand
    Implements IRasterBand

    Friend ReadOnly Grid As Grid
    Friend SpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference
    Friend Table As Table = Nothing
    Private _HasStats As Boolean = False

    Friend Sub New(ByVal G As Grid, ByVal SR As ESRI.ArcGIS.Geometry.ISpatialReference)
      Grid = G
      SpatialReference = SR
    End Sub

    Public Sub HasStatistics(ByRef Has As Boolean) Implements IRasterBand.HasStatistics
      Has = _HasStats
    End Sub

    ' A raster of whole values gets its value attribute table: a row a value, ascending, with the
    ' count of its cells.
    Public Sub ComputeStatsAndHist() Implements IRasterBand.ComputeStatsAndHist
      _HasStats = True
      If Table IsNot Nothing Or Not Grid.IsWhole Then Exit Sub
      Dim Counts As New SortedDictionary(Of Double, Integer)
      For Each V As Double In Grid.Cells
        If Double.IsNaN(V) Then Continue For
        Dim N As Integer = 0
        Counts.TryGetValue(V, N)
        Counts(V) = N + 1
      Next
      Dim Flds As New Fields
      Flds.AddField(Field.Make("OBJECTID", esriFieldType.esriFieldTypeOID))
      Flds.AddField(Field.Make("VALUE", esriFieldType.esriFieldTypeInteger))
      Flds.AddField(Field.Make("COUNT", esriFieldType.esriFieldTypeInteger))
      Table = New Table("VAT", Flds)
      For Each KV As KeyValuePair(Of Double, Integer) In Counts
        Dim R As IRow = Table.CreateRow
        R.Value(1) = KV.Key
        R.Value(2) = KV.Value
      Next
    End Sub

    Public Sub HasTable(ByRef Has As Boolean) Implements IRasterBand.HasTable
      Has = Table IsNot Nothing
    End Sub

    Public ReadOnly Property AttributeTable As ITable Implements IRasterBand.AttributeTable
      Get
        Return Table
      End Get
    End Property

    Friend Function Copy() As RasterBand
      Dim B As New RasterBand(Grid, SpatialReference)
      B._HasStats = _HasStats
      If Table IsNot Nothing Then B.Table = Table.Copy
      Return B
    End Function

  End Class

  Public Class Raster
    Implements IRaster, IRasterBandCollection, IGeoDataset, ISaveAs

    Friend ReadOnly Band As RasterBand

    Friend Sub New(ByVal B As RasterBand)
      Band = B
    End Sub

    Public Function Item(ByVal Index As Integer) As IRasterBand Implements IRasterBandCollection.Item
      If Index <> 0 Then Throw New ArgumentOutOfRangeException(NameOf(Index))
      Return Band
    End Function

    Public ReadOnly Property SpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference Implements IGeoDataset.SpatialReference
      Get
        Return Band.SpatialReference
      End Get
    End Property

    ' Saves the cells and the attribute table as a new dataset of the workspace, and writes them
    ' into its folder as Name.asc and Name.csv.
    Public Function SaveAs(ByVal Name As String, ByVal Location As IWorkspace, ByVal Format As String) As IDataset Implements ISaveAs.SaveAs
      ' Format is ignored in this stub: every save writes an ESRI ASCII grid, plus a CSV file
      ' where an attribute table exists, whereas ArcObjects writes the raster in the format named.
      Dim WS As Workspace = CType(Location, Workspace)
      Dim DS As New RasterDataset(Name, Band.Copy)
      WS.Add(DS)
      DS.Band.Grid.WriteAsc(DS.FilePath(".asc"))
      If DS.Band.Table IsNot Nothing Then DS.Band.Table.WriteCsv(DS.FilePath(".csv"))
      Return DS
    End Function

  End Class

  Public Class RasterDataset
    Inherits Dataset
    Implements IRasterDataset

    Friend ReadOnly Band As RasterBand

    Friend Sub New(ByVal Name As String, ByVal B As RasterBand)
      MyBase.New(Name)
      Band = B
    End Sub

    Friend Function FilePath(ByVal Extension As String) As String
      Return Path.Combine(Workspace.Folder, BrowseName & Extension)
    End Function

    Public ReadOnly Property CompleteName As String Implements IRasterDataset.CompleteName
      Get
        Return BrowseName
      End Get
    End Property

    ' Rasters opened from the dataset share its band, so their attribute table is the dataset's.
    Public Function CreateDefaultRaster() As IRaster Implements IRasterDataset.CreateDefaultRaster
      Return New Raster(Band)
    End Function

    Public Overrides Sub Delete()
      File.Delete(FilePath(".asc"))
      File.Delete(FilePath(".csv"))
      MyBase.Delete()
    End Sub

  End Class

End Namespace
