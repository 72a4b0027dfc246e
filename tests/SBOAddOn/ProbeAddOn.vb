Imports SAPbouiCOM
Imports SBOAddOn

''' <summary>An add-on for 003's tests: a note table and object, a menu under a popup and one under a plain menu.</summary>
Public Class ProbeAddOn
    Inherits SBOAddOn.SBOAddOn
    ''' <summary>
    ''' Clicks gets one "MenuUID BeforeAction" entry per menu event handled, such as "T_M1 True".
    ''' App is taken from objSBOApp in the constructor so the tests can drive the client.
    ''' </summary>
    Public ReadOnly Clicks As New List(Of String), App As Application
    ''' <summary>
    ''' When set, HandleMenu clears BubbleEvent. The tests show that the after-action event then
    ''' never arrives.
    ''' </summary>
    Public CancelMenus As Boolean

    Public Sub New(Session As String)
        MyBase.New(Session, True)
        App = objSBOApp
    End Sub

    Protected Overrides ReadOnly Property AddOnIdentifier As String
        Get
            Return ""
        End Get
    End Property

    Protected Overrides Function VerifyDBSchema() As Boolean
        ' Returning False every time, while BuildDBSchema returns True, leads to the schema being
        ' built on start, as DatabaseSetupBuildsAndUpdatesTablesAndRefusesConflicts confirms.
        Return False
    End Function

    Protected Overrides Function BuildDBSchema() As Boolean
        ' The table is named here without "@". Afterwards it is reached as "@T_NOTE", which is
        ' also the name the field below and the form's data source use.
        DatabaseSetup.AddUserTable("T_NOTE", "Notes", SAPbobsCOM.BoUTBTableType.bott_MasterData)
        ' The field named "Text" becomes the column U_Text, which the test looks for and the
        ' form's item 4 binds to.
        DatabaseSetup.AddUserField("@T_NOTE", "Text", "Text", SAPbobsCOM.BoFieldTypes.db_Alpha, False, 50)
        ' The form's XML names ObjectType "T_NOTE", so its data events come from this object.
        DatabaseSetup.AddUserObject("T_NOTE", "Notes", "T_NOTE", SAPbobsCOM.BoUDOObjType.boud_MasterData, Nothing)
        Return True
    End Function

    Protected Overrides Sub SetAppMenus()
        ' T_M1 hangs under 43523. T_M2 hangs under T_M1, a plain string menu, and the tests show
        ' T_M2 is never created.
        AddUserMenu("43523", "T_M1", BoMenuType.mt_STRING, "Probe", 0, AddressOf HandleMenu)
        AddUserMenu("T_M1", "T_M2", BoMenuType.mt_STRING, "Under a plain menu", 0, AddressOf HandleMenu)
    End Sub

    Private Sub HandleMenu(ByRef pVal As MenuEvent, ByRef BubbleEvent As Boolean)
        Clicks.Add(pVal.MenuUID & " " & pVal.BeforeAction)
        If CancelMenus Then BubbleEvent = False
    End Sub

    Protected Overrides Sub AddUserForms() : End Sub
    Protected Overrides Sub AddForms() : End Sub
End Class

''' <summary>A user form over the note object that records what reaches it.</summary>
Public Class ProbeForm
    Inherits SBOUserForm
    ''' <summary>
    ''' Every handler below adds one line here, so the tests can compare the exact sequence that
    ''' reached the form.
    ''' </summary>
    Public ReadOnly Log As New List(Of String)
    ''' <summary>
    ''' Only the before-action close is cancelled, so a parent's ReturnFromChild is not called until
    ''' a close goes through.
    ''' </summary>
    Public RefuseClose As Boolean
    ''' <summary>
    ''' Shared, so HiddenProbe can shadow it with a type of its own.
    ''' </summary>
    Public Shared ReadOnly Property FormType As String = "ProbeForm"
    ''' <summary>
    ''' With this True, menu 1288 reaches HandleBrowserEvent as betNext on the active form.
    ''' </summary>
    Public Overrides ReadOnly Property ListensToBrowserEvents As Boolean = True
    Protected Overrides ReadOnly Property XMLDataFile As String = ""

    Public Sub New(AddOn As SBOAddOn.SBOAddOn)
        MyBase.New(AddOn)
    End Sub

    Public Sub New(AddOn As SBOAddOn.SBOAddOn, params() As Object)
        MyBase.New(AddOn)
        SetParams(params)
    End Sub

    ''' <summary>
    ''' Starts from the base collection and adds three event types keyed by their names. Only the
    ''' listed events reach the form: the tests show that the CLICK events of a press never arrive.
    ''' </summary>
    Public Shared ReadOnly Property FormEvents As Collection
        Get
            Dim colTmp As Collection = SBOUserForm.FormEvents
            For Each enType In {BoEventTypes.et_ITEM_PRESSED, BoEventTypes.et_CHOOSE_FROM_LIST, BoEventTypes.et_FORM_DATA_ADD}
                colTmp.Add(enType, enType.ToString)
            Next
            Return colTmp
        End Get
    End Property

    Protected Overrides ReadOnly Property GetFormEvents As Collection
        Get
            Return FormEvents
        End Get
    End Property

    ''' <summary>The class name: a subclass has a form type of its own.</summary>
    Protected Overrides ReadOnly Property FormTypeEX As String
        Get
            Return Me.GetType.Name
        End Get
    End Property

    Protected Overrides ReadOnly Property UseLoadBatch As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides ReadOnly Property XMLData As String
        Get
            ' Items 1 and 11 are buttons and 6 is a combo. Items 3 and 4 bind Code and U_Text of
            ' @T_NOTE. Item 5 binds the user data source BP and opens CFL_BP over object type 2,
            ' which the tests fill with OCRD codes.
            Return "<?xml version=""1.0""?>" & <Application><forms><action type="add"><form uid="" FormType="" ObjectType="T_NOTE">
    <datasources><dbdatasources><action type="add"><datasource tablename="@T_NOTE"/></action></dbdatasources>
     <userdatasources><action type="add"><datasource uid="BP"/></action></userdatasources></datasources>
    <ChooseFromListCollection><action type="add"><ChooseFromList UniqueID="CFL_BP" ObjectType="2"/></action></ChooseFromListCollection>
    <items><action type="add"><item uid="1" type="button"/><item uid="11" type="button"/><item uid="6" type="combo"/>
     <item uid="3" type="edit"><specific><databind databound="1" table="@T_NOTE" alias="Code"/></specific></item>
     <item uid="4" type="edit"><specific><databind databound="1" table="@T_NOTE" alias="U_Text"/></specific></item>
     <item uid="5" type="edit"><specific ChooseFromListUID="CFL_BP"><databind databound="1" table="" alias="BP"/></specific></item>
    </action></items></form></action></forms></Application>.ToString()
        End Get
    End Property

    Protected Overrides Function SetItems(ByRef strError As String) As Boolean
        Return True
    End Function

    Public Overrides Sub HandleItemEvent(pVal As ItemEvent, ByRef BubbleEvent As Boolean)
        ' Each entry is event type, item, before flag and CardName from a choose-from-list reply.
        ' For other events the last part is empty, which leaves the trailing space in
        ' "et_ITEM_PRESSED 11 True ".
        Log.Add(pVal.EventType.ToString & " " & pVal.ItemUID & " " & pVal.BeforeAction & " " & GeneralFuncs.GetChooseFromListValue(pVal, "CardName"))
        If RefuseClose AndAlso pVal.EventType = BoEventTypes.et_FORM_CLOSE AndAlso pVal.BeforeAction Then BubbleEvent = False
    End Sub

    Public Overrides Sub HandleDataEvent(ByRef BusinessObjectInfo As BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Log.Add(BusinessObjectInfo.EventType.ToString & " " & BusinessObjectInfo.BeforeAction)
    End Sub

    Public Overrides Sub HandleBrowserEvent(Eventtype As BrowserEventTypes, ByRef pVal As MenuEvent, ByRef BubbleEvent As Boolean)
        Log.Add(Eventtype.ToString & " " & pVal.BeforeAction)
    End Sub

    Public Overrides Sub ReturnFromChooseFromList(ItemUID As String, SelectedRows As DataTable)
        ' The CardCode of each returned row is joined in row order, for example "chosen 11: C001
        ' C003".
        Log.Add("chosen " & ItemUID & ": " & String.Join(" ", Enumerable.Range(0, SelectedRows.Rows.Count).Select(Function(i) SelectedRows.GetValue("CardCode", i))))
    End Sub

    Public Overrides Sub ReturnFromChild(ItemUID As String)
        Log.Add("child closed " & ItemUID)
    End Sub

    Public Overrides Sub SetParams(params() As Object)
        ' Both a constructor call and SendParams come through here. For example, {"a"} logs
        ' "params a".
        Log.Add("params " & String.Join(" ", params))
    End Sub

    Protected Overrides Sub SetItemsToAdd() : End Sub
    Protected Overrides Sub SetItemsToListen() : End Sub
End Class

''' <summary>A probe whose form type is not registered (the framework's DummyFormTypeEx).</summary>
Public Class HiddenProbe
    Inherits ProbeForm
    ''' <summary>
    ''' DummyFormTypeEx in place of the class name; the tests show that a form of this type gets no
    ''' events at all.
    ''' </summary>
    Public Shared Shadows ReadOnly Property FormType As String = DummyFormTypeEx

    Public Sub New(AddOn As SBOAddOn.SBOAddOn)
        MyBase.New(AddOn)
    End Sub
End Class
