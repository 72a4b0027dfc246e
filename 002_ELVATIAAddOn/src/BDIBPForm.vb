' Extends the add-on's form wrapper for the "134" form type, adding its own controls and reacting
' to business-partner data events. Before the form loads, SetItems adds an image button next to
' item 41, plus an OCRD-bound edit field and its label placed above items 10002067 and 10002066.
' Pressing the button in add or OK mode builds an identity-info object from form fields and opens
' ELVATIAQueryForm with it. After a successful add, OnAddCard runs. An update is handled in two
' passes: the before-action pass records in _boolIdentityChanged whether identity fields differ
' from the stored record, and the after-action pass calls OnUpdateCard only when that flag is set
' and the save succeeded.
Imports SBOAddOn

Public Class BDIBPForm
    Inherits SBOForm

    ''' <summary>
    ''' Carries the result of the before-action update check into the matching after-action call. It
    ''' is reset at the start of each before pass and again once acted on, so a later save with no
    ''' identity changes does not trigger OnUpdateCard.
    ''' </summary>
    Private _boolIdentityChanged As Boolean
    ''' <summary>
    ''' The shared FormType and the instance FormTypeEX both return this value, so both views of the
    ''' type stay in step.
    ''' </summary>
    Private Shared strFormType As String = "134"

    Public Sub New(ByVal SBOAddOn As SBOAddOn.SBOAddOn, ByVal Form As SAPbouiCOM.Form)
        MyBase.New(SBOAddOn, Form)
    End Sub

    Public Shared ReadOnly Property FormType() As String
        Get
            Return strFormType
        End Get
    End Property

    Protected Overrides ReadOnly Property FormTypeEX() As String
        Get
            Return strFormType
        End Get
    End Property

    Protected Overrides ReadOnly Property XMLData() As String
        Get
            Return ""
        End Get
    End Property

    Protected Overrides ReadOnly Property XMLDataFile() As String
        Get
            Return ""
        End Get
    End Property

    Protected Overrides ReadOnly Property GetFormEvents() As Microsoft.VisualBasic.Collection
        Get
            Return FormEvents
        End Get
    End Property

    ''' <summary>
    ''' Builds on the base event set and adds four event types, keyed by their enum names.
    ''' Collection.Add rejects a key that is already present, so the base set must not hold any of
    ''' these four.
    ''' </summary>
    Public Overloads Shared ReadOnly Property FormEvents() As Microsoft.VisualBasic.Collection
        Get
            Dim colEvents As Microsoft.VisualBasic.Collection = SBOForm.FormEvents
            With colEvents
                .Add(SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED, SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED.ToString)
                .Add(SAPbouiCOM.BoEventTypes.et_FORM_DATA_ADD, SAPbouiCOM.BoEventTypes.et_FORM_DATA_ADD.ToString)
                .Add(SAPbouiCOM.BoEventTypes.et_FORM_DATA_DELETE, SAPbouiCOM.BoEventTypes.et_FORM_DATA_DELETE.ToString)
                .Add(SAPbouiCOM.BoEventTypes.et_FORM_DATA_UPDATE, SAPbouiCOM.BoEventTypes.et_FORM_DATA_UPDATE.ToString)
            End With
            Return colEvents

        End Get
    End Property

    Public Overrides Sub HandleDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Dim xmlDoc As New Xml.XmlDocument()
        Dim objSboDS As SAPbouiCOM.DBDataSource
        Dim strKey As String

        Select Case BusinessObjectInfo.EventType
            Case SAPbouiCOM.BoEventTypes.et_FORM_DATA_ADD
                ' Add is only acted on after a committed, successful save, so OnAddCard works with
                ' a record that exists.
                If BusinessObjectInfo.BeforeAction = False Then
                    If BusinessObjectInfo.ActionSuccess = True Then
                        ' ObjectKey is an XML string; the inner text of its last node is taken as
                        ' the card key.
                        xmlDoc.LoadXml(BusinessObjectInfo.ObjectKey)
                        strKey = xmlDoc.LastChild.InnerText
                        SBOBDIBusinessLogic.BPActions.OnAddCard(strKey)
                    End If
                End If
            Case SAPbouiCOM.BoEventTypes.et_FORM_DATA_UPDATE
                xmlDoc.LoadXml(BusinessObjectInfo.ObjectKey)
                strKey = xmlDoc.LastChild.InnerText
                objSboDS = objSBOForm.DataSources.DBDataSources.Item("OCRD")
                ' The before pass compares the stored partner, loaded by key, with row 0 of the
                ' form's OCRD data source. A change in any of the tax ID, default bank, account or
                ' branch sets the flag.
                If BusinessObjectInfo.BeforeAction = True Then
                    _boolIdentityChanged = False
                    Dim objOCRD As SAPbobsCOM.BusinessPartners = objSBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)
                    objOCRD.GetByKey(strKey)
                    If objOCRD.FederalTaxID <> objSboDS.GetValue("LicTradNum", 0) Or _
                    objOCRD.DefaultBankCode <> objSboDS.GetValue("DflBankKey", 0) Or _
                    objOCRD.DefaultAccount <> objSboDS.GetValue("DflAccount", 0) Or _
                    objOCRD.DefaultBranch <> objSboDS.GetValue("DflBranch", 0) Then
                        _boolIdentityChanged = True
                    End If
                    ' Releases the DI business object straight away rather than waiting for
                    ' garbage collection.
                    If System.Runtime.InteropServices.Marshal.IsComObject(objOCRD) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(objOCRD)
                Else
                    ' Both the flag from the before pass and a successful save are required before
                    ' OnUpdateCard runs.
                    If _boolIdentityChanged = True And BusinessObjectInfo.ActionSuccess = True Then
                        _boolIdentityChanged = False
                        SBOBDIBusinessLogic.BPActions.OnUpdateCard(strKey)
                    End If
                End If
            Case SAPbouiCOM.BoEventTypes.et_FORM_DATA_DELETE

        End Select
    End Sub

    Public Overrides Sub HandleItemEvent(pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        ' Looks up the pressed item and branches on its unique ID.
        Dim otmpItem As SAPbouiCOM.Item = objSBOForm.Items.Item(pVal.ItemUID)
        Dim strUid As String = otmpItem.UniqueID
        Select Case strUid
            Case "btnELVATIA_ID"
                ' Reacts only to the before-action press while the form is in add or OK mode.
                If (objSBOForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Or objSBOForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE) And _
                    pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And _
                    pVal.BeforeAction = True Then
                    ' With item 41 empty, nothing opens. Its value is passed as the
                    ' company ID (itCompID).
                    If objSBOForm.Items.Item("41").Specific.Value <> "" Then
                        ' New Object(2) allocates three slots, indices 0 to 2.
                        Dim args() As Object = New Object(2) {}
                        Dim objBDIIDInfo As New ELVATIA.ELVATIAInfo.ELVATIAIdentityInfo(ELVATIA.ELVATIAInfo.IDTypes.itCompID, objSBOForm.Items.Item("41").Specific.Value, objSBOForm.Items.Item("121").Specific.Value, objSBOForm.Items.Item("119").Specific.Value, objSBOForm.Items.Item("89").Specific.Value, "")
                        args(0) = objBDIIDInfo
                        ' In OK mode, the values of items 5 and 7 are passed as the second and
                        ' third arguments; in add mode, empty strings are passed instead.
                        If objSBOForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            args(1) = objSBOForm.Items.Item("5").Specific.Value
                            args(2) = objSBOForm.Items.Item("7").Specific.Value
                        Else
                            args(1) = ""
                            args(2) = ""
                        End If
                        objSBOAddOn.OpenUserFormWithParams(GetType(ELVATIAQueryForm), args)
                    End If
                End If

        End Select
    End Sub

    Protected Overrides Function SetItems(ByRef strError As String) As Boolean
        Dim objItem As SAPbouiCOM.Item
        Dim objButton As SAPbouiCOM.Button
        Dim objEditText As SAPbouiCOM.EditText

        Try
            ' Freezing stops redraws while items are added; the Finally block unfreezes the form
            ' even if a step throws.
            objSBOForm.Freeze(True)

            'Add ELVATIA Button
            objItem = objSBOForm.Items.Add("btnELVATIA_ID", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            objItem.Width = 20
            objItem.Height = objSBOForm.Items.Item("41").Height
            objItem.Top = objSBOForm.Items.Item("41").Top
            ' Sits 2 units left of item 41 with the same top and height. For example, if item 41
            ' has Left 100, then 100 - 20 - 2 gives Left 78.
            objItem.Left = objSBOForm.Items.Item("41").Left - objItem.Width - 2
            objItem.LinkTo = "41"
            objItem.Enabled = True
            objButton = objItem.Specific
            objButton.Type = SAPbouiCOM.BoButtonTypes.bt_Image
            objButton.Image = My.Application.Info.DirectoryPath & "\Resources\Images\small_logo.jpg"

            'Add etELVATIAFrz
            objItem = objSBOForm.Items.Add("etELVATIAFrz", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            objItem.Width = objSBOForm.Items.Item("10002067").Width
            objItem.Height = objSBOForm.Items.Item("10002067").Height
            ' Placed 5 units above item 10002067, with the same size and panes so it appears on
            ' the same tab. For example, Top 200 and Height 14 give 200 - 5 - 14 = 181.
            objItem.Top = objSBOForm.Items.Item("10002067").Top - 5 - objItem.Height
            objItem.Left = objSBOForm.Items.Item("10002067").Left
            objItem.FromPane = objSBOForm.Items.Item("10002067").FromPane
            objItem.ToPane = objSBOForm.Items.Item("10002067").ToPane
            objItem.LinkTo = "10002067"

            objEditText = objItem.Specific
            ' Binding to U_ELVATIAFrzDr on OCRD makes the value load and save with the partner
            ' record.
            objEditText.DataBind.SetBound(True, "OCRD", "U_ELVATIAFrzDr")

            'Add stELVATIAFrz
            objItem = objSBOForm.Items.Add("stELVATIAFrz", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            objItem.Width = objSBOForm.Items.Item("10002066").Width
            objItem.Height = objSBOForm.Items.Item("10002066").Height
            objItem.Top = objSBOForm.Items.Item("10002066").Top - 5 - objItem.Height
            objItem.Left = objSBOForm.Items.Item("10002066").Left
            objItem.FromPane = objSBOForm.Items.Item("10002066").FromPane
            objItem.ToPane = objSBOForm.Items.Item("10002066").ToPane
            ' Links the label to the new edit field rather than to the item it was positioned
            ' from.
            objItem.LinkTo = "etELVATIAFrz"
            objItem.Specific.Caption = "בדוק הקפאה החל מדירוג ELVATIA"

            Return True
        Catch ex As Exception
            ' The message is returned through strError, and False tells the caller that setup
            ' failed.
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

    ''' <summary>
    ''' Adds the custom items before the form loads. On failure, the error is shown on the status
    ''' bar and BubbleEvent is set to False to stop further processing of the event.
    ''' </summary>
    Public Overrides Sub HandleBeforeFormLoadEvent(pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim strError As String

        If SetItems(strError) = False Then
            objSBOApp.StatusBar.SetText(strError, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            BubbleEvent = False
        End If
    End Sub

End Class
