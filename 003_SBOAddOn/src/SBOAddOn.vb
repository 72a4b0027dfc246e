''' <summary>
''' Connects an add-on to the SAP Business One UI API, optionally opens the DI API company, and
''' routes the application's events to handler objects for each form. The constructor runs a fixed
''' sequence: connect the UI, optionally fetch the DI company and verify or build the schema, then
''' call the subclass hooks for forms, register event filters by scanning SBOForm subclasses, and
''' build menus. Registered form types are kept in colHandledFormTypes by form type, and live
''' handler objects are kept in colSBOForms by form UID from load until unload. Menu clicks go to
''' delegates in dicMenus, or else to the active form as browser events, and child forms notify
''' their parent form when they close. The application, company and right-to-left flag are shared
''' through Globals.
''' </summary>
Public MustInherit Class SBOAddOn
    Implements IDisposable


#Region "BP Constants"
    ''' <summary>
    ''' Name Space constant for ID basis, value is "COR"
    ''' </summary>
    Public Const BP_NAME_SPACE As String = "COR"
#End Region
#Region "Abstract Members"
    ''' <summary>
    ''' Read from the base constructor, which runs before a derived class's field initializers and
    ''' constructor body, so an override must not depend on state that the derived class sets up.
    ''' </summary>
    Protected MustOverride ReadOnly Property AddOnIdentifier() As String
    ''' <summary>
    ''' Called only when the constructor is asked for the DI object; a False result leads to
    ''' BuildDBSchema, and a False result from that makes the constructor throw.
    ''' </summary>
    Protected MustOverride Function VerifyDBSchema() As Boolean
    Protected MustOverride Function BuildDBSchema() As Boolean
    ''' <summary>
    ''' The constructor calls these in this order: AddUserForms, AddForms, the event filter setup,
    ''' then SetAppMenus.
    ''' </summary>
    Protected MustOverride Sub AddUserForms()
    Protected MustOverride Sub AddForms()
    Protected MustOverride Sub SetAppMenus()
