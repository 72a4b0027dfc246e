' Stand-in for the host client's data API (SAPbobsCOM): recordsets, business partners, users, user
' tables and their fields, read and written in the company's SQLite file.

''' <summary>One row of a table, as values by column name; a null reads as "" or 0 by the column's type.</summary>
Friend Class DbRow
    Friend ReadOnly Db As StubDatabase, Table As String
    Friend ReadOnly Vals As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly dicTypes As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)

    Friend Sub New(ByVal Db As StubDatabase, ByVal Table As String)
        Me.Db = Db
        Me.Table = Table
        For Each c As DataColumn In Db.Query("SELECT * FROM " & QuoteName(Table) & " LIMIT 0").Columns
            dicTypes(c.ColumnName) = c.DataType
            Vals(c.ColumnName) = Blank(Nothing, c.DataType)
        Next
        ' A new row starts with the columns' defaults (a default is a constant of the table's own DDL).
        For Each r As DataRow In Db.Query("PRAGMA table_info(" & QuoteName(Table) & ")").Rows
            If Not IsDBNull(r("dflt_value")) Then Vals(CStr(r("name"))) = Db.Query("SELECT " & CStr(r("dflt_value"))).Rows(0)(0)
        Next
    End Sub

    Friend Shared Function QuoteName(ByVal Name As String) As String
        Return """" & Name.Replace("""", "") & """"
    End Function

    Friend Shared Function Blank(ByVal Value As Object, ByVal T As Type) As Object
        If Value IsNot Nothing AndAlso Not IsDBNull(Value) Then Return Value
        Select Case Type.GetTypeCode(T)
            Case TypeCode.String, TypeCode.Object : Return ""
            Case TypeCode.DateTime : Return Nothing
        End Select
        Return 0
    End Function

    Default Friend Property Item(ByVal Name As String) As Object
        Get
            If Not Vals.ContainsKey(Name) Then Throw New Exception("Invalid field name " & Name & " in " & Table)
            Return Vals(Name)
        End Get
        Set(value As Object)
            If Not Vals.ContainsKey(Name) Then Throw New Exception("Invalid field name " & Name & " in " & Table)
            Vals(Name) = value
        End Set
    End Property

    Friend Function Load(ByVal KeyColumn As String, ByVal Key As Object) As Boolean
        Dim dt As DataTable = Db.Query("SELECT * FROM " & QuoteName(Table) & " WHERE " & QuoteName(KeyColumn) & " = ?", Key)
        If dt.Rows.Count = 0 Then Return False
        Fill(dt.Rows(0))
        Return True
    End Function

    Friend Sub Fill(ByVal Row As DataRow)
        For Each c As DataColumn In Row.Table.Columns
            Vals(c.ColumnName) = Blank(Row(c), c.DataType)
        Next
    End Sub

    ''' <summary>The value to store: "" or Nothing in a column that is not text is null.</summary>
    Private Function Param(ByVal Name As String) As Object
        Dim v As Object = Vals(Name)
        If (v Is Nothing OrElse (TypeOf v Is String AndAlso CStr(v) = "")) AndAlso dicTypes(Name) IsNot GetType(String) Then Return DBNull.Value
        Return v
    End Function

    ''' <summary>Inserts the row; an empty DocEntry gets the next number.</summary>
    Friend Sub Insert()
        If Vals.ContainsKey("DocEntry") AndAlso Val(Vals("DocEntry")) = 0 Then Vals("DocEntry") = Db.Query("SELECT IFNULL(MAX(DocEntry), 0) + 1 FROM " & QuoteName(Table)).Rows(0)(0)
        Dim lstK As List(Of String) = Vals.Keys.ToList()
        Db.Execute("INSERT INTO " & QuoteName(Table) & " (" & String.Join(", ", lstK.Select(AddressOf QuoteName)) & ") VALUES (" & String.Join(", ", lstK.Select(Function(k) "?")) & ")", lstK.Select(AddressOf Param).ToArray())
    End Sub

    ''' <summary>Writes every column of the row whose KeyColumn has this row's value; returns the rows changed.</summary>
    Friend Function Update(ByVal KeyColumn As String) As Integer
        Dim lstK As List(Of String) = Vals.Keys.ToList()
        Return Db.Execute("UPDATE " & QuoteName(Table) & " SET " & String.Join(", ", lstK.Select(Function(k) QuoteName(k) & " = ?")) & " WHERE " & QuoteName(KeyColumn) & " = ?", lstK.Select(AddressOf Param).Concat({Vals(KeyColumn)}).ToArray())
    End Function
