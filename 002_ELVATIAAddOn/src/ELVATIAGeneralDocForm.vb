' Applies the card check of DocActions.CheckCardValidity to a document form, passing the card and
' the form's TypeEx. When the card field "4" is validated, HandleCardFreezeCheck acts on the
' result. boolCardValidated then keeps the check from running again until a card is chosen from a
' list or the field is emptied. Before the document is added, the check runs again on the card in
' the OCRD data source, and a Block result cancels the add. Both checks run only while
' BusinessLogic.HandleDocsBehavior is set.
Imports ELVATIAAddOn.ELVATIAAddOn
Imports SBOAddOn
Imports SBOBDIBusinessLogic

Public Class ELVATIAGeneralDocForm
    Inherits SBOForm

    Private Shared strFormType As String = DummyFormTypeEx
    ''' <summary>
    ''' Holds the BubbleEvent value left by HandleCardFreezeCheck, which only the alert box's second
    ''' button sets to False. A Block or Error result therefore does not by itself force a new
    ''' check.
    ''' </summary>
    Private boolCardValidated As Boolean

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

    ''' <summary>
    ''' Adds validate, data-add and choose-from-list to the base collection; these are the events
    ''' the two handlers below act on.
    ''' </summary>
    Public Shared ReadOnly Property FormEvents As Microsoft.VisualBasic.Collection
        Get
            Dim colEvents As Microsoft.VisualBasic.Collection

            colEvents = SBOForm.FormEvents

            colEvents.Add(SAPbouiCOM.BoEventTypes.et_VALIDATE, SAPbouiCOM.BoEventTypes.et_VALIDATE.ToString)
            colEvents.Add(SAPbouiCOM.BoEventTypes.et_FORM_DATA_ADD, SAPbouiCOM.BoEventTypes.et_FORM_DATA_ADD.ToString)
            colEvents.Add(SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST, SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST.ToString)

            Return colEvents
        End Get
    End Property

#End Region

    Public Overrides Sub HandleDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Dim StatusResult As BusinessLogic.DocBehaior
        Dim oCardData As SAPbouiCOM.DBDataSource

        Select Case BusinessObjectInfo.EventType
            Case SAPbouiCOM.BoEventTypes.et_FORM_DATA_ADD
                ' Running before the action means that clearing BubbleEvent stops the document
                ' from being stored. Only Block cancels here; Alert and Error let the add go on
                ' with no message.
                If BusinessObjectInfo.BeforeAction And BusinessLogic.HandleDocsBehavior Then
                    oCardData = objSBOForm.DataSources.DBDataSources.Item("OCRD")
                    ' The card is read from row 0 of the OCRD data source, not from the card
                    ' field.
                    StatusResult = DocActions.CheckCardValidity(oCardData.GetValue("CardCode", 0), objSBOForm.TypeEx)
                    If StatusResult = BusinessLogic.DocBehaior.Block Then
                        objSBOApp.MessageBox("הלקוח נחסם ע""י ELVATIA !!")
                        BubbleEvent = False
                        Exit Sub
                    End If
                End If
        End Select
    End Sub

    Public Overrides Sub HandleItemEvent(pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oItm As SAPbouiCOM.Item
        Dim strCardCode As String

        oItm = objSBOForm.Items.Item(pVal.ItemUID)

        Select Case oItm.UniqueID
            Case "1"
                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And pVal.BeforeAction Then
                End If
            Case "4", "54"
                Select Case pVal.EventType
                    Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                        ' The client gives the chosen rows only after the choice, and none when the
                        ' chooser is cancelled.
                        If pVal.BeforeAction OrElse IsNothing(CType(pVal, SAPbouiCOM.IChooseFromListEvent).SelectedObjects) Then Exit Select
                        strCardCode = CType(pVal, SAPbouiCOM.IChooseFromListEvent).SelectedObjects.GetValue("CardCode", 0)

                        If strCardCode <> "" And Not pVal.BeforeAction Then
                            boolCardValidated = False
                        End If
                    Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                        ' The card is always read from item "4", even when the event came from
                        ' item "54".
                        strCardCode = objSBOForm.Items.Item("4").Specific.Value

                        If pVal.BeforeAction Then
                            If strCardCode = "" Then
                                boolCardValidated = False
                            Else
                                If Not boolCardValidated Then

                                    ' After a check that leaves BubbleEvent True, later
                                    ' validations skip it until the flag is reset.
                                    HandleCardFreezeCheck(strCardCode, BubbleEvent)
                                    boolCardValidated = BubbleEvent

                                End If
                            End If
                        End If
                End Select
        End Select
    End Sub

    Protected Overrides Function SetItems(ByRef strError As String) As Boolean
        Try
            objSBOForm.Freeze(True)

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

    Public Overrides Sub HandleBeforeFormLoadEvent(pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim strError As String

        ' A failed SetItems shows its message on the status bar and cancels the form load.
        If Not SetItems(strError) Then
            objSBOApp.StatusBar.SetText(strError, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            BubbleEvent = False
        End If
    End Sub

    ''' <summary>
    ''' Acts on the check result: Alert asks the user, Block freezes the partner through
    ''' BPActions.FreezeBP and only informs, and Error only informs. Any other result does nothing,
    ''' and only the Alert box can cancel the event.
    ''' </summary>
    Private Sub HandleCardFreezeCheck(CardCode As String, ByRef BubbleEvent As Boolean)
        If BusinessLogic.HandleDocsBehavior Then
            Dim StatusResult As BusinessLogic.DocBehaior = DocActions.CheckCardValidity(CardCode, objSBOForm.TypeEx)

            Select Case StatusResult
                Case BusinessLogic.DocBehaior.Alert

                    ' Button 1 lets the event go on and button 2 cancels it. Button 3 opens the
                    ' add-on's form for this card through OpenELVATIAFormForCard, and the event
                    ' still goes on.
                    Select Case objSBOApp.MessageBox("הלקוח מוגדר ע""י ELVATIA ברמת סיכון גבוהה!!", 1, "המשך", "אל תמשיך", "פתח חלון ELVATIA")
                        Case 1 'המשך
                        Case 2 'אל תמשיך
                            BubbleEvent = False
                        Case 3 'פתח חלון ELVATIA
                            DirectCast(objSBOAddOn, ELVATIAAddOn).OpenELVATIAFormForCard(True, CardCode, "", "", "", "", "", "212")
                    End Select

                Case BusinessLogic.DocBehaior.Block
                    BPActions.FreezeBP(CardCode)
                    objSBOApp.MessageBox("הלקוח נחסם ע""י ELVATIA !! על מנת לשמור את המסמך, יש לבטל את ההקפאה")

                Case BusinessLogic.DocBehaior.Error
                    objSBOApp.MessageBox("שגיאה בקבלת דירוג הלקוח מ-ELVATIA !!")
            End Select

        End If

    End Sub

End Class
