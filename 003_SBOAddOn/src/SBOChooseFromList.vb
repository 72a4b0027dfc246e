''' <summary>
''' Shows a query result in a selectable grid on a form loaded from an XML file, and returns the
''' chosen rows to a parent form. The constructor runs the base user-form load first, so the form
''' and its grid item exist before the query fills a data table bound to grid item 7. While the form
''' is open, it reselects itself whenever it is deactivated, keeping focus until a confirmed choice
''' sets the closing flag. Confirming trims the data table down to the selected rows and hands it to
''' the parent's ReturnFromChooseFromList, together with the parent item UID.
''' </summary>
Public Class SBOChooseFromList
    Inherits SBOUserForm

#Region " Variables "
    Private strQuery As String
    Private objParentForm As SBOForm
    Private strParentItemUID As String
    Private boolAllowNew As Boolean
    ''' <summary>
    ''' Set when a choice is confirmed, so the deactivate handler lets the form lose focus; every
    ''' activate clears it again.
    ''' </summary>
    Private boolShouldClosed As Boolean
    ''' <summary>
    ''' Holds the query result; the confirm path removes unselected rows from it in place, so after
    ''' a return it no longer holds the full result.
    ''' </summary>
    Private dtCFL As SAPbouiCOM.DataTable
    Private grCFL As SAPbouiCOM.Grid
    Private strSortedColumn As String
#End Region

#Region " Consts "
    ''' <summary>
    ''' Shared by FormType and FormTypeEX; the base load writes it into the XML's FormType attribute
    ''' and builds form UIDs from it.
    ''' </summary>
    Private Shared strFormType As String = "COR_F_CFL"
#End Region

#Region " Constructors & Destructors "
    Public Sub New(SBOAddOn As SBOAddOn, ParentForm As SBOForm, ParentItemID As String, Query As String, _
                   Optional AllowAddNew As Boolean = False)
        MyBase.New(SBOAddOn)
        Dim strError As String
        ' SetDataTable can only return True, so an error from the query or grid setup reaches the
        ' caller as the client's own exception, which LoadChooseFromListForm catches.
        If Not SetDataTable(Query, strError) Then Throw New Exception(strError)
        ' Kept for the confirm path, which returns the trimmed table to this parent under this
        ' item UID.
        objParentForm = ParentForm
        strParentItemUID = ParentItemID
    End Sub
#End Region

