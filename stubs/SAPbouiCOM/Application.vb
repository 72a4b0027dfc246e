' Stand-in of the host client's UI API (SAPbouiCOM): the client itself. SboGuiApi connects to a session
' file (see README.md); Application raises the client's events to the add-on, with its filters obeyed.
Public Class SboGuiApi
    Public AddonIdentifier As String = ""
    Private objApp As Application

    ''' <summary>The connection string is the path of a session file.</summary>
    Public Sub Connect(ConnectionString As String)
        objApp = New Application(ConnectionString)
    End Sub

    Public Function GetApplication(Optional AppId As Integer = -1) As Application
        If objApp Is Nothing Then Throw New Exception("Not connected to the client")
        Return objApp
    End Function
End Class

Partial Public Class Application
    Public Event AppEvent(EventType As BoAppEventTypes)
    Public Event FormDataEvent(ByRef BusinessObjectInfo As BusinessObjectInfo, ByRef BubbleEvent As Boolean)
    Public Event ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
    Public Event LayoutKeyEvent(ByRef eventInfo As LayoutKeyInfo, ByRef BubbleEvent As Boolean)
    Public Event MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    Public Event PrintEvent(ByRef eventInfo As PrintEventInfo, ByRef BubbleEvent As Boolean)
    Public Event ProgressBarEvent(ByRef pVal As SAPbouiCOM.ProgressBarEvent, ByRef BubbleEvent As Boolean)
    Public Event ReportDataEvent(ByRef eventInfo As ReportDataInfo, ByRef BubbleEvent As Boolean)
    Public Event RightClickEvent(ByRef eventInfo As ContextMenuInfo, ByRef BubbleEvent As Boolean)
    Public Event StatusBarEvent(Text As String, MessageType As BoStatusBarMessageType)
    Public Event WidgetEvent(ByRef pWidgetData As WidgetData, ByRef BubbleEvent As Boolean)

    Public ReadOnly Company As Company, Menus As Menus, Forms As Forms, StatusBar As StatusBar
    Public Language As BoLanguages = BoLanguages.ln_English
    Friend dicMenus As New Dictionary(Of String, MenuItem)
    Friend strDb As String = Environment.GetEnvironmentVariable("ELVATIA_COMPANY_DB"), strUser As String = "manager"
    Private objDb As SAPbobsCOM.StubDatabase, objFilter As EventFilters, boolGone As Boolean

    Friend Sub New(SessionFile As String)
        Console.OutputEncoding = New Text.UTF8Encoding(False)
        Company = New Company With {.objApp = Me}
        StatusBar = New StatusBar With {.objApp = Me}
        Menus = New Menus With {.objApp = Me}
        Forms = New Forms With {.objApp = Me}
        ' The client's own menus: module popups and the record menus the forms browse with.
        Dim objMods = Menus.Add("43520", "Modules", BoMenuType.mt_POPUP).SubMenus
        objMods.Add("43523", "Administration", BoMenuType.mt_POPUP)
        objMods.Add("43535", "Reports", BoMenuType.mt_POPUP)
        With Menus.Add("1280", "Data", BoMenuType.mt_POPUP).SubMenus
            .Add("1281", "Find") : .Add("1282", "Add") : .Add("1288", "Next Record")
            .Add("1289", "Previous Record") : .Add("1290", "First Record") : .Add("1291", "Last Record")
        End With
        LoadSession(SessionFile)
    End Sub

    Public ReadOnly Property AppId As Integer
        Get
            If boolGone Then Throw New Exception("The client has shut down")
            Return 1
        End Get
    End Property

    Friend ReadOnly Property Db As SAPbobsCOM.StubDatabase
        Get
            If String.IsNullOrEmpty(strDb) Then Throw New Exception("No company database (session line 'company <path>')")
            If objDb Is Nothing Then objDb = New SAPbobsCOM.StubDatabase(strDb)
            Return objDb
        End Get
    End Property

    Public Sub SetFilter(Optional Filters As EventFilters = Nothing)
        objFilter = Filters
    End Sub

    Public Function GetFilter() As EventFilters
        Return If(objFilter, New EventFilters)
    End Function

    Public Function CreateObject(ObjectType As BoCreatableObjectType) As Object
        ' Only menu creation parameters are told apart here: every other creatable type, not just
        ' form creation parameters, gives a FormCreationParams, unlike the client, which creates
        ' an object of the type asked for.
        If ObjectType = BoCreatableObjectType.cot_MenuCreationParams Then Return New MenuCreationParams
        Return New FormCreationParams
    End Function

    Public Sub LoadBatchActions(ByRef XmlStr As String)
        Batch.Load(Me, XmlStr)
    End Sub

    ''' <summary>Prints the text and buttons; the answer is the next one the session gave (else the default).</summary>
    Public Function MessageBox(Text As String, Optional DefaultBtn As Integer = 1, Optional Btn1Caption As String = "Ok",
                               Optional Btn2Caption As String = "", Optional Btn3Caption As String = "") As Integer
        ' Unlike the client, which shows a modal box and waits for the user to pick a button, this
        ' stub only prints the text and button captions, then answers with the next queued session
        ' answer, or with DefaultBtn once the queue is empty.
        Dim intAns As Integer = If(qAnswers.Count > 0, qAnswers.Dequeue(), DefaultBtn), strB As String = ""
        For Each b In {Btn1Caption, Btn2Caption, Btn3Caption}.Select(Function(c, i) If(c = "", "", " [" & (i + 1) & " " & c & "]"))
            strB &= b
        Next
        Say("[message] " & Text.Replace(vbCr, "").Replace(vbLf, " / ") & strB & " -> " & intAns)
        Return intAns
    End Function

    Friend Shared Sub Say(Text As String)
        Console.Out.WriteLine(Text)
        Console.Out.Flush()
    End Sub

