' Stand-in of the host client's UI API (SAPbouiCOM): a form's data sources (user, database, data tables) and
' its choose-from-lists, over the company database of the data API stand-in (StubDatabase).
Imports System.Globalization

Public Class DataSources
    Public ReadOnly UserDataSources As New UserDataSources, DBDataSources As New DBDataSources, DataTables As New DataTables

    Friend Sub New(f As Form)
        DBDataSources.objApp = f.objApp : DataTables.objApp = f.objApp
    End Sub
End Class

Public Class UserDataSources
    Inherits StubList(Of UserDataSource)

    Friend Overrides Function KeyOf(x As UserDataSource) As String
        Return x.UID
    End Function

    Public Function Add(UID As String, DataType As BoDataType, Optional Length As Integer = 0) As UserDataSource
        Return Put(New UserDataSource With {.UID = UID, .DataType = DataType, .Length = Length})
    End Function
End Class

Public Class UserDataSource
    Public UID As String, DataType As BoDataType, Length As Integer, Value As String = ""

    Public Property ValueEx As String
        Get
            Return Value
        End Get
        Set(v As String)
            Value = v
        End Set
    End Property
End Class

Public Class DBDataSources
    Inherits StubList(Of DBDataSource)
    Friend objApp As Application

    Friend Overrides Function KeyOf(x As DBDataSource) As String
        Return x.TableName
    End Function

    Public Function Add(TableName As String) As DBDataSource
        Dim db = objApp.Db
        Return Put(New DBDataSource With {.TableName = TableName, .cols = If(db.TableExists(TableName), db.Columns(TableName), New List(Of String))})
    End Function
End Class

''' <summary>Records of one table as text (dates as yyyyMMdd), loaded and saved by the form.</summary>
Public Class DBDataSource
    Public TableName As String, Offset As Integer
    Friend cols As List(Of String), rows As New List(Of Dictionary(Of String, String)), orig As New List(Of Dictionary(Of String, String))

    Public ReadOnly Property Size As Integer
        Get
            Return rows.Count
        End Get
    End Property

    Private Function Field(Index As Object) As String
        If Not TypeOf Index Is String Then Return cols(CInt(Index))
        Dim c = cols.Find(Function(x) String.Equals(x, CStr(Index), StringComparison.OrdinalIgnoreCase))
        If c Is Nothing Then Throw New Exception("Field " & Index & " not found in " & TableName)
        Return c
    End Function

    Public Function GetValue(Index As Object, RecordNumber As Integer) As String
        Return rows(RecordNumber)(Field(Index))
    End Function

    Public Sub SetValue(Index As Object, RecordNumber As Integer, NewVal As String)
        rows(RecordNumber)(Field(Index)) = If(NewVal, "")
    End Sub

    Public Sub Clear()
        rows.Clear() : Offset = 0
    End Sub

    Public Sub InsertRecord(RecordNumber As Integer)
        rows.Insert(Math.Min(RecordNumber, rows.Count), cols.ToDictionary(Function(c) c, Function(c) "", StringComparer.OrdinalIgnoreCase))
    End Sub

    Friend Sub Fill(dt As System.Data.DataTable)
        Clear()
        For Each r As DataRow In dt.Rows
            rows.Add(cols.ToDictionary(Function(c) c, Function(c) If(Not dt.Columns.Contains(c), "", If(TypeOf r(c) Is Date,
                CDate(r(c)).ToString("yyyyMMdd"), Convert.ToString(r(c), CultureInfo.InvariantCulture))), StringComparer.OrdinalIgnoreCase))
        Next
        Keep()
    End Sub

    ''' <summary>Remembers the values as loaded, so an update writes only the changed fields.</summary>
    Friend Sub Keep()
        orig = rows.Select(Function(r) New Dictionary(Of String, String)(r, StringComparer.OrdinalIgnoreCase)).ToList()
    End Sub
End Class

Public Class DataTables
    Inherits StubList(Of DataTable)
    Friend objApp As Application

    Friend Overrides Function KeyOf(x As DataTable) As String
        Return x.UniqueID
    End Function

    Public Function Add(UID As String) As DataTable
        Return Put(New DataTable(objApp, UID))
    End Function
End Class

Public Class DataTable
    Private objApp As Application
    Public ReadOnly UniqueID As String, Columns As DataColumns, Rows As DataRows
    Friend dt As New System.Data.DataTable

    Friend Sub New(App As Application, UID As String)
        objApp = App : UniqueID = UID : Columns = New DataColumns With {.objDt = Me} : Rows = New DataRows With {.objDt = Me}
    End Sub

    Public Sub ExecuteQuery(QueryStr As String)
        dt = objApp.Db.Query(QueryStr)
    End Sub

    Friend Function Col(Column As Object) As System.Data.DataColumn
        Dim c = If(TypeOf Column Is String, dt.Columns(CStr(Column)), If(CInt(Column) < dt.Columns.Count, dt.Columns(CInt(Column)), Nothing))
        If c Is Nothing Then Throw New Exception("Data table " & UniqueID & ": no column " & CStr(Column))
        Return c
    End Function

    Public Function GetValue(Column As Object, rowIndex As Integer) As Object
        Dim c = Col(Column), v = dt.Rows(rowIndex)(c)
        Return If(Not IsDBNull(v), v, If(c.DataType Is GetType(String) OrElse c.DataType Is GetType(Object), CObj(""), 0))
    End Function

    Public Sub SetValue(Column As Object, rowIndex As Integer, Value As Object)
        Dim c = Col(Column)
        dt.Rows(rowIndex)(c) = If(Value Is Nothing OrElse (TypeOf Value Is String AndAlso Value = "" AndAlso c.DataType IsNot GetType(String)),
            DBNull.Value, Convert.ChangeType(Value, c.DataType, CultureInfo.InvariantCulture))
    End Sub

    Friend Function Show(r As Integer) As String
        Return String.Join(" | ", dt.Columns.Cast(Of System.Data.DataColumn).Select(Function(c) Convert.ToString(GetValue(c.ColumnName, r), CultureInfo.InvariantCulture)))
    End Function