#Region " Properties "
    ''' <summary>
    ''' Shared counterpart of FormTypeEX, readable without an instance.
    ''' </summary>
    Public Shared Shadows ReadOnly Property FormType() As String
        Get
            Return strFormType
        End Get
    End Property

    Protected Overrides ReadOnly Property FormTypeEX() As String
        Get
            Return strFormType
        End Get
    End Property

    ''' <summary>
    ''' Starts from the user-form set, which holds only FORM_UNLOAD because SBOUserForm drops
    ''' FORM_LOAD, and adds nine more keyed by event name; Collection.Add throws if a key is already
    ''' present.
    ''' </summary>
    Public Shared Shadows ReadOnly Property FormEvents() As Collection
        Get
            Dim dict As Collection = SBOUserForm.FormEvents()
            dict.Add(SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED, SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED.ToString(), _
                     Nothing, Nothing)
            dict.Add(SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST, SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST.ToString(), _
                     Nothing, Nothing)
            dict.Add(SAPbouiCOM.BoEventTypes.et_VALIDATE, SAPbouiCOM.BoEventTypes.et_VALIDATE.ToString(), _
                     Nothing, Nothing)
            dict.Add(SAPbouiCOM.BoEventTypes.et_DATASOURCE_LOAD, SAPbouiCOM.BoEventTypes.et_DATASOURCE_LOAD.ToString(), _
                     Nothing, Nothing)
            dict.Add(SAPbouiCOM.BoEventTypes.et_KEY_DOWN, SAPbouiCOM.BoEventTypes.et_KEY_DOWN.ToString(), _
                     Nothing, Nothing)
            dict.Add(SAPbouiCOM.BoEventTypes.et_FORM_DEACTIVATE, SAPbouiCOM.BoEventTypes.et_FORM_DEACTIVATE.ToString(), _
                     Nothing, Nothing)
            dict.Add(SAPbouiCOM.BoEventTypes.et_FORM_ACTIVATE, SAPbouiCOM.BoEventTypes.et_FORM_ACTIVATE.ToString(), _
                     Nothing, Nothing)
            dict.Add(SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK, SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK.ToString(), _
                     Nothing, Nothing)
            dict.Add(SAPbouiCOM.BoEventTypes.et_GRID_SORT, SAPbouiCOM.BoEventTypes.et_GRID_SORT.ToString(), _
                     Nothing, Nothing)
            Return dict
        End Get
    End Property

    ''' <summary>
    ''' Called from the SBOForm constructor to fill colFormEvents.
    ''' </summary>
    Protected Overrides ReadOnly Property GetFormEvents() As Collection
        Get
            Return FormEvents()
        End Get
    End Property

    ''' <summary>
    ''' True selects the XML batch path in SBOUserForm.LoadUserForm, which needs the XML read from
    ''' XMLDataFile.
    ''' </summary>
    Protected Overrides ReadOnly Property UseLoadBatch() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Nothing compares equal to "" in VB, so GetXMLData falls through to reading XMLDataFile.
    ''' </summary>
    Protected Overrides ReadOnly Property XMLData() As String
        Get
            Return Nothing
        End Get
    End Property

    Protected Overrides ReadOnly Property XMLDataFile() As String
        Get
            ' Resolved against the application's directory; ReadAllText throws if the file is
            ' absent, which fails construction.
            Return My.Application.Info.DirectoryPath & "\Resources\Forms\CFL.xml"
        End Get
    End Property
#End Region

#Region " Custom Events Handlers "
    Public Overrides Sub HandleDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
    End Sub
#End Region

