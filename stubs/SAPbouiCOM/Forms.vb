' Stand-in of the host client's UI API (SAPbouiCOM): open forms, their items, modes and the client's own
' record handling (find, add, update, browse) over the company database.
Imports System.Xml.Linq

Public Class FormCreationParams
    Public FormType, UniqueID, XmlData As String
End Class

Public Class Forms
    Inherits StubList(Of Form)
    Friend objApp As Application

    Friend Overrides Function KeyOf(x As Form) As String
        Return x.UniqueID
    End Function

    ''' <summary>The form in front: the last one opened or selected that is visible (Nothing when none).</summary>
    Public ReadOnly Property ActiveForm As Form
        Get
            Return lst.LastOrDefault(Function(f) f.Visible)
        End Get
    End Property

    Public Function GetForm(Type As Object, Count As Integer) As Form
        Dim f = lst.Where(Function(x) x.TypeEx = CStr(Type)).ElementAtOrDefault(Count - 1)
        If f Is Nothing Then Throw New Exception("Form - Not found: " & CStr(Type) & " " & Count)
        Return f
    End Function

    Public Function AddEx(p As FormCreationParams) As Form
        If Not String.IsNullOrEmpty(p.XmlData) Then Return Batch.Load(objApp, p.XmlData, p.UniqueID, p.FormType)(0)
        Return Put(New Form(objApp, p.UniqueID, p.FormType, False))
    End Function
End Class

Public Class Form
    Friend objApp As Application
    Public ReadOnly UniqueID, TypeEx As String, IsSystem As Boolean, Items As Items, DataSources As DataSources, ChooseFromLists As New ChooseFromLists
    Public Title As String = "", Visible As Boolean = True, PaneLevel As Integer = 1, DefButton As String = "", ActiveItem As String = ""
    Public Left, Top, Height, Width As Integer, AutoManaged As Boolean, UDFFormUID As String = ""
    Friend ObjectType As String = "", strKeyTable As String = "", strKeyField As String = "", strKeyXml As String = ""
    Friend enMode As BoFormMode = BoFormMode.fm_OK_MODE, strRecordKey As String = "", boolClosed As Boolean, intFreeze As Integer
    Private Shared intDocEntry As Integer

    Friend Sub New(App As Application, UID As String, Type As String, System As Boolean)
        objApp = App : UniqueID = UID : TypeEx = Type : IsSystem = System
        Items = New Items With {.objForm = Me} : DataSources = New DataSources(Me)
    End Sub

    ''' <summary>Entering find or add mode empties the form's database data, like the client.</summary>
    Public Property Mode As BoFormMode
        Get
            Return enMode
        End Get
        Set(value As BoFormMode)
            If value = BoFormMode.fm_FIND_MODE OrElse value = BoFormMode.fm_ADD_MODE Then ClearData()
            enMode = value
        End Set
    End Property

    Public Sub Freeze(NewVal As Boolean)
        intFreeze = Math.Max(0, intFreeze + If(NewVal, 1, -1))
    End Sub

    Public Sub [Select]()
        Check()
        objApp.Forms.lst.Remove(Me) : objApp.Forms.lst.Add(Me)
    End Sub

    ''' <summary>FORM_CLOSE and then FORM_UNLOAD, before and after; a cancelled before-close keeps the form open.</summary>
    Public Sub Close()
        Check()
        If Not objApp.RaiseItem(Me, BoEventTypes.et_FORM_CLOSE, True) Then Exit Sub
        objApp.RaiseItem(Me, BoEventTypes.et_FORM_CLOSE, False)
        objApp.RaiseItem(Me, BoEventTypes.et_FORM_UNLOAD, True)
        boolClosed = True
        objApp.Forms.lst.Remove(Me)
        Application.Say("[form " & UniqueID & " closed]")
        objApp.RaiseItem(Me, BoEventTypes.et_FORM_UNLOAD, False)
    End Sub

    Friend Sub Check()
        If boolClosed Then Throw New Exception("Form - Invalid Form: " & UniqueID & " is closed")
    End Sub

    ''' <summary>
    ''' Only the form's uid, type and title, and each item's position, size and shown value, go into
    ''' this XML. The library's form XML also describes data sources, bindings and many other
    ''' settings.
    ''' </summary>
    Public Function GetAsXML() As String
        Dim x As New XElement("form", New XAttribute("uid", UniqueID), New XAttribute("FormType", TypeEx), New XAttribute("title", Title),
            New XElement("items", New XElement("action", New XAttribute("type", "add"), Items.lst.Select(Function(i) New XElement("item",
            New XAttribute("uid", i.UniqueID), New XAttribute("type", CInt(i.Type)), New XAttribute("left", i.Left), New XAttribute("top", i.Top),
            New XAttribute("width", i.Width), New XAttribute("height", i.Height), New XAttribute("value", i.objSpec.Show()))))))
        Return "<?xml version=""1.0"" encoding=""UTF-16"" ?><Application><forms><action type=""add"">" & x.ToString() & "</action></forms></Application>"
    End Function

