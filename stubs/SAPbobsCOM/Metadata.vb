' Stand-in for the host client's data API (SAPbobsCOM): user tables, fields and objects metadata.
' User tables are SQLite tables "@NAME" listed in OUTB (TableName, Descr, ObjectType = BoUTBTableType name);
' user objects are listed in OUDO (Code, Name, TableName, ObjectType = BoUDOObjType name) with their
' child tables in UDO1 (Code, ObjectName, TableName). Table names are kept there without "@".
Imports System.Text.RegularExpressions

Public Class UserTablesMD
    Private ReadOnly objCompany As Company
    Public Property TableName As String = ""
    Public Property TableDescription As String = ""
    Public Property TableType As BoUTBTableType = BoUTBTableType.bott_NoObject

    Friend Sub New(ByVal Company As Company)
        objCompany = Company
    End Sub

    Public Function GetByKey(ByVal TableName As String) As Boolean
        Dim dt As DataTable = objCompany.Database.Query("SELECT TableName, Descr, ObjectType FROM OUTB WHERE TableName = ?", TableName.TrimStart("@"c))
        If dt.Rows.Count = 0 Then Return False
        Me.TableName = dt.Rows(0)(0)
        TableDescription = dt.Rows(0)(1).ToString()
        TableType = [Enum].Parse(GetType(BoUTBTableType), dt.Rows(0)(2))
        Return True
    End Function

    ''' <summary>Creates table "@TableName" with the columns of its type and lists it in OUTB.</summary>
    Public Function Add() As Integer
        Dim strName As String = TableName.TrimStart("@"c)
        If Not Regex.IsMatch(strName, "^\w+$") Then Return objCompany.Fail(-30, "Invalid table name " & TableName)
        If objCompany.Database.TableExists("@" & strName) Then Return objCompany.Fail(-31, "Table @" & strName & " already exists")
        Dim strCols As String = "Code TEXT PRIMARY KEY, Name TEXT"
        Select Case TableType
            Case BoUTBTableType.bott_MasterData : strCols &= ", DocEntry INTEGER"
            Case BoUTBTableType.bott_MasterDataLines : strCols = "Code TEXT, LineId INTEGER, PRIMARY KEY (Code, LineId)"
            Case BoUTBTableType.bott_Document : strCols = "DocEntry INTEGER PRIMARY KEY, DocNum INTEGER"
            Case BoUTBTableType.bott_DocumentLines : strCols = "DocEntry INTEGER, LineId INTEGER, PRIMARY KEY (DocEntry, LineId)"
        End Select
        objCompany.Database.Execute("CREATE TABLE " & DbRow.QuoteName("@" & strName) & " (" & strCols & ")")
        objCompany.Database.Execute("INSERT INTO OUTB (TableName, Descr, ObjectType) VALUES (?, ?, ?)", strName, TableDescription, TableType.ToString())
        Return 0
    End Function

    ''' <summary>Saves the description.</summary>
    Public Function Update() As Integer
        If objCompany.Database.Execute("UPDATE OUTB SET Descr = ? WHERE TableName = ?", TableDescription, TableName.TrimStart("@"c)) = 0 Then Return objCompany.Fail(-32, "Table " & TableName & " not found")
        Return 0
    End Function
End Class

