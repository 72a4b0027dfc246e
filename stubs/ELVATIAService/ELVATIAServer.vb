' Stand-in for the ELVATIA credit-rating service (the real server can't be had): an HTTP listener on
' 127.0.0.1 that answers the requests ELVATIASession sends (001_ELVATIA/src/ELVATIARequest.vb) with a
' RECORD computed from the request and a data file of companies and bank accounts (ELVATIAData.xml).
' Run: mono ELVATIAService.exe <port> [datafile]. One line per request on stdout; stop with Ctrl-C.
Option Explicit On

Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Xml

Module Program
    Sub Main(ByVal args() As String)
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: mono ELVATIAService.exe <port> [datafile]")
            Environment.Exit(1)
        End If

        Dim objServer As New ELVATIAServer(CInt(args(0)), If(args.Length > 1, args(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ELVATIAData.xml")))
        Console.WriteLine("ELVATIA service stand-in on http://127.0.0.1:{0}/", args(0))
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module

''' <summary>
''' The listener. Serves one request at a time on a background thread until Dispose.
''' </summary>
Public Class ELVATIAServer
    Implements IDisposable

    Private objListener As New HttpListener
    Private docData As New XmlDocument

    Private Class BlockError
        Inherits Exception
        Public Code As String

        Public Sub New(ByVal ErrCode As String, ByVal Desc As String)
            MyBase.New(Desc)
            Code = ErrCode
        End Sub
    End Class

    Public Sub New(ByVal Port As Integer, ByVal DataFile As String)
        docData.Load(DataFile)
        objListener.Prefixes.Add("http://127.0.0.1:" & Port & "/")
        objListener.Start()
        Dim thrListen As New Thread(AddressOf Listen)
        thrListen.IsBackground = True
        thrListen.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        objListener.Close()
    End Sub

    Private Sub Listen()
        Dim objContext As HttpListenerContext

        Do
            Try
                objContext = objListener.GetContext()
            Catch ex As Exception
                Exit Sub
            End Try

            Dim docReq As New XmlDocument
            Dim strLog As String = ""
            Dim strReply As String

            Try
                docReq.Load(objContext.Request.InputStream)
                strReply = Answer(docReq.DocumentElement, strLog)
                objContext.Response.ContentType = "text/xml; charset=utf-8"
            Catch ex As Exception
                strReply = "Bad request: " & ex.Message
                strLog &= " -> 400 " & strReply
                objContext.Response.StatusCode = 400
            End Try

            Console.WriteLine(objContext.Request.HttpMethod & " " & strLog)
            Dim bytReply() As Byte = Encoding.UTF8.GetBytes(strReply)
            objContext.Response.ContentLength64 = bytReply.Length
            objContext.Response.OutputStream.Write(bytReply, 0, bytReply.Length)
            objContext.Response.Close()
        Loop
    End Sub

    ''' <summary>
    ''' The RECORD for a REQUEST: the identity (IDTYPE 0 bank account, with its BANK, BRANCH and ACCOUNT;
    ''' 3 company) and one RES_BLOCK per RES_BLOCK_ID asked for; a block that can't be answered is an
    ''' error block.
    ''' </summary>
    Private Function Answer(ByVal elReq As XmlElement, ByRef strLog As String) As String
        Dim strType As String = elReq.GetAttribute("IDTYPE")
        Dim strID As String = elReq.GetAttribute("ID")
        Dim elEntity As XmlElement = Nothing
        Dim docRes As New XmlDocument
        Dim elRec As XmlElement = CType(docRes.AppendChild(docRes.CreateElement("RECORD")), XmlElement)

        If strType = "0" Then
            strID = AccountID(elReq)
            elEntity = Find("BANKACCOUNT", strID)
        ElseIf strType = "3" Then
            elEntity = Find("COMPANY", strID)
        End If

        Add(elRec, "IDTYPE", strType)
        Add(elRec, "CCODE", elReq.GetAttribute("CCODE"))
        Add(elRec, "ID", strID)
        If strType = "0" Then Copy(elRec, elReq, "BANK", "BRANCH", "ACCOUNT")
        Dim elBlocks As XmlElement = Add(elRec, "RES_BLOCKS")
        strLog = "IDTYPE " & strType & " ID " & strID & ":"

        For Each elWanted As XmlElement In elReq.SelectNodes("RES_BLOCK_ID")
            Dim elBlock As XmlElement = Add(elBlocks, "RES_BLOCK")
            Add(elBlock, "RES_BLOCK_ID", elWanted.InnerText)
            Dim elData As XmlElement = Add(elBlock, "RES_BLOCK_DATA")
            strLog &= " " & elWanted.InnerText

            Try
                If elEntity Is Nothing Then Throw New BlockError("1", "No data for ID " & strID)
                FillBlock(elData, elWanted.InnerText, elEntity, elReq)
                elData.SetAttribute("error", "false")
            Catch ex As BlockError
                elData.RemoveAll()
                elData.SetAttribute("error", "true")
                Dim elErr As XmlElement = Add(elData, "ERROR")
                Add(elErr, "ERRORCODE", ex.Code)
                Add(elErr, "ERRORDESC", ex.Message)
                strLog &= "(error " & ex.Code & ": " & ex.Message & ")"
            End Try
        Next

        Return docRes.OuterXml
    End Function

    Private Sub FillBlock(ByVal elData As XmlElement, ByVal strBlock As String, ByVal elEntity As XmlElement, ByVal elReq As XmlElement)
        Dim elAccount As XmlElement

        If strBlock = "BANKACCOUNT" Then
            ' The account asked about, or else the company's own account.
            If elEntity.Name = "BANKACCOUNT" Then
                elAccount = elEntity
            ElseIf elReq.GetAttribute("ACCOUNT") <> "" Then
                elAccount = Find("BANKACCOUNT", AccountID(elReq))
            Else
                elAccount = Find("BANKACCOUNT", elEntity.GetAttribute("ACCOUNT"))
            End If

            If elAccount Is Nothing Then Throw New BlockError("3", "Bank account not found")
            AddAccount(elData, elAccount)
            Return
        End If

        If elEntity.Name <> "COMPANY" Then Throw New BlockError("2", strBlock & " is not given for a bank account")

        Select Case strBlock
            Case "FINANCE"
                Copy(elData, elEntity, "INDEXRECCODE", "INDEXRECDESC")
                AddAccount(elData, Find("BANKACCOUNT", elEntity.GetAttribute("ACCOUNT")))
                Copy(elData, elEntity, "TZIUNMESH", "TZIUNMESHDESC")
                Dim elIndexes As XmlElement = Add(elData, "INDEXES")
                For Each elIndex As XmlElement In elEntity.SelectNodes("INDEX")
                    Copy(Add(elIndexes, "INDEX"), elIndex, "SUG", "MADOM", "DYEDIA", "C_SUG_MAKOR", "SUG_MAKOR")
                Next
            Case "DIR"
                ' The red-lights grade is their number, dated by the latest one.
                Dim intCount As Integer = 0
                Dim strLast As String = ""
                For Each elIndex As XmlElement In elEntity.SelectNodes("INDEX")
                    intCount += 1
                    If String.CompareOrdinal(elIndex.GetAttribute("DYEDIA"), strLast) > 0 Then strLast = elIndex.GetAttribute("DYEDIA")
                Next
                Copy(elData, elEntity, "DIRCLALI", "DIRCLALIDATE", "DIRANAFI", "SHEMANAF")
                Add(elData, "ORODOMMESH", intCount.ToString())
                Add(elData, "ORODOMMESHDESC", If(intCount = 0, "No red lights", "Red lights: " & intCount))
                Add(elData, "ORODOMMESHDATE", strLast)
            Case "OBLIGO"
                Copy(elData, elEntity, "OBLIGO_MAX")
            Case Else
                Throw New BlockError("2", "Unknown service " & strBlock)
        End Select
    End Sub

    ''' <summary>
    ''' The account fields; ACCLIMIT from the dates: 0 not limited, 1 limited in the past, 2 limited now.
    ''' </summary>
    Private Shared Sub AddAccount(ByVal elData As XmlElement, ByVal elAccount As XmlElement)
        Dim strToday As String = Date.Today.ToString("yyyy-MM-dd")
        Dim strFrom As String = ""
        Dim strUntil As String = ""
        Dim strLimit As String = ""

        If elAccount IsNot Nothing Then
            strFrom = elAccount.GetAttribute("FROM")
            strUntil = elAccount.GetAttribute("UNTIL")
            strLimit = If(strFrom = "" OrElse String.CompareOrdinal(strFrom, strToday) > 0, "0",
                          If(strUntil <> "" AndAlso String.CompareOrdinal(strUntil, strToday) < 0, "1", "2"))
        End If

        Copy(elData, elAccount, "ACCISVALID")
        Add(elData, "ACCLIMIT", strLimit)
        Add(elData, "ACCLIMITSDATE", strFrom)
        Add(elData, "ACCLIMITFDATE", strUntil)
        Copy(elData, elAccount, "PEROFSRV")
    End Sub

    Private Shared Function AccountID(ByVal elReq As XmlElement) As String
        Return elReq.GetAttribute("BANK") & "/" & elReq.GetAttribute("BRANCH") & "/" & elReq.GetAttribute("ACCOUNT")
    End Function

    Private Function Find(ByVal strKind As String, ByVal strID As String) As XmlElement
        For Each el As XmlElement In docData.DocumentElement.SelectNodes(strKind)
            If strID <> "" AndAlso el.GetAttribute("ID") = strID Then Return el
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' One element per name, holding that attribute of elSource ("" when there is none).
    ''' </summary>
    Private Shared Sub Copy(ByVal elData As XmlElement, ByVal elSource As XmlElement, ByVal ParamArray strNames() As String)
        For Each strName As String In strNames
            Add(elData, strName, If(elSource Is Nothing, "", elSource.GetAttribute(strName)))
        Next
    End Sub

    Private Shared Function Add(ByVal elParent As XmlElement, ByVal strName As String, Optional ByVal strText As String = Nothing) As XmlElement
        Dim el As XmlElement = CType(elParent.AppendChild(elParent.OwnerDocument.CreateElement(strName)), XmlElement)
        If strText IsNot Nothing Then el.InnerText = strText
        Return el
    End Function
End Class
