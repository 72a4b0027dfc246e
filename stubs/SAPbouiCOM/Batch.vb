' Stand-in of the host client's UI API (SAPbouiCOM): LoadBatchActions, reading the subset of the client's batch
' form XML described in README.md (forms with data sources, choose-from-lists and items).
Imports System.Xml

Friend Module Batch
    Private Function Attr(n As XmlElement, Name As String, Optional Def As String = "") As String
        Return If(n.HasAttribute(Name), n.GetAttribute(Name), Def)
    End Function

    Private Function IntAttr(e As XmlElement, Name As String, Optional Def As Integer = 0) As Integer
        Return CInt(Val(Attr(e, Name, Def.ToString())))
    End Function

    Private Function BoolAttr(e As XmlElement, Name As String, Def As Boolean) As Boolean
        Dim s = Attr(e, Name).ToLower()
        Return If(s = "", Def, s = "1" OrElse s = "true")
    End Function

    Private Function ParseEnum(Of T)(s As String) As T
        Return [Enum].Parse(GetType(T), s, True)
    End Function

    Private Function ItemType(s As String) As BoFormItemTypes
        ' Item types are read by name here, such as "edit" or "matrix", where the client's batch
        ' XML gives the numeric type, so a numeric type such as "16" finds no match below and
        ' throws.
        Dim m = Text.RegularExpressions.Regex.Match("edit=16,static=8,button=4,combo=113,check=121,folder=99,matrix=127,grid=128,picture=117",
                                                    "\b" & Text.RegularExpressions.Regex.Escape(s.ToLower()) & "=(\d+)")
        If Not m.Success Then Throw New Exception("Unknown item type " & s)
        Return CInt(m.Groups(1).Value)
    End Function

    ''' <summary>Adds the forms of the XML (uid and type may be given instead of the XML's); they open in front.</summary>
    Friend Function Load(App As Application, Xml As String, Optional UID As String = Nothing,
                         Optional Type As String = Nothing, Optional System As Boolean = False) As List(Of Form)
        Dim doc As New XmlDocument, res As New List(Of Form)
        doc.LoadXml(Xml)
        ' Only "add" actions are read; update and delete actions in the XML are skipped without
        ' notice here, unlike the client, which also applies them to existing forms.
        For Each fn As XmlElement In doc.SelectNodes("/Application/forms/action[@type='add']/form")
            Dim f As New Form(App, If(UID, Attr(fn, "uid")), If(Type, Attr(fn, "FormType")), System)
            If f.UniqueID = "" OrElse App.Forms.lst.Exists(Function(x) x.UniqueID = f.UniqueID) Then Throw New Exception("Form - Invalid or existing uid: " & f.UniqueID)
            f.Title = Attr(fn, "title") : f.Left = IntAttr(fn, "left") : f.Top = IntAttr(fn, "top") : f.Width = IntAttr(fn, "width", 400) : f.Height = IntAttr(fn, "height", 300)
            f.Visible = BoolAttr(fn, "visible", True) : f.DefButton = Attr(fn, "default_button") : f.PaneLevel = IntAttr(fn, "pane", 1) : f.AutoManaged = BoolAttr(fn, "AutoManaged", False)
            f.ObjectType = Attr(fn, "ObjectType") : f.strKeyXml = Attr(fn, "stub_object")
            Dim k = Attr(fn, "stub_key").Split("."c)
            If k.Length = 2 Then f.strKeyTable = k(0) : f.strKeyField = k(1)
            For Each d As XmlElement In fn.SelectNodes("datasources/dbdatasources/action/datasource")
                f.DataSources.DBDataSources.Add(Attr(d, "tablename"))
            Next
            For Each d As XmlElement In fn.SelectNodes("datasources/userdatasources/action/datasource")
                f.DataSources.UserDataSources.Add(Attr(d, "uid"), ParseEnum(Of BoDataType)(Attr(d, "type", "dt_SHORT_TEXT")), IntAttr(d, "size"))
            Next
            For Each d As XmlElement In fn.SelectNodes("datasources/DataTables/DataTable")
                Dim t = f.DataSources.DataTables.Add(Attr(d, "Uid"))
                For Each c As XmlElement In d.SelectNodes("Columns/Column")
                    t.Columns.Add(Attr(c, "Uid"), ParseEnum(Of BoFieldsType)(Attr(c, "Type", "ft_AlphaNumeric")), IntAttr(c, "MaxLength"))
                Next
            Next
            For Each c As XmlElement In fn.SelectNodes("ChooseFromListCollection/action/ChooseFromList")
                f.ChooseFromLists.lst.Add(New ChooseFromList With {.UniqueID = Attr(c, "UniqueID"), .ObjectType = Attr(c, "ObjectType")})
            Next
            For Each x As XmlElement In fn.SelectNodes("items/action/item")
                Dim i = f.Items.Add(Attr(x, "uid"), ItemType(Attr(x, "type")))
                i.Left = IntAttr(x, "left") : i.Top = IntAttr(x, "top") : i.Width = IntAttr(x, "width", 80) : i.Height = IntAttr(x, "height", 14)
                i.Visible = BoolAttr(x, "visible", True) : i.Enabled = BoolAttr(x, "enabled", True) : i.FromPane = IntAttr(x, "from_pane") : i.ToPane = IntAttr(x, "to_pane")
                Dim sp As XmlElement = x.SelectSingleNode("specific")
                If sp IsNot Nothing Then Specific(f, i.objSpec, sp)
            Next
            f.ClearData()
            Dim strMode = Attr(fn, "mode")
            f.enMode = If(strMode = "", If(System OrElse f.HasObject, BoFormMode.fm_ADD_MODE, BoFormMode.fm_OK_MODE), ParseEnum(Of BoFormMode)(strMode))
            App.Forms.lst.Add(f)
            res.Add(f)
        Next
        If res.Count = 0 Then Throw New Exception("No form in the batch XML (Application/forms/action type=""add""/form)")
        Return res
    End Function

    Private Sub Bind(db As DataBind, e As XmlElement)
        Dim d As XmlElement = e.SelectSingleNode("databind")
        If d IsNot Nothing AndAlso BoolAttr(d, "databound", False) Then db.SetBound(True, Attr(d, "table"), Attr(d, "alias"))
    End Sub

    Private Sub Specific(f As Form, s As ItemSpecific, sp As XmlElement)
        Bind(s.DataBind, sp)
        Dim strCap = Attr(sp, "caption")
        If TypeOf s Is EditText Then
            With CType(s, EditText)
                .ChooseFromListUID = Attr(sp, "ChooseFromListUID") : .ChooseFromListAlias = Attr(sp, "ChooseFromListAlias")
            End With
        ElseIf TypeOf s Is StaticText Then
            CType(s, StaticText).Caption = strCap
        ElseIf TypeOf s Is Button Then
            CType(s, Button).Caption = strCap
        ElseIf TypeOf s Is CheckBox Then
            With CType(s, CheckBox)
                .Caption = strCap : .ValOn = Attr(sp, "val_on", "Y") : .ValOff = Attr(sp, "val_off", "N")
            End With
        ElseIf TypeOf s Is Folder Then
            CType(s, Folder).Caption = strCap
        ElseIf TypeOf s Is PictureBox Then
            CType(s, PictureBox).Picture = Attr(sp, "picture")
        ElseIf TypeOf s Is Grid Then
            If Attr(sp, "DataTable") <> "" Then CType(s, Grid).DataTable = f.DataSources.DataTables.Item(Attr(sp, "DataTable"))
        ElseIf TypeOf s Is Matrix Then
            Dim m As Matrix = s
            m.NewLine = BoolAttr(sp, "newline", False)
            For Each x As XmlElement In sp.SelectNodes("columns/action/column")
                Dim c = m.Columns.Add(Attr(x, "uid"), ItemType(Attr(x, "type", "edit")))
                c.TitleObject.Caption = Attr(x, "title") : c.Editable = BoolAttr(x, "editable", True)
                Bind(c.DataBind, x)
            Next
        End If
    End Sub
End Module