#Region " Event Handlers "
    ''' <summary>
    ''' A deactivate while no choice is pending only reselects this form and skips all item
    ''' handling; every other event, including a deactivate after confirmation, falls through to the
    ''' cases by item UID.
    ''' </summary>
    Public Overrides Sub HandleItemEvent(pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim intCursor, intCheck As Integer
        Dim intUnselectedRows() As Integer
        ' Clearing the flag on activate means a form brought back after a confirm holds focus
        ' again.
        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_FORM_ACTIVATE Then boolShouldClosed = False
        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_FORM_DEACTIVATE And Not boolShouldClosed Then
            objSBOForm.Select()
        Else
            Select Case pVal.ItemUID
                Case "1"
                    If pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And pVal.BeforeAction Then
                        ' With nothing selected the press is cancelled, so the form stays open and
                        ' the parent gets no call.
                        If grCFL.Rows.SelectedRows.Count = 0 Then
                            BubbleEvent = False
                        Else
                            ' Frozen while rows are removed from the bound table, so the grid does
                            ' not redraw after each removal.
                            objSBOForm.Freeze(True)
                            ' Grid rows are walked in display order, and GetDataTableRowIndex maps
                            ' each one to its data table row, which differs once the grid is
                            ' sorted. Example: display rows 0 to 4 map to table rows 3, 1, 4, 0,
                            ' 2, and display rows 1 and 3 are selected; the unselected indices
                            ' collected are 3, 4, 2, which are sorted to 2, 3, 4 and removed as 4,
                            ' 3, 2, leaving table rows 0 and 1.
                            For intCursor = 0 To grCFL.Rows.Count - 1 Step 1
                                If grCFL.Rows.IsSelected(intCursor) = False Then
                                    ' The array starts as Nothing and grows by one slot per
                                    ' unselected row.
                                    If IsNothing(intUnselectedRows) Then
                                        ReDim intUnselectedRows(0)
                                    Else
                                        ReDim Preserve intUnselectedRows(intUnselectedRows.Length)
                                    End If
                                    intUnselectedRows(intUnselectedRows.Length - 1) = _
                                        grCFL.GetDataTableRowIndex(intCursor)
                                End If
                            Next
                            ' After this, dtCFL holds only the selected rows, and that is what the
                            ' parent receives. Sorted first, so the removal runs from the highest
                            ' index down and no index shifts.
                            If Not IsNothing(intUnselectedRows) Then
                                Array.Sort(intUnselectedRows)
                                For intCheck = intUnselectedRows.Length - 1 To 0 Step -1
                                    dtCFL.Rows.Remove(intUnselectedRows(intCheck))
                                Next
                            End If
                            objSBOForm.Freeze(False)
                            ' Set before the parent is called, so a deactivate that follows does
                            ' not pull focus back to this form.
                            boolShouldClosed = True
                            ' The parent receives this form's own DataTable object, which now
                            ' holds only the selected rows.
                            objParentForm.ReturnFromChooseFromList(strParentItemUID, dtCFL)
                        End If
                    End If
                Case "2"
                Case "6"
                    If pVal.EventType = SAPbouiCOM.BoEventTypes.et_KEY_DOWN And _
                        pVal.BeforeAction = False Then
                    End If
                Case "7"
                    ' Double-clicking a row header selects only that row and clicks the form's
                    ' default button, so a single-row pick takes the same path as a manual press
                    ' when that button is item 1; BubbleEvent False stops the client's own
                    ' double-click handling.
                    If pVal.EventType = SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK And _
                        pVal.BeforeAction = True And _
                        pVal.ColUID = "RowsHeader" Then
                        BubbleEvent = False
                        grCFL.Rows.SelectedRows.Clear()
                        grCFL.Rows.SelectedRows.Add(pVal.Row)
                        objSBOForm.Items.Item(objSBOForm.DefButton).Click()
                    End If
                    If pVal.EventType = SAPbouiCOM.BoEventTypes.et_GRID_SORT And _
                        pVal.BeforeAction = False Then
                        ' Recorded after the client has finished sorting.
                        strSortedColumn = pVal.ColUID
                    End If
            End Select
        End If
    End Sub
#End Region

#Region " Functions and Procedures "
    ''' <summary>
    ''' Runs inside the base LoadUserForm while the form is frozen, before this class's constructor
    ''' body runs; turning off AutoManaged is its only setup.
    ''' </summary>
    Protected Overrides Function SetItems(ByRef strError As String) As Boolean
        objSBOForm.AutoManaged = False
        Return True
    End Function

    Private Function SetDataTable(Query As String, ByRef strError As String) As Boolean

        Dim intCursor As Integer

        ' Runs once per instance on that instance's own form, so the fixed name CFL does not
        ' collide.
        dtCFL = objSBOForm.DataSources.DataTables.Add("CFL")

        dtCFL.ExecuteQuery(Query)

        ' Item 7 in CFL.xml must be a grid, because Specific is cast implicitly to Grid.
        grCFL = objSBOForm.Items.Item("7").Specific

        ' Columns are configured only after binding, since the loop walks whatever columns the
        ' bound grid now has.
        grCFL.DataTable = dtCFL

        For intCursor = 0 To grCFL.Columns.Count - 1 Step 1
            ' Alignment follows the add-on's RightJustified setting, and every column header
            ' becomes sortable, which is what raises the GRID_SORT events handled above.
            grCFL.Columns.Item(intCursor).RightJustified = objSBOAddOn.RightJustified
            grCFL.Columns.Item(intCursor).TitleObject.Sortable = True
        Next

        Return True
    End Function

    Protected Overrides Sub SetItemsToAdd()
        ' No items to add
    End Sub

    Protected Overrides Sub SetItemsToListen()
        ' No items to listen
    End Sub
#End Region

End Class
