' Collects a customer group, a card-code range, a freeze threshold and a force-update flag, then
' opens the cards report for the matching customers. SetItems fills the group combo, sets the
' defaults and limits both choose-from-lists to customers. HandleItemEvent copies chosen codes
' into USER_01 and USER_02 and calls RunBulkUpdate on btnRun. RunBulkUpdate filters customers in
' code, writes the threshold to each one's U_ELVATIAFrzDr field and passes this form as the
' report's parent, so the report closes it once its grid is built.
Imports SAPbouiCOM
Imports SBOBDIBusinessLogic

Public Class ELVATIACardsReportSettingsForm

    Inherits SBOAddOn.SBOUserForm

#Region "Constants"
    Private Shared strFormType As String = AddOnNameSpace & "_FCRS"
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
    ''' Any parameters are ignored; this form reads all of its input from its own fields.
    ''' </summary>
    Public Sub New(ByVal SBOAddOn As SBOAddOn.SBOAddOn, ByVal params() As Object)
        MyBase.New(SBOAddOn)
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
            Return My.Application.Info.DirectoryPath & "\Resources\Forms\frmELVATIACardsReportSettings.xml"
        End Get
    End Property

    Protected Overrides ReadOnly Property UseLoadBatch() As Boolean
        Get
            Return True
        End Get
    End Property