End Class

Public Class DataColumns
    Friend objDt As DataTable

    Public ReadOnly Property Count As Integer
        Get
            Return objDt.dt.Columns.Count
        End Get
    End Property

    ''' <summary>
    ''' MaxLength is ignored, so a text column here takes strings of any length, whereas the library
    ''' limits the column to it. ft_NotDefined, ft_AlphaNumeric and ft_Text all become String
    ''' columns.
    ''' </summary>
    Public Sub Add(UID As String, ColFieldType As BoFieldsType, Optional MaxLength As Integer = 0)
        Dim t As Type = GetType(String)
        Select Case ColFieldType
            Case BoFieldsType.ft_Integer, BoFieldsType.ft_ShortNumber : t = GetType(Integer)
            Case BoFieldsType.ft_Float To BoFieldsType.ft_Percent : t = GetType(Double)
            Case BoFieldsType.ft_Date : t = GetType(Date)
        End Select
        objDt.dt.Columns.Add(UID, t)
    End Sub
End Class

Public Class DataRows
    Friend objDt As DataTable

    Public ReadOnly Property Count As Integer
        Get
            Return objDt.dt.Rows.Count
        End Get
    End Property

    Public Sub Add(Optional Count As Integer = 1)
        For i As Integer = 1 To Count : objDt.dt.Rows.Add(objDt.dt.NewRow()) : Next
    End Sub

    Public Sub Remove(RowIndex As Integer)
        objDt.dt.Rows.RemoveAt(RowIndex)
    End Sub

    Public Sub Clear()
        objDt.dt.Rows.Clear()
    End Sub
End Class

#Region "Choose from lists"
Public Class ChooseFromLists
    Inherits StubList(Of ChooseFromList)

    Friend Overrides Function KeyOf(x As ChooseFromList) As String
        Return x.UniqueID
    End Function
End Class

''' <summary>A list over business partners (object type 2, OCRD), one row picked.</summary>
Public Class ChooseFromList
    Public UniqueID, ObjectType As String
    Private objConds As New Conditions

    Public Function GetConditions() As Conditions
        Return objConds.Copy()
    End Function

    Public Sub SetConditions(Optional Conditions As Conditions = Nothing)
        objConds = If(Conditions Is Nothing, New Conditions, Conditions.Copy())
    End Sub

    ''' <summary>The partner with this key if the conditions (each an equality, joined by AND) let it through.</summary>
    Friend Function Pick(App As Application, Key As String) As DataTable
        ' Only object type 2 is served, while the library's choose-from-lists cover many object
        ' types; any other type throws here.
        If ObjectType <> "2" Then Throw New Exception("Unknown object type " & ObjectType & " in " & UniqueID)
        Dim db = App.Db, cols = db.Columns("OCRD"), vals As New List(Of Object) From {Key}
        ' Operation is never read here: every condition counts as an equality and all are joined
        ' with AND. In the library, each condition applies its own operation and carries an AND/OR
        ' relationship to the next one.
        For Each c In objConds.lst
            If Not cols.Contains(c.Alias, StringComparer.OrdinalIgnoreCase) Then Throw New Exception("Invalid condition alias " & c.Alias)
            vals.Add(c.CondVal)
        Next
        Dim strW = String.Join(" AND ", objConds.lst.Select(Function(c) New String("("c, c.BracketOpenNum) & """" & c.Alias & """ = ?" & New String(")"c, c.BracketCloseNum)))
        Dim q = db.Query("SELECT * FROM OCRD WHERE CardCode = ?" & If(strW = "", "", " AND (" & strW & ")"), vals.ToArray())
        If q.Rows.Count = 0 Then
            If Key <> "" Then Application.Say("[not in the list " & UniqueID & ": " & Key & "]")
            Return Nothing
        End If
        Return New DataTable(App, UniqueID) With {.dt = q}
    End Function
End Class

Public Class Conditions
    Inherits StubList(Of Condition)

    Friend Overrides Function KeyOf(x As Condition) As String
        Return x.Alias
    End Function

    Public Function Add() As Condition
        lst.Add(New Condition)
        Return lst(lst.Count - 1)
    End Function

    Friend Function Copy() As Conditions
        Return New Conditions With {.lst = lst.Select(Function(c) CType(c.Copy(), Condition)).ToList()}
    End Function
End Class

Public Class Condition
    Public [Alias] As String = "", CondVal As String = "", Operation As BoConditionOperation = BoConditionOperation.co_EQUAL
    Public BracketOpenNum, BracketCloseNum As Integer

    Friend Function Copy() As Object
        Return MemberwiseClone()
    End Function
End Class
#End Region
