' Stand-in of the host client's UI API (SAPbouiCOM): the session player. The session file is what the user
' does in the client, one action a line (format in README.md); each action raises the client's events.
Imports System.Text.RegularExpressions

Partial Public Class Application
    Private qAnswers As New Queue(Of Integer), lstLines As New List(Of String), intForm As Integer
    Private WithEvents tmrPlay As System.Windows.Forms.Timer

    ''' <summary>Header lines (company, user) take effect at once; the actions are played by a Windows Forms
    ''' timer once the add-on's message loop runs. A file without actions plays nothing (drive it with Play).</summary>
    Private Sub LoadSession(File As String)
        If Not IO.File.Exists(File) Then Throw New Exception("Session file not found: " & File)
        Dim boolHeader As Boolean = True
        For Each l In IO.File.ReadAllLines(File)
            Dim t = Expand(l).Trim()
            If t = "" OrElse t.StartsWith("#") Then Continue For
            Dim strVerb = t.Split(" "c)(0).ToLower()
            If boolHeader AndAlso (strVerb = "company" OrElse strVerb = "user") Then Play(t) Else boolHeader = False : lstLines.Add(l)
        Next
        If lstLines.Count > 0 Then
            tmrPlay = New System.Windows.Forms.Timer With {.Interval = 100}
            tmrPlay.Start()
        End If
    End Sub

    Private Sub tmrPlay_Tick(sender As Object, e As EventArgs) Handles tmrPlay.Tick
        tmrPlay.Stop()
        For Each l In lstLines : Play(l) : Next
        ShutDown()
    End Sub

    Private Shared Function Expand(s As String) As String
        Return Regex.Replace(s, "\$\{(\w+)\}", Function(m) If(Environment.GetEnvironmentVariable(m.Groups(1).Value), ""))
    End Function

    ''' <summary>Plays one session line at once (also for tests, without a message loop). A failing line prints why.</summary>
    Public Sub Play(Line As String)
        Dim t = Expand(Line).Trim()
        If t = "" OrElse t.StartsWith("#") Then Exit Sub
        Say("> " & t)
        Try
            Dim a = Regex.Matches(t, """([^""]*)""|(\S+)").Cast(Of Match).Select(Function(m) If(m.Groups(1).Success, m.Groups(1).Value, m.Value)).ToList()
            Dim strVerb = a(0).ToLower(), f As Form = Nothing
            If {"set", "cell", "press", "cfl", "select", "dblclick", "mode", "close", "print"}.Contains(strVerb) Then
                f = Forms.ActiveForm
                If f Is Nothing Then Throw New Exception("No form is open")
            End If
            Dim Arg = Function(i As Integer) If(i < a.Count, a(i), "")
            Dim Rest = Function(i As Integer) String.Join(" ", a.Skip(i))
            Select Case strVerb
                Case "company" : strDb = Arg(1)
                Case "user" : strUser = Arg(1)
                Case "answer" : For Each s In a.Skip(1) : qAnswers.Enqueue(CInt(s)) : Next
                Case "menu" : ClickMenu(Arg(1))
                Case "open" : OpenForm(Arg(1), Arg(2))
                Case "activate"
                    Dim g = Forms.lst.FindLast(Function(x) x.UniqueID = Arg(1) OrElse x.TypeEx = Arg(1))
                    If g Is Nothing Then Throw New Exception("No open form " & Arg(1))
                    g.Select()
                Case "set" : SetItem(f, f.Items.Item(Arg(1)), Rest(2))
                Case "cell" : SetCell(f, f.Items.Item(Arg(1)), Arg(2), CInt(Arg(3)), Rest(4))
                Case "press" : f.Press(f.Items.Item(Arg(1)))
                Case "cfl" : Pick(f, f.Items.Item(Arg(1)), Arg(2))
                Case "select"
                    Dim g As Grid = f.Items.Item(Arg(1)).Specific
                    g.Rows.SelectedRows.Clear()
                    For Each s In a.Skip(2)
                        If CInt(s) < 0 OrElse CInt(s) >= g.Rows.Count Then Throw New Exception("No grid row " & s)
                        If RaiseItem(f, BoEventTypes.et_CLICK, True, Arg(1), "RowsHeader", CInt(s)) Then
                            g.Rows.SelectedRows.Add(CInt(s)) : RaiseItem(f, BoEventTypes.et_CLICK, False, Arg(1), "RowsHeader", CInt(s))
                        End If
                    Next
                Case "dblclick"
                    f.Items.Item(Arg(1))
                    If RaiseItem(f, BoEventTypes.et_DOUBLE_CLICK, True, Arg(1), Arg(2), CInt(Val(Arg(3)))) AndAlso Not f.boolClosed Then
                        RaiseItem(f, BoEventTypes.et_DOUBLE_CLICK, False, Arg(1), Arg(2), CInt(Val(Arg(3))))
                    End If
                Case "mode" : f.Mode = [Enum].Parse(GetType(BoFormMode), "fm_" & Arg(1) & "_MODE", True)
                Case "close" : f.Close()
                Case "print" : PrintForm(f)
                Case Else : Throw New Exception("Unknown action " & a(0))
            End Select
        Catch ex As Exception
            Say("! " & ex.Message)
        End Try
    End Sub

    Private Sub ClickMenu(UID As String)
        Dim m = Menus.Item(UID)
        Dim f = Forms.ActiveForm
        If m.Type <> BoMenuType.mt_STRING OrElse Not m.Enabled OrElse (f Is Nothing AndAlso m.objParent Is Menus.Item("1280").SubMenus) Then
            Throw New Exception("Menu " & UID & " cannot be clicked")
        End If
        ' Only Find (1281), Add (1282) and the four record-navigation menus (1288 to 1291) change
        ' the active form here, and only when it has a business object. Every other menu UID just
        ' raises its before and after events with no effect of its own, whereas the real client
        ' also carries out its own system menus.
        If Not RaiseMenu(UID, True) Then Exit Sub
        If f IsNot Nothing AndAlso f.HasObject Then
            Select Case UID
                Case "1281" : f.Mode = BoFormMode.fm_FIND_MODE
                Case "1282" : f.Mode = BoFormMode.fm_ADD_MODE
                Case "1288", "1289", "1290", "1291" : f.Browse(UID)
            End Select
        End If
        RaiseMenu(UID, False)
    End Sub

    Private Sub OpenForm(Type As String, Key As String)
        Dim strDir = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(Application).Assembly.Location), "forms")
        Dim strFile = IO.Path.Combine(strDir, Type & ".xml")
        ' A form type with no XML file of its own in the forms folder gets the generic
        ' document.xml layout here, whereas the real client opens each of its system forms with
        ' that form's own layout.
        If Not IO.File.Exists(strFile) Then strFile = IO.Path.Combine(strDir, "document.xml")
        intForm += 1
        Dim f = Batch.Load(Me, IO.File.ReadAllText(strFile), "F_" & intForm, Type, True)(0)
        If Not RaiseItem(f, BoEventTypes.et_FORM_LOAD, True) Then
            Forms.lst.Remove(f) : f.boolClosed = True
            Say("[opening form " & Type & " was cancelled]")
            Exit Sub
        End If
        RaiseItem(f, BoEventTypes.et_FORM_LOAD, False)
        If Key <> "" Then f.LoadWithEvents(Key)
    End Sub

    Private Sub CheckUsable(f As Form, i As Item)
        If Not f.Usable(i) Then Throw New Exception("Item " & i.UniqueID & " is disabled or hidden")
    End Sub

    Private Sub SetItem(f As Form, i As Item, Value As String)
        CheckUsable(f, i)
        Dim s = i.objSpec
        If TypeOf s Is EditText Then
            s.SetRaw(Value) : f.Leave(i.UniqueID)
        ElseIf TypeOf s Is ComboBox Then
            Dim cb As ComboBox = s
            cb.ValidValues.Find(Value, BoSearchKey.psk_ByValue)
            If Not RaiseItem(f, BoEventTypes.et_COMBO_SELECT, True, i.UniqueID) Then Exit Sub
            cb.Select(Value) : RaiseItem(f, BoEventTypes.et_COMBO_SELECT, False, i.UniqueID)
        ElseIf TypeOf s Is CheckBox Then
            Dim c As CheckBox = s
            If Value <> c.ValOn AndAlso Value <> c.ValOff Then Throw New Exception("A check box takes " & c.ValOn & " or " & c.ValOff)
            If c.Checked <> (Value = c.ValOn) Then f.Press(i)
        Else
            Throw New Exception("Item " & i.UniqueID & " takes no value")
        End If
    End Sub

    Private Sub SetCell(f As Form, i As Item, ColUID As String, Row As Integer, Value As String)
        CheckUsable(f, i)
        If TypeOf i.objSpec Is Matrix Then
            Dim c = CType(i.objSpec, Matrix).Columns.Item(ColUID)
            If Not c.Editable Then Throw New Exception("Column " & ColUID & " is not editable")
            CType(i.objSpec, Matrix).SetCell(c, Row, Value)
        Else
            Dim g As Grid = i.objSpec, intCol = g.DataTable.dt.Columns.IndexOf(g.DataTable.Col(ColUID))
            If Not g.Columns.Item(ColUID).Editable OrElse Not g.CommonSetting.GetCellEditable(Row + 1, intCol + 1) Then Throw New Exception("Cell " & ColUID & " " & Row & " is not editable")
            g.DataTable.SetValue(ColUID, g.GetDataTableRowIndex(Row), Value)
        End If
        f.Leave(i.UniqueID, ColUID, Row)
    End Sub

    Private Sub Pick(f As Form, i As Item, Key As String)
        CheckUsable(f, i)
        Dim e = TryCast(i.objSpec, EditText)
        If e Is Nothing OrElse e.ChooseFromListUID = "" Then Throw New Exception("Item " & i.UniqueID & " has no choose-from-list")
        Dim strCfl = e.ChooseFromListUID, cfl = f.ChooseFromLists.Item(strCfl)
        If Not RaiseItem(f, BoEventTypes.et_CHOOSE_FROM_LIST, True, i.UniqueID, CflUID:=strCfl) Then Exit Sub
        Dim dt = cfl.Pick(Me, Key)
        If f.boolClosed Then Exit Sub
        RaiseItem(f, BoEventTypes.et_CHOOSE_FROM_LIST, False, i.UniqueID, Success:=dt IsNot Nothing, CflUID:=strCfl, Selected:=dt)
        If dt IsNot Nothing AndAlso e.ChooseFromListAlias <> "" AndAlso Not f.boolClosed Then
            e.SetRaw(CStr(dt.GetValue(e.ChooseFromListAlias, 0))) : f.Leave(i.UniqueID)
        End If
    End Sub

    Private Sub PrintForm(f As Form)
        Say("[form " & f.UniqueID & " type " & f.TypeEx & " """ & f.Title & """ mode " & f.Mode.ToString().Substring(3).Replace("_MODE", "") & "]")
        For Each i In f.Items.lst
            Dim strTag = "  " & i.UniqueID & If(Not i.Visible OrElse (i.Enabled AndAlso Not f.Usable(i)), " (hidden)", If(i.Enabled, "", " (disabled)"))
            If TypeOf i.objSpec Is Matrix Then
                Dim m As Matrix = i.objSpec
                Say(strTag & ": " & m.RowCount & " rows; " & String.Join(" | ", m.Columns.lst.Select(Function(c) c.UniqueID)))
                For r As Integer = 1 To m.RowCount
                    Say("    " & r & ": " & String.Join(" | ", m.Columns.lst.Select(Function(c) m.GetCell(c, r))))
                Next
            ElseIf TypeOf i.objSpec Is Grid Then
                Dim g As Grid = i.objSpec
                If g.DataTable Is Nothing Then Say(strTag & ": no data table") : Continue For
                Say(strTag & ": " & g.Rows.Count & " rows; " & String.Join(" | ", g.DataTable.dt.Columns.Cast(Of System.Data.DataColumn).Select(Function(c) c.ColumnName)))
                For r As Integer = 0 To g.Rows.Count - 1
                    Say("    " & r & If(g.Rows.IsSelected(r), "*", "") & ": " & g.DataTable.Show(g.GetDataTableRowIndex(r)))
                Next
            Else
                Say(strTag & " = " & i.objSpec.Show())
            End If
        Next
    End Sub
End Class