#End Region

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
    ''' Adds five event types to the base user form's collection, each keyed by its enum name.
    ''' </summary>
    Public Shared ReadOnly Property FormEvents() As Collection
        Get
            Dim colTmp As Collection = SBOAddOn.SBOUserForm.FormEvents
            colTmp.add(SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED, SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED.ToString)
            colTmp.add(SAPbouiCOM.BoEventTypes.et_COMBO_SELECT, SAPbouiCOM.BoEventTypes.et_COMBO_SELECT.ToString)
            colTmp.add(SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST, SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST.ToString)
            colTmp.add(SAPbouiCOM.BoEventTypes.et_VALIDATE, SAPbouiCOM.BoEventTypes.et_VALIDATE.ToString)
            colTmp.add(SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED, SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED.ToString)
            Return colTmp
        End Get
    End Property

    Protected Overrides ReadOnly Property GetFormEvents() As Collection
        Get
            Return FormEvents
        End Get
    End Property

    ''' <summary>
    ''' Do we listen to Browser Events triggered by a internal browser object.
    ''' </summary>
    Public Overrides ReadOnly Property ListensToBrowserEvents() As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Sub SetItemsToAdd()
    End Sub

    Protected Overrides Sub SetItemsToListen()
    End Sub

    Public Overrides Sub HandleBeforeFormLoadEvent(ByVal pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
    End Sub

    Public Overrides Sub HandleAfterFormLoadEvent(ByVal pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
    End Sub

    Protected Overrides Function SetItems(ByRef strError As String) As Boolean
        Try
            ' Combo "9" gets one entry per customer group from OCRG, with GroupCode as the value
            ' and GroupName as the description.
            SBOAddOn.GeneralFuncs.FillComboBox(Me.objSBOForm.Items.Item("9").Specific.ValidValues, objSBOCompany, "Select GroupCode, GroupName From OCRG Where GroupType = 'C'", "GroupCode", "GroupName", True, True, False)
            ' USER_03 starts at BusinessLogic.MinDirToFreezeCard. USER_04 starts at "Y", which
            ' RunBulkUpdate turns into the report's force-update flag.
            Me.objSBOForm.DataSources.UserDataSources.Item("USER_03").ValueEx = BusinessLogic.MinDirToFreezeCard.ToString
            Me.objSBOForm.DataSources.UserDataSources.Item("USER_04").ValueEx = "Y"

            'Setting the conditions for Cards from this point on.
            Dim TmpChooseFromList As ChooseFromList
            Dim objConds As Conditions
            Dim objCond As Condition

            ' The conditions are read, extended with CardType = 'C' inside one bracket pair, and
            ' written back with SetConditions, because the change only applies once it is set
            ' back. CFL_3 gets the same condition below.
            TmpChooseFromList = Me.objSBOForm.ChooseFromLists.Item("CFL_2")
            objConds = TmpChooseFromList.GetConditions()
            objCond = objConds.Add()
            objCond.BracketOpenNum = 1
            objCond.Alias = "CardType"
            objCond.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
            objCond.CondVal = "C"
            objCond.BracketCloseNum = 1
            TmpChooseFromList.SetConditions(objConds)

            TmpChooseFromList = Me.objSBOForm.ChooseFromLists.Item("CFL_3")
            objConds = TmpChooseFromList.GetConditions()
            objCond = objConds.Add()
            objCond.BracketOpenNum = 1
            objCond.Alias = "CardType"
            objCond.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
            objCond.CondVal = "C"
            objCond.BracketCloseNum = 1
            TmpChooseFromList.SetConditions(objConds)

            objConds = Nothing
            objCond = Nothing

            ' Setup ends in update mode.
            Me.objSBOForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
            Return True
        Catch ex As Exception
            strError = ex.Message
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' A choice in CFL_2 or CFL_3 writes the chosen code into its edit; the run button runs the
    ''' bulk update.
    ''' </summary>
    Public Overrides Sub HandleItemEvent(ByVal pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        ' Only after-action events are handled.
        If pVal.BeforeAction Then Exit Sub
        Select Case pVal.ItemUID
            Case "5", "7"
                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST Then
                    Dim strCardCode As String = SBOAddOn.GeneralFuncs.GetChooseFromListValue(pVal, "CardCode")
                    ' Item "5" fills USER_01, the lower bound, and "7" fills USER_02, the upper
                    ' bound. An empty choice leaves the field as it was.
                    If strCardCode <> "" Then Me.objSBOForm.DataSources.UserDataSources.Item(IIf(pVal.ItemUID = "5", "USER_01", "USER_02")).ValueEx = strCardCode
                End If
            Case "btnRun"
                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then RunBulkUpdate()
        End Select
    End Sub

    ''' <summary>
    ''' Writes the threshold to U_ELVATIAFrzDr of each customer of the chosen group and range, then
    ''' opens the report over them.
    ''' </summary>
    Private Sub RunBulkUpdate()
        Dim lstCards As New List(Of String)
        Dim rs As SAPbobsCOM.Recordset
        Dim objBP As SAPbobsCOM.BusinessPartners
        Dim strGroup, strFrom, strTo, strCardCode As String

        With Me.objSBOForm.DataSources.UserDataSources
            ' USER_05 holds the group code. An empty group or bound means that filter is not
            ' applied.
            strGroup = .Item("USER_05").ValueEx
            strFrom = .Item("USER_01").ValueEx
            strTo = .Item("USER_02").ValueEx
        End With

        ' The group and range are applied in code.
        rs = objSBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' All customers are read in CardCode order and filtered in the loop, so lstCards keeps
        ' that order.
        rs.DoQuery("Select CardCode, GroupCode From OCRD Where CardType = 'C' Order By CardCode")
        While Not rs.EoF
            strCardCode = rs.Fields.Item("CardCode").Value.ToString()
            ' Both bounds are inclusive and compared ordinally, not numerically. With "C100" to
            ' "C200", both "C150" and "C1000" pass, while "C3" does not.
            If (strGroup = "" OrElse rs.Fields.Item("GroupCode").Value.ToString() = strGroup) AndAlso _
                (strFrom = "" OrElse String.CompareOrdinal(strCardCode, strFrom) >= 0) AndAlso _
                (strTo = "" OrElse String.CompareOrdinal(strCardCode, strTo) <= 0) Then lstCards.Add(strCardCode)
            rs.MoveNext()
        End While

        ' When nothing matches, no customer is updated and no report is opened.
        If lstCards.Count = 0 Then
            objSBOApp.StatusBar.SetText("לא נמצאו לקוחות בטווח", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            Exit Sub
        End If

        ' One BusinessPartners object is reused, reloaded by GetByKey for each code.
        objBP = objSBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)
        For Each strCardCode In lstCards
            If objBP.GetByKey(strCardCode) Then
                ' Val reads the leading number of USER_03, so "12x" writes 12 and non-numeric text
                ' writes 0. Codes that GetByKey cannot load are skipped here but are still passed
                ' to the report.
                objBP.UserFields.Fields.Item("U_ELVATIAFrzDr").Value = Val(Me.objSBOForm.DataSources.UserDataSources.Item("USER_03").ValueEx)
                objBP.Update()
            End If
        Next

        ' The order matches the report's runtime constructor: parent form, codes array, and a
        ' Boolean that is True only when USER_04 is exactly "Y".
        objSBOAddOn.OpenUserFormWithParams(GetType(ELVATIACardsReportForm), New Object() {Me, lstCards.ToArray(), Me.objSBOForm.DataSources.UserDataSources.Item("USER_04").ValueEx = "Y"})
    End Sub

    ''' <summary>
    ''' Add and update data events reach this handler, but neither case does anything.
    ''' </summary>
    Public Overrides Sub HandleDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Select Case BusinessObjectInfo.EventType
            Case SAPbouiCOM.BoEventTypes.et_FORM_DATA_ADD
            Case SAPbouiCOM.BoEventTypes.et_FORM_DATA_UPDATE
        End Select
    End Sub

    ''' <summary>
    ''' Returning from a child form needs no action here.
    ''' </summary>
    Public Overrides Sub ReturnFromChild(ByVal ItemUID As String)
    End Sub

    ''' <summary>
    ''' Handles events triggered by the internal Browser object.
    ''' </summary>
    ''' <param name="EventType"></param>
    ''' <remarks></remarks>
    Public Overrides Sub HandleBrowserEvent(ByVal EventType As SBOAddOn.SBOForm.BrowserEventTypes, ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    End Sub

    ''' <summary>
    ''' Choose from list event handler
    ''' </summary>
    ''' <param name="ItemUID"></param>
    ''' <param name="SelectedRows"></param>
    ''' <remarks></remarks>
    Public Overrides Sub ReturnFromChooseFromList(ByVal ItemUID As String, ByVal SelectedRows As SAPbouiCOM.DataTable)
    End Sub
End Class