#End Region
#Region "Define Private Members"
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below receive the UI events; it is assigned in
    ''' SetApplication.
    ''' </summary>
    Protected WithEvents objSBOApp As SAPbouiCOM.Application
    ''' <summary>
    ''' Set only when the constructor gets GetDIObject True, and Nothing otherwise.
    ''' </summary>
    Protected objSBOCompany As SAPbobsCOM.Company
    ''' <summary>
    ''' Filled by the constructor and overwritten by each successful GetDISession, which changes
    ''' what CurrentUser returns.
    ''' </summary>
    Protected objSBOUser As SAPbobsCOM.Users

    'A private variable to hold the collection of handled form types
    Protected colHandledFormTypes As New Dictionary(Of String, Type)
    'A private variable to hold the collection of Loaded SBO forms
    Public colSBOForms As New SBOFormCollection
    'A private variable to hold the collection of child forms launched from the SBOComponent Parent
    Protected colChildForms As Dictionary(Of String, SBOParentForm)
    'A private variable to hold the collection of Menu functions binded to a specific handlers
    Protected dicMenus As New Dictionary(Of String, [SBOMenuEvent])
#End Region

#Region "Private members of the Class"
    ''' <summary>
    ''' When not Nothing, the data and item event handlers cancel the events of every other form by
    ''' setting BubbleEvent to False.
    ''' </summary>
    Private frmModal As SBOForm
#End Region

#Region "Protected members of the class"
    ''' <summary>
    ''' Pairs a parent form with the item UID that is handed back to it through ReturnFromChild when
    ''' the child closes.
    ''' </summary>
    Protected Structure SBOParentForm
        Public objParentForm As SBOForm
        Public strItemUID As String
        Public Sub New(ByVal ParentForm As SBOForm, ByVal ItemUID As String)
            objParentForm = ParentForm
            strItemUID = ItemUID
        End Sub
    End Structure
    ''' <summary>
    ''' Has the same shape as the UI menu event, so a handler can cancel the menu action by setting
    ''' BubbleEvent to False.
    ''' </summary>
    Protected Delegate Sub SBOMenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
#End Region
#Region "Events"
    ''' <summary>
    ''' Raised on application shutdown, company change and server termination; listeners decide what
    ''' to do.
    ''' </summary>
    Public Event ShutDown()
#End Region
#Region "Constructors"

    Protected Sub New(ByVal strConnectionString As String, Optional ByVal GetDIObject As Boolean = False)
        'Sets the application object
        SetApplication(AddOnIdentifier, strConnectionString)
        'Sets the application in the global object
        Globals.objSBOApp = objSBOApp

        'If the addon requires to be connected to the DI API
        If GetDIObject Then
            'Gets the DI Company Object
            objSBOCompany = objSBOApp.Company.GetDICompany
            ' Assigned before the Nothing check, so a failed fetch leaves Globals holding Nothing
            ' while the exception propagates.
            Globals.objSBOCompany = objSBOCompany

            'If it fails for any reason then throw an exception
            If IsNothing(objSBOCompany) Then Throw New Exception("Error while initiating the Add-On" & vbCrLf)

            If Not VerifyDBSchema() Then
                If Not BuildDBSchema() Then
                    Throw New Exception("Could not build the appropriate DB Schema")
                End If
            End If

            ' Loads the logged-on user record, keyed by the company's UserSignature.
            objSBOUser = objSBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUsers)
            objSBOUser.GetByKey(objSBOCompany.UserSignature)
        End If
        'Builds the user forms
        AddUserForms()
        'Builds the block forms
        AddForms()
        'Set event filters and subscribe events
        SetEventFilters()
        'Sets the menus for the application
        SetAppMenus()

    End Sub

#End Region

#Region "Menu Events Handling functions"

    ''' <summary>
    ''' Acts only after the action. An empty input selects the active form, and the form's XML is
    ''' written to the application directory as Title.xml, replacing any existing file.
    ''' </summary>
    Private Sub ExportForm(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        If pVal.BeforeAction Then Exit Sub
        Try
            Dim oForm As SAPbouiCOM.Form
            Dim strFileName As String
            Dim strFormUID = InputBox("Type Form UniqueID", , , -1, -1)

            If strFormUID <> "" Then
                oForm = objSBOApp.Forms.GetForm(strFormUID, 1)
            Else
                oForm = objSBOApp.Forms.ActiveForm
            End If

            If Not IsNothing(oForm) Then
                strFileName = My.Application.Info.DirectoryPath & "\" & oForm.Title & ".xml"
                Dim strXML As String
                strXML = oForm.GetAsXML
                My.Computer.FileSystem.WriteAllText(strFileName, strXML, False)
            End If
        Catch ex As Exception
            ' Any failure, including a form UID that matches no form, is reported on the status
            ' bar instead of being thrown.
            objSBOApp.StatusBar.SetText(ex.Message)
        End Try
    End Sub

    Private Sub PrintReport(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    End Sub

#End Region

#Region "Properties"
    Public Shared ReadOnly Property AddOnNameSpace() As String
        Get
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Reading AppId on a dead connection throws, and any exception maps to False; ClearMenus
    ''' relies on this to skip menu removal.
    ''' </summary>
    Public ReadOnly Property IsSBOAlive() As Boolean
        Get
            Try
                Return objSBOApp.AppId.ToString <> ""
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property
    Public ReadOnly Property CurrentUser() As SAPbobsCOM.Users
        Get
            Return objSBOUser
        End Get
    End Property
    ''' <summary>
    ''' True only while the client language is Hebrew; SetApplication and the language-change event
    ''' keep the flag current.
    ''' </summary>
    Public ReadOnly Property RightJustified() As Boolean
        Get
            Return Globals.boolRightToLeftMode
        End Get
    End Property

#End Region
#Region "Functions"
    ''' <summary>
    ''' Connect must succeed before GetApplication; the identifier is set first so the connection is
    ''' made under this add-on's identity.
    ''' </summary>
    Private Sub SetApplication(ByVal strAddOnIdentifier As String, ByVal strConnectionString As String)
        'Define SBO UI COM GUI Object
        Dim SBOGuiAPI As New SAPbouiCOM.SboGuiApi
        'Set SBO GUI Identifier
        SBOGuiAPI.AddonIdentifier = strAddOnIdentifier
        'Connect
        SBOGuiAPI.Connect(strConnectionString)
        'Assign the application object
        objSBOApp = SBOGuiAPI.GetApplication
        'Set right to left 
        Globals.boolRightToLeftMode = objSBOApp.Language = SAPbouiCOM.BoLanguages.ln_Hebrew
    End Sub

    'Makes a connection to the company DI API
    Public Function GetDISession(ByRef ConnectionError As String) As SAPbobsCOM.Company
        ' Opens a separate DI connection that reuses the UI session's login through the context
        ' cookie. It returns Nothing with ConnectionError filled when either step returns a
        ' nonzero code, and returns Nothing with ConnectionError untouched when an exception
        ' occurs.
        Try
            Dim newCompany As SAPbobsCOM.Company
            newCompany = New SAPbobsCOM.Company
            Dim strContext, strConnectionString As String
            Dim lError As Integer

            strContext = newCompany.GetContextCookie
            'Connect to the UI API
            strConnectionString = objSBOApp.Company.GetConnectionContext(strContext)

            If newCompany.Connected Then
                newCompany.Disconnect()
            End If

            'Create a new DI API connection to the company
            lError = newCompany.SetSboLoginContext(strConnectionString)

            ' Connect runs only if the login context was accepted, so lError keeps the first
            ' nonzero code that is reported.
            If lError = 0 Then lError = newCompany.Connect()
            If lError = 0 Then
                'Create a new User object and set the SBO user.
                objSBOUser = newCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUsers)
                objSBOUser.GetByKey(newCompany.UserSignature)
                Return newCompany
            Else
                ConnectionError = newCompany.GetLastErrorDescription()
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Records the child form's parent and makes sure the FORM_CLOSE filter covers the child's form
    ''' type, so ItemEvent sees the close even for form types that are not handled. Any error, such
    ''' as a child UID that is already registered, is swallowed and the filters are left unchanged.
    ''' </summary>
    Public Sub AddChildForm(ByVal Form As SAPbouiCOM.Form, ByVal ParentForm As SBOForm, ByVal ItemUID As String, Optional ByVal IsModal As Boolean = False)

        If IsNothing(colChildForms) Then colChildForms = New Dictionary(Of String, SBOParentForm)
        Dim ef As SAPbouiCOM.EventFilter
        Dim efs As SAPbouiCOM.EventFilters
        Dim s As String
        Try
            colChildForms.Add(Form.UniqueID, New SBOParentForm(ParentForm, ItemUID))

            efs = objSBOApp.GetFilter

            Try
                ' Item throws when the event type is not yet in the filter set, and the catch then
                ' adds it.
                ef = efs.Item(SAPbouiCOM.BoEventTypes.et_FORM_CLOSE)
            Catch ex As Exception
                ef = efs.Add(SAPbouiCOM.BoEventTypes.et_FORM_CLOSE)
            End Try

            Try
                ' Likewise, looking up an unlisted form type throws, and the catch adds that type
                ' to the close filter.
                s = ef.Item(Form.TypeEx)
            Catch ex As Exception
                ef.AddEx(Form.TypeEx)
            End Try

            ' The changed filter set takes effect only once it is passed back to the application.
            objSBOApp.SetFilter(efs)

        Catch ex As Exception

        End Try

    End Sub


    Public Sub OpenChooseFromList(ByVal ParentForm As SBOForm, ByVal ParentItemID As String, ByVal Query As String)
        colSBOForms.LoadChooseFromListForm(Me, ParentForm, ParentItemID, Query)
    End Sub

    Public Function OpenUserFormWithParams(ByVal FormType As Type, ByVal params() As Object) As SBOUserForm
        Return colSBOForms.LoadUserFormWithParams(Me, FormType, params)
    End Function

    ''' <summary>
    ''' eventTypes maps each event type to its position in SetFilters, so form types found later
    ''' attach to the filter that already exists. MENU_CLICK is added last without any form type, so
    ''' menu clicks reach MenuEvent.
    ''' </summary>
    Private Sub SetEventFilters()
        Dim eventTypes As New Dictionary(Of SAPbouiCOM.BoEventTypes, Integer)
        Dim SetFilters As New SAPbouiCOM.EventFilters
        ' Only the entry assembly (the add-on's own when hosted where there is none, as under a
        ' test runner) is scanned, so form classes must live in the executable to be registered.
        ' This is why SBOChooseFromList is added by hand below.
        For Each sType As Type In If(System.Reflection.Assembly.GetEntryAssembly, Me.GetType.Assembly).GetTypes
            SetType(sType, SetFilters, eventTypes)
        Next
        SetType(GetType(SBOChooseFromList), SetFilters, eventTypes)
        SetFilters.Add(SAPbouiCOM.BoEventTypes.et_MENU_CLICK)
        objSBOApp.SetFilter(SetFilters)
    End Sub

    ''' <summary>
    ''' Registers one SBOForm subclass and adds its form type to the filter of each event it
    ''' declares. For example, if the first type declares events A and B, they get indexes 0 and 1.
    ''' A later type declaring B and C reuses index 1 through the catch, while C gets Count-1 = 2.
    ''' </summary>
    Private Sub SetType(ByVal SBOType As Type, ByVal SBOEventFilters As SAPbouiCOM.EventFilters, ByVal EventTypes As Dictionary(Of SAPbouiCOM.BoEventTypes, Integer))

        Dim Filter As SAPbouiCOM.EventFilter
        Dim EventType As SAPbouiCOM.BoEventTypes
        Dim SBOEvents As Collection
        Dim i As Integer
        Dim strFormType As String

        If SBOType.IsSubclassOf(GetType(SBOForm)) Then
            Try
                ' FormType and FormEvents are read as Shared properties (the target is Nothing),
                ' so every SBOForm subclass must expose them as Shared. A type whose FormType is
                ' DummyFormTypeEx gets no registration and no filters.
                strFormType = SBOType.InvokeMember("FormType", Reflection.BindingFlags.GetProperty, Nothing, Nothing, New Object() {})
                If strFormType <> SBOForm.DummyFormTypeEx Then
                    colHandledFormTypes.Add(strFormType, SBOType)
                    Try
                        ' A subclass that does not expose FormEvents falls back to the base
                        ' SBOForm.FormEvents list.
                        SBOEvents = SBOType.InvokeMember("FormEvents", Reflection.BindingFlags.GetProperty, Nothing, Nothing, New Object() {})
                    Catch ex As MissingMethodException
                        SBOEvents = SBOForm.FormEvents
                    End Try
                    For Each EventType In SBOEvents
                        Try
                            Filter = SBOEventFilters.Add(EventType)
                            'to retrieve id's
                            EventTypes.Add(EventType, SBOEventFilters.Count - 1)
                        Catch ex As Exception
                            ' Reached when Add fails for an event type already in the set; the
                            ' index saved when it was first added selects that existing filter.
                            EventTypes.TryGetValue(EventType, i)
                            Filter = SBOEventFilters.Item(i)
                        End Try
                        ' Adding the form type limits this event's filter to the registered forms.
                        Filter.AddEx(strFormType)
                    Next
                End If
            Catch ex As Exception
                ' Rethrown so that a registration error, such as a duplicate FormType, aborts the
                ' add-on's construction.
                Throw
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Removes any menu with the same UID first, so the setup can run again without a duplicate.
    ''' The menu is created only under a parent that is a popup with submenus, and otherwise nothing
    ''' happens and no handler is stored.
    ''' </summary>
    Protected Sub AddUserMenu(ByVal Parent As String,
                         ByVal UID As String,
                         ByVal Type As SAPbouiCOM.BoMenuType,
                         ByVal Caption As String,
                         ByVal Position As Integer,
                         Optional ByVal MenuEventHandler As [SBOMenuEvent] = Nothing)

        If objSBOApp.Menus.Exists(UID) Then
            objSBOApp.Menus.RemoveEx(UID)
        End If
        Dim item As SAPbouiCOM.MenuItem
        Dim newItem As SAPbouiCOM.MenuCreationParams
        item = objSBOApp.Menus.Item(Parent)
        If Not IsNothing(item) AndAlso item.Type = SAPbouiCOM.BoMenuType.mt_POPUP _
                      AndAlso Not IsNothing(item.SubMenus) Then
            newItem = objSBOApp.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_MenuCreationParams)
            newItem.UniqueID = UID
            newItem.Type = Type
            newItem.String = Caption
            newItem.Position = Position
            item.SubMenus.AddEx(newItem)

            If Not IsNothing(MenuEventHandler) Then
                ' Add throws if the UID is already in dicMenus, so a handler registered twice for
                ' the same UID raises an error here.
                dicMenus.Add(UID, MenuEventHandler)
            End If
        End If
    End Sub

#Region "Sbo Events"
    'Events
    Private Sub objSBOApp_AppEvent(ByVal EventType As SAPbouiCOM.BoAppEventTypes) Handles objSBOApp.AppEvent

        ' Shutdown-like events are passed on to listeners, and a language change recomputes the
        ' right-to-left flag.
        Select Case EventType
            Case SAPbouiCOM.BoAppEventTypes.aet_ShutDown, SAPbouiCOM.BoAppEventTypes.aet_CompanyChanged, SAPbouiCOM.BoAppEventTypes.aet_ServerTerminition
                RaiseEvent ShutDown()
            Case SAPbouiCOM.BoAppEventTypes.aet_LanguageChanged
                Globals.boolRightToLeftMode = objSBOApp.Language = SAPbouiCOM.BoLanguages.ln_Hebrew
        End Select

    End Sub

    Private Sub objSBOApp_FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean) Handles objSBOApp.FormDataEvent
        Dim objFormtype As Type
        Dim objSBOForm As SBOForm
        If Not IsNothing(frmModal) Then
            If frmModal.UniqueID <> BusinessObjectInfo.FormUID Then
                BubbleEvent = False
                Exit Sub
            End If
        End If
        ' TryGetValue leaves objFormtype as Nothing for an unregistered form type, so such events
        ' pass through untouched.
        colHandledFormTypes.TryGetValue(BusinessObjectInfo.FormTypeEx, objFormtype)
        If IsNothing(objFormtype) Then Exit Sub

        If Not objFormtype.IsSubclassOf(GetType(SBOForm)) Then Throw New Exception("System Error")

        Try
            colSBOForms.TryGetValue(BusinessObjectInfo.FormUID, objSBOForm)

            If IsNothing(objSBOForm) Then Throw New Exception("Could not handle form")

            ' The handler may set BubbleEvent to False to cancel the data operation.
            objSBOForm.HandleDataEvent(BusinessObjectInfo, BubbleEvent)
        Catch ex As Exception
            ' A form not tracked yet (a user form raises data events while it loads) is skipped
            ' like its item events; a handler's error is shown.
            If Not IsNothing(objSBOForm) Then objSBOApp.StatusBar.SetText(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Creates the handler for a non-user form on its before FORM_LOAD, passing this add-on and the
    ''' UI form to the constructor. Later events look the handler up by UID. User forms are never
    ''' created here, so their events are dispatched only once they are already in colSBOForms.
    ''' </summary>
    Private Sub objSBOApp_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) Handles objSBOApp.ItemEvent
        Dim objForm As SAPbouiCOM.Form
        Dim objSBOForm As SBOForm
        Dim objFormtype As Type
        If Not IsNothing(frmModal) Then
            If frmModal.UniqueID <> pVal.FormUID Then
                BubbleEvent = False
                Exit Sub
            End If
        End If
        colHandledFormTypes.TryGetValue(pVal.FormTypeEx, objFormtype)
        If IsNothing(objFormtype) = False Then
            If Not objFormtype.IsSubclassOf(GetType(SBOForm)) Then Throw New Exception("System Error")
            Try
                'User Form handles its own load event and it opens in modal mode
                If objFormtype.IsSubclassOf(GetType(SBOUserForm)) = False AndAlso colSBOForms.ContainsKey(FormUID) = False AndAlso pVal.EventType = SAPbouiCOM.BoEventTypes.et_FORM_LOAD AndAlso pVal.BeforeAction Then
                    objForm = objSBOApp.Forms.Item(FormUID)
                    objSBOForm = Activator.CreateInstance(objFormtype, New Object() {Me, objForm})
                    ' Checked again before Add because Add throws on a key that is already
                    ' present.
                    If colSBOForms.ContainsKey(FormUID) = False Then colSBOForms.Add(FormUID, objSBOForm)
                Else
                    colSBOForms.TryGetValue(FormUID, objSBOForm)
                End If

                ' Exit Try skips the dispatch but still runs the child-form check after the Try
                ' block.
                If IsNothing(objSBOForm) Then Exit Try

                If IsNothing(objSBOForm) = False Then
                    Select Case pVal.EventType
                        Case SAPbouiCOM.BoEventTypes.et_FORM_LOAD
                            If pVal.BeforeAction Then
                                objSBOForm.HandleBeforeFormLoadEvent(pVal, BubbleEvent)
                            ElseIf pVal.BeforeAction = False Then
                                objSBOForm.HandleAfterFormLoadEvent(pVal, BubbleEvent)
                            End If
                        Case SAPbouiCOM.BoEventTypes.et_FORM_UNLOAD
                            If pVal.Before_Action = True Then
                                objSBOForm.HandleBeforeFormUnLoadEvent(pVal, BubbleEvent)
                            Else
                                objSBOForm.HandleAfterFormUnLoadEvent(pVal, BubbleEvent)
                                ' Removed after the after-unload handler runs, so a new form
                                ' reusing this UID gets a new handler.
                                If colSBOForms.ContainsKey(FormUID) Then colSBOForms.Remove(FormUID)
                            End If
                        Case Else
                            objSBOForm.HandleItemEvent(pVal, BubbleEvent)
                    End Select
                End If
            Catch ex As Exception
                'If the objSBOApp Object has been Initialized
                If Not IsNothing(objSBOApp) Then objSBOApp.StatusBar.SetText(ex.Message)
            End Try
        End If

        ' Runs for any form type, since AddChildForm adds the child's type to the close filter. It
        ' runs only on a successful close, and it notifies the parent and then drops the child
        ' entry.
        If Not IsNothing(colChildForms) AndAlso colChildForms.ContainsKey(FormUID) And pVal.EventType = SAPbouiCOM.BoEventTypes.et_FORM_CLOSE And pVal.ActionSuccess Then
            Dim chForm As SBOParentForm
            chForm = colChildForms.Item(FormUID)
            objSBOForm = chForm.objParentForm
            objSBOForm.ReturnFromChild(chForm.strItemUID)
            colChildForms.Remove(FormUID)
        End If

    End Sub

    Private Sub objSBOApp_LayoutKeyEvent(ByRef eventInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean) Handles objSBOApp.LayoutKeyEvent
    End Sub

    ''' <summary>
    ''' Handlers registered in dicMenus take priority. Any other numeric menu UID is turned into a
    ''' BrowserEventTypes value and sent to the active form's handler if that form listens to
    ''' browser events.
    ''' </summary>
    Private Sub objSBOApp_MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean) Handles objSBOApp.MenuEvent
        Dim mEventType As SBOForm.BrowserEventTypes
        Dim MenuHandler As SBOMenuEvent
        Dim objSboForm As SBOForm
        Dim strFormUID As String
        Dim strMenuUID As String

        strMenuUID = pVal.MenuUID

        If dicMenus.TryGetValue(strMenuUID, MenuHandler) Then
            If Not IsNothing(MenuHandler) Then
                MenuHandler.Invoke(pVal, BubbleEvent)
            End If
        Else
            ' With no form open there is no active form to offer the menu to.
            If objSBOApp.Forms.Count = 0 Then Exit Sub
            strFormUID = objSBOApp.Forms.ActiveForm.UniqueID

            colSBOForms.TryGetValue(strFormUID, objSboForm)
            If Not IsNothing(objSboForm) AndAlso objSboForm.ListensToBrowserEvents _
                   AndAlso IsNumeric(strMenuUID) Then
                ' CStr(CInt(...)) turns the UID into an integer string first; for example "1288.0"
                ' passes IsNumeric and becomes "1288", which then parses into mEventType.
                If [Enum].TryParse(CStr(CInt(strMenuUID)), mEventType) Then
                    objSboForm.HandleBrowserEvent(mEventType, pVal, BubbleEvent)
                End If
            End If
        End If

    End Sub

    Private Sub objSBOApp_PrintEvent(ByRef eventInfo As SAPbouiCOM.PrintEventInfo, ByRef BubbleEvent As Boolean) Handles objSBOApp.PrintEvent
    End Sub

    Private Sub objSBOApp_ProgressBarEvent(ByRef pVal As SAPbouiCOM.ProgressBarEvent, ByRef BubbleEvent As Boolean) Handles objSBOApp.ProgressBarEvent
    End Sub

    Private Sub objSBOApp_ReportDataEvent(ByRef eventInfo As SAPbouiCOM.ReportDataInfo, ByRef BubbleEvent As Boolean) Handles objSBOApp.ReportDataEvent
    End Sub

    Private Sub objSBOApp_RightClickEvent(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo, ByRef BubbleEvent As Boolean) Handles objSBOApp.RightClickEvent
    End Sub

    Private Sub objSBOApp_StatusBarEvent(ByVal Text As String, ByVal MessageType As SAPbouiCOM.BoStatusBarMessageType) Handles objSBOApp.StatusBarEvent
    End Sub

    Private Sub objSBOApp_WidgetEvent(ByRef pWidgetData As SAPbouiCOM.WidgetData, ByRef BubbleEvent As Boolean) Handles objSBOApp.WidgetEvent
    End Sub
#End Region

#End Region
#Region "DIspose"

    ''' <summary>
    ''' Only dicMenus entries are considered, so menus added without a handler are not removed here;
    ''' numeric UIDs are skipped and left in place.
    ''' </summary>
    Protected Sub ClearMenus()
        If IsSBOAlive Then
            For Each strUID As String In dicMenus.Keys
                If Not IsNumeric(strUID) Then
                    objSBOApp.Menus.RemoveEx(strUID)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' The disposedValue guard makes menu removal happen once; the disposing flag is not consulted.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            ClearMenus()
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.

    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Does the cleanup through the shared overload and then tells the garbage collector that
        ' no finalization is needed.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region
End Class
