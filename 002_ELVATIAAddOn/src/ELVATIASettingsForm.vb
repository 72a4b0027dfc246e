' Runs the add-on's settings form: the form is built from an XML layout file beside the
' executable, and a fixed set of UI and data events is registered for it. On setup it takes the
' red-light matrix and opens the settings record. Saving is left to the client. After a record is
' added or updated, the business logic's settings are reloaded. After an Add or Find browser
' switch, focus moves to item "3", and the last browser event type is kept in a field.
Imports System.Xml
Imports SAPbouiCOM
Imports SBOAddOn
Imports System.Windows.Forms
Imports SBOBDIBusinessLogic

Public Class ELVATIASettingsForm
    Inherits SBOAddOn.SBOUserForm

#Region "Private members"
    ''' <summary>
    ''' Set in SetItems; SetItems must run before any code that relies on the matrix.
    ''' </summary>
    Private mRedLights As SAPbouiCOM.Matrix
    ''' <summary>
    ''' Overwritten at the end of each HandleBrowserEvent call, for before and after actions alike;
    ''' reset to 0 in each constructor.
    ''' </summary>
    Private betLastBrowserEvent As SBOAddOn.SBOForm.BrowserEventTypes

    ''' <summary>
    ''' Shared by every instance, so all settings forms report the same type ID: the add-on
    ''' namespace with "_BS" appended.
    ''' </summary>
    Private Shared strFormType As String = ELVATIAAddOn.AddOnNameSpace & "_BS"
#End Region

#Region "Constructor"
    Public Sub New(ByVal SBOAddOn As SBOAddOn.SBOAddOn)
        ' Both this constructor and the params one pass False to the base; the overload below
        ' wraps an existing UI form instead.
        MyBase.New(SBOAddOn, False)
        betLastBrowserEvent = 0
    End Sub

    Public Sub New(ByVal SBOAddOn As SBOAddOn.SBOAddOn, ByVal Form As SAPbouiCOM.Form)
        MyBase.New(SBOAddOn, Form)
        betLastBrowserEvent = 0
    End Sub

    Public Sub New(ByVal SBOAddOn As SBOAddOn.SBOAddOn, ByVal params() As Object)
        MyBase.New(SBOAddOn, False)
        betLastBrowserEvent = 0
    End Sub
#End Region

#Region "Form properties"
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
            ' Resolved against the running executable's folder, so the Resources\Forms tree has to
            ' be deployed next to it.
            Return My.Application.Info.DirectoryPath & "\Resources\Forms\frmELVATIASettings.xml"
        End Get
    End Property

    Protected Overrides ReadOnly Property UseLoadBatch() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Shared ReadOnly Property FormType() As String
        Get
            Return strFormType
        End Get
    End Property

    Public Shadows Shared ReadOnly Property FormEvents() As Collection
        Get
            ' Each key is the event type's name, so a key already in the base collection would
            ' make Collection.Add throw an ArgumentException.
            Dim oCollection As Collection = SBOAddOn.SBOUserForm.FormEvents
            oCollection.Add(BoEventTypes.et_FORM_DATA_LOAD, BoEventTypes.et_FORM_DATA_LOAD.ToString)
            oCollection.Add(BoEventTypes.et_FORM_DATA_ADD, BoEventTypes.et_FORM_DATA_ADD.ToString)
            oCollection.Add(BoEventTypes.et_FORM_DATA_UPDATE, BoEventTypes.et_FORM_DATA_UPDATE.ToString)
            oCollection.Add(BoEventTypes.et_FORM_DATA_DELETE, BoEventTypes.et_FORM_DATA_DELETE.ToString)
            oCollection.Add(BoEventTypes.et_ITEM_PRESSED, BoEventTypes.et_ITEM_PRESSED.ToString)
            oCollection.Add(BoEventTypes.et_COMBO_SELECT, BoEventTypes.et_COMBO_SELECT.ToString)
            oCollection.Add(BoEventTypes.et_CHOOSE_FROM_LIST, BoEventTypes.et_CHOOSE_FROM_LIST.ToString)
            oCollection.Add(BoEventTypes.et_VALIDATE, BoEventTypes.et_VALIDATE.ToString)
            oCollection.Add(BoEventTypes.et_DATASOURCE_LOAD, BoEventTypes.et_DATASOURCE_LOAD.ToString)
            oCollection.Add(BoEventTypes.et_FORM_RESIZE, BoEventTypes.et_FORM_RESIZE.ToString)
            oCollection.Add(BoEventTypes.et_CLICK, BoEventTypes.et_CLICK.ToString)
            oCollection.Add(BoEventTypes.et_KEY_DOWN, BoEventTypes.et_KEY_DOWN.ToString)
            oCollection.Add(BoEventTypes.et_MATRIX_LINK_PRESSED, BoEventTypes.et_MATRIX_LINK_PRESSED.ToString)
            Return oCollection
        End Get
    End Property

    Protected Overrides ReadOnly Property GetFormEvents() As Collection
        Get
            ' Routes the instance query to the shared list, so the instance and static views
            ' register the same events.
            Return FormEvents
        End Get
    End Property

    Public Overrides ReadOnly Property ListensToBrowserEvents() As Boolean
        Get
            Return True
        End Get
    End Property

#End Region

#Region "Form special functions"


#End Region

#Region "Form initialization"

    ''' <summary>
    ''' Takes the red-light types matrix and shows the settings record, "1".
    ''' </summary>
    Protected Overrides Function SetItems(ByRef strError As String) As Boolean
        Try
            ' Any failure here, such as a missing item ID, is reported through strError and a
            ' False return rather than thrown.
            mRedLights = objSBOForm.Items.Item("mRedLights").Specific
            BrowseToRecord("1")
            Return True
        Catch ex As Exception
            strError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The client saves the record and its lines itself; the data events reload the settings.
    ''' </summary>
    Public Overrides Sub HandleItemEvent(ByVal pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
    End Sub

    Protected Overrides Sub SetItemsToAdd()
    End Sub

    Protected Overrides Sub SetItemsToListen()
    End Sub

#End Region

#Region "Define Forms Grid - Doc Lines"

#End Region

    Public Overrides Sub HandleBeforeFormLoadEvent(ByVal pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

        End Sub

        Public Overrides Sub HandleAfterFormLoadEvent(ByVal pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

        End Sub

        ''' <summary>
        ''' The delete and load events registered above reach this method but take no action.
        ''' </summary>
        Public Overrides Sub HandleDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Select Case BusinessObjectInfo.EventType
            Case BoEventTypes.et_FORM_DATA_ADD, BoEventTypes.et_FORM_DATA_UPDATE
                ' Runs only after the client has committed the add or update, so InitSettings
                ' reads the saved values rather than the pending ones.
                If Not BusinessObjectInfo.BeforeAction Then
                    BusinessLogic.InitSettings()
                End If
        End Select
    End Sub

    Public Overrides Sub ReturnFromChild(ByVal ItemUID As String)

    End Sub

    Public Overrides Sub HandleBrowserEvent(ByVal EventType As SBOAddOn.SBOForm.BrowserEventTypes, ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Select Case EventType
            Case BrowserEventTypes.betAdd
                ' Focus is set only after the mode switch is done; set before it, the switch could
                ' reset it.
                If Not pVal.BeforeAction Then
                    objSBOForm.ActiveItem = "3"
                End If
            Case BrowserEventTypes.betFind
                If Not pVal.BeforeAction Then
                    objSBOForm.ActiveItem = "3"
                End If
        End Select
        ' Recorded for every browser event type, including those the Select ignores.
        betLastBrowserEvent = EventType
    End Sub

    Public Overrides Sub ReturnFromChooseFromList(ByVal ItemUID As String, ByVal SelectedRows As SAPbouiCOM.DataTable)


    End Sub

End Class
