''' <summary>
''' Abstract base that ties an add-on object to one client UI form and declares the hooks that each
''' concrete form supplies. Both constructors store the add-on, collect the event set from
''' GetFormEvents, and load form XML from XMLData or XMLDataFile. The second constructor also
''' validates and adopts an existing client form, while the first leaves objSBOForm for a derived
''' constructor to create. Derived classes handle data and item events through the abstract
''' handlers, and receive results from child forms or choose-from-list forms through the overridable
''' Return methods.
''' </summary>
Public MustInherit Class SBOForm
#Region " Enumerations "
    ''' <summary>
    ''' Kinds of record navigation passed to HandleBrowserEvent along with its menu event.
    ''' </summary>
    Public Enum BrowserEventTypes
        betNone = 0
        betAdd = 1282
        betFind = 1281
        betFirst = 1290
        betLast = 1291
        betNext = 1288
        betPrevious = 1289
    End Enum
#End Region

#Region " Variables "
    Protected objSBOForm As SAPbouiCOM.Form
    Protected objSBOAddOn As SBOAddOn
    ''' <summary>
    ''' Starts as None and is exposed read-only through BaseObjectType.
    ''' </summary>
    Private enBaseObjectType As SBOFormCollection.SBOFormBasicObjectType = SBOFormCollection.SBOFormBasicObjectType.None
    ''' <summary>
    ''' Filled by GetXMLData during construction; SBOUserForm.LoadUserForm later reads it and
    ''' rewrites it.
    ''' </summary>
    Protected strXMLData As String
    ''' <summary>
    ''' Both minimums are taken from the form's size right after a batch load in SBOUserForm.
    ''' </summary>
    Protected intMinFormHeight As Integer
    Protected intMinFormWidth As Integer
    Protected colFormEvents As Collection
#End Region

#Region " Consts "
    ''' <summary>
    ''' A derived form whose FormTypeEX returns this value skips the type check in the wrapping
    ''' constructor, so it can wrap a form of any type.
    ''' </summary>
    Protected Friend Const DummyFormTypeEx As String = "-1111111"
#End Region