End Class

Public Class Field
    Private ReadOnly dicVals As Dictionary(Of String, Object)
    Public ReadOnly Property Name As String

    Friend Sub New(ByVal Vals As Dictionary(Of String, Object), ByVal Name As String)
        dicVals = Vals
        Me.Name = Name
    End Sub

    Public Property Value As Object
        Get
            Return dicVals(Name)
        End Get
        Set(value As Object)
            dicVals(Name) = value
        End Set
    End Property
End Class

''' <summary>The fields of a row (those whose name starts with Prefix), by name or index.</summary>
Public Class Fields
    Private ReadOnly dicVals As Dictionary(Of String, Object), strPrefix As String

    Friend Sub New(ByVal Vals As Dictionary(Of String, Object), Optional ByVal Prefix As String = "")
        dicVals = Vals
        strPrefix = Prefix
    End Sub

    Private Function Names() As List(Of String)
        Return dicVals.Keys.Where(Function(k) k.StartsWith(strPrefix, StringComparison.OrdinalIgnoreCase)).ToList()
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Return Names().Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As Object) As Field
        Get
            Dim strName As String = If(TypeOf Index Is String, CStr(Index), Names()(CInt(Index)))
            If Not dicVals.ContainsKey(strName) OrElse Not strName.StartsWith(strPrefix, StringComparison.OrdinalIgnoreCase) Then Throw New Exception("Invalid field name " & strName)
            Return New Field(dicVals, strName)
        End Get
    End Property
End Class

''' <summary>The user fields (U_ columns) of a row.</summary>
Public Class UserFields
    Public ReadOnly Property Fields As Fields

    Friend Sub New(ByVal Row As DbRow)
        Fields = New Fields(Row.Vals, "U_")
    End Sub
End Class

Public Class Recordset
    Private ReadOnly objCompany As Company
    Private dtData As New DataTable()
    Private intPos As Integer
    Private ReadOnly dicCur As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Property Fields As Fields

    Friend Sub New(ByVal Company As Company)
        objCompany = Company
        Fields = New Fields(dicCur)
    End Sub

    ''' <summary>Runs the client's SQL (SQL Server forms are turned into SQLite) and stands on the first row.</summary>
    Public Sub DoQuery(ByVal QueryStr As String)
        Load(objCompany.Database.Query(QueryStr))
    End Sub

    Friend Sub Load(ByVal Data As DataTable)
        dtData = Data
        MoveFirst()
    End Sub

    Public ReadOnly Property RecordCount As Integer
        Get
            Return dtData.Rows.Count
        End Get
    End Property

    Public ReadOnly Property EoF As Boolean
        Get
            Return intPos >= RecordCount
        End Get
    End Property

    Public Sub MoveFirst()
        intPos = 0
        Show()
    End Sub

    Public Sub MoveNext()
        If Not EoF Then intPos += 1
        Show()
    End Sub

    Private Sub Show()
        dicCur.Clear()
        For Each c As DataColumn In dtData.Columns
            dicCur(c.ColumnName) = DbRow.Blank(If(EoF, Nothing, dtData.Rows(intPos)(c)), c.DataType)
        Next
    End Sub
End Class

Public Class SBObob
    Private ReadOnly objCompany As Company

    Friend Sub New(ByVal Company As Company)
        objCompany = Company
    End Sub

    ''' <summary>A recordset whose field 0 is the date as the client shows it (dd/mm/yyyy).</summary>
    Public Function Format_DateToString(ByVal [Date] As Date) As Recordset
        Dim rs As New Recordset(objCompany)
        ' The text is always day/month/year here, whereas the real bridge object formats the date
        ' by the company's own date settings.
        rs.Load(objCompany.Database.Query("SELECT strftime('%d/%m/%Y', ?) AS DateString", [Date].ToString("yyyy-MM-dd")))
        Return rs
    End Function
End Class

