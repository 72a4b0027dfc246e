Imports SBOBDIBusinessLogic

''' <summary>
''' The query form's loading of an ELVATIA report: the card's report through the business logic, or
''' an identity straight from the service when no card is known.
''' </summary>
Partial Public Class ELVATIAQueryForm

    Protected Overrides Function SetItems(ByRef strError As String) As Boolean
        Try
            mRedLights = objSBOForm.Items.Item("mRedLights").Specific
            lstRLTypes = BusinessLogic.ShownRedLightTypes
            strFormTitle = objSBOForm.Title
            objSBOForm.PaneLevel = 1
            Return True
        Catch ex As Exception
            strError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the card or identity passed in params; a form opened from the menu starts empty.
    ''' </summary>
    Public Overrides Sub HandleAfterFormLoadEvent(ByVal pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        If strCardCode <> "" Or Not IsNothing(biID) Then LoadELVATIAInfo(strCardCode, False)
    End Sub

    ''' <summary>
    ''' Shows the report of CardCode, or of biID when CardCode is empty. A report the service
    ''' refused, or a query that failed, shows its error on the status bar.
    ''' </summary>
    Private Sub LoadELVATIAInfo(ByVal CardCode As String, ByVal ForceUpdate As Boolean)
        Dim objInfo As ELVATIA.ELVATIAInfo

        Try
            If CardCode <> "" Then
                Dim objBP As SAPbobsCOM.BusinessPartners = objSBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)
                If Not objBP.GetByKey(CardCode) Then Throw New Exception("כרטיס " & CardCode & " לא נמצא")
                ' The card is the form's current one before its query, so a failed query still names it
                ' and browsing moves on from it.
                strCardCode = CardCode
                strCardName = objBP.CardName
                objSBOForm.Title = strFormTitle & ": " & strCardCode & " " & strCardName & " (" & objBP.FederalTaxID & ")"
                objInfo = BPActions.GetELVATIAInfo(CardCode, boolIncludeBank, ForceUpdate).Info
                biID = objInfo.IdentityInfo
            ElseIf Not IsNothing(biID) Then
                objInfo = New ELVATIA.ELVATIASession(BusinessLogic.ServiceAddress).GetInfo(biID, {ELVATIA.ELVATIASession.ELVATIAServiceTypes.bstCompFinanceInfo, ELVATIA.ELVATIASession.ELVATIAServiceTypes.bstDirInfo, ELVATIA.ELVATIASession.ELVATIAServiceTypes.bstObligeInfo, ELVATIA.ELVATIASession.ELVATIAServiceTypes.bstBankAccountInfo})
            Else
                Exit Sub
            End If

            objSBOForm.Title = strFormTitle & ": " & strCardCode & " " & strCardName & " (" & biID.EntityID & ")"
            CType(objSBOForm.Items.Item("3").Specific, SAPbouiCOM.EditText).String = biID.EntityID
            If Not objInfo.Valid Then
                objSBOApp.StatusBar.SetText(objInfo.ErrorMsg, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            End If
            RefreshControls(objInfo)
        Catch ex As Exception
            objSBOApp.StatusBar.SetText(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

End Class
