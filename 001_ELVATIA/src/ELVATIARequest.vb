Option Explicit On
Option Strict On

Imports System.Xml

''' <summary>
''' The names of the ELVATIA services and the request body ELVATIASession sends. The body is one
''' REQUEST element: the identity as attributes and one RES_BLOCK_ID child per wanted service, e.g.
''' &lt;REQUEST IDTYPE="3" CCODE="IL" ID="511111111" BANK="" BRANCH="" ACCOUNT=""&gt;
''' &lt;RES_BLOCK_ID&gt;FINANCE&lt;/RES_BLOCK_ID&gt;&lt;RES_BLOCK_ID&gt;DIR&lt;/RES_BLOCK_ID&gt;&lt;/REQUEST&gt;
''' </summary>
Public Class ELVATIARequest

    ''' <summary>
    ''' The RES_BLOCK_ID of a service, in the request and in the reply.
    ''' </summary>
    Public Shared Function GetELVATIAServiceName(ByVal ServiceType As ELVATIASession.ELVATIAServiceTypes) As String
        Select Case ServiceType
            Case ELVATIASession.ELVATIAServiceTypes.bstCompFinanceInfo
                Return "FINANCE"
            Case ELVATIASession.ELVATIAServiceTypes.bstBankAccountInfo
                Return "BANKACCOUNT"
            Case ELVATIASession.ELVATIAServiceTypes.bstDirInfo
                Return "DIR"
            Case Else
                Return "OBLIGO"
        End Select
    End Function

    ''' <summary>
    ''' The request body for an identity and the wanted services. Values the identity lacks are sent
    ''' as "".
    ''' </summary>
    Friend Shared Function ToXML(ByVal Identity As ELVATIAInfo.ELVATIAIdentityInfo, ByVal Services() As ELVATIASession.ELVATIAServiceTypes) As String
        Dim objDoc As New XmlDocument
        Dim elReq As XmlElement = objDoc.CreateElement("REQUEST")

        objDoc.AppendChild(elReq)
        elReq.SetAttribute("IDTYPE", CByte(Identity.IDType).ToString())
        elReq.SetAttribute("CCODE", Identity.CountryCode & "")
        elReq.SetAttribute("ID", Identity.EntityID & "")
        elReq.SetAttribute("BANK", Identity.BankID & "")
        elReq.SetAttribute("BRANCH", Identity.BankBranch & "")
        elReq.SetAttribute("ACCOUNT", Identity.BankAccount & "")

        For Each eService As ELVATIASession.ELVATIAServiceTypes In Services
            elReq.AppendChild(objDoc.CreateElement("RES_BLOCK_ID")).InnerText = GetELVATIAServiceName(eService)
        Next

        Return objDoc.OuterXml
    End Function
End Class
