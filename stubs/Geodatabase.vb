' Stand-in for ArcObjects' ESRI.ArcGIS.Geodatabase: fields, in-memory tables with rows and cursors,
' query filters, and the workspace and dataset interfaces of a file geodatabase.
Imports System.IO
Imports System.Text.RegularExpressions

Namespace ESRI.ArcGIS.Geodatabase

  Public Enum esriFieldType
    esriFieldTypeSmallInteger
    esriFieldTypeInteger
    esriFieldTypeSingle
    esriFieldTypeDouble
    esriFieldTypeString
    esriFieldTypeOID
  End Enum

  Public Enum esriDatasetType
    esriDTAny
    esriDTTable
    esriDTRasterDataset
  End Enum

  Public Interface IField
    ReadOnly Property Name As String
    ReadOnly Property Type As esriFieldType
  End Interface

  Public Interface IFieldEdit
    WriteOnly Property Name As String
    WriteOnly Property Type As esriFieldType
    WriteOnly Property Length As Integer
  End Interface

  Public Class Field
    Implements IField, IFieldEdit

    Public Property Name As String = "" Implements IField.Name, IFieldEdit.Name
    Public Property Type As esriFieldType = esriFieldType.esriFieldTypeString Implements IField.Type, IFieldEdit.Type
    Public Property Length As Integer = 0 Implements IFieldEdit.Length

    Friend Shared Function Make(ByVal Name As String, ByVal Type As esriFieldType) As IField
      Return New Field With {.Name = Name, .Type = Type}
    End Function

  End Class

  Public Interface IFields
    ReadOnly Property FieldCount As Integer
    ReadOnly Property Field(ByVal Index As Integer) As IField
    Function FindField(ByVal Name As String) As Integer
  End Interface

  Public Interface IFieldsEdit
    Sub AddField(ByVal Fld As IField)
  End Interface

  Public Class Fields
    Implements IFields, IFieldsEdit

    Private ReadOnly _List As New List(Of IField)

    Public ReadOnly Property FieldCount As Integer Implements IFields.FieldCount
      Get
        Return _List.Count
      End Get
    End Property

    Public ReadOnly Property Field(ByVal Index As Integer) As IField Implements IFields.Field
      Get
        Return _List(Index)
      End Get
    End Property

    ' Case-insensitive, as in a geodatabase; -1 when there is no such field.
    Public Function FindField(ByVal Name As String) As Integer Implements IFields.FindField
      Return _List.FindIndex(Function(F) String.Equals(F.Name, Name, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Sub AddField(ByVal Fld As IField) Implements IFieldsEdit.AddField
      If FindField(Fld.Name) <> -1 Then Throw New ArgumentException("Field already exists: " & Fld.Name)
      _List.Add(Fld)
    End Sub

  End Class

  Public Interface IQueryFilter
    Property WhereClause As String
  End Interface

  Public Class QueryFilter
    Implements IQueryFilter
    Public Property WhereClause As String = "" Implements IQueryFilter.WhereClause
  End Class

  Public Interface IRow
    Property Value(ByVal Index As Integer) As Object
    ReadOnly Property OID As Integer
    Sub Store()
  End Interface

  Public Interface ICursor
    Function NextRow() As IRow
  End Interface

  Public Interface ITable
    ReadOnly Property Fields As IFields
    Sub AddField(ByVal Fld As IField)
    Function CreateRow() As IRow
    Function Search(ByVal Filter As IQueryFilter, ByVal Recycling As Boolean) As ICursor
    Function RowCount(ByVal Filter As IQueryFilter) As Integer
  End Interface

  Public Interface IDataset
    ReadOnly Property BrowseName As String
    Function CanDelete() As Boolean
    Sub Delete()
  End Interface

  Public Interface IEnumDataset
    Function [Next]() As IDataset
  End Interface

  Public Interface IWorkspace
    ReadOnly Property Datasets(ByVal Type As esriDatasetType) As IEnumDataset
  End Interface

  Public Interface IFeatureWorkspace
    Function CreateTable(ByVal Name As String, ByVal Flds As IFields, ByVal CLSID As ESRI.ArcGIS.esriSystem.UID, ByVal EXTCLSID As ESRI.ArcGIS.esriSystem.UID, ByVal ConfigKeyword As String) As ITable
  End Interface

  Public Interface IWorkspaceName
  End Interface

  Public Interface IWorkspaceFactory
    Function Create(ByVal Path As String, ByVal Name As String, ByVal ConnectionProperties As Object, ByVal hWnd As Integer) As IWorkspaceName
  End Interface

  Public Interface IGeoDataset
    ReadOnly Property SpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference
  End Interface

  Public Class Row
    Implements IRow

    Private ReadOnly _Table As Table
    Friend ReadOnly Values As New List(Of Object)

    Friend Sub New(ByVal T As Table, ByVal OID As Integer)
      _Table = T
      Me.OID = OID
      For I As Integer = 0 To T.Fields.FieldCount - 1
        Values.Add(DBNull.Value)
      Next
    End Sub

    Public ReadOnly Property OID As Integer Implements IRow.OID

    ' A value is kept in its field's type; the OID field reads the row's OID.
    Public Property Value(ByVal Index As Integer) As Object Implements IRow.Value
      Get
        If _Table.Fields.Field(Index).Type = esriFieldType.esriFieldTypeOID Then Return OID
        Return Values(Index)
      End Get
      Set(value As Object)
        Values(Index) = ConvertValue(value, _Table.Fields.Field(Index).Type)
      End Set
    End Property

    ' Rows live in their table from CreateRow on, so there is nothing left to write.
    Public Sub Store() Implements IRow.Store
    End Sub

    Friend Shared Function ConvertValue(ByVal V As Object, ByVal T As esriFieldType) As Object
      If V Is Nothing OrElse IsDBNull(V) Then Return DBNull.Value
      Select Case T
        Case esriFieldType.esriFieldTypeString : Return CStr(V)
        Case esriFieldType.esriFieldTypeSmallInteger : Return CShort(V)
        Case esriFieldType.esriFieldTypeSingle : Return CSng(V)
        Case esriFieldType.esriFieldTypeDouble : Return CDbl(V)
        Case Else : Return CInt(V)
      End Select
    End Function

  End Class

  ' Walks a snapshot of rows, as a cursor, or of datasets.
  Friend Class Snapshot(Of T)
    Implements ICursor, IEnumDataset

    Private ReadOnly _Items As Queue(Of T)

    Friend Sub New(ByVal Items As List(Of T))
      _Items = New Queue(Of T)(Items)
    End Sub

    Private Function Take() As Object
      Return If(_Items.Count = 0, Nothing, CObj(_Items.Dequeue))
    End Function

    Public Function NextRow() As IRow Implements ICursor.NextRow
      Return CType(Take(), IRow)
    End Function

    Public Function [Next]() As IDataset Implements IEnumDataset.Next
      Return CType(Take(), IDataset)
    End Function

  End Class

  ' A dataset of a workspace, by its name.
  Public MustInherit Class Dataset
    Implements IDataset

    Private ReadOnly _Name As String
    Friend Workspace As Workspace = Nothing

    Friend Sub New(ByVal Name As String)
      _Name = Name
    End Sub

    Public ReadOnly Property BrowseName As String Implements IDataset.BrowseName
      Get
        Return _Name
      End Get
    End Property

    Public Function CanDelete() As Boolean Implements IDataset.CanDelete
      Return Workspace IsNot Nothing
    End Function

    Public Overridable Sub Delete() Implements IDataset.Delete
      Workspace.Remove(Me)
      Workspace = Nothing
    End Sub

  End Class

  ' A table in memory; a table of a workspace is also its dataset.
  Public Class Table
    Inherits Dataset
    Implements ITable

    Private ReadOnly _Fields As New Fields
    Friend ReadOnly Rows As New List(Of Row)
    Private _NextOID As Integer = 1

    ''' <summary>
    ''' This stub's where-clause grammar accepts only double-quoted field names, each compared with
    ''' one literal and joined by AND; a file geodatabase also takes unquoted names, OR, IN, LIKE,
    ''' IS NULL and parentheses, all of which throw here.
    ''' </summary>
    Private Shared ReadOnly Clause As New Regex("\G\s*""([^""]+)""\s*(=|<>|<=|>=|<|>)\s*(?:'((?:[^']|'')*)'|(-?\d+(?:\.\d+)?))\s*(AND\s+|$)", RegexOptions.IgnoreCase)

    Friend Sub New(ByVal Name As String, ByVal Flds As IFields)
      MyBase.New(Name)
      For I As Integer = 0 To Flds.FieldCount - 1
        _Fields.AddField(Flds.Field(I))
      Next
    End Sub

    Public ReadOnly Property Fields As IFields Implements ITable.Fields
      Get
        Return _Fields
      End Get
    End Property

    Public Sub AddField(ByVal Fld As IField) Implements ITable.AddField
      _Fields.AddField(Fld)
      For Each R As Row In Rows
        R.Values.Add(DBNull.Value)
      Next
    End Sub

    Public Function CreateRow() As IRow Implements ITable.CreateRow
      Dim R As New Row(Me, _NextOID)
      _NextOID += 1
      Rows.Add(R)
      Return R
    End Function

    ''' <summary>
    ''' Recycling is ignored, so each NextRow here returns a distinct row object, whereas ArcObjects
    ''' with Recycling True reuses one row object for every fetch.
    ''' </summary>
    Public Function Search(ByVal Filter As IQueryFilter, ByVal Recycling As Boolean) As ICursor Implements ITable.Search
      Return New Snapshot(Of Row)(Select_(Filter))
    End Function

    Public Function RowCount(ByVal Filter As IQueryFilter) As Integer Implements ITable.RowCount
      Return Select_(Filter).Count
    End Function

    ' Reads the where clause: "Field" op 'text' or "Field" op number, joined with AND. Anything
    ' else throws, as a data source does.
    Private Function Select_(ByVal Filter As IQueryFilter) As List(Of Row)
      Dim W As String = If(Filter Is Nothing, "", Filter.WhereClause)
      Dim Conds As New List(Of Func(Of Row, Boolean))
      Dim Pos As Integer = 0
      Do While W.Trim <> "" And Pos < W.Length
        Dim M As Match = Clause.Match(W, Pos)
        If Not M.Success Then Throw New InvalidOperationException("An invalid SQL statement was used: " & W)
        Dim FI As Integer = _Fields.FindField(M.Groups(1).Value)
        If FI = -1 Then Throw New InvalidOperationException("Field not found: " & M.Groups(1).Value)
        Dim IsText As Boolean = _Fields.Field(FI).Type = esriFieldType.esriFieldTypeString
        If IsText <> M.Groups(3).Success Then Throw New InvalidOperationException("Type mismatch in: " & W)
        Dim Lit As Object = If(IsText, CObj(M.Groups(3).Value.Replace("''", "'")), CObj(Double.Parse(M.Groups(4).Value, Globalization.CultureInfo.InvariantCulture)))
        Dim Op As String = M.Groups(2).Value
        Conds.Add(Function(R) Compare(R.Value(FI), Lit, Op))
        Pos = M.Index + M.Length
      Loop
      Return Rows.FindAll(Function(R) Conds.TrueForAll(Function(C) C(R)))
    End Function

    Private Shared Function Compare(ByVal V As Object, ByVal Lit As Object, ByVal Op As String) As Boolean
      If IsDBNull(V) Then Return False
      Dim C As Integer = If(TypeOf Lit Is String, String.CompareOrdinal(CStr(V), CStr(Lit)), CDbl(V).CompareTo(CDbl(Lit)))
      Select Case Op
        Case "=" : Return C = 0
        Case "<>" : Return C <> 0
        Case "<" : Return C < 0
        Case "<=" : Return C <= 0
        Case ">" : Return C > 0
        Case Else : Return C >= 0
      End Select
    End Function

    Friend Function Copy() As Table
      Dim T As New Table(BrowseName, _Fields)
      For Each R As Row In Rows
        Dim N As Row = CType(T.CreateRow, Row)
        N.Values.Clear()
        N.Values.AddRange(R.Values)
      Next
      Return T
    End Function

    ' Writes the table as CSV: a header of field names, then a line a row.
    Friend Sub WriteCsv(ByVal Path As String)
      Dim Lines As New List(Of String)
      Dim Names As New List(Of String)
      For I As Integer = 0 To _Fields.FieldCount - 1
        Names.Add(_Fields.Field(I).Name)
      Next
      Lines.Add(String.Join(",", Names))
      For Each R As Row In Rows
        Dim Vals As New List(Of String)
        For I As Integer = 0 To _Fields.FieldCount - 1
          Dim V As Object = R.Value(I)
          If TypeOf V Is String Then
            Vals.Add("""" & CStr(V).Replace("""", """""") & """")
          Else
            Vals.Add(Convert.ToString(V, Globalization.CultureInfo.InvariantCulture))
          End If
        Next
        Lines.Add(String.Join(",", Vals))
      Next
      File.WriteAllLines(Path, Lines)
    End Sub

  End Class

  ' A file geodatabase: a folder on disk, its tables in memory and its rasters also written into
  ' the folder as ESRI ASCII grids with their attribute tables as CSV.
  Public Class Workspace
    Implements IWorkspace, IFeatureWorkspace

    Friend ReadOnly Folder As String
    Private ReadOnly _Datasets As New List(Of IDataset)

    Friend Sub New(ByVal Folder As String)
      Me.Folder = Folder
    End Sub

    ' A snapshot, so that datasets can be deleted while it is walked.
    Public ReadOnly Property Datasets(ByVal Type As esriDatasetType) As IEnumDataset Implements IWorkspace.Datasets
      Get
        Return New Snapshot(Of IDataset)(_Datasets.FindAll(Function(D) Type = esriDatasetType.esriDTAny Or (Type = esriDatasetType.esriDTTable) = (TypeOf D Is Table)))
      End Get
    End Property

    ''' <summary>
    ''' CLSID, EXTCLSID and ConfigKeyword are ignored in this stub and the table lives only in
    ''' memory, whereas ArcObjects uses them to set the row class and storage, and writes the table
    ''' into the geodatabase.
    ''' </summary>
    Public Function CreateTable(ByVal Name As String, ByVal Flds As IFields, ByVal CLSID As ESRI.ArcGIS.esriSystem.UID, ByVal EXTCLSID As ESRI.ArcGIS.esriSystem.UID, ByVal ConfigKeyword As String) As ITable Implements IFeatureWorkspace.CreateTable
      Dim T As New Table(Name, Flds)
      Add(T)
      Return T
    End Function

    Friend Sub Add(ByVal DS As Dataset)
      If _Datasets.Exists(Function(D) String.Equals(D.BrowseName, DS.BrowseName, StringComparison.OrdinalIgnoreCase)) Then
        Throw New InvalidOperationException("The dataset already exists: " & DS.BrowseName)
      End If
      DS.Workspace = Me
      _Datasets.Add(DS)
    End Sub

    Friend Sub Remove(ByVal DS As IDataset)
      _Datasets.Remove(DS)
    End Sub

  End Class

End Namespace
