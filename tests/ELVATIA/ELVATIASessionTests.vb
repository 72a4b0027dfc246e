Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports ELVATIA
Imports ELVATIAService
Imports Xunit

''' <summary>
''' ELVATIASession against the service stand-in (stubs/ELVATIAService), hosted in-process on a free port.
''' </summary>
Public Class ELVATIASessionTests
    ''' <summary>
    ''' Binding to port 0 lets the system pick a free loopback port. The port is read and released
    ''' at once, so the server can take it next.
    ''' </summary>
    Private Shared Function FreeUrl() As String
        Dim objTcp As New TcpListener(IPAddress.Loopback, 0)
        objTcp.Start()
        Dim intPort As Integer = CType(objTcp.LocalEndpoint, IPEndPoint).Port
        objTcp.Stop()
        Return "http://127.0.0.1:" & intPort & "/"
    End Function

    ''' <summary>
    ''' The server reads ELVATIAData.xml from the test output folder and is disposed as soon as
    ''' GetInfo returns, so each query gets a server of its own.
    ''' </summary>
    Private Shared Function Query(objID As ELVATIAInfo.ELVATIAIdentityInfo, ParamArray eServices() As ELVATIASession.ELVATIAServiceTypes) As ELVATIAInfo
        Dim strUrl As String = FreeUrl()
        Using New ELVATIAServer(New Uri(strUrl).Port, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ELVATIAData.xml"))
            Return New ELVATIASession(strUrl).GetInfo(objID, eServices)
        End Using
    End Function

    ''' <summary>
    ''' Every member of ELVATIAServiceTypes, so one GetInfo call asks for all services at once.
    ''' </summary>
    Private Shared ReadOnly ALL() As ELVATIASession.ELVATIAServiceTypes = CType([Enum].GetValues(GetType(ELVATIASession.ELVATIAServiceTypes)), ELVATIASession.ELVATIAServiceTypes())

    <Fact>
    Public Sub KnownCompanyGivesItsReport()
        Dim objInfo = Query(New ELVATIAInfo.ELVATIAIdentityInfo(ELVATIAInfo.IDTypes.itCompID, "522222222", "IL"), ALL)
        Assert.True(objInfo.Valid, objInfo.ErrorMsg)
        ' The expected validity is computed from the day the test runs: today plus 30 days.
        Assert.Equal(Date.Today.AddDays(30), objInfo.ValidDate)
        Assert.Equal(4, objInfo.FinanceInfo.RecomCode)
        Assert.Equal(8, objInfo.FinanceInfo.CalcGrade)
        Assert.Equal({"1", "2", "3", "4"}, objInfo.FinanceInfo.RedLights.Select(Function(r) r.RLType).ToArray())
        Assert.Equal(#5/2/2026#, objInfo.FinanceInfo.RedLights(0).RLDate)
        Assert.Equal(8, objInfo.DirInfo.DirCode)
        Assert.Equal(4, objInfo.DirInfo.RedLightsGrade)
        Assert.Equal(20000D, objInfo.ObligeInfo.Oblige)
        Assert.Equal(2, CInt(objInfo.BankInfo.IsLimited))
    End Sub

    <Fact>
    Public Sub BankAccountReplyKeepsItsBankBranchAndAccount()
        Dim objInfo = Query(New ELVATIAInfo.ELVATIAIdentityInfo(ELVATIAInfo.IDTypes.itBankAccount, "10", "800", "654321", "IL"), ELVATIASession.ELVATIAServiceTypes.bstBankAccountInfo)
        Assert.True(objInfo.Valid, objInfo.ErrorMsg)
        ' The reply's identity must carry back all three parts of the request unchanged.
        Assert.Equal({"10", "800", "654321"}, {objInfo.IdentityInfo.BankID, objInfo.IdentityInfo.BankBranch, objInfo.IdentityInfo.BankAccount})
    End Sub

    <Fact>
    Public Sub UnknownCompanyGivesServiceError()
        Dim objInfo = Query(New ELVATIAInfo.ELVATIAIdentityInfo(ELVATIAInfo.IDTypes.itCompID, "599999999", "IL"), ALL)
        Assert.False(objInfo.Valid)
        ' On a service error, FinanceInfo stays Nothing and the service's text is passed on in
        ' ErrorMsg.
        Assert.Null(objInfo.FinanceInfo)
        Assert.Contains("No data for ID 599999999", objInfo.ErrorMsg)
    End Sub

    <Fact>
    Public Sub NoAnswerThrowsQuickly()
        ' No server is started on this URL, so the request cannot connect. The 10-second bound
        ' checks that GetInfo fails promptly.
        Dim objWatch = Stopwatch.StartNew()
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() New ELVATIASession(FreeUrl()).GetInfo(
            New ELVATIAInfo.ELVATIAIdentityInfo(ELVATIAInfo.IDTypes.itCompID, "511111111", "IL"), ELVATIASession.ELVATIAServiceTypes.bstDirInfo))
        Assert.Contains("failed", ex.Message)
        Assert.True(objWatch.Elapsed.TotalSeconds < 10)
    End Sub
End Class