#Region " Constructors & Destructors "
    ''' <summary>
    ''' Used when the add-on creates its own form, so objSBOForm stays Nothing here. GetFormEvents
    ''' and the XML properties are called on the derived type before its own constructor body runs,
    ''' so they must not rely on its fields.
    ''' </summary>
    Protected Sub New(SBOAddOn As SBOAddOn)
        objSBOAddOn = SBOAddOn

        colFormEvents = GetFormEvents()
        GetXMLData()
    End Sub

    Protected Sub New(SBOAddOn As SBOAddOn, Form As SAPbouiCOM.Form)
        ' Rejects a missing add-on, a missing form, a form without a UniqueID, or a form whose
        ' TypeEx differs from FormTypeEX. Example: a FormTypeEX of "X1" with a form of TypeEx "X2"
        ' throws, unless FormTypeEX is DummyFormTypeEx.
        If IsNothing(SBOAddOn) Then Throw New Exception("Invalid Add-On")
        If IsNothing(Form) Then Throw New Exception("Wrong Form Type")
        If Form.UniqueID = "" Then Throw New Exception("Wrong Form Type")
        If FormTypeEX <> DummyFormTypeEx And Form.TypeEx <> FormTypeEX _
            Then Throw New Exception("Wrong Form Type")
        objSBOAddOn = SBOAddOn

        colFormEvents = GetFormEvents()
        GetXMLData()

        objSBOForm = Form
    End Sub

#End Region

#Region " Properties "
    ''' <summary>
    ''' Shared placeholder that returns an empty string; derived forms shadow it with their own
    ''' type.
    ''' </summary>
    Public Shared ReadOnly Property FormType() As String
        Get
            Return ""
        End Get
    End Property

    Public ReadOnly Property UniqueID() As String
        Get
            Return objSBOForm.UniqueID
        End Get
    End Property

    Public ReadOnly Property UDFFormUID() As String
        Get
            Return objSBOForm.UDFFormUID
        End Get
    End Property

    Public ReadOnly Property Title() As String
        Get
            Return objSBOForm.Title
        End Get
    End Property

    Public ReadOnly Property Form() As SAPbouiCOM.Form
        Get
            Return objSBOForm
        End Get
    End Property

    Public ReadOnly Property IsSystem() As String
        Get
            Return objSBOForm.IsSystem
        End Get
    End Property

    ''' <summary>
    ''' Base event set of FORM_LOAD and FORM_UNLOAD, keyed by event name. A new Collection is built
    ''' on each call, so derived classes shadow this, start from it, and add or remove keys without
    ''' affecting other callers.
    ''' </summary>
    Public Shared ReadOnly Property FormEvents() As Collection
        Get
            Dim dict As New Collection

            dict.Add(SAPbouiCOM.BoEventTypes.et_FORM_LOAD, _
                     SAPbouiCOM.BoEventTypes.et_FORM_LOAD.ToString(), _
                     Nothing, Nothing)
            dict.Add(SAPbouiCOM.BoEventTypes.et_FORM_UNLOAD, _
                     SAPbouiCOM.BoEventTypes.et_FORM_UNLOAD.ToString(), _
                     Nothing, Nothing)

            Return dict
        End Get
    End Property

    ''' <summary>
    ''' Returns False here; a form that should receive browser events overrides this.
    ''' </summary>
    Public Overridable ReadOnly Property ListensToBrowserEvents() As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property BaseObjectType() As SBOFormCollection.SBOFormBasicObjectType
        Get
            Return enBaseObjectType
        End Get
    End Property
    ''' <summary>
    ''' Must match the client form's TypeEx when a form is wrapped, and new user forms are created
    ''' with it.
    ''' </summary>
    Protected MustOverride ReadOnly Property FormTypeEX() As String
#End Region

#Region " Custom Events Handlers "
    Public MustOverride Sub HandleDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
    Public MustOverride Sub HandleItemEvent(pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
#End Region

#Region " Event Handlers "
#End Region

#Region " Functions and Procedures "
    ''' <summary>
    ''' Inline XMLData wins; XMLDataFile is read only when XMLData is empty or Nothing and a path is
    ''' given. If both are empty, strXMLData stays empty and a later batch load fails with "No form
    ''' data found".
    ''' </summary>
    Private Sub GetXMLData()
        strXMLData = XMLData()

        If XMLData() = "" And XMLDataFile() <> "" Then
            strXMLData = My.Computer.FileSystem.ReadAllText(XMLDataFile)
        End If
    End Sub

    Public Shared Function OnLoad(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, _
                        ByRef BubbleEvent As Boolean) As SBOForm
    End Function

    ''' <summary>
    ''' These empty defaults let derived forms override only the lifecycle events they use.
    ''' </summary>
    Public Overridable Sub HandleBeforeFormLoadEvent(pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
    End Sub

    Public Overridable Sub HandleAfterFormLoadEvent(pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
    End Sub

    Public Overridable Sub HandleBeforeFormUnLoadEvent(pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
    End Sub

    Public Overridable Sub HandleAfterFormUnLoadEvent(pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
    End Sub

    Public Overridable Sub HandleBeforeFormResizeEvent(pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
    End Sub

    Public Overridable Sub HandleAfterFormResizeEvent(pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
    End Sub

    Public Overridable Sub HandleBrowserEvent(Eventtype As BrowserEventTypes, ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    End Sub

    Protected MustOverride ReadOnly Property XMLData() As String
    Protected MustOverride ReadOnly Property XMLDataFile() As String
    Protected MustOverride Function SetItems(ByRef strError As String) As Boolean
    ''' <summary>
    ''' Overloads a child form can call back with or without a result array; the base ignores both.
    ''' </summary>
    Public Overridable Sub ReturnFromChild(ItemUID As String, ByVal params() As Object)
    End Sub
    Public Overridable Sub ReturnFromChild(ItemUID As String)
    End Sub
    ''' <summary>
    ''' Called by SBOChooseFromList on confirm, with the data table trimmed to the selected rows.
    ''' </summary>
    Public Overridable Sub ReturnFromChooseFromList(ItemUID As String, SelectedRows As SAPbouiCOM.DataTable)
    End Sub
    ''' <summary>
    ''' Target of SBOFormCollection.SendParams; it has no effect unless overridden.
    ''' </summary>
    Public Overridable Sub SetParams(ByVal params() As Object)
    End Sub
    Protected MustOverride Sub SetItemsToAdd()
    Protected MustOverride Sub SetItemsToListen()
    Protected MustOverride ReadOnly Property GetFormEvents() As Collection
#End Region

End Class