#Region "Raising events to the add-on"
    ''' <summary>Like the client: no filter set sends everything; else the type must be filtered, for this form type
    ''' (a filter without form types takes every form).</summary>
    Private Function Passes(t As BoEventTypes, FormType As String) As Boolean
        If boolGone Then Return False
        If objFilter Is Nothing Then Return True
        Dim i = objFilter.IndexOf(t.ToString())
        Return i >= 0 AndAlso (objFilter.lst(i).Count = 0 OrElse FormType Is Nothing OrElse objFilter.lst(i).IndexOf(FormType) >= 0)
    End Function

    Private Sub Guard(strEvent As String, Handler As Action)
        Try
            Handler()
        Catch ex As Exception
            Say("[add-on error in " & strEvent & "] " & ex.Message)
        End Try
    End Sub

    ''' <summary>Raises an item event; False when a before-action event came back with BubbleEvent False.</summary>
    Friend Function RaiseItem(f As Form, t As BoEventTypes, Before As Boolean, Optional ItemUID As String = "", Optional ColUID As String = "",
                              Optional Row As Integer = -1, Optional Success As Boolean = True, Optional CflUID As String = "",
                              Optional Selected As DataTable = Nothing) As Boolean
        If Not Passes(t, f.TypeEx) Then Return True
        Dim e As New SAPbouiCOM.ItemEvent With {.FormUID = f.UniqueID, .FormTypeEx = f.TypeEx, .ItemUID = ItemUID,
            .ColUID = ColUID, .Row = Row, .EventType = t, .BeforeAction = Before, .ActionSuccess = Not Before AndAlso Success,
            .ChooseFromListUID = CflUID, .SelectedObjects = Selected}, b As Boolean = True
        Guard("ItemEvent", Sub() RaiseEvent ItemEvent(f.UniqueID, e, b))
        Return b OrElse Not Before
    End Function

    Friend Function RaiseData(f As Form, t As BoEventTypes, Before As Boolean, Key As String, Optional Success As Boolean = True) As Boolean
        If Not Passes(t, f.TypeEx) Then Return True
        Dim e As New BusinessObjectInfo With {.FormUID = f.UniqueID, .FormTypeEx = f.TypeEx, .EventType = t, .BeforeAction = Before,
            .ActionSuccess = Not Before AndAlso Success, .ObjectKey = Key, .Type = f.ObjectType}, b As Boolean = True
        Guard("FormDataEvent", Sub() RaiseEvent FormDataEvent(e, b))
        Return b OrElse Not Before
    End Function

    Friend Function RaiseMenu(MenuUID As String, Before As Boolean) As Boolean
        If Not Passes(BoEventTypes.et_MENU_CLICK, Nothing) Then Return True
        Dim e As New SAPbouiCOM.MenuEvent With {.MenuUID = MenuUID, .BeforeAction = Before}, b As Boolean = True
        Guard("MenuEvent", Sub() RaiseEvent MenuEvent(e, b))
        Return b OrElse Not Before
    End Function

    Friend Sub RaiseStatus(Text As String, t As BoStatusBarMessageType)
        If Not boolGone Then Guard("StatusBarEvent", Sub() RaiseEvent StatusBarEvent(Text, t))
    End Sub

    ''' <summary>The client shuts down: aet_ShutDown, and from then on AppId fails like a gone client.</summary>
    Public Sub ShutDown()
        If boolGone Then Exit Sub
        Guard("AppEvent", Sub() RaiseEvent AppEvent(BoAppEventTypes.aet_ShutDown))
        boolGone = True
        Say("[client shut down]")
    End Sub
