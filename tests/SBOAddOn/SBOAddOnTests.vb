Imports SAPbouiCOM
Imports SBOAddOn
Imports Xunit
Imports DI = SAPbobsCOM

''' <summary>003 on the client stand-in: ProbeAddOn on a fresh company database, the user's actions played at once.</summary>
Public Class SBOAddOnTests
    Implements IDisposable
    ''' <summary>
    ''' A new GUID-named file per instance, so every test starts on a fresh company database of its
    ''' own.
    ''' </summary>
    Private ReadOnly strDb As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".db")
    ''' <summary>
    ''' The original Console.Out is kept, so Dispose can restore it after output has been captured
    ''' into objOut.
    ''' </summary>
    Private ReadOnly objOut As New IO.StringWriter, objConsole As IO.TextWriter = Console.Out
    Private ReadOnly objAddOn As ProbeAddOn

    Public Sub New()
        ' The session file holds "company <db path>" and is handed to the add-on, which starts on
        ' that database. The console is redirected only after the start.
        IO.File.WriteAllText(strDb & ".session", "company " & strDb)
        objAddOn = New ProbeAddOn(strDb & ".session")
        Console.SetOut(objOut)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The client is shut down first, before the console is restored and the database and
        ' session files are deleted.
        objAddOn.App.ShutDown()
        Console.SetOut(objConsole)
        IO.File.Delete(strDb)
        IO.File.Delete(strDb & ".session")
    End Sub

    Private Function Open(Optional FormType As Type = Nothing, Optional RecordID As String = "") As ProbeForm
        ' An empty RecordID opens the form on no record. A type that is not a user form returns
        ' Nothing, as UserFormsLoadOnARecordOrWithParams shows.
        Return objAddOn.colSBOForms.LoadUserForm(objAddOn, If(FormType, GetType(ProbeForm)), RecordID)
    End Function

    Private Sub Play(ParamArray Lines() As String)
        Array.ForEach(Lines, AddressOf objAddOn.App.Play)
    End Sub

    <Fact>
    Public Sub EventsReachOnlyRegisteredFormTypesAndListedEvents()
        ' HiddenProbe is opened last and so is active for the first "press 11", and it logs
        ' nothing. Only the press after activating objForm reaches the probe, which is why just
        ' one pair is expected.
        Dim objForm = Open(), objHidden = Open(GetType(HiddenProbe))
        Play("press 11", "activate " & objForm.UniqueID, "press 11")
        Assert.Empty(objHidden.Log)
        ' The press's CLICK events are not among the probe's events.
        Assert.Equal({"et_ITEM_PRESSED 11 True ", "et_ITEM_PRESSED 11 False "}, objForm.Log)
    End Sub

    <Fact>
    Public Sub MenusReachTheirHandlerAndBrowseMenusTheActiveForm()
        ' A menu added under a plain string menu, not a popup, does not exist.
        Assert.False(objAddOn.App.Menus.Exists("T_M2"))
        Play("menu T_M1")
        Assert.Equal({"T_M1 True", "T_M1 False"}, objAddOn.Clicks)
        ' A handler that cancels the click stops it: no after-action event.
        objAddOn.CancelMenus = True
        Play("menu T_M1")
        Assert.Equal({"T_M1 True", "T_M1 False", "T_M1 True"}, objAddOn.Clicks)
        Dim objForm = Open()
        Play("menu 1288")
        Assert.Equal({"betNext True", "betNext False"}, objForm.Log)
    End Sub

    <Fact>
    Public Sub ChooseFromListHandsTheChosenRowsToItsParent()
        Dim objForm = Open()
        ' The first "press 1" with no row selected leaves the choose-from-list form open, as the
        ' next assert shows. Then rows 0 and 2 of grid 7 are chosen, giving C001 and C003.
        objAddOn.OpenChooseFromList(objForm, "11", "SELECT CardCode, CardName FROM OCRD ORDER BY CardCode")
        Play("press 1")
        Assert.Equal("COR_F_CFL", objAddOn.App.Forms.ActiveForm.TypeEx)
        Play("select 7 0 2", "press 1")
        objAddOn.OpenChooseFromList(objForm, "11", "SELECT CardCode FROM OCRD ORDER BY CardCode")
        ' Double-clicking the header of row 1 chooses that single row, C002.
        Play("dblclick 7 RowsHeader 1")
        ' Sorted by code, descending: the shown rows 0 and 2 are S001 and C003.
        objAddOn.OpenChooseFromList(objForm, "11", "SELECT CardCode FROM OCRD ORDER BY CardCode")
        CType(objAddOn.App.Forms.ActiveForm.Items.Item("7").Specific, Grid).Columns.Item("CardCode").TitleObject.Sort(BoGridSortType.gst_Descending)
        Play("select 7 0 2", "press 1")
        Assert.Equal({"chosen 11: C001 C003", "chosen 11: C002", "chosen 11: C003 S001"}, objForm.Log)
    End Sub

    <Fact>
    Public Sub ChildClosingReturnsToItsParent()
        Dim objParent = Open(), objChild = Open()
        ' The child is the active form, so "close" acts on it. While RefuseClose is set, the
        ' parent hears nothing. Once the close goes through, the parent logs "child closed 11",
        ' which is the item passed here.
        objAddOn.AddChildForm(objChild.Form, objParent, "11")
        objChild.RefuseClose = True
        Play("close")
        Assert.Empty(objParent.Log)
        objChild.RefuseClose = False
        Play("close")
        Assert.Equal({"child closed 11"}, objParent.Log)
    End Sub

    <Fact>
    Public Sub DISessionLogsInAsTheUserOrGivesTheError()
        Dim strError As String = ""
        ' Logs in as the client's current user, "manager". After "user nobody" it returns Nothing
        ' and puts the login error into strError.
        Dim objDI As DI.Company = objAddOn.GetDISession(strError)
        Assert.True(objDI.Connected)
        Assert.Equal("manager", objDI.UserName)
        Play("user nobody")
        Assert.Null(objAddOn.GetDISession(strError))
        Assert.Equal("Unknown user name nobody", strError)
    End Sub

    ''' <summary>ProbeAddOn built @T_NOTE with U_Text and the object T_NOTE on start.</summary>
    <Fact>
    Public Sub DatabaseSetupBuildsAndUpdatesTablesAndRefusesConflicts()
        Dim objCompany As DI.Company = objAddOn.App.Company.GetDICompany()
        Dim objTable As DI.UserTablesMD = objCompany.GetBusinessObject(DI.BoObjectTypes.oUserTables)
        Assert.True(objCompany.GetBusinessObject(DI.BoObjectTypes.oUserObjectsMD).GetByKey("T_NOTE"))
        Assert.Contains("U_Text", objCompany.Database.Columns("@T_NOTE"))
        ' Given "@T_NOTE", the call updates the existing table's description instead of adding
        ' one. Adding T_NOTE again with another table type throws, as does adding the existing
        ' field Text again.
        DatabaseSetup.AddUserTable("@T_NOTE", "Notes 2", DI.BoUTBTableType.bott_MasterData)
        Assert.True(objTable.GetByKey("T_NOTE"))
        Assert.Equal("Notes 2", objTable.TableDescription)
        Assert.Throws(Of Exception)(Sub() DatabaseSetup.AddUserTable("T_NOTE", "Notes", DI.BoUTBTableType.bott_NoObject))
        Assert.Throws(Of Exception)(Sub() DatabaseSetup.AddUserField("@T_NOTE", "Text", "Text", DI.BoFieldTypes.db_Alpha, False))
    End Sub

    <Fact>
    Public Sub GeneralFuncsFindNodesFillCombosAndReadChoices()
        Dim objXml As New Xml.XmlDocument
        objXml.LoadXml("<a><b><c n=""1""/></b><c n=""2""/></a>")
        ' "C" finds the element named c, and the match returned is the first in document order:
        ' the nested one with n="1".
        Assert.Equal("1", GeneralFuncs.FindChildNode(objXml, "C").Attributes("n").Value)
        Assert.Null(GeneralFuncs.FindChildNode(objXml, "d"))
        Dim objForm = Open()
        Dim vvValues As ValidValues = objForm.Form.Items.Item("6").Specific.ValidValues
        Dim Shown = Function() String.Join(",", Enumerable.Range(0, vvValues.Count).Select(Function(i) vvValues.Item(i).Description))
        ' With these three True flags, the three groups come back with a blank entry before them
        ' and "Add New" after them.
        GeneralFuncs.FillComboBox(vvValues, objAddOn.App.Company.GetDICompany(), "SELECT GroupCode, GroupName FROM OCRG", "GroupCode", "GroupName", True, True, True)
        Assert.Equal(",Retail,Wholesale,Vendors,Add New", Shown())
        ' Filling from a dictionary replaces the earlier entries, leaving only "Normal".
        GeneralFuncs.FillComboBox(vvValues, New Dictionary(Of String, String) From {{"N", "Normal"}}, True)
        Assert.Equal("Normal", Shown())
        ' Only the after-action event carries the chosen row's CardName, "Beta Trading" for C002.
        ' The before-action entry ends empty.
        Play("cfl 5 C002")
        Assert.Equal({"et_CHOOSE_FROM_LIST 5 True ", "et_CHOOSE_FROM_LIST 5 False Beta Trading"}, objForm.Log)
    End Sub

    <Fact>
    Public Sub UserFormsLoadOnARecordOrWithParams()
        Dim objForm = Open()
        ' Code N1 and the text are typed into items 3 and 4, and "press 1" adds the record. This
        ' shows up as the after-action FORM_DATA_ADD.
        Play("set 3 N1", "set 4 hello", "press 1")
        Assert.Contains("et_FORM_DATA_ADD False", objForm.Log)
        ' Opening with a RecordID loads that record, and colSBOForms hands back the same instance
        ' under its UniqueID.
        Dim objShown = Open(RecordID:="N1")
        Assert.Equal("hello", objShown.Form.Items.Item("4").Specific.Value)
        Assert.Same(objShown, objAddOn.colSBOForms(objShown.UniqueID))
        ' The parameters go to the two-argument constructor and so to SetParams ("params a").
        ' SendParams calls SetParams again on the open form ("params b").
        Dim objParams As ProbeForm = objAddOn.colSBOForms.LoadUserFormWithParams(objAddOn, GetType(ProbeForm), {"a"})
        objAddOn.colSBOForms.SendParams(objParams.UniqueID, {"b"})
        Assert.Equal({"params a", "params b"}, objParams.Log)
        ' Object is not a user form, so nothing opens and the reason is written to the console
        ' that objOut captures.
        Assert.Null(Open(GetType(Object)))
        Assert.Contains("Could not open user from Object", objOut.ToString())
    End Sub

    ''' <summary>The user types the session file's name into the dialog (its active control) and presses Open.</summary>
    <Fact>
    Public Sub OpenFileDialogGivesThePickedFile()
        ' A WinForms timer fires on the UI thread while ShowDialog runs its modal loop. It stops
        ' itself so that it acts only once, typing the file name into the dialog's active control
        ' and pressing its accept button.
        Dim objTimer As New Windows.Forms.Timer With {.Interval = 300, .Enabled = True}
        AddHandler objTimer.Tick, Sub()
            objTimer.Stop()
            With Windows.Forms.Application.OpenForms(0)
                .ActiveControl.Text = IO.Path.GetFileName(strDb) & ".session"
                .AcceptButton.PerformClick()
            End With
        End Sub
        Dim objDialog As New SBOOpenFileDialog(IO.Path.GetTempPath(), "Sessions|*.session")
        objDialog.ShowDialog()
        ' File holds the full path: the temp folder joined with the typed name.
        Assert.Equal(strDb & ".session", objDialog.File)
    End Sub
End Class
