' Stand-in for ArcMap, the host program: it opens a document whose focus map holds a raster layer
' for each ESRI ASCII grid (.asc) and a standalone table for each CSV file named on the command
' line, reads each add-in manifest (.esriaddinx) named there, loads its library, creates the
' buttons it registers, and calls OnUpdate and, when the button is enabled, OnClick.
Imports System.IO
Imports System.Reflection
Imports System.Xml.Linq
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Desktop.AddIns

Namespace ArcMapStandIn

  Friend Class MxDocument
    Implements IMxDocument
    Public ReadOnly Property FocusMap As IMap = New Map Implements IMxDocument.FocusMap
  End Class

  Friend Class ArcMapApplication
    Implements IApplication
    Public ReadOnly Property Document As Object = New MxDocument Implements IApplication.Document
    Public Property CurrentTool As Object Implements IApplication.CurrentTool
  End Class

  Public NotInheritable Class ArcMapProgram

    ' The application while the host runs; Nothing before and after.
    Public Shared ReadOnly Property Application As IApplication

    <STAThread>
    Public Shared Function Main(ByVal Args() As String) As Integer
      _Application = New ArcMapApplication
      Try
        Dim Map As IMap = CType(_Application.Document, IMxDocument).FocusMap
        For Each Arg As String In Args
          Dim Name As String = Path.GetFileNameWithoutExtension(Arg)
          Select Case Path.GetExtension(Arg).ToLower
            Case ".asc"
              Dim RL As New RasterLayer With {.Name = Name}
              RL.CreateFromRaster(New Raster(New RasterBand(Grid.ReadAsc(Arg), Nothing)))
              Map.AddLayer(RL)
            Case ".csv"
              CType(Map, IStandaloneTableCollection).AddStandaloneTable(New StandaloneTable(Name, ReadCsv(Arg, Name)))
          End Select
        Next
        For Each Arg As String In Args
          If Path.GetExtension(Arg).ToLower = ".esriaddinx" Then LoadAddIn(Path.GetFullPath(Arg))
        Next
        Return 0
      Finally
        _Application = Nothing
      End Try
    End Function

    Private Shared Sub LoadAddIn(ByVal Manifest As String)
      Dim Doc As XDocument = XDocument.Load(Manifest)
      Dim AddIn As XElement = Doc.Descendants.First(Function(E) E.Name.LocalName = "AddIn")
      Dim Library As Assembly = Assembly.LoadFrom(Path.Combine(Path.GetDirectoryName(Manifest), AddIn.@library))
      For Each B As XElement In AddIn.Descendants.Where(Function(E) E.Name.LocalName = "Button")
        Dim Btn As Button = CType(Activator.CreateInstance(Library.GetType(AddIn.@namespace & "." & B.@class, True)), Button)
        Btn.Update()
        If Btn.Enabled Then Btn.Click()
      Next
    End Sub

    ' Columns are typed integer, double or text from their values, after an OID field.
    Private Shared Function ReadCsv(ByVal FilePath As String, ByVal Name As String) As Table
      Dim Lines As New List(Of String())
      Using P As New FileIO.TextFieldParser(FilePath)
        P.SetDelimiters(",")
        Do Until P.EndOfData
          Lines.Add(P.ReadFields)
        Loop
      End Using
      Dim Flds As New Fields
      Flds.AddField(Field.Make("OBJECTID", esriFieldType.esriFieldTypeOID))
      For C As Integer = 0 To Lines(0).Length - 1
        Dim Vals As IEnumerable(Of String) = Lines.Skip(1).Select(Function(L) L(C)).Where(Function(V) V <> "")
        Dim T As esriFieldType = esriFieldType.esriFieldTypeString
        Dim I As Integer, D As Double
        If Vals.All(Function(V) Integer.TryParse(V, I)) Then
          T = esriFieldType.esriFieldTypeInteger
        ElseIf Vals.All(Function(V) Double.TryParse(V, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, D)) Then
          T = esriFieldType.esriFieldTypeDouble
        End If
        Flds.AddField(Field.Make(Lines(0)(C), T))
      Next
      Dim Tbl As New Table(Name, Flds)
      For Each L As String() In Lines.Skip(1)
        Dim R As IRow = Tbl.CreateRow
        For C As Integer = 0 To L.Length - 1
          R.Value(C + 1) = If(L(C) = "", Nothing, If(Flds.Field(C + 1).Type = esriFieldType.esriFieldTypeDouble, CObj(Double.Parse(L(C), Globalization.CultureInfo.InvariantCulture)), L(C)))
        Next
      Next
      Return Tbl
    End Function

  End Class

End Namespace