#Region "Bound values"
    Friend Function ReadBound(b As DataBind, Own As String) As String
        If Not b.DataBound Then Return Own
        If b.TableName = "" Then Return DataSources.UserDataSources.Item(b.Alias).Value
        Dim ds = DataSources.DBDataSources.Item(b.TableName)
        Return If(ds.Size = 0, "", ds.GetValue(b.Alias, ds.Offset))
    End Function

    Friend Sub WriteBound(b As DataBind, ByRef Own As String, Value As String)
        If Not b.DataBound Then
            Own = Value
        ElseIf b.TableName = "" Then
            DataSources.UserDataSources.Item(b.Alias).Value = Value
        Else
            Dim ds = DataSources.DBDataSources.Item(b.TableName)
            If ds.Size = 0 Then ds.InsertRecord(0)
            If ds.GetValue(b.Alias, ds.Offset) <> Value Then ds.SetValue(b.Alias, ds.Offset, Value) : Touch()
        End If
    End Sub

    ''' <summary>A changed database value moves a form over a business object from OK to update mode.</summary>
    Friend Sub Touch()
        If enMode = BoFormMode.fm_OK_MODE AndAlso HasObject Then enMode = BoFormMode.fm_UPDATE_MODE
    End Sub

    Private Function Matrices() As IEnumerable(Of Matrix)
        Return Items.lst.Select(Function(i) TryCast(i.objSpec, Matrix)).Where(Function(m) m IsNot Nothing)
    End Function

    ''' <summary>Database data sources shown in a matrix get no rows, the others one empty record.</summary>
    Friend Sub ClearData()
        strRecordKey = ""
        For Each ds In DataSources.DBDataSources.lst
            ds.Clear()
            If Not Matrices.Any(Function(m) m.BoundTo(ds.TableName)) Then ds.InsertRecord(0)
            ds.Keep()
        Next
        For Each m In Matrices() : m.LoadFromDataSource() : Next
    End Sub
#End Region

