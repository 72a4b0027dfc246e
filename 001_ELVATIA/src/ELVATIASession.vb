Option Explicit On
Option Strict On

Imports System.Globalization
Imports System.Net
Imports System.Xml

''' <summary>
''' A connection to the ELVATIA service at one address (the add-on's setting U_SrvAddr, e.g.
''' http://127.0.0.1:8731/). GetInfo sends one HTTP POST (body: ELVATIARequest.ToXML) and parses
''' the reply's RECORD element.
''' </summary>
Public Class ELVATIASession
    ''' <summary>
    ''' The reply carries no validity date, so ValidDate is computed here: a report is valid for
    ''' VALID_DAYS days from the day it was fetched.
    ''' </summary>
    Private Const VALID_DAYS As Integer = 30
    Private Const TIMEOUT_MS As Integer = 5000
    Private Const DATE_FORMAT As String = "yyyy-MM-dd"

    Private strAddress As String

    Public Enum ELVATIAServiceTypes
        bstCompFinanceInfo = 0
        bstBankAccountInfo = 1
        bstDirInfo = 2
        bstObligeInfo = 3
    End Enum

    Public Sub New(ByVal Address As String)
        strAddress = Address
    End Sub

    ''' <summary>
    ''' Dates in the reply are written yyyy-MM-dd. Other text throws FormatException.
    ''' </summary>
    Public Shared Function ParseDateFromXML(ByVal Value As String) As Date
        Return Date.ParseExact(Value.Trim(), DATE_FORMAT, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Asks the service for the given services of one identity. An error the service reports comes
    ''' back as an invalid result (Valid False, ErrorMsg set). A call that fails (no address, no
    ''' answer within TIMEOUT_MS, HTTP error, a reply without RECORD) throws an Exception whose
    ''' message says so.
    ''' </summary>
    Public Function GetInfo(ByVal Identity As ELVATIAInfo.ELVATIAIdentityInfo, ByVal ParamArray Services() As ELVATIAServiceTypes) As ELVATIAInfo
        Dim bytBody() As Byte = Text.Encoding.UTF8.GetBytes(ELVATIARequest.ToXML(Identity, Services))
        Dim objDoc As New XmlDocument
        Dim objRequest As HttpWebRequest

        If String.IsNullOrEmpty(strAddress) Then
            Throw New Exception("ELVATIA service address is not set")
        End If

        Try
            objRequest = CType(WebRequest.Create(strAddress), HttpWebRequest)
            objRequest.Method = "POST"
            objRequest.ContentType = "text/xml; charset=utf-8"
            objRequest.Timeout = TIMEOUT_MS
            objRequest.ReadWriteTimeout = TIMEOUT_MS
            objRequest.ContentLength = bytBody.Length

            Using objStream = objRequest.GetRequestStream()
                objStream.Write(bytBody, 0, bytBody.Length)
            End Using

            Using objResponse = objRequest.GetResponse(), objStream = objResponse.GetResponseStream()
                objDoc.Load(objStream)
            End Using
        Catch ex As Exception
            Throw New Exception("ELVATIA service at " & strAddress & " failed: " & ex.Message, ex)
        End Try

        If objDoc.DocumentElement.Name <> "RECORD" Then
            Throw New Exception("ELVATIA service at " & strAddress & " sent no RECORD")
        End If

        Return ELVATIAInfo.FromXML(Date.Today.AddDays(VALID_DAYS), objDoc.DocumentElement)
    End Function
End Class
