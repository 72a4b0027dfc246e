' Stand-in of the host client's UI API (SAPbouiCOM): LoadBatchActions, reading the subset of the client's batch
' form XML described in README.md (forms with data sources, choose-from-lists and items).
Imports System.Xml

Friend Module Batch
    Private Function A(n As XmlElement, Name As String, Optional Def As String = "") As String
        Return If(n.HasAttribute(Name), n.GetAttribute(Name), Def)
    End Function

    Private Function N(e As XmlElement, Name As String, Optional Def As Integer = 0) As Integer
        Return CInt(Val(A(e, Name, Def.ToString())))
    End Function

    Private Function B(e As XmlElement, Name As String, Def As Boolean) As Boolean
        Dim s = A(e, Name).ToLower()
        Return If(s = "", Def, s = "1" OrElse s = "true")
    End Function

    Private Function E(Of T)(s As String) As T
        Return [Enum].Parse(GetType(T), s, True)
    End Function

    Private Function ItemType(s As String) As BoFormItemTypes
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
        For Each fn As XmlElement In doc.SelectNodes("/Application/forms/action[@type='add']/form")
            Dim f As New Form(App, If(UID, A(fn, "uid")), If(Type, A(fn, "FormType")), System)
            If f.UniqueID = "" OrElse App.Forms.lst.Exists(Function(x) x.UniqueID = f.UniqueID) Then Throw New Exception("Form - Invalid or existing uid: " & f.UniqueID)
            f.Title = A(fn, "title") : f.Left = N(fn, "left") : f.Top = N(fn, "top") : f.Width = N(fn, "width", 400) : f.Height = N(fn, "height", 300)
            f.Visible = B(fn, "visible", True) : f.DefButton = A(fn, "default_button") : f.PaneLevel = N(fn, "pane", 1) : f.AutoManaged = B(fn, "AutoManaged", False)
            f.ObjectType = A(fn, "ObjectType") : f.strKeyXml = A(fn, "stub_object")
            Dim k = A(fn, "stub_key").Split("."c)
            If k.Length = 2 Then f.strKeyTable = k(0) : f.strKeyField = k(1)
            For Each d As XmlElement In fn.SelectNodes("datasources/dbdatasources/action/datasource")
                f.DataSources.DBDataSources.Add(A(d, "tablename"))
            Next
            For Each d As XmlElement In fn.SelectNodes("datasources/userdatasources/action/datasource")
                f.DataSources.UserDataSources.Add(A(d, "uid"), E(Of BoDataType)(A(d, "type", "dt_SHORT_TEXT")), N(d, "size"))
            Next
            For Each d As XmlElement In fn.SelectNodes("datasources/DataTables/DataTable")
                Dim t = f.DataSources.DataTables.Add(A(d, "Uid"))
                For Each c As XmlElement In d.SelectNodes("Columns/Column")
                    t.Columns.Add(A(c, "Uid"), E(Of BoFieldsType)(A(c, "Type", "ft_AlphaNumeric")), N(c, "MaxLength"))
                Next
            Next
            For Each c As XmlElement In fn.SelectNodes("ChooseFromListCollection/action/ChooseFromList")
                f.ChooseFromLists.lst.Add(New ChooseFromList With {.UniqueID = A(c, "UniqueID"), .ObjectType = A(c, "ObjectType")})
            Next
            For Each x As XmlElement In fn.SelectNodes("items/action/item")
                Dim i = f.Items.Add(A(x, "uid"), ItemType(A(x, "type")))
                i.Left = N(x, "left") : i.Top = N(x, "top") : i.Width = N(x, "width", 80) : i.Height = N(x, "height", 14)
                i.Visible = B(x, "visible", True) : i.Enabled = B(x, "enabled", True) : i.FromPane = N(x, "from_pane") : i.ToPane = N(x, "to_pane")
                Dim sp As XmlElement = x.SelectSingleNode("specific")
                If sp IsNot Nothing Then Specific(f, i.objSpec, sp)
            Next
            f.ClearData()
            Dim strMode = A(fn, "mode")
            f.enMode = If(strMode = "", If(System OrElse f.HasObject, BoFormMode.fm_ADD_MODE, BoFormMode.fm_OK_MODE), E(Of BoFormMode)(strMode))
            App.Forms.lst.Add(f)
            res.Add(f)
        Next
        If res.Count = 0 Then Throw New Exception("No form in the batch XML (Application/forms/action type=""add""/form)")
        Return res
    End Function

    Private Sub Bind(db As DataBind, e As XmlElement)
        Dim d As XmlElement = e.SelectSingleNode("databind")
        If d IsNot Nothing AndAlso B(d, "databound", False) Then db.SetBound(True, A(d, "table"), A(d, "alias"))
    End Sub

    Private Sub Specific(f As Form, s As ItemSpecific, sp As XmlElement)
        Bind(s.DataBind, sp)
        Dim strCap = A(sp, "caption")
        If TypeOf s Is EditText Then
            With CType(s, EditText)
                .ChooseFromListUID = A(sp, "ChooseFromListUID") : .ChooseFromListAlias = A(sp, "ChooseFromListAlias")
            End With
        ElseIf TypeOf s Is StaticText Then
            CType(s, StaticText).Caption = strCap
        ElseIf TypeOf s Is Button Then
            CType(s, Button).Caption = strCap
        ElseIf TypeOf s Is CheckBox Then
            With CType(s, CheckBox)
                .Caption = strCap : .ValOn = A(sp, "val_on", "Y") : .ValOff = A(sp, "val_off", "N")
            End With
        ElseIf TypeOf s Is Folder Then
            CType(s, Folder).Caption = strCap
        ElseIf TypeOf s Is PictureBox Then
            CType(s, PictureBox).Picture = A(sp, "picture")
        ElseIf TypeOf s Is Grid Then
            If A(sp, "DataTable") <> "" Then CType(s, Grid).DataTable = f.DataSources.DataTables.Item(A(sp, "DataTable"))
        ElseIf TypeOf s Is Matrix Then
            Dim m As Matrix = s
            m.NewLine = B(sp, "newline", False)
            For Each x As XmlElement In sp.SelectNodes("columns/action/column")
                Dim c = m.Columns.Add(A(x, "uid"), ItemType(A(x, "type", "edit")))
                c.TitleObject.Caption = A(x, "title") : c.Editable = B(x, "editable", True)
                Bind(c.DataBind, x)
            Next
        End If
    End Sub
End Module
