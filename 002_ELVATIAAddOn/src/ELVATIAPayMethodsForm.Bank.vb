Imports SBOBDIBusinessLogic

Partial Public Class ELVATIAPayMethodsForm

    ''' <summary>
    ''' Checks the bank account of check row Row (bank 2, branch 4, account 10) with the ELVATIA
    ''' service. Not valid: a wrong or restricted account, or no answer; ErrDesc gives the reason.
    ''' </summary>
    Private Function CheckBankAccountValidity(ByVal Row As Integer, ByRef ErrDesc As String) As Boolean
        Dim objInfo As ELVATIA.ELVATIAInfo

        Try
            objInfo = New ELVATIA.ELVATIASession(BusinessLogic.ServiceAddress).GetInfo( _
                New ELVATIA.ELVATIAInfo.ELVATIAIdentityInfo(ELVATIA.ELVATIAInfo.IDTypes.itBankAccount, _
                    mChecks.Columns.Item("2").Cells.Item(Row).Specific.Value, _
                    mChecks.Columns.Item("4").Cells.Item(Row).Specific.Value, _
                    mChecks.Columns.Item("10").Cells.Item(Row).Specific.Value, "212"), _
                ELVATIA.ELVATIASession.ELVATIAServiceTypes.bstBankAccountInfo)
        Catch ex As Exception
            ErrDesc = ex.Message
            Return False
        End Try

        If Not objInfo.Valid Then
            ErrDesc = objInfo.ErrorMsg
        ElseIf Not objInfo.BankInfo.IsValid Then
            ErrDesc = objInfo.BankInfo.ValidDesc
        ElseIf objInfo.BankInfo.IsLimited = 2 Then
            ErrDesc = objInfo.BankInfo.LimitedDesc
        Else
            Return True
        End If
        Return False
    End Function

End Class