''' <summary>Business partners: rows of OCRD.</summary>
Public Class BusinessPartners
    Private ReadOnly objCompany As Company, r As DbRow
    Private blnLoaded As Boolean
    Public ReadOnly Property UserFields As UserFields

    Friend Sub New(ByVal Company As Company)
        objCompany = Company
        r = New DbRow(Company.Database, "OCRD")
        UserFields = New UserFields(r)
    End Sub

    Public Function GetByKey(ByVal CardCode As String) As Boolean
        blnLoaded = r.Load("CardCode", CardCode)
        Return blnLoaded
    End Function

    ''' <summary>Saves the partner read by GetByKey; 0 or an error code.</summary>
    Public Function Update() As Integer
        If Not blnLoaded Then Return objCompany.Fail(-10, "No business partner read to update")
        Try
            If r.Update("CardCode") = 0 Then Return objCompany.Fail(-11, "Business partner " & CardCode & " not found")
        Catch ex As Exception
            Return objCompany.Fail(-12, ex.Message)
        End Try
        Return 0
    End Function

#Region "Fields"
    ''' <summary>
    ''' CardCode and CardName are read-only in this stub, and there is no Add method. The real
    ''' BusinessPartners object lets these be set and new partners be added.
    ''' </summary>
    Public ReadOnly Property CardCode As String
        Get
            Return r("CardCode")
        End Get
    End Property
    Public ReadOnly Property CardName As String
        Get
            Return r("CardName")
        End Get
    End Property
    Public ReadOnly Property FederalTaxID As String
        Get
            Return r("LicTradNum")
        End Get
    End Property
    Public ReadOnly Property DefaultBankCode As String
        Get
            Return r("DflBankKey")
        End Get
    End Property
    Public ReadOnly Property DefaultBranch As String
        Get
            Return r("DflBranch")
        End Get
    End Property
    Public ReadOnly Property DefaultAccount As String
        Get
            Return r("DflAccount")
        End Get
    End Property
    Public Property Frozen As BoYesNoEnum
        Get
            Return If(CStr(r("frozenFor")) = "Y", BoYesNoEnum.tYES, BoYesNoEnum.tNO)
        End Get
        Set(value As BoYesNoEnum)
            r("frozenFor") = If(value = BoYesNoEnum.tYES, "Y", "N")
        End Set
    End Property
#End Region
End Class

''' <summary>Users: rows of OUSR by USERID (the user signature).</summary>
Public Class Users
    Private ReadOnly r As DbRow

    Friend Sub New(ByVal Company As Company)
        r = New DbRow(Company.Database, "OUSR")
    End Sub

    ''' <summary>
    ''' This stub only looks the user up. The row it reads is not exposed through any property,
    ''' unlike the real Users object, which offers properties such as UserCode and UserName.
    ''' </summary>
    Public Function GetByKey(ByVal UserSignature As Integer) As Boolean
        Return r.Load("USERID", UserSignature)
    End Function
End Class

Public Class UserTables
    Private ReadOnly objCompany As Company

    Friend Sub New(ByVal Company As Company)
        objCompany = Company
    End Sub

    ''' <summary>The user table "@Name"; throws when there is none.</summary>
    Default Public ReadOnly Property Item(ByVal Index As Object) As UserTable
        Get
            Return New UserTable(objCompany, CStr(Index).TrimStart("@"c))
        End Get
    End Property
End Class

''' <summary>Rows of a user table by Code.</summary>
Public Class UserTable
    Private ReadOnly objCompany As Company, r As DbRow
    Public ReadOnly Property UserFields As UserFields

    Friend Sub New(ByVal Company As Company, ByVal Name As String)
        objCompany = Company
        If Not Company.Database.TableExists("@" & Name) Then Throw New Exception("User table @" & Name & " not found")
        r = New DbRow(Company.Database, "@" & Name)
        UserFields = New UserFields(r)
    End Sub

    Public Property Code As String
        Get
            Return r("Code")
        End Get
        Set(value As String)
            r("Code") = value
        End Set
    End Property

    Public Property Name As String
        Get
            Return r("Name")
        End Get
        Set(value As String)
            r("Name") = value
        End Set
    End Property

    Public Function GetByKey(ByVal Code As String) As Boolean
        Return r.Load("Code", Code)
    End Function

    Public Function Add() As Integer
        If Code = "" Then Return objCompany.Fail(-20, "Code is missing")
        Try
            r.Insert()
        Catch ex As Exception
            Return objCompany.Fail(-21, ex.Message)
        End Try
        Return 0
    End Function
End Class