''' <summary>Valid values of a field being defined: the current entry; Add starts the next.</summary>
Public Class ValidValuesMD
    Public Property Value As String = ""
    Public Property Description As String = ""

    Public Sub Add()
        Value = ""
        Description = ""
    End Sub
End Class

''' <summary>A user field: column U_Name of a user table "@TableName" or of a client table (e.g. OCRD).</summary>
Public Class UserFieldsMD
    Private ReadOnly objCompany As Company
    Public Property TableName As String = ""
    Public Property Name As String = ""
    Public Property Description As String = ""
    Public Property Type As BoFieldTypes = BoFieldTypes.db_Alpha
    Public Property SubType As BoFldSubTypes = BoFldSubTypes.st_None
    Public Property Size As Integer
    Public Property EditSize As Integer
    Public Property Mandatory As BoYesNoEnum = BoYesNoEnum.tNO
    Public Property DefaultValue As String = ""
    Public Property LinkedTable As String = ""
    Public ReadOnly Property ValidValues As New ValidValuesMD()

    Friend Sub New(ByVal Company As Company)
        objCompany = Company
    End Sub

    ''' <summary>Adds the column (numbers NUMERIC, dates DATE, else TEXT); an existing one fails.</summary>
    Public Function Add() As Integer
        Dim db As StubDatabase = objCompany.Database
        Dim strTable As String = TableName.TrimStart("@"c)
        If db.TableExists("@" & strTable) Then strTable = "@" & strTable
        If Not db.TableExists(strTable) Then Return objCompany.Fail(-40, "Table " & TableName & " not found")
        If Not Regex.IsMatch(Name, "^\w+$") Then Return objCompany.Fail(-41, "Invalid field name " & Name)
        If db.Columns(strTable).Contains("U_" & Name, StringComparer.OrdinalIgnoreCase) Then Return objCompany.Fail(-42, "Field U_" & Name & " already exists in " & strTable)
        Dim strType As String = If(Type = BoFieldTypes.db_Numeric OrElse Type = BoFieldTypes.db_Float, "NUMERIC", If(Type = BoFieldTypes.db_Date, "DATE", "TEXT"))
        db.Execute("ALTER TABLE " & DbRow.QuoteName(strTable) & " ADD COLUMN " & DbRow.QuoteName("U_" & Name) & " " & strType)
        Return 0
    End Function
End Class

''' <summary>Child tables of a user object being defined: the current entry; Add keeps it and starts the next.</summary>
Public Class UserObjectMD_ChildTables
    Private ReadOnly lstDone As New List(Of String())
    Public Property ObjectName As String = ""
    Public Property TableName As String = ""
    Public Property LogTableName As String = ""

    Public Sub Add()
        lstDone.Add(New String() {ObjectName, TableName})
        ObjectName = ""
        TableName = ""
        LogTableName = ""
    End Sub

    ''' <summary>Object name and table name of each entry that names a table.</summary>
    Friend Function Entries() As List(Of String())
        Return lstDone.Concat({New String() {ObjectName, TableName}}).Where(Function(c) c(1) <> "").ToList()
    End Function
End Class

Public Class UserObjectsMD
    Private ReadOnly objCompany As Company
    Public Property Code As String = ""
    Public Property Name As String = ""
    Public Property TableName As String = ""
    Public Property LogTableName As String = ""
    Public Property ObjectType As BoUDOObjType = BoUDOObjType.boud_MasterData
    Public Property ManageSeries As BoYesNoEnum
    Public Property CanLog As BoYesNoEnum
    Public Property CanCancel As BoYesNoEnum
    Public Property CanClose As BoYesNoEnum
    Public Property CanDelete As BoYesNoEnum
    Public Property CanArchive As BoYesNoEnum
    Public Property CanCreateDefaultForm As BoYesNoEnum
    Public Property CanFind As BoYesNoEnum
    Public Property CanYearTransfer As BoYesNoEnum
    Public ReadOnly Property ChildTables As New UserObjectMD_ChildTables()

    Friend Sub New(ByVal Company As Company)
        objCompany = Company
    End Sub

    Public Function GetByKey(ByVal ObjectCode As String) As Boolean
        Return objCompany.Database.Query("SELECT Code FROM OUDO WHERE Code = ?", ObjectCode).Rows.Count > 0
    End Function

    ''' <summary>Registers the object over its user table and child tables (OUDO, UDO1).</summary>
    Public Function Add() As Integer
        Dim db As StubDatabase = objCompany.Database
        If Code = "" Then Return objCompany.Fail(-50, "Object code is missing")
        If db.Query("SELECT Code FROM OUDO WHERE Code = ?", Code).Rows.Count > 0 Then Return objCompany.Fail(-51, "Object " & Code & " already exists")
        Dim lstChildren = ChildTables.Entries()
        For Each strTable In lstChildren.Select(Function(c) c(1)).Concat({TableName})
            If Not db.TableExists("@" & strTable.TrimStart("@"c)) Then Return objCompany.Fail(-52, "User table @" & strTable.TrimStart("@"c) & " not found")
        Next
        db.Execute("INSERT INTO OUDO (Code, Name, TableName, ObjectType) VALUES (?, ?, ?, ?)", Code, Name, TableName.TrimStart("@"c), ObjectType.ToString())
        For Each c In lstChildren
            db.Execute("INSERT INTO UDO1 (Code, ObjectName, TableName) VALUES (?, ?, ?)", Code, If(c(0) = "", c(1), c(0)), c(1).TrimStart("@"c))
        Next
        Return 0
    End Function
End Class
