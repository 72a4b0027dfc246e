''' <summary>
''' Checks a document's customer against the behaviour line of the document type.
''' </summary>
Public Class DocActions

    ''' <summary>
    ''' Block when the rating reaches U_DirBlock, Alert when it reaches U_DirAlert (a zero limit is
    ''' off), Continue otherwise or when the document type has no line; Error when no rating came.
    ''' </summary>
    Public Shared Function CheckCardValidity(ByVal CardCode As String, ByVal FormType As String) As BusinessLogic.DocBehaior
        Dim intLine() As Integer = BusinessLogic.GetDocBehavior(FormType)
        Dim objResult As SBOBDIInfo
        Dim intDirCode As Integer

        If IsNothing(intLine) Then Return BusinessLogic.DocBehaior.Continue

        Try
            objResult = BPActions.GetELVATIAInfo(CardCode, False, False)
        Catch ex As Exception
            Return BusinessLogic.DocBehaior.Error
        End Try
        If IsNothing(objResult) OrElse IsNothing(objResult.Info) OrElse Not objResult.Info.Valid _
            OrElse IsNothing(objResult.Info.DirInfo) Then Return BusinessLogic.DocBehaior.Error

        intDirCode = objResult.Info.DirInfo.DirCode
        If intLine(0) > 0 AndAlso intDirCode >= intLine(0) Then Return BusinessLogic.DocBehaior.Block
        If intLine(1) > 0 AndAlso intDirCode >= intLine(1) Then Return BusinessLogic.DocBehaior.Alert
        Return BusinessLogic.DocBehaior.Continue
    End Function

End Class
