' Shows credit information for one customer business partner in an SAP Business One user form
' whose layout is read from an XML file, and lets the user step through customers with the
' client's browse buttons. Each browse event becomes a customer code through GetNextRecord, which
' queries OCRD in CardCode order and wraps at either end; that code goes to LoadELVATIAInfo.
' RefreshControls writes an ELVATIAInfo result into the edit boxes and the red-light matrix,
' keeping only red lights whose type is in lstRLTypes. Pressing items 19 and 20 switches panes,
' and pressing 101 or 45 reloads the current card.
Partial Public Class ELVATIAQueryForm
    Inherits SBOAddOn.SBOUserForm

#Region "Members"

    ''' <summary>
    ''' strCardCode is the card the form shows: GetNextRecord steps from it, and items 101 and 45
    ''' reload it. strCardName is assigned only by the params constructor, and only when a card code
    ''' is given.
    ''' </summary>
    Private strCardCode, strCardName, strFormTitle As String
    Private biID As ELVATIA.ELVATIAInfo.ELVATIAIdentityInfo
    Private boolIncludeBank As Boolean = True

    Private mRedLights As SAPbouiCOM.Matrix
    ''' <summary>
    ''' Red-light types that RefreshControls copies into the matrix; a red light whose RLType is not
    ''' in this list is skipped.
    ''' </summary>
    Private lstRLTypes As List(Of Integer)
    ''' <summary>
    ''' Starts as 0 and is overwritten at the end of every HandleBrowserEvent call, in both the
    ''' before and after phases.
    ''' </summary>
    Private betLastBrowserEvent As SBOAddOn.SBOForm.BrowserEventTypes = 0

    ''' <summary>
    ''' Shared by every instance, so all forms of this class report the same type; it is built from
    ''' the add-on namespace plus the "_FQ" suffix and returned by both FormTypeEX and FormType.
    ''' </summary>
    Private Shared strFormType As String = ELVATIAAddOn.AddOnNameSpace & "_FQ"

#End Region

#Region "Constructor-Dispose"
    Public Sub New(ByVal SBOAddOn As SBOAddOn.SBOAddOn)
        MyBase.New(SBOAddOn, False)
        strCardName = ""
    End Sub
    Public Sub New(ByVal SBOAddOn As SBOAddOn.SBOAddOn, ByVal Form As SAPbouiCOM.Form)
        MyBase.New(SBOAddOn, Form)
        strCardName = ""
    End Sub
    ''' <summary>
    ''' The params array must have two or three entries: the identity info first, then the card
    ''' code, then the card name, which is read only when the card code is not empty.
    ''' </summary>
    Public Sub New(ByVal SBOAddOn As SBOAddOn.SBOAddOn, ByVal [params]() As Object)
        MyBase.New(SBOAddOn, False)
        strCardName = ""

        Try

            ' Any other length is rejected before a field is assigned from the array.
            If IsNothing([params]) OrElse [params].Length < 2 OrElse [params].Length > 3 Then
                Throw New Exception("Invalid params")
            End If
            biID = [params](0)
            strCardCode = [params](1)
            If strCardCode <> "" Then
                strCardName = [params](2)
            End If
        Catch ex As Exception
            Throw
        End Try

    End Sub

#End Region

#Region "Properties"
    Protected Overrides ReadOnly Property FormTypeEX As String
        Get
            Return strFormType
        End Get
    End Property

    ''' <summary>
    ''' Returning an empty string here leaves the layout to the file named by XMLDataFile.
    ''' </summary>
    Protected Overrides ReadOnly Property XMLData As String
        Get
            Return ""
        End Get
    End Property

    Protected Overrides ReadOnly Property XMLDataFile As String
        Get
            ' The path is built from the running application's folder, so the form XML must sit
            ' under Resources\Forms next to the executable.
            Return My.Application.Info.DirectoryPath & "\Resources\Forms\ELVATIAEntityInfoFrom.xml"
        End Get
    End Property

    Protected Overrides ReadOnly Property UseLoadBatch As Boolean
        Get
            Return True
        End Get
    End Property

    Public Shared ReadOnly Property FormType As String
        Get
            Return strFormType
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base list: it takes the base class's collection, adds the events this form
    ''' handles and returns it. Each entry is keyed by the event type's name, and that is the same
    ''' string HandleItemEvent looks up in colFormEvents.
    ''' </summary>
    Public Shared Shadows ReadOnly Property FormEvents As Collection
        Get
            Dim colEvents As Collection = SBOAddOn.SBOUserForm.FormEvents
            colEvents.Add(SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD, SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD.ToString)
            colEvents.Add(SAPbouiCOM.BoEventTypes.et_FORM_DATA_ADD, SAPbouiCOM.BoEventTypes.et_FORM_DATA_ADD.ToString)
            colEvents.Add(SAPbouiCOM.BoEventTypes.et_FORM_DATA_UPDATE, SAPbouiCOM.BoEventTypes.et_FORM_DATA_UPDATE.ToString)
            colEvents.Add(SAPbouiCOM.BoEventTypes.et_FORM_DATA_DELETE, SAPbouiCOM.BoEventTypes.et_FORM_DATA_DELETE.ToString)
            colEvents.Add(SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED, SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED.ToString)
            colEvents.Add(SAPbouiCOM.BoEventTypes.et_COMBO_SELECT, SAPbouiCOM.BoEventTypes.et_COMBO_SELECT.ToString)
            colEvents.Add(SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST, SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST.ToString)
            colEvents.Add(SAPbouiCOM.BoEventTypes.et_VALIDATE, SAPbouiCOM.BoEventTypes.et_VALIDATE.ToString)
            colEvents.Add(SAPbouiCOM.BoEventTypes.et_DATASOURCE_LOAD, SAPbouiCOM.BoEventTypes.et_DATASOURCE_LOAD.ToString)
            colEvents.Add(SAPbouiCOM.BoEventTypes.et_FORM_RESIZE, SAPbouiCOM.BoEventTypes.et_FORM_RESIZE.ToString)
            colEvents.Add(SAPbouiCOM.BoEventTypes.et_CLICK, SAPbouiCOM.BoEventTypes.et_CLICK.ToString)
            colEvents.Add(SAPbouiCOM.BoEventTypes.et_KEY_DOWN, SAPbouiCOM.BoEventTypes.et_KEY_DOWN.ToString)
            colEvents.Add(SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED, SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED.ToString)
            Return colEvents
        End Get
    End Property

    Protected Overrides ReadOnly Property GetFormEvents As Collection
        Get
            Return FormEvents
        End Get
    End Property

    Public Overrides ReadOnly Property ListensToBrowserEvents As Boolean
        Get
            Return True
        End Get
    End Property
#End Region

#Region "Event Handlers"
    Protected Overrides Sub SetItemsToAdd()
    End Sub

    Protected Overrides Sub SetItemsToListen()
    End Sub

    Public Overrides Sub HandleBeforeFormLoadEvent(ByVal pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
    End Sub

    Public Overrides Sub HandleItemEvent(ByVal pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        ' Events whose type name is not in colFormEvents are ignored here, even when they come
        ' from one of the items below.
        If colFormEvents.Contains(pVal.EventType.ToString) Then
            Dim itmItem As SAPbouiCOM.Item = objSBOForm.Items.Item(pVal.ItemUID)
            Select Case pVal.ItemUID
                ' Items 101 and 45 both reload the current card. They differ only in the
                ' second argument passed to LoadELVATIAInfo.
                Case "101"
                    If pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And Not pVal.BeforeAction Then
                        LoadELVATIAInfo(strCardCode, False)
                    End If
                ' Items 19 and 20 act as tabs: each sets the pane level and moves focus to an item
                ' on that pane, item 3 on pane 1 and item 22 on pane 2.
                Case "19"
                    If pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And Not pVal.BeforeAction Then
                        objSBOForm.PaneLevel = "1"
                        objSBOForm.ActiveItem = "3"
                    End If
                Case "20"
                    If pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And Not pVal.BeforeAction Then
                        objSBOForm.PaneLevel = "2"
                        objSBOForm.ActiveItem = "22"
                    End If
                Case "45"
                    If pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And Not pVal.BeforeAction Then
                        LoadELVATIAInfo(strCardCode, True)
                    End If
            End Select
        End If
    End Sub

    Public Overrides Sub HandleDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
    End Sub

    Public Overrides Sub ReturnFromChild(ByVal ItemUID As String)
    End Sub

    Public Overrides Sub HandleBrowserEvent(ByVal EventType As SBOAddOn.SBOForm.BrowserEventTypes, ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        ' Before the per-event switch, focus is moved to item 3 only after the client has finished
        ' an Add or First move.
        Select Case EventType
            Case SBOAddOn.SBOForm.BrowserEventTypes.betAdd
                If Not pVal.BeforeAction Then
                    objSBOForm.ActiveItem = "3"
                End If
            Case SBOAddOn.SBOForm.BrowserEventTypes.betFirst
                If Not pVal.BeforeAction Then
                    objSBOForm.ActiveItem = "3"
                End If
        End Select
        ' After the client's move, the customer GetNextRecord gives is loaded.
        If Not pVal.BeforeAction Then
            ' For betAdd, GetNextRecord falls into its Case Else and returns "", so no card is
            ' loaded. For First, Last, Next and Previous, the result is relative to the card
            ' currently shown.
            Dim strNextCard As String = GetNextRecord(strCardCode, EventType)
            If strNextCard <> "" Then LoadELVATIAInfo(strNextCard, False)
        End If
        betLastBrowserEvent = EventType
    End Sub

    Public Overrides Sub ReturnFromChooseFromList(ByVal ItemUID As String, ByVal SelectedRows As SAPbouiCOM.DataTable)
    End Sub
#End Region

#Region "Refresh Data"
    ''' <summary>
    ''' Returns the code of the customer (CardType 'C') that a browse move lands on. The current
    ''' code is placed in a quoted SQL literal with each apostrophe doubled. Example: the current
    ''' card is "C100" and the move is Next, so the query asks for the smallest CardCode above
    ''' 'C100'. If C100 is the last customer, nothing is found. The function then calls itself with
    ''' betFirst and ReSkip False, so it wraps to the first customer. Because of the False, the
    ''' second call cannot loop again.
    ''' </summary>
    Private Function GetNextRecord(ByVal CardCode As String, ByVal BrowserType As SBOAddOn.SBOForm.BrowserEventTypes, Optional ByVal ReSkip As Boolean = True) As String
        Dim rsData As SAPbobsCOM.Recordset
        Dim strCriteria, strSort As String

        Select Case BrowserType
            ' First and Last ignore CardCode.
            Case SBOAddOn.SBOForm.BrowserEventTypes.betFirst
                strCriteria = ""
                strSort = " Order By CardCode ASC"
            Case SBOAddOn.SBOForm.BrowserEventTypes.betLast
                strCriteria = ""
                strSort = " Order By CardCode DESC"
            Case SBOAddOn.SBOForm.BrowserEventTypes.betNext
                strCriteria = " and CardCode > '" & Replace(CardCode, "'", "''") & "'"
                strSort = " Order By CardCode ASC"
            Case SBOAddOn.SBOForm.BrowserEventTypes.betPrevious
                strCriteria = " and CardCode < '" & Replace(CardCode, "'", "''") & "'"
                strSort = " Order By CardCode DESC"
            Case Else
                Return ""
        End Select

        rsData = objSBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' TOP 1 combined with the sort direction picks the nearest neighbour: ascending for First
        ' and Next, descending for Last and Previous.
        rsData.DoQuery("Select top 1 CardCode From OCRD where CardType = 'C' " & strCriteria & strSort)
        If rsData.RecordCount > 0 Then
            rsData.MoveFirst()
            Return rsData.Fields.Item("CardCode").Value.ToString
        Else
            '-------------------------------------------------------------------------------
            ' If not found, then Loop back around 
            If ReSkip Then
                If BrowserType = SBOAddOn.SBOForm.BrowserEventTypes.betNext Then
                    Return GetNextRecord(CardCode, SBOAddOn.SBOForm.BrowserEventTypes.betFirst, False)
                ElseIf BrowserType = SBOAddOn.SBOForm.BrowserEventTypes.betPrevious Then
                    Return GetNextRecord(CardCode, SBOAddOn.SBOForm.BrowserEventTypes.betLast, False)
                End If
            End If
            '-------------------------------------------------------------------------------
        End If
    End Function
    ''' <summary>
    ''' Fills the form from one ELVATIAInfo. The form is frozen while items change and is always
    ''' unfrozen in Finally. Any exception is shown on the status bar instead of being passed to the
    ''' caller. Sections whose info object is Nothing leave their boxes empty.
    ''' </summary>
    Private Sub RefreshControls(ByVal Info As ELVATIA.ELVATIAInfo)
        Dim rlLights() As ELVATIA.ELVATIAInfo.RedLight
        Dim rlToAdd As ELVATIA.ELVATIAInfo.RedLight
        Dim rs As SAPbobsCOM.Recordset
        Dim objBridge As SAPbobsCOM.SBObob
        Dim intLoop As Integer

        Try
            objSBOForm.Freeze(True)
            CType(objSBOForm.Items.Item("44").Specific, SAPbouiCOM.EditText).String = Info.ValidDate
            objBridge = objSBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
            ' The matrix is emptied first so rows from the previously shown card never remain;
            ' this happens even when FinanceInfo is Nothing.
            mRedLights.Clear()

            If Not IsNothing(Info.FinanceInfo) Then
                CType(objSBOForm.Items.Item("5").Specific, SAPbouiCOM.EditText).String = Info.FinanceInfo.RecomCode
                CType(objSBOForm.Items.Item("7").Specific, SAPbouiCOM.EditText).String = Info.FinanceInfo.RecomDesc
                CType(objSBOForm.Items.Item("11").Specific, SAPbouiCOM.EditText).String = Info.FinanceInfo.CalcGrade
                CType(objSBOForm.Items.Item("13").Specific, SAPbouiCOM.EditText).String = Info.FinanceInfo.CalcGradeDesc
                rlLights = Info.FinanceInfo.RedLights
                If Not IsNothing(rlLights) AndAlso rlLights.Length > 0 Then
                    For intLoop = 0 To rlLights.Length - 1
                        rlToAdd = rlLights(intLoop)
                        If lstRLTypes.IndexOf(rlToAdd.RLType) >= 0 Then
                            ' Each row is built by setting the bound user data sources and then
                            ' calling AddRow, which takes its values from them. USER_01 stores the
                            ' red light's 1-based position in the full array, not its row number.
                            ' If only entries 0 and 2 pass the type filter, the rows are numbered
                            ' 1 and 3.
                            objSBOForm.DataSources.UserDataSources.Item("USER_01").Value = intLoop + 1
                            ' Format_DateToString returns a recordset, and the date text is its
                            ' first field.
                            rs = objBridge.Format_DateToString(rlToAdd.RLDate)
                            objSBOForm.DataSources.UserDataSources.Item("USER_02").Value = rs.Fields.Item(0).Value
                            ' Shows the source name, or the source code when the name is empty.
                            objSBOForm.DataSources.UserDataSources.Item("USER_03").Value = IIf(rlToAdd.RLSource = "", rlToAdd.RLSourceCode, rlToAdd.RLSource)
                            objSBOForm.DataSources.UserDataSources.Item("USER_04").Value = rlToAdd.RLDesc
                            mRedLights.AddRow(1)
                        End If
                    Next
                    ' After all rows are added, sorting by V_0 orders them ascending on that
                    ' column.
                    CType(mRedLights.Columns.Item("V_0").TitleObject, SAPbouiCOM.ColumnTitle).Sort(SAPbouiCOM.BoGridSortType.gst_Ascending)
                End If
            Else
                CType(objSBOForm.Items.Item("5").Specific, SAPbouiCOM.EditText).String = ""
                CType(objSBOForm.Items.Item("7").Specific, SAPbouiCOM.EditText).String = ""
                CType(objSBOForm.Items.Item("11").Specific, SAPbouiCOM.EditText).String = ""
                CType(objSBOForm.Items.Item("13").Specific, SAPbouiCOM.EditText).String = ""
            End If

            If Not IsNothing(Info.ObligeInfo) Then
                ' Example: 1234567.8 is shown as "1,234,568".
                CType(objSBOForm.Items.Item("15").Specific, SAPbouiCOM.EditText).String = Info.ObligeInfo.Oblige.ToString("#,##0")
            Else
                CType(objSBOForm.Items.Item("15").Specific, SAPbouiCOM.EditText).String = ""
            End If

            If Not IsNothing(Info.DirInfo) Then
                CType(objSBOForm.Items.Item("9").Specific, SAPbouiCOM.EditText).String = Info.DirInfo.DirCode
                ' Item 39 is a marker placed over item 38 at 30 pixels per step. DirCode 0 hides
                ' it, and DirCode 3 puts it at 38.Left + 60.
                If Info.DirInfo.DirCode = 0 Then
                    objSBOForm.Items.Item("39").Visible = False
                Else
                    objSBOForm.Items.Item("39").Left = objSBOForm.Items.Item("38").Left + ((Info.DirInfo.DirCode - 1) * 30)
                    objSBOForm.Items.Item("39").Visible = True
                End If
            Else
                CType(objSBOForm.Items.Item("9").Specific, SAPbouiCOM.EditText).String = ""
                objSBOForm.Items.Item("39").Visible = False
            End If


            ' All five bank boxes are cleared first. Missing bank info leaves them all empty, and
            ' invalid bank info shows only the validity description.
            CType(objSBOForm.Items.Item("28").Specific, SAPbouiCOM.EditText).String = ""
            CType(objSBOForm.Items.Item("30").Specific, SAPbouiCOM.EditText).String = ""
            CType(objSBOForm.Items.Item("32").Specific, SAPbouiCOM.EditText).String = ""
            CType(objSBOForm.Items.Item("34").Specific, SAPbouiCOM.EditText).String = ""
            CType(objSBOForm.Items.Item("36").Specific, SAPbouiCOM.EditText).String = ""
            If Not IsNothing(Info.BankInfo) Then
                CType(objSBOForm.Items.Item("28").Specific, SAPbouiCOM.EditText).String = Info.BankInfo.ValidDesc
                If Info.BankInfo.IsValid Then
                    CType(objSBOForm.Items.Item("30").Specific, SAPbouiCOM.EditText).String = Info.BankInfo.LimitedDesc
                    ' Both dates use the "d" standard format, which is the current culture's short
                    ' date pattern.
                    CType(objSBOForm.Items.Item("32").Specific, SAPbouiCOM.EditText).String = Info.BankInfo.LimitedFrom.Date.ToString("d")
                    CType(objSBOForm.Items.Item("34").Specific, SAPbouiCOM.EditText).String = Info.BankInfo.LimitedUntil.ToString("d")
                    CType(objSBOForm.Items.Item("36").Specific, SAPbouiCOM.EditText).String = Info.BankInfo.ProfSrvDesc
                End If
            End If
        Catch ex As Exception
            objSBOApp.StatusBar.SetText(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        Finally
            objSBOForm.Freeze(False)
        End Try
    End Sub
#End Region
End Class
