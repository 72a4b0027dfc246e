' Stand-in for the host client's data API (SAPbobsCOM): the general service of a user object, over
' the object's header table and child tables as registered in OUDO and UDO1. A MasterData record is
' its header row by Code with child rows by Code and LineId 1..n (a Document's by DocEntry).

Public Class GeneralDataParams
    Private ReadOnly dicProps As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    Public Sub SetProperty(ByVal Name As String, ByVal Value As Object)
        dicProps(Name) = Value
    End Sub

    Public Function GetProperty(ByVal Name As String) As Object
        If Not dicProps.ContainsKey(Name) Then Throw New Exception("Property " & Name & " is not set")
        Return dicProps(Name)
    End Function
End Class

''' <summary>A header or line of a user object's record: one row of its table, with its child lines.</summary>
Public Class GeneralData
    Friend ReadOnly Row As DbRow
    Friend ReadOnly Children As New List(Of GeneralDataCollection)

    Friend Sub New(ByVal Row As DbRow)
        Me.Row = Row
    End Sub

    Public Sub SetProperty(ByVal Name As String, ByVal Value As Object)
        Row(Name) = Value
    End Sub

    Public Function GetProperty(ByVal Name As String) As Object
        Return Row(Name)
    End Function

    ''' <summary>The lines of the child table with that object name (or table name).</summary>
    Public Function Child(ByVal Name As String) As GeneralDataCollection
        Dim col = Children.FirstOrDefault(Function(c) String.Equals(c.ObjectName, Name, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(c.Table, "@" & Name.TrimStart("@"c), StringComparison.OrdinalIgnoreCase))
        If col Is Nothing Then Throw New Exception("Child " & Name & " not found")
        Return col
    End Function
End Class

Public Class GeneralDataCollection
    Private ReadOnly objDb As StubDatabase
    Friend ReadOnly ObjectName As String, Table As String
    Private ReadOnly lstLines As New List(Of GeneralData)

    Friend Sub New(ByVal Db As StubDatabase, ByVal ObjectName As String, ByVal Table As String)
        objDb = Db
        Me.ObjectName = ObjectName
        Me.Table = Table
    End Sub

    ''' <summary>
    ''' Lines can only be added in this stub. The real GeneralDataCollection also has Remove.
    ''' </summary>
    Public Function Add() As GeneralData
        lstLines.Add(New GeneralData(New DbRow(objDb, Table)))
        Return lstLines.Last()
    End Function

    Default Public ReadOnly Property Item(ByVal Index As Object) As GeneralData
        Get
            Return lstLines(CInt(Index))
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return lstLines.Count
        End Get
    End Property
End Class

Public Class GeneralService
    Private ReadOnly objDb As StubDatabase
    Private ReadOnly strTable As String, strKey As String
    Private ReadOnly lstChildren As New List(Of String())

    Friend Sub New(ByVal Db As StubDatabase, ByVal Code As String)
        objDb = Db
        Dim dt As DataTable = Db.Query("SELECT TableName, ObjectType FROM OUDO WHERE Code = ?", Code)
        If dt.Rows.Count = 0 Then Throw New Exception("User object " & Code & " not found")
        strTable = "@" & dt.Rows(0)(0).ToString()
        strKey = If(dt.Rows(0)(1).ToString() = BoUDOObjType.boud_Document.ToString(), "DocEntry", "Code")
        For Each r As DataRow In Db.Query("SELECT ObjectName, TableName FROM UDO1 WHERE Code = ?", Code).Rows
            lstChildren.Add(New String() {r(0).ToString(), "@" & r(1).ToString()})
        Next
    End Sub

    Public Function GetDataInterface(ByVal DataInterface As BoGeneralServiceDataInterfaces) As Object
        If DataInterface = BoGeneralServiceDataInterfaces.gsGeneralDataParams Then Return New GeneralDataParams()
        Return NewData()
    End Function

    Private Function NewData() As GeneralData
        Dim gd As New GeneralData(New DbRow(objDb, strTable))
        For Each c In lstChildren
            gd.Children.Add(New GeneralDataCollection(objDb, c(0), c(1)))
        Next
        Return gd
    End Function

    Public Function Add(ByVal Data As GeneralData) As GeneralDataParams
        If strKey = "Code" AndAlso CStr(Data.Row("Code")) = "" Then Throw New Exception("Code is missing")
        Data.Row.Insert()
        SaveLines(Data)
        Dim p As New GeneralDataParams()
        p.SetProperty(strKey, Data.Row(strKey))
        Return p
    End Function

    ''' <summary>Saves the header and rewrites the child lines.</summary>
    Public Sub Update(ByVal Data As GeneralData)
        If Data.Row.Update(strKey) = 0 Then Throw New Exception("No matching records found")
        SaveLines(Data)
    End Sub

    Public Function GetByParams(ByVal Params As GeneralDataParams) As GeneralData
        Dim gd As GeneralData = NewData()
        Dim objKey As Object = Params.GetProperty(strKey)
        If Not gd.Row.Load(strKey, objKey) Then Throw New Exception("No matching records found")
        For Each col In gd.Children
            For Each r As DataRow In objDb.Query("SELECT * FROM " & DbRow.QuoteName(col.Table) & " WHERE " & strKey & " = ? ORDER BY LineId", objKey).Rows
                col.Add().Row.Fill(r)
            Next
        Next
        Return gd
    End Function

    Private Sub SaveLines(ByVal Data As GeneralData)
        Dim objKey As Object = Data.Row(strKey)
        For Each col In Data.Children
            objDb.Execute("DELETE FROM " & DbRow.QuoteName(col.Table) & " WHERE " & strKey & " = ?", objKey)
            For i As Integer = 0 To col.Count - 1
                col.Item(i).Row(strKey) = objKey
                col.Item(i).Row("LineId") = i + 1
                col.Item(i).Row.Insert()
            Next
        Next
    End Sub
End Class
