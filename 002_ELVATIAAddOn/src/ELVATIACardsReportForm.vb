' Shows a grid of customers with ELVATIA data and lets the user freeze the ones that BPActions
' recommends freezing. The runtime constructor receives a parent form, an array of card codes and
' a force-update flag. The form stays hidden while SetItems binds the grid and
' HandleAfterFormLoadEvent calls BuildGrid, which fills one row per code, closes the parent and
' only then shows the form. BuildGrid switches to update mode when an unfrozen card is
' recommended, so pressing item "1" runs FreezeCustomers; in any other mode that press closes the
' form.
Imports SAPbouiCOM
Imports SBOBDIBusinessLogic
Imports SAPbobsCOM

Public Class ELVATIACardsReportForm

    Inherits SBOAddOn.SBOUserForm

#Region "Constants"
    ''' <summary>
    ''' FormTypeEX and the shared FormType both return this value, so the instance and its callers
    ''' identify the form by the same string.
    ''' </summary>
    Private Shared strFormType As String = AddOnNameSpace & "_FCR"
#End Region

#Region "Private Variables"
    Private mCards As Matrix
    Private grdCards As Grid
    Private boolShouldClosed = False
    ''' <summary>
    ''' BuildGrid closes this parent once the grid is built and clears the field, so
    ''' HandleAfterFormUnLoadEvent closes it only when BuildGrid has not.
    ''' </summary>
    Private objParentForm As SBOAddOn.SBOForm
    ''' <summary>
    ''' Element n becomes grid row n, and the same index addresses its cell through CommonSetting as
    ''' row 1 + n.
    ''' </summary>
    Private strCards() As String
    ''' <summary>
    ''' Passed unchanged as the third argument of BPActions.GetELVATIAInfo for every card.
    ''' </summary>
    Private boolForceUpdate As Boolean
#End Region

#Region "Designer Ctor"
    Public Sub New(ByVal SBOAddOn As SBOAddOn.SBOAddOn)
        MyBase.New(SBOAddOn)
    End Sub
#End Region

#Region "Runner Ctor - Supply the existing form"
    Public Sub New(ByVal SBOAddOn As SBOAddOn.SBOAddOn, ByVal Form As SAPbouiCOM.Form)
        MyBase.New(SBOAddOn, Form)
    End Sub
#End Region

#Region "Runtime ctor - with user defined parameters"
    ''' <summary>
    ''' Expects exactly three parameters in this order: parent form, String array of card codes,
    ''' Boolean force flag, which is how the settings form passes them. A missing array or a wrong
    ''' count throws before any field is set.
    ''' </summary>
    Public Sub New(ByVal SBOAddOn As SBOAddOn.SBOAddOn, ByVal params() As Object)
        MyBase.New(SBOAddOn)

        If params Is Nothing Then
            Throw New Exception("No parameters were supplied")
        ElseIf Not params.Length = 3 Then
            Throw New Exception("Invalid parameters were supplied")
        End If

        ' These assignments convert from Object, so an element of the wrong type raises a
        ' conversion error, rethrown with the same message as the count check.
        Try
            objParentForm = params(0)
            strCards = params(1)
            boolForceUpdate = params(2)
        Catch ex As Exception
            Throw New Exception("Invalid parameters were supplied")
        End Try

    End Sub
#End Region

#Region "Base Form derived abstract properties"
    ''' <summary>
    ''' Form type definition
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides ReadOnly Property FormTypeEX() As String
        Get
            Return strFormType
        End Get
    End Property

    ''' <summary>
    ''' XML data definition
    ''' </summary>
    ''' <remarks>Define in inherited form!</remarks>
    Protected Overrides ReadOnly Property XMLData() As String
        Get
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' XML data definition
    ''' </summary>
    ''' <remarks>Define in inherited form!</remarks>
    Protected Overrides ReadOnly Property XMLDataFile() As String
        Get
            ' XMLData is empty, so the layout is read from this file under the application
            ' directory.
            Return My.Application.Info.DirectoryPath & "\Resources\Forms\frmELVATIACardsReport.xml"
        End Get
    End Property
#End Region

    Protected Overrides Sub SetItemsToAdd()

    End Sub

    Protected Overrides Sub SetItemsToListen()

    End Sub

    Protected Overrides ReadOnly Property UseLoadBatch() As Boolean
        Get
            Return True
        End Get
    End Property

