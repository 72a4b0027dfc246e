Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports ELVATIAService
Imports Xunit

' The add-on's classes keep their state in shared members, so tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One test's world: a fresh company database seeded from stubs/seed.sql and the ELVATIA service
''' stand-in on a free port. Run plays a session through the add-on's own exe, as the client starts it.
''' </summary>
Public Class AddOnHost
    Implements IDisposable

    Public ReadOnly DbFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".db")
    Public ReadOnly Url As String
    Public ReadOnly Company As New SAPbobsCOM.Company
    Private ReadOnly objServer As ELVATIAServer

    Public Sub New()
        Dim objTcp As New TcpListener(IPAddress.Loopback, 0)
        objTcp.Start()
        Dim intPort As Integer = CType(objTcp.LocalEndpoint, IPEndPoint).Port
        objTcp.Stop()
        Url = "http://127.0.0.1:" & intPort & "/"
        objServer = New ELVATIAServer(intPort, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ELVATIAData.xml"))
        Company.CompanyDB = DbFile
        Company.UserName = "manager"
        Company.Connect()
    End Sub

    ''' <summary>Builds the add-on's schema, points its settings at the service and loads them.</summary>
    Public Sub BuildSchema()
        Assert.True(ELVATIAAddOn.BDIDBBuilder.BuildDBSchema(Company))
        Company.Database.Execute("UPDATE [@COR_ELVATIA_SETTINGS] SET U_SrvAddr = ?", Url)
        SBOBDIBusinessLogic.BusinessLogic.SBOCompany = Company
    End Sub

    Public Function Value(ByVal Sql As String, ParamArray Values() As Object) As String
        Return Company.Database.Query(Sql, Values).Rows(0)(0).ToString()
    End Function

    ''' <summary>Runs ELVATIAAddOn.exe on a session of these lines and gives what it printed.</summary>
    Public Function Run(ParamArray Lines() As String) As String
        Dim strSession As String = DbFile & ".session"
        File.WriteAllLines(strSession, {"company " & DbFile}.Concat(Lines))
        Dim objStart As New ProcessStartInfo("mono", "ELVATIAAddOn.exe """ & strSession & """") With {
            .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory, .UseShellExecute = False, .RedirectStandardOutput = True}
        objStart.EnvironmentVariables("ELVATIA_URL") = Url
        Using objProcess As Process = Process.Start(objStart)
            Dim strOut As String = objProcess.StandardOutput.ReadToEnd()
            Assert.True(objProcess.WaitForExit(60000))
            Return strOut
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        objServer.Dispose()
    End Sub
End Class