#End Region
End Class

Public Class Company
    Friend objApp As Application
    Private objDI As SAPbobsCOM.Company

    Public Function GetDICompany() As SAPbobsCOM.Company
        If objDI Is Nothing Then
            Dim c As New SAPbobsCOM.Company With {.CompanyDB = objApp.strDb, .UserName = objApp.strUser}
            If c.Connect() <> 0 Then Throw New Exception("Could not connect to the company: " & c.GetLastErrorDescription())
            objDI = c
        End If
        Return objDI
    End Function

    Public Function GetConnectionContext(Cookie As String) As String
        Return Cookie & ";" & objApp.strDb & ";" & objApp.strUser
    End Function
End Class

Public Class StatusBar
    Friend objApp As Application

    Public Sub SetText(Text As String, Optional Seconds As BoMessageTime = BoMessageTime.bmt_Short,
                       Optional Type As BoStatusBarMessageType = BoStatusBarMessageType.smt_Error)
        ' Seconds is ignored here: the text goes to the console and to the add-on's
        ' StatusBarEvent, whereas the client keeps it in its status bar for a short, medium or
        ' long time.
        Application.Say("[status " & Mid(Type.ToString(), 5) & "] " & Text)
        objApp.RaiseStatus(Text, Type)
    End Sub

    Public Function CreateProgressBar(Text As String, Maximum As Integer, Stoppable As Boolean) As ProgressBar
        ' Stoppable is ignored and the bar is only printed, so the user can never stop it here,
        ' unlike the client, where a stoppable bar can be cancelled.
        Application.Say("[progress] " & Text & " (0 of " & Maximum & ")")
        Return New ProgressBar With {.Text = Text, .Maximum = Maximum}
    End Function
End Class

Public Class ProgressBar
    Public Value, Maximum As Integer, Text As String

    Public Sub [Stop]()
        Application.Say("[progress] " & Text & " ended at " & Value & " of " & Maximum)
    End Sub
End Class

''' <summary>Stand-in plumbing (not in the real API): the client's collections, by key (a string or enumeration
''' value) or by position.</summary>
Public MustInherit Class StubList(Of T)
    Friend lst As New List(Of T)
    Friend MustOverride Function KeyOf(x As T) As String

    Public ReadOnly Property Count As Integer
        Get
            Return lst.Count
        End Get
    End Property

    Public Function Item(Index As Object) As T
        If Not (TypeOf Index Is String OrElse TypeOf Index Is [Enum]) Then Return lst(CInt(Index))
        Dim i = IndexOf(Index.ToString())
        If i < 0 Then Throw New Exception(Me.GetType().Name & " - Not found: " & Index.ToString())
        Return lst(i)
    End Function

    Friend Function IndexOf(Key As String) As Integer
        Return lst.FindIndex(Function(x) String.Equals(KeyOf(x), Key, StringComparison.OrdinalIgnoreCase))
    End Function

    Friend Function Put(x As T) As T
        If IndexOf(KeyOf(x)) >= 0 Then Throw New Exception(Me.GetType().Name & " - Already exists: " & KeyOf(x))
        lst.Add(x)
        Return x
    End Function
End Class

#Region "Menus"
Public Class MenuCreationParams
    Public UniqueID As String, [String] As String = "", Type As BoMenuType, Position As Integer = -1, Enabled As Boolean = True, Image As String
End Class

Public Class MenuItem
    Public UID As String, [String] As String, Type As BoMenuType, Enabled As Boolean, SubMenus As Menus
    Friend objParent As Menus
End Class

