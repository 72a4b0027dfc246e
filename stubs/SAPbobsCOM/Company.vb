' Stand-in for the host client's data API (SAPbobsCOM): the company connection and the enums the
' add-on uses. The company database is a SQLite file (see StubDatabase); a new file is made from the
' seed script seed.sql beside this assembly (or the one named by env ELVATIA_SEED).
Imports System.IO

#Region "Enums"
Public Enum BoObjectTypes
    oBusinessPartners
    oUsers
    BoRecordset
    BoBridge
    oUserTables
    oUserFields
    oUserObjectsMD
End Enum
Public Enum BoYesNoEnum
    tNO = 0
    tYES = 1
End Enum
Public Enum BoUTBTableType
    bott_NoObject
    bott_MasterData
    bott_MasterDataLines
    bott_Document
    bott_DocumentLines
End Enum
Public Enum BoFieldTypes
    db_Alpha
    db_Memo
    db_Numeric
    db_Date
    db_Float
End Enum
Public Enum BoFldSubTypes
    st_None
    st_Quantity
    st_Price
    st_Sum
End Enum
Public Enum BoUDOObjType ' non-zero: 003's SBOFormBasicObjectType has None = 0 beside them
    boud_Document = 1
    boud_MasterData = 2
End Enum
Public Enum BoGeneralServiceDataInterfaces
    gsGeneralData
    gsGeneralDataParams
End Enum
#End Region

''' <summary>A connection to the company database file CompanyDB as user UserName (OUSR.USER_CODE).</summary>
Public Class Company
    Private objDb As StubDatabase
    Private strCookie As String = ""
    Private strErr As String = ""

    Public Property CompanyDB As String = ""
    Public Property UserName As String = ""
    Public ReadOnly Property Connected As Boolean
    ''' <summary>OUSR.USERID of the connected user.</summary>
    Public ReadOnly Property UserSignature As Integer

    ''' <summary>Stand-in plumbing: the database of this connection, for the UI API stand-in.</summary>
    Public ReadOnly Property Database As StubDatabase
        Get
            If objDb Is Nothing Then Throw New InvalidOperationException("The company is not connected")
            Return objDb
        End Get
    End Property

    ''' <summary>Opens CompanyDB (made from the seed script when the file does not exist) and logs UserName in.</summary>
    Public Function Connect() As Integer
        If CompanyDB = "" Then Return Fail(-1, "No company database given")
        If Not File.Exists(CompanyDB) Then
            Dim strSeed As String = If(Environment.GetEnvironmentVariable("ELVATIA_SEED"), Path.Combine(Path.GetDirectoryName(GetType(Company).Assembly.Location), "seed.sql"))
            If Not File.Exists(strSeed) Then Return Fail(-2, "Company database " & CompanyDB & " not found, nor the seed script " & strSeed)
            Try
                Call New StubDatabase(CompanyDB).Execute(File.ReadAllText(strSeed))
            Catch ex As Exception
                File.Delete(CompanyDB)
                Return Fail(-3, "Seeding " & CompanyDB & " failed: " & ex.Message)
            End Try
        End If
        Dim db As New StubDatabase(CompanyDB)
        Dim dt As DataTable = db.Query("SELECT USERID FROM OUSR WHERE USER_CODE = ?", UserName)
        If dt.Rows.Count = 0 Then Return Fail(-4, "Unknown user name " & UserName)
        objDb = db
        _UserSignature = CInt(dt.Rows(0)(0))
        _Connected = True
        Return 0
    End Function

    Public Sub Disconnect()
        _Connected = False
        objDb = Nothing
    End Sub

    ''' <summary>A fresh cookie that this company keeps for SetSboLoginContext.</summary>
    Public Function GetContextCookie() As String
        strCookie = Guid.NewGuid().ToString("N")
        Return strCookie
    End Function

    ''' <summary>Takes "cookie;CompanyDB;UserName" (from the UI API); refused unless the cookie is this company's.</summary>
    Public Function SetSboLoginContext(ByVal Context As String) As Integer
        Dim intA As Integer = Context.IndexOf(";"c), intB As Integer = Context.LastIndexOf(";"c)
        If strCookie = "" OrElse intA <= 0 OrElse intB <= intA OrElse Context.Substring(0, intA) <> strCookie Then Return Fail(-5, "Invalid login context")
        Dim strDB As String = Context.Substring(intA + 1, intB - intA - 1)
        If Not File.Exists(strDB) Then Return Fail(-6, "Company database " & strDB & " not found")
        CompanyDB = strDB
        UserName = Context.Substring(intB + 1)
        Return 0
    End Function

    Public Function GetBusinessObject(ByVal Object_Type As BoObjectTypes) As Object
        Select Case Object_Type
            Case BoObjectTypes.oBusinessPartners : Return New BusinessPartners(Me)
            Case BoObjectTypes.oUsers : Return New Users(Me)
            Case BoObjectTypes.BoRecordset : Return New Recordset(Me)
            Case BoObjectTypes.BoBridge : Return New SBObob(Me)
            Case BoObjectTypes.oUserTables : Return New UserTablesMD(Me)
            Case BoObjectTypes.oUserFields : Return New UserFieldsMD(Me)
            Case BoObjectTypes.oUserObjectsMD : Return New UserObjectsMD(Me)
        End Select
        Throw New NotSupportedException("Business object " & Object_Type.ToString)
    End Function

    Public ReadOnly Property UserTables As UserTables
        Get
            Return New UserTables(Me)
        End Get
    End Property

    Public Function GetCompanyService() As CompanyService
        Return New CompanyService(Me)
    End Function

    Public Function GetLastErrorDescription() As String
        Return strErr
    End Function

    ''' <summary>Keeps the error for GetLastErrorDescription and returns its code.</summary>
    Friend Function Fail(ByVal Code As Integer, ByVal Description As String) As Integer
        strErr = Description
        Return Code
    End Function
End Class

Public Class CompanyService
    Private ReadOnly objCompany As Company

    Friend Sub New(ByVal Company As Company)
        objCompany = Company
    End Sub

    ''' <summary>The service of the user object registered under Code (OUDO).</summary>
    Public Function GetGeneralService(ByVal ServiceCode As String) As GeneralService
        Return New GeneralService(objCompany.Database, ServiceCode)
    End Function
End Class
