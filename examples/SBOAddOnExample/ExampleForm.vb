Imports SAPbouiCOM
Imports SBOAddOn

''' <summary>
''' The example's user form over the note object. Its buttons call the framework library: 10 a pick list of
''' customers, 11 a child form with parameters, 12 a second data connection, 13 the file dialog.
''' </summary>
Public Class ExampleForm
    Inherits SBOUserForm

    ''' <summary>The key of the last note added.</summary>
    Friend Shared LastNote As String = ""
    ''' <summary>
    ''' Shared by every instance, so SetItems reports the combo box contents only on the first form
    ''' load.
    ''' </summary>
    Private Shared boolShown As Boolean

    Public Sub New(ByVal AddOn As SBOAddOn.SBOAddOn)
        MyBase.New(AddOn)
    End Sub

    ''' <summary>
    ''' Reached when the form is opened with parameters (button 11 below); each parameter is written
    ''' out joined by ", ".
    ''' </summary>
    Public Sub New(ByVal AddOn As SBOAddOn.SBOAddOn, ByVal params() As Object)
        MyBase.New(AddOn)
        Say("LoadUserFormWithParams -> " & UniqueID & " with " & String.Join(", ", params))
    End Sub

    Public Shared ReadOnly Property FormType() As String
        Get
            Return "SBOEX_F"
        End Get
    End Property

    Public Shared ReadOnly Property FormEvents() As Collection
        Get
            ' Starts from the base form's event list and adds item press, pick-list choice and
            ' data add, each keyed by its enum name; these are the events HandleItemEvent and
            ' HandleDataEvent act on.
            Dim colTmp As Collection = SBOUserForm.FormEvents
            For Each enType In {BoEventTypes.et_ITEM_PRESSED, BoEventTypes.et_CHOOSE_FROM_LIST, BoEventTypes.et_FORM_DATA_ADD}
                colTmp.Add(enType, enType.ToString)
            Next
            Return colTmp
        End Get
    End Property

    Protected Overrides ReadOnly Property GetFormEvents() As Collection
        Get
            Return FormEvents
        End Get
    End Property

    Protected Overrides ReadOnly Property FormTypeEX() As String
        Get
            Return FormType
        End Get
    End Property

    Protected Overrides ReadOnly Property XMLData() As String
        Get
            Return ""
        End Get
    End Property

    Protected Overrides ReadOnly Property XMLDataFile() As String
        Get
            ' The layout file sits under Resources\Forms beside the executable.
            Return My.Application.Info.DirectoryPath & "\Resources\Forms\ExampleForm.xml"
        End Get
    End Property

    Protected Overrides ReadOnly Property UseLoadBatch() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>FillComboBox both ways: customer groups from a query (blank first, Add New last), kinds from a dictionary.</summary>
    Protected Overrides Function SetItems(ByRef strError As String) As Boolean
        Dim vvGroups As ValidValues = objSBOForm.Items.Item("6").Specific.ValidValues
        Dim vvKinds As ValidValues = objSBOForm.Items.Item("7").Specific.ValidValues
        GeneralFuncs.FillComboBox(vvGroups, CType(objSBOAddOn, ExampleAddOn).Company, "SELECT GroupCode, GroupName FROM OCRG", "GroupCode", "GroupName", True, True, True)
        GeneralFuncs.FillComboBox(vvKinds, New Dictionary(Of String, String) From {{"N", "Normal"}, {"U", "Urgent"}}, True)
        ' Items 6 and 7 are refilled on every load, but their values are printed only once.
        If Not boolShown Then
            Say("FillComboBox(query) -> " & Shown(vvGroups))
            Say("FillComboBox(dictionary) -> " & Shown(vvKinds))
        End If
        boolShown = True
        Return True
    End Function

    Private Shared Function Shown(ByVal vvValues As ValidValues) As String
        ' Quotes each value's description and joins them; two values Normal and Urgent give
        ' 'Normal', 'Urgent'.
        Return String.Join(", ", Enumerable.Range(0, vvValues.Count).Select(Function(i) "'" & vvValues.Item(i).Description & "'"))
    End Function

    ''' <summary>A note added: FindChildNode reads its key from the key XML.</summary>
    Public Overrides Sub HandleDataEvent(ByRef BusinessObjectInfo As BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        ' Acts only after an add that succeeded; the before-action pass and failed adds change
        ' nothing.
        If BusinessObjectInfo.BeforeAction OrElse Not BusinessObjectInfo.ActionSuccess Then Exit Sub
        Dim objKey As New Xml.XmlDocument
        objKey.LoadXml(BusinessObjectInfo.ObjectKey)
        ' The object key arrives as XML, and its Code element holds the new note's key.
        ' ExampleAddOn.HandleMenu later passes this shared value as the record to open.
        LastNote = GeneralFuncs.FindChildNode(objKey, "Code").InnerText
        Say("FindChildNode(key XML, ""Code"") -> " & LastNote)
    End Sub

    Public Overrides Sub HandleItemEvent(ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean)
        ' Every handled item event is acted on only after the client has processed it.
        If pVal.BeforeAction Then Exit Sub
        If pVal.EventType = BoEventTypes.et_CHOOSE_FROM_LIST Then
            Say("GetChooseFromListValue(CardName) -> " & GeneralFuncs.GetChooseFromListValue(pVal, "CardName"))
        ElseIf pVal.EventType = BoEventTypes.et_ITEM_PRESSED Then
            Select Case pVal.ItemUID
                Case "10"
                    ' The pick list holds only customers (CardType 'C'), and its result comes back
                    ' through ReturnFromChooseFromList.
                    objSBOAddOn.OpenChooseFromList(Me, "10", "SELECT CardCode, CardName FROM OCRD WHERE CardType = 'C'")
                Case "11"
                    ' The child must be loaded first, because AddChildForm needs its form and
                    ' SendParams needs its UniqueID. The child's constructor receives the first
                    ' parameters, and its SetParams receives the second.
                    Dim objChild As SBOUserForm = objSBOAddOn.colSBOForms.LoadUserFormWithParams(objSBOAddOn, GetType(ExampleForm), New Object() {"parent " & UniqueID})
                    objSBOAddOn.AddChildForm(objChild.Form, Me, "11")
                    objSBOAddOn.colSBOForms.SendParams(objChild.UniqueID, New Object() {"hello from " & UniqueID})
                Case "12"
                    Dim strError As String = ""
                    ' On failure GetDISession returns Nothing and leaves the reason in strError,
                    ' so both outcomes are reported.
                    Dim objDI As SAPbobsCOM.Company = objSBOAddOn.GetDISession(strError)
                    Say("GetDISession -> " & If(objDI Is Nothing, "Nothing, error: " & strError, "connected as " & objDI.UserName))
                Case "13"
                    ' The dialog opens in the form-layout folder, filtered to xml files, and File
                    ' is read once ShowDialog returns.
                    Dim objDialog As New SBOOpenFileDialog(IO.Path.Combine(My.Application.Info.DirectoryPath, "Resources", "Forms"), "Form layouts|*.xml")
                    objDialog.ShowDialog()
                    Say("SBOOpenFileDialog.ShowDialog -> File = " & objDialog.File)
            End Select
        End If
    End Sub

    Public Overrides Sub SetParams(ByVal params() As Object)
        Say("SendParams -> " & UniqueID & " got " & String.Join(", ", params))
    End Sub

    Public Overrides Sub ReturnFromChild(ByVal ItemUID As String)
        Say("ReturnFromChild(" & ItemUID & ") -> on " & UniqueID)
    End Sub

    Public Overrides Sub ReturnFromChooseFromList(ByVal ItemUID As String, ByVal SelectedRows As DataTable)
        Dim strRows As String = ""
        ' Appends "code name; " for each selected row; an empty selection prints nothing after the
        ' arrow.
        For i As Integer = 0 To SelectedRows.Rows.Count - 1
            strRows &= SelectedRows.GetValue("CardCode", i) & " " & SelectedRows.GetValue("CardName", i) & "; "
        Next
        Say("ReturnFromChooseFromList(" & ItemUID & ") -> " & strRows)
    End Sub

    Protected Overrides Sub SetItemsToAdd()
    End Sub

    Protected Overrides Sub SetItemsToListen()
    End Sub

End Class