#Region "Form Events"
    ''' <summary>
    ''' Form form type & form events
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property FormType() As String
        Get
            Return strFormType
        End Get
    End Property

    ''' <summary>
    ''' Starts from the base form's event collection and adds each event keyed by its enum name.
    ''' HandleItemEvent looks events up by that name, so an event left out here is never handled.
    ''' </summary>
    Public Shared ReadOnly Property FormEvents() As Collection
        Get
            Dim colTmp As Collection = SBOAddOn.SBOForm.FormEvents
            colTmp.add(SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD, SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD.ToString)
            colTmp.add(SAPbouiCOM.BoEventTypes.et_FORM_DATA_ADD, SAPbouiCOM.BoEventTypes.et_FORM_DATA_ADD.ToString)
            colTmp.add(SAPbouiCOM.BoEventTypes.et_FORM_DATA_UPDATE, SAPbouiCOM.BoEventTypes.et_FORM_DATA_UPDATE.ToString)
            colTmp.add(SAPbouiCOM.BoEventTypes.et_FORM_DATA_DELETE, SAPbouiCOM.BoEventTypes.et_FORM_DATA_DELETE.ToString)
            colTmp.add(SAPbouiCOM.BoEventTypes.et_FORM_DEACTIVATE, SAPbouiCOM.BoEventTypes.et_FORM_DEACTIVATE.ToString)
            colTmp.add(SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED, SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED.ToString)
            colTmp.add(SAPbouiCOM.BoEventTypes.et_CLICK, SAPbouiCOM.BoEventTypes.et_CLICK.ToString)
            colTmp.add(SAPbouiCOM.BoEventTypes.et_MATRIX_LOAD, SAPbouiCOM.BoEventTypes.et_MATRIX_LOAD.ToString)
            colTmp.add(SAPbouiCOM.BoEventTypes.et_DATASOURCE_LOAD, SAPbouiCOM.BoEventTypes.et_DATASOURCE_LOAD.ToString)
            colTmp.add(SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST, SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST.ToString)
            colTmp.add(SAPbouiCOM.BoEventTypes.et_VALIDATE, SAPbouiCOM.BoEventTypes.et_VALIDATE.ToString)
            Return colTmp
        End Get
    End Property

    Protected Overrides ReadOnly Property GetFormEvents() As Collection
        Get
            Return FormEvents
        End Get
    End Property

    Public Overrides Sub HandleItemEvent(ByVal pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        If Not Me.colFormEvents.Contains(pVal.EventType.ToString) Then Exit Sub

        With Me.objSBOForm.Items.Item(pVal.ItemUID)

            Select Case .UniqueID
                Case "1"
                    ' Acts only after a successful click. Update mode means BuildGrid found at
                    ' least one unfrozen card with a freeze recommendation. FreezeCustomers then
                    ' sets OK mode, so the next press closes the form.
                    If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK Then
                        If Not pVal.BeforeAction And pVal.ActionSuccess Then
                            If Me.objSBOForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                                FreezeCustomers()
                            Else
                                Me.objSBOForm.Close()
                            End If
                        End If
                    End If
                Case "6"
                    'Update the ToItemName from the ChooseFromList event as we don't have an "OK" button
                    If Me.objSBOForm.Mode <> SAPbouiCOM.BoFormMode.fm_FIND_MODE Then
                        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST Then
                            If Not pVal.BeforeAction And pVal.ActionSuccess Then
                                Dim objEvent As ChooseFromListEvent = pVal
                                Dim dt As DBDataSource
                                If Not IsNothing(objEvent.SelectedObjects) Then
                                    If objEvent.SelectedObjects.Rows.Count > 0 Then
                                        dt.SetValue("U_ApplItem", dt.Offset, objEvent.SelectedObjects.GetValue("Code", 0))
                                        Dim oRecordSet As SAPbobsCOM.Recordset
                                        oRecordSet = objSBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                                        oRecordSet.DoQuery("Select ItemName from OITM Where ItemCode = N'" & objEvent.SelectedObjects.GetValue("Code", 0).ToString.Trim.Replace("'", "''") & "'")
                                        If oRecordSet.RecordCount > 0 Then
                                            oRecordSet.MoveFirst()
                                            Me.objSBOForm.Items.Item("11").Specific.Caption = oRecordSet.Fields.Item("ItemName").Value.ToString
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Case "mCards"
            End Select
        End With
    End Sub

    Public Overrides Sub HandleDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
    End Sub
#End Region

    ''' <summary>
    ''' Hides the form and binds grdCards to item "gCards", which BuildGrid and FreezeCustomers both
    ''' read. On failure the message is returned through strError.
    ''' </summary>
    Protected Overrides Function SetItems(ByRef strError As String) As Boolean

        Try
            Me.objSBOForm.Visible = False

            grdCards = Me.objSBOForm.Items.Item("gCards").Specific
            Return True

        Catch ex As Exception
            strError = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Kept hidden so the half-built grid is not drawn; only the Finally block in BuildGrid makes
    ''' the form visible.
    ''' </summary>
    Public Overrides Sub HandleBeforeFormLoadEvent(ByVal pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Me.objSBOForm.Visible = False
    End Sub

    Public Overrides Sub HandleAfterFormLoadEvent(ByVal pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        BuildGrid()
    End Sub

    ''' <summary>
    ''' Closes the parent only if BuildGrid has not already closed it and cleared objParentForm.
    ''' </summary>
    Public Overrides Sub HandleAfterFormUnLoadEvent(ByVal pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        If Not IsNothing(objParentForm) Then
            objParentForm.Form.Close()
        End If
    End Sub

    ''' <summary>
    ''' If strCards is Nothing or empty, nothing runs, including the Finally block, so the form is
    ''' not made visible here.
    ''' </summary>
    Private Sub BuildGrid()
        Dim objELVATIAInfo As ELVATIA.ELVATIAInfo
        Dim objBP As SAPbobsCOM.BusinessPartners
        Dim dt As SAPbouiCOM.DataTable
        Dim intDirCode As Integer
        Dim pb As SAPbouiCOM.ProgressBar

        If Not IsNothing(strCards) Then
            If strCards.Length > 0 Then
                Try
                    Dim objResult As SBOBDIInfo
                    ' Stops redraw while rows are added; the Finally block unfreezes even if a
                    ' card fails.
                    Me.objSBOForm.Freeze(True)

                    ' The maximum is the card count, and pb.Value is set to the loop index, so the
                    ' bar ends at count minus one.
                    pb = objSBOApp.StatusBar.CreateProgressBar("מתקשר ל-ELVATIA", strCards.Length, False)

                    dt = grdCards.DataTable
                    ' Clearing first keeps grid row n aligned with strCards(n).
                    dt.Rows.Clear()

                    For n As Integer = 0 To strCards.Length - 1
                        objResult = BPActions.GetELVATIAInfo(strCards(n), True, boolForceUpdate)
                        ' A row is added for every card, even when no result or business partner
                        ' comes back, so indexes stay aligned; such rows stay empty.
                        dt.Rows.Add()
                        If Not IsNothing(objResult) Then
                            objBP = objResult.BusinessPartner
                            objELVATIAInfo = objResult.Info
                            If Not IsNothing(objBP) Then
                                dt.SetValue("Col_Code", n, objBP.CardCode)
                                dt.SetValue("Col_Name", n, objBP.CardName)
                                dt.SetValue("Col_EntID", n, objBP.FederalTaxID)
                                dt.SetValue("Col_Status", n, IIf(objBP.Frozen = SAPbobsCOM.BoYesNoEnum.tYES, "לא פעיל", "פעיל"))
                                dt.SetValue("Col_FrzDir", n, objBP.UserFields.Fields.Item("U_ELVATIAFrzDr").Value)

                                If Not IsNothing(objELVATIAInfo) Then
                                    ' Col_ELVATIA and Col_Frz are filled only when directory info
                                    ' exists; Col_Frz is "Y" when BPActions.CheckFreezeRecomm
                                    ' returns True, otherwise "N".
                                    If Not IsNothing(objELVATIAInfo.DirInfo) Then
                                        intDirCode = objELVATIAInfo.DirInfo.DirCode
                                        dt.SetValue("Col_ELVATIA", n, intDirCode)

                                        dt.SetValue("Col_Frz", n, IIf(BPActions.CheckFreezeRecomm(objBP), "Y", "N"))

                                    End If
                                End If

                                ' Grid rows are 1-based here, so card index 0 is row 1. A frozen
                                ' partner's column 1 cell is locked, which also keeps
                                ' FreezeCustomers away from it. An unfrozen partner marked "Y"
                                ' puts the form in update mode.
                                If objBP.Frozen = SAPbobsCOM.BoYesNoEnum.tYES Then
                                    grdCards.CommonSetting.SetCellEditable(1 + n, 1, False)
                                Else
                                    If dt.GetValue("Col_Frz", n) = "Y" Then
                                        Me.objSBOForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                                    End If
                                End If

                            End If
                        End If
                        pb.Value = n
                    Next
                Catch ex As Exception
                    objSBOApp.StatusBar.SetText(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                Finally
                    If Not IsNothing(Me.objSBOForm) Then
                        If Not IsNothing(pb) Then
                            pb.Stop()
                            pb = Nothing
                        End If
                        If Not IsNothing(objParentForm) Then
                            objParentForm.Form.Close()
                            objParentForm = Nothing
                        End If

                        Me.objSBOForm.Freeze(False)
                        Me.objSBOForm.Visible = True
                        Me.objSBOForm.Select()
                    End If
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Freezes each row marked "Y" whose column 1 cell is still editable, then locks that cell so a
    ''' later call skips it. Example: rows Y/editable, Y/locked and N lead to a single FreezeBP
    ''' call, for the first row.
    ''' </summary>
    Public Sub FreezeCustomers()
        Dim dt As SAPbouiCOM.DataTable

        dt = grdCards.DataTable

        For n As Integer = 0 To dt.Rows.Count - 1
            If dt.GetValue("Col_Frz", n) = "Y" And grdCards.CommonSetting.GetCellEditable(1 + n, 1) Then
                Dim strCardCode As String
                strCardCode = dt.GetValue("Col_Code", n)
                BPActions.FreezeBP(strCardCode)
                grdCards.CommonSetting.SetCellEditable(1 + n, 1, False)
            End If
        Next

        ' OK mode makes the next press of item "1" close the form instead of freezing again.
        Me.objSBOForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
    End Sub

End Class
