' Checks the bank account on each row of matrix "28" in form type "146". Leaving an account column
' reruns CheckBankAccountValidity for that row and writes its message into the U_ELVATIAActSt
' column. Pressing item "1" checks the rows again before the form's action goes on, letting the
' user cancel, ignore one row or ignore the rest. SetItems runs before the form loads and sets
' mChecks, which both item handlers use.
Imports SBOAddOn
Imports SAPbouiCOM

Partial Public Class ELVATIAPayMethodsForm
    Inherits SBOForm

    Private Shared strFormType As String = "146"
    Private mChecks As Matrix

    Sub New(SBOAddOn As SBOAddOn.SBOAddOn, Form As SAPbouiCOM.Form)
        MyBase.New(SBOAddOn, Form)
    End Sub

#Region "Form Properties"
    Public Shared ReadOnly Property FormType As String
        Get
            Return strFormType
        End Get
    End Property

    Protected Overrides ReadOnly Property FormTypeEX As String
        Get
            Return strFormType
        End Get
    End Property

    Protected Overrides ReadOnly Property XMLData As String
        Get
            Return ""
        End Get
    End Property

    Protected Overrides ReadOnly Property XMLDataFile As String
        Get
            Return ""
        End Get
    End Property

    Protected Overrides ReadOnly Property GetFormEvents As Microsoft.VisualBasic.Collection
        Get
            Return FormEvents
        End Get
    End Property

    Public Shared ReadOnly Property FormEvents As Microsoft.VisualBasic.Collection
        Get
            Dim colEvents As Microsoft.VisualBasic.Collection

            colEvents = SBOForm.FormEvents

            colEvents.Add(BoEventTypes.et_ITEM_PRESSED, BoEventTypes.et_ITEM_PRESSED.ToString)
            colEvents.Add(BoEventTypes.et_DATASOURCE_LOAD, BoEventTypes.et_DATASOURCE_LOAD.ToString)
            colEvents.Add(BoEventTypes.et_LOST_FOCUS, BoEventTypes.et_LOST_FOCUS.ToString)

            Return colEvents
        End Get
    End Property

#End Region

    Public Overrides Sub HandleDataEvent(ByRef BusinessObjectInfo As BusinessObjectInfo, ByRef BubbleEvent As Boolean)
    End Sub

    Public Overrides Sub HandleItemEvent(pVal As ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oItm As Item
        Dim i As Integer
        Dim strErrDesc As String
        Dim intRet As Integer

        oItm = objSBOForm.Items.Item(pVal.ItemUID)

        Select Case oItm.UniqueID
            Case "1"
                If pVal.EventType = BoEventTypes.et_ITEM_PRESSED And pVal.BeforeAction Then
                    ' The loop covers rows 1 to RowCount - 1, so the last row is never checked.
                    ' With RowCount 3, rows 1 and 2 are checked; with RowCount 1, the block is
                    ' skipped.
                    If mChecks.RowCount - 1 > 0 Then
                        mChecks.ClearSelections()

                        For i = 1 To mChecks.RowCount - 1
                            ' The message is reset for each row so that one row's error text
                            ' cannot show up for the next.
                            strErrDesc = ""
                            If Not CheckBankAccountValidity(i, strErrDesc) Then
                                ' The box returns the pressed button. Button 1 cancels the press
                                ' by clearing BubbleEvent, button 3 stops checking the remaining
                                ' rows and lets the press go on, and button 2 moves on to the next
                                ' row.
                                intRet = objSBOApp.MessageBox("בדיקת חשבון הבנק שצוין בשורה " & i.ToString & " העלתה שגיאה:" & vbNewLine & strErrDesc, 1, "בטל", "התעלם", "התעלם מהכל")
                                If intRet = 1 Then
                                    BubbleEvent = False
                                    Exit Sub
                                ElseIf intRet = 3 Then
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                End If
            Case "28"
                If pVal.EventType = BoEventTypes.et_LOST_FOCUS Then
                    ' Leaving column 2, 4, 10 or 11 rechecks that row. The result text, empty when
                    ' the account is valid, is written to U_ELVATIAActSt without firing validation.
                    If pVal.ColUID = "2" Or pVal.ColUID = "4" Or pVal.ColUID = "10" Or pVal.ColUID = "11" Then
                        strErrDesc = ""
                        ' The Boolean result is not used here; the cell gets whatever text
                        ' CheckBankAccountValidity left in strErrDesc.
                        CheckBankAccountValidity(pVal.Row, strErrDesc)
                        mChecks.SetCellWithoutValidation(pVal.Row, "U_ELVATIAActSt", strErrDesc)
                    End If
                End If
        End Select
    End Sub

    Protected Overrides Function SetItems(ByRef strError As String) As Boolean
        Try
            objSBOForm.Freeze(True)

            ' The assignment takes item "28"'s Specific object as a matrix. If that throws, the
            ' exception is caught and the form load is cancelled.
            mChecks = objSBOForm.Items.Item("28").Specific
            ' U_ELVATIAActSt is read-only for users and is filled only by the lost-focus check.
            mChecks.Columns.Item("U_ELVATIAActSt").Editable = False

            Return True
        Catch ex As Exception
            strError = ex.Message
            Return False
        Finally
            objSBOForm.Freeze(False)
        End Try
    End Function

    Protected Overrides Sub SetItemsToAdd()
    End Sub

    Protected Overrides Sub SetItemsToListen()
    End Sub

    Public Overrides Sub HandleBeforeFormLoadEvent(pVal As ItemEvent, ByRef BubbleEvent As Boolean)
        Dim strError As String

        ' As in the document form, a failed SetItems is reported on the status bar and stops the
        ' form load.
        If Not SetItems(strError) Then
            objSBOApp.StatusBar.SetText(strError, BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Error)
            BubbleEvent = False
        End If
    End Sub
End Class