''' <summary>A menu level; Item, Exists and RemoveEx look through the client's whole menu tree by UID.</summary>
Public Class Menus
    Inherits StubList(Of MenuItem)
    Friend objApp As Application

    Friend Overrides Function KeyOf(x As MenuItem) As String
        Return x.UID
    End Function

    Public Shadows Function Item(Index As Object) As MenuItem
        If Not TypeOf Index Is String Then Return lst(CInt(Index))
        If Not Exists(Index) Then Throw New Exception("Menu - Not found: " & Index)
        Return objApp.dicMenus(Index)
    End Function

    Public Function Exists(UID As String) As Boolean
        Return objApp.dicMenus.ContainsKey(UID)
    End Function

    Public Sub RemoveEx(UID As String)
        Dim m = Item(UID)
        If m.SubMenus IsNot Nothing Then
            For Each s In m.SubMenus.lst.ToArray() : RemoveEx(s.UID) : Next
        End If
        m.objParent.lst.Remove(m) : objApp.dicMenus.Remove(UID)
    End Sub

    Public Function AddEx(p As MenuCreationParams) As MenuItem
        If Exists(p.UniqueID) Then Throw New Exception("Menu - Already exists: " & p.UniqueID)
        Dim m As New MenuItem With {.UID = p.UniqueID, .String = p.String, .Type = p.Type, .Enabled = p.Enabled, .objParent = Me}
        If m.Type = BoMenuType.mt_POPUP Then m.SubMenus = New Menus With {.objApp = objApp}
        lst.Insert(If(p.Position < 0 OrElse p.Position > lst.Count, lst.Count, p.Position), m)
        objApp.dicMenus(m.UID) = m
        Return m
    End Function

    Friend Function Add(UID As String, Caption As String, Optional Type As BoMenuType = BoMenuType.mt_STRING) As MenuItem
        Return AddEx(New MenuCreationParams With {.UniqueID = UID, .String = Caption, .Type = Type})
    End Function
End Class
#End Region

#Region "Event filters"
''' <summary>One filter per event type (adding a type again fails), found by position or by BoEventTypes value.</summary>
Public Class EventFilters
    Inherits StubList(Of EventFilter)

    Friend Overrides Function KeyOf(x As EventFilter) As String
        Return x.EventType.ToString()
    End Function

    Public Function Add(EventType As BoEventTypes) As EventFilter
        Return Put(New EventFilter With {.EventType = EventType})
    End Function
End Class

''' <summary>The form types an event type is sent for (none listed: every form); Item by form type or position.</summary>
Public Class EventFilter
    Inherits StubList(Of String)
    Public EventType As BoEventTypes

    Friend Overrides Function KeyOf(x As String) As String
        Return x
    End Function

    Public Sub AddEx(FormType As String)
        Put(FormType)
    End Sub
End Class
#End Region

#Region "Event information"
Public Interface IChooseFromListEvent
    ReadOnly Property ChooseFromListUID As String
    ReadOnly Property SelectedObjects As DataTable
End Interface

Public Interface ChooseFromListEvent
    Inherits IChooseFromListEvent
End Interface

''' <summary>SelectedObjects: the rows picked in a choose-from-list (after-action; Nothing when none was picked).</summary>
Public Class ItemEvent
    Implements ChooseFromListEvent
    Public FormUID, FormTypeEx, ItemUID, ColUID As String, Row As Integer
    Public EventType As BoEventTypes, BeforeAction, ActionSuccess As Boolean
    Public Property ChooseFromListUID As String Implements IChooseFromListEvent.ChooseFromListUID
    Public Property SelectedObjects As DataTable Implements IChooseFromListEvent.SelectedObjects

    Public ReadOnly Property Before_Action As Boolean
        Get
            Return BeforeAction
        End Get
    End Property
End Class

Public Class MenuEvent
    Public MenuUID As String, BeforeAction As Boolean
End Class

Public Class BusinessObjectInfo
    Public EventType As BoEventTypes, BeforeAction, ActionSuccess As Boolean, FormUID, FormTypeEx, ObjectKey, Type As String
End Class

Public Class LayoutKeyInfo
End Class
Public Class PrintEventInfo
End Class
Public Class ProgressBarEvent
End Class
Public Class ReportDataInfo
End Class
Public Class ContextMenuInfo
End Class
Public Class WidgetData
End Class
#End Region