#Region "Records"
    Friend ReadOnly Property HasObject As Boolean
        Get
            Return strKeyXml <> "" OrElse UdoTable() <> ""
        End Get
    End Property

    Private Function UdoTable() As String
        If ObjectType = "" OrElse IsNumeric(ObjectType) Then Return ""
        Return UdoTables("OUDO").FirstOrDefault()
    End Function

    Private Function UdoTables(Table As String) As IEnumerable(Of String)
        Return objApp.Db.Query("SELECT TableName FROM " & Table & " WHERE Code = ?", ObjectType).Rows.Cast(Of DataRow).Select(Function(r) "@" & CStr(r(0)).TrimStart("@"c))
    End Function

    Private Function Header(ByRef Table As String, ByRef Field As String) As DBDataSource
        Table = If(UdoTable(), "") : Field = "Code"
        If Table = "" Then Table = strKeyTable : Field = strKeyField
        Return If(Table = "", Nothing, DataSources.DBDataSources.Item(Table))
    End Function

    Private Function QueryRows(Sql As String, ParamArray Values() As Object) As List(Of DataRow)
        Return objApp.Db.Query(Sql, Values).Rows.Cast(Of DataRow).ToList()
    End Function

    Friend Function LoadRecord(Key As String) As Boolean
        Dim strT As String = "", strF As String = ""
        If Header(strT, strF) Is Nothing Then Throw New Exception("Form " & TypeEx & " has no records")
        If QueryRows("SELECT 1 FROM """ & strT & """ WHERE """ & strF & """ = ?", Key).Count = 0 Then Return False
        ClearData()
        For Each ds In DataSources.DBDataSources.lst.Where(Function(d) d.cols.Contains(strF, StringComparer.OrdinalIgnoreCase))
            ds.Fill(objApp.Db.Query("SELECT * FROM """ & ds.TableName & """ WHERE """ & strF & """ = ? ORDER BY rowid", Key))
        Next
        For Each m In Matrices() : m.LoadFromDataSource() : Next
        strRecordKey = Key : enMode = BoFormMode.fm_OK_MODE
        Return True
    End Function

    Friend Sub LoadWithEvents(Key As String)
        Dim strXml = KeyXml(Key)
        If Not objApp.RaiseData(Me, BoEventTypes.et_FORM_DATA_LOAD, True, strXml) Then Exit Sub
        If Not LoadRecord(Key) Then Throw New Exception("No record " & Key)
        objApp.RaiseData(Me, BoEventTypes.et_FORM_DATA_LOAD, False, strXml)
    End Sub

    ''' <summary>The client's key XML: the key's text is in the last node.</summary>
    Private Function KeyXml(Key As String) As String
        Dim strT As String = "", strF As String = "", strRoot = If(strKeyXml = "", "GeneralDataParams", strKeyXml)
        ' A form with no key table gets an invented DocEntry key here, taken from a counter that
        ' all forms share and that goes up on every such call. In the client, the key XML holds
        ' the record's own key.
        If Header(strT, strF) Is Nothing Then intDocEntry += 1 : strF = "DocEntry" : Key = intDocEntry.ToString()
        Return "<?xml version=""1.0"" encoding=""UTF-16"" ?><" & strRoot & "><" & strF & ">" & Security.SecurityElement.Escape(Key) & "</" & strF & "></" & strRoot & ">"
    End Function

    ''' <summary>Find mode: the first record (by key) whose header matches every value entered.</summary>
    Friend Sub Find()
        Dim strT As String = "", strF As String = "", hdr = Header(strT, strF)
        If hdr Is Nothing Then Exit Sub
        ' Every entered header value must match exactly and the first match by key is loaded; with
        ' nothing entered, the first record by key is loaded. The client's find mode also accepts
        ' wildcards such as *, and it offers a list when several records match.
        Dim a = hdr.cols.Where(Function(c) hdr.GetValue(c, 0) <> "").ToList()
        Dim r = QueryRows("SELECT """ & strF & """ FROM """ & strT & """ WHERE 1 = 1" & String.Concat(a.Select(Function(c) " AND """ & c & """ = ?")) &
                  " ORDER BY """ & strF & """ LIMIT 1", a.Select(Function(c) CObj(hdr.GetValue(c, 0))).ToArray())
        If r.Count = 0 Then
            objApp.StatusBar.SetText("No matching records found", BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Warning)
        Else
            LoadWithEvents(CStr(r(0)(0)))
        End If
    End Sub

    ''' <summary>Record menus 1288-1291: next, previous, first, last, wrapping around like the client.</summary>
    Friend Sub Browse(MenuUID As String)
        Dim strT As String = "", strF As String = ""
        If Header(strT, strF) Is Nothing Then Exit Sub
        Dim keys = QueryRows("SELECT """ & strF & """ FROM """ & strT & """ ORDER BY """ & strF & """").Select(Function(r) CStr(r(0))).ToList()
        If keys.Count = 0 Then Exit Sub
        Dim i As Integer = keys.IndexOf(strRecordKey)
        Select Case MenuUID
            Case "1290" : i = 0
            Case "1291" : i = keys.Count - 1
            Case "1288" : i = (i + 1) Mod keys.Count
            Case "1289" : i = If(i <= 0, keys.Count - 1, i - 1)
        End Select
        LoadWithEvents(keys(i))
    End Sub

    ''' <summary>Button 1 in add or update mode: FORM_DATA_ADD/UPDATE before, the write, the event after.</summary>
    Friend Function Save(Add As Boolean) As Boolean
        Dim t = If(Add, BoEventTypes.et_FORM_DATA_ADD, BoEventTypes.et_FORM_DATA_UPDATE), strT As String = "", strF As String = ""
        For Each m In Matrices() : m.FlushToDataSource() : Next
        Dim hdr = Header(strT, strF), strKey As String = If(hdr Is Nothing, "", hdr.GetValue(strF, 0)), strXml = KeyXml(strKey), strErr As String = ""
        If Not objApp.RaiseData(Me, t, True, strXml) Then Return False
        Try
            If hdr IsNot Nothing Then Write(hdr, strF, strKey, Add)
        Catch ex As Exception
            strErr = ex.Message
        End Try
        objApp.RaiseData(Me, t, False, strXml, strErr = "")
        If strErr <> "" Then objApp.StatusBar.SetText(strErr) : Return False
        If Add Then
            Mode = BoFormMode.fm_ADD_MODE
        ElseIf hdr IsNot Nothing Then
            LoadRecord(strKey)
        End If
        Return True
    End Function

    ''' <summary>INSERT, or UPDATE of the changed fields, of the header; a user object's lines are written anew.</summary>
    Private Sub Write(hdr As DBDataSource, Field As String, Key As String, Add As Boolean)
        If Key = "" Then Throw New Exception("Enter a value in " & Field)
        If Not Add AndAlso Key <> strRecordKey Then Throw New Exception("The key " & Field & " cannot be changed")
        Dim r = hdr.rows(0), strT = """" & hdr.TableName & """"
        If Add Then
            If QueryRows("SELECT 1 FROM " & strT & " WHERE """ & Field & """ = ?", Key).Count > 0 Then Throw New Exception("This entry already exists: " & Key)
            If hdr.cols.Contains("DocEntry") AndAlso r("DocEntry") = "" Then r("DocEntry") = CStr(QueryRows("SELECT IFNULL(MAX(DocEntry), 0) + 1 FROM " & strT)(0)(0))
            Insert(hdr.TableName, r)
        Else
            For Each c In hdr.cols.Where(Function(x) r(x) <> hdr.orig(0)(x))
                objApp.Db.Execute("UPDATE " & strT & " SET """ & c & """ = ? WHERE """ & Field & """ = ?", If(r(c) = "", DBNull.Value, CObj(r(c))), Key)
            Next
        End If
        If UdoTable() = "" Then Exit Sub
        For Each ds In DataSources.DBDataSources.lst.Where(Function(d) UdoTables("UDO1").Contains(d.TableName))
            objApp.Db.Execute("DELETE FROM """ & ds.TableName & """ WHERE Code = ?", Key)
            Dim n As Integer = 0
            For Each row In ds.rows.Where(Function(x) x.Any(Function(kv) kv.Value <> "" AndAlso kv.Key <> "Code" AndAlso kv.Key <> "LineId"))
                n += 1 : row("Code") = Key
                If row.ContainsKey("LineId") Then row("LineId") = n.ToString()
                Insert(ds.TableName, row)
            Next
        Next
    End Sub

    Private Sub Insert(Table As String, Row As Dictionary(Of String, String))
        Dim a = Row.Where(Function(kv) kv.Value <> "").ToList()
        objApp.Db.Execute("INSERT INTO """ & Table & """ (" & String.Join(", ", a.Select(Function(kv) """" & kv.Key & """")) & ") VALUES (" &
                          String.Join(", ", a.Select(Function(kv) "?")) & ")", a.Select(Function(kv) CObj(kv.Value)).ToArray())
    End Sub
#End Region

#Region "The user's actions"
    Friend Function Usable(i As Item) As Boolean
        Return i.Enabled AndAlso i.Visible AndAlso (i.FromPane = 0 OrElse (PaneLevel >= i.FromPane AndAlso PaneLevel <= i.ToPane))
    End Function

    ''' <summary>A click and a press on an item, and the client's own action for buttons 1 and 2, check boxes and
    ''' folders. Button 1's action is the one of the mode the press began in.</summary>
    Friend Sub Press(i As Item)
        Check()
        If Not Usable(i) Then Throw New Exception("Item " & i.UniqueID & " cannot be pressed (disabled or hidden)")
        Dim m = enMode, strU = i.UniqueID, ok As Boolean = True, boolClose As Boolean
        If Not objApp.RaiseItem(Me, BoEventTypes.et_CLICK, True, strU) Then Exit Sub
        objApp.RaiseItem(Me, BoEventTypes.et_CLICK, False, strU)
        If boolClosed OrElse Not objApp.RaiseItem(Me, BoEventTypes.et_ITEM_PRESSED, True, strU) OrElse boolClosed Then Exit Sub
        If TypeOf i.objSpec Is CheckBox Then
            Dim cb As CheckBox = i.objSpec
            cb.Checked = Not cb.Checked
        ElseIf TypeOf i.objSpec Is Folder Then
            CType(i.objSpec, Folder).Select()
        ElseIf strU = "2" OrElse (strU = "1" AndAlso m = BoFormMode.fm_OK_MODE) OrElse (strU = "1" AndAlso m = BoFormMode.fm_ADD_MODE AndAlso Not HasObject) Then
            boolClose = True
        ElseIf strU = "1" AndAlso m = BoFormMode.fm_FIND_MODE Then
            Find()
        ElseIf strU = "1" Then
            If HasObject Then ok = Save(m = BoFormMode.fm_ADD_MODE) Else enMode = BoFormMode.fm_OK_MODE
        End If
        If boolClosed Then Exit Sub
        objApp.RaiseItem(Me, BoEventTypes.et_ITEM_PRESSED, False, strU, Success:=ok)
        If boolClose AndAlso Not boolClosed Then Close()
    End Sub

    ''' <summary>Leaving a field: VALIDATE before (which may keep the cursor there), VALIDATE after, LOST_FOCUS.</summary>
    Friend Sub Leave(ItemUID As String, Optional ColUID As String = "", Optional Row As Integer = -1)
        If Not objApp.RaiseItem(Me, BoEventTypes.et_VALIDATE, True, ItemUID, ColUID, Row) Then
            Application.Say("[validation refused: the cursor stays in " & ItemUID & "]")
            Exit Sub
        End If
        objApp.RaiseItem(Me, BoEventTypes.et_VALIDATE, False, ItemUID, ColUID, Row)
        objApp.RaiseItem(Me, BoEventTypes.et_LOST_FOCUS, False, ItemUID, ColUID, Row)
    End Sub
#End Region
End Class

Public Class Items
    Inherits StubList(Of Item)
    Friend objForm As Form

    Friend Overrides Function KeyOf(x As Item) As String
        Return x.UniqueID
    End Function

    Public Function Add(ItemUID As String, Type As BoFormItemTypes) As Item
        Return Put(New Item(objForm, ItemUID, Type))
    End Function
End Class

Public Class Item
    Friend objForm As Form, objSpec As ItemSpecific
    Public ReadOnly UniqueID As String, Type As BoFormItemTypes
    Public Left, Top, Width, Height, FromPane, ToPane As Integer, Visible As Boolean = True, Enabled As Boolean = True, LinkTo As String = ""

    Friend Sub New(f As Form, UID As String, t As BoFormItemTypes)
        objForm = f : UniqueID = UID : Type = t
        Select Case t
            Case BoFormItemTypes.it_EDIT : objSpec = New EditText
            Case BoFormItemTypes.it_BUTTON : objSpec = New Button
            Case BoFormItemTypes.it_COMBO_BOX : objSpec = New ComboBox
            Case BoFormItemTypes.it_CHECK_BOX : objSpec = New CheckBox
            Case BoFormItemTypes.it_FOLDER : objSpec = New Folder
            Case BoFormItemTypes.it_PICTURE : objSpec = New PictureBox
            Case BoFormItemTypes.it_MATRIX : objSpec = New Matrix
            Case BoFormItemTypes.it_GRID : objSpec = New Grid
            ' Any other type, including a number cast to the enumeration, gets a StaticText here,
            ' whereas the library has its own objects for types such as option buttons and linked
            ' buttons.
            Case Else : objSpec = New StaticText
        End Select
        objSpec.objItem = Me
    End Sub

    ''' <summary>EditText, StaticText, Button, ComboBox, CheckBox, Folder, PictureBox, Matrix or Grid.</summary>
    Public ReadOnly Property Specific As Object
        Get
            Return objSpec
        End Get
    End Property

    ''' <summary>
    ''' ClickType is ignored, so every call acts as a single press. The library also supports
    ''' double, collapsed and linked clicks.
    ''' </summary>
    Public Sub Click(Optional ClickType As Integer = 0)
        objForm.Press(Me)
    End Sub
End Class
