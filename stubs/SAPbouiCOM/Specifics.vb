' Stand-in of the host client's UI API (SAPbouiCOM): what an item's Specific is (edit, static, button,
' combo, check box, folder, picture, matrix, grid), with values kept in the item or its bound data source.

''' <summary>Stand-in plumbing (not in the real API): the value behind an item or a matrix cell.</summary>
Public MustInherit Class ItemSpecific
    Friend objItem As Item, objCol As Column, intRow As Integer, strOwn As String = ""
    Public ReadOnly DataBind As New DataBind

    Friend Function GetRaw() As String
        If objCol IsNot Nothing Then Return objCol.objMatrix.GetCell(objCol, intRow)
        Return objItem.objForm.ReadBound(DataBind, strOwn)
    End Function

    Friend Sub SetRaw(v As String)
        If objCol IsNot Nothing Then objCol.objMatrix.SetCell(objCol, intRow, v) Else objItem.objForm.WriteBound(DataBind, strOwn, v)
    End Sub

    Friend Overridable Function Show() As String
        Return GetRaw()
    End Function
End Class

Public Class DataBind
    Public DataBound As Boolean, TableName As String = "", [Alias] As String = ""

    Public Sub SetBound(Bound As Boolean, Optional TableName As String = "", Optional [Alias] As String = "")
        DataBound = Bound : Me.TableName = TableName : Me.Alias = [Alias]
    End Sub
End Class

Public Class EditText
    Inherits ItemSpecific
    Public ChooseFromListUID As String = "", ChooseFromListAlias As String = ""

    Public Property Value As String
        Get
            Return GetRaw()
        End Get
        Set(v As String)
            SetRaw(v)
        End Set
    End Property

    Public Property [String] As String
        Get
            Return GetRaw()
        End Get
        Set(v As String)
            SetRaw(v)
        End Set
    End Property
End Class

Public Class StaticText
    Inherits ItemSpecific

    Public Property Caption As String
        Get
            Return strOwn
        End Get
        Set(v As String)
            strOwn = v
        End Set
    End Property
End Class

Public Class Button
    Inherits ItemSpecific
    Public Caption As String = "", Type As BoButtonTypes, Image As String = ""

    Friend Overrides Function Show() As String
        Return If(Type = BoButtonTypes.bt_Image, "[image " & IO.Path.GetFileName(Image) & "]", Caption)
    End Function
End Class

Public Class ValidValue
    Public Value, Description As String
End Class

Public Class ValidValues
    Inherits StubList(Of ValidValue)

    Friend Overrides Function KeyOf(x As ValidValue) As String
        Return x.Value
    End Function

    Public Function Add(Value As String, Description As String) As ValidValue
        Return Put(New ValidValue With {.Value = Value, .Description = Description})
    End Function

    Public Sub Remove(Index As Object, Optional SearchKey As BoSearchKey = BoSearchKey.psk_ByValue)
        lst.Remove(Find(Index, SearchKey))
    End Sub

    Friend Function Find(Index As Object, SearchKey As BoSearchKey) As ValidValue
        If SearchKey = BoSearchKey.psk_Index Then Return Item(CInt(Index))
        Dim v = lst.Find(Function(x) If(SearchKey = BoSearchKey.psk_ByDescription, x.Description, x.Value) = CStr(Index))
        If v Is Nothing Then Throw New Exception("Valid value not found: " & CStr(Index))
        Return v
    End Function
End Class

Public Class ComboBox
    Inherits ItemSpecific
    Public ReadOnly Property ValidValues As New ValidValues

    Public ReadOnly Property Value As String
        Get
            Return GetRaw()
        End Get
    End Property

    Public ReadOnly Property Selected As ValidValue
        Get
            Return ValidValues.lst.Find(Function(x) x.Value = GetRaw())
        End Get
    End Property

    ''' <summary>
    ''' In this stub the search key defaults to psk_ByValue, so a call without one looks the value
    ''' up by its Value. In the real UI API the default is psk_Index, which selects by position.
    ''' </summary>
    Public Sub [Select](Index As Object, Optional SearchKey As BoSearchKey = BoSearchKey.psk_ByValue)
        SetRaw(ValidValues.Find(Index, SearchKey).Value)
    End Sub

    Friend Overrides Function Show() As String
        Return GetRaw() & If(Selected Is Nothing OrElse Selected.Description = "", "", " (" & Selected.Description & ")")
    End Function
End Class

Public Class CheckBox
    Inherits ItemSpecific
    Public ValOn As String = "Y", ValOff As String = "N", Caption As String = ""

    Public Property Checked As Boolean
        Get
            Return GetRaw() = ValOn
        End Get
        Set(v As Boolean)
            SetRaw(If(v, ValOn, ValOff))
        End Set
    End Property

    Friend Overrides Function Show() As String
        Return If(Checked, "[x] ", "[ ] ") & Caption
    End Function
End Class

Public Class Folder
    Inherits ItemSpecific
    Public Caption As String = ""
    Friend Selected As Boolean

    Public Sub [Select]()
        For Each f In objItem.objForm.Items.lst.Select(Function(x) TryCast(x.objSpec, Folder)).Where(Function(x) x IsNot Nothing)
            f.Selected = f Is Me
        Next
    End Sub

    Friend Overrides Function Show() As String
        Return Caption & If(Selected, " (selected)", "")
    End Function
End Class

Public Class PictureBox
    Inherits ItemSpecific
    Public Picture As String = ""

    Friend Overrides Function Show() As String
        Return "[picture " & IO.Path.GetFileName(Picture) & "]"
    End Function
End Class

#Region "Matrix"
''' <summary>Rows of cells (from 1). Columns bound to a user data source take its value on AddRow; columns bound to
''' a database data source are loaded from and flushed to it.</summary>
Public Class Matrix
    Inherits ItemSpecific
    Public ReadOnly Columns As New Columns With {.objMatrix = Me}
    Friend rows As New List(Of Dictionary(Of String, String)), NewLine As Boolean

    Public ReadOnly Property RowCount As Integer
        Get
            Return rows.Count
        End Get
    End Property

    Public Sub AddRow(Optional RowCount As Integer = 1, Optional Position As Integer = -1)
        For n As Integer = 1 To RowCount
            rows.Insert(If(Position < 0 OrElse Position > rows.Count, rows.Count, Position), Columns.lst.ToDictionary(Function(c) c.UniqueID,
                Function(c) If(c.DataBind.TableName = "", objItem.objForm.ReadBound(c.DataBind, ""), "")))
        Next
    End Sub

    Public Sub Clear()
        rows.Clear()
    End Sub

    ''' <summary>Rows are never selected in the stand-in's matrices; nothing to clear.</summary>
    Public Sub ClearSelections()
    End Sub

    Public Sub SetCellWithoutValidation(RowNum As Integer, ColUID As String, strValue As String)
        SetCell(Columns.Item(ColUID), RowNum, strValue)
    End Sub

    Private Function Ds() As DBDataSource
        Dim c = Columns.lst.Find(Function(x) x.DataBind.DataBound AndAlso x.DataBind.TableName <> "")
        Return If(c Is Nothing, Nothing, objItem.objForm.DataSources.DBDataSources.Item(c.DataBind.TableName))
    End Function

    Friend Function BoundTo(Table As String) As Boolean
        Return Columns.lst.Exists(Function(c) c.DataBind.DataBound AndAlso c.DataBind.TableName = Table)
    End Function

    Public Sub LoadFromDataSource()
        Dim d = Ds()
        If d Is Nothing Then Exit Sub
        rows.Clear()
        For i As Integer = 0 To d.Size - 1
            rows.Add(Columns.lst.ToDictionary(Function(c) c.UniqueID, Function(c) If(c.DataBind.TableName = d.TableName, d.GetValue(c.DataBind.Alias, i), "")))
        Next
        If NewLine Then AddRow()
    End Sub

    ''' <summary>Writes the rows (not the empty new line) into the database data source, keeping its other fields.</summary>
    Public Sub FlushToDataSource()
        Dim d = Ds()
        If d Is Nothing Then Exit Sub
        Dim n As Integer = rows.Count - If(NewLine AndAlso rows.Count > 0 AndAlso rows.Last.Values.All(Function(v) v = ""), 1, 0)
        While d.Size > n : d.rows.RemoveAt(n) : End While
        While d.Size < n : d.InsertRecord(d.Size) : End While
        For i As Integer = 0 To n - 1
            For Each c In Columns.lst.Where(Function(x) x.DataBind.TableName = d.TableName)
                d.SetValue(c.DataBind.Alias, i, rows(i)(c.UniqueID))
            Next
        Next
    End Sub

    Friend Function GetCell(c As Column, Row As Integer) As String
        If Row < 1 OrElse Row > rows.Count Then Throw New Exception("Matrix " & objItem.UniqueID & ": no row " & Row)
        Return rows(Row - 1)(c.UniqueID)
    End Function

    ''' <summary>Writing in the row after the last adds it; a matrix with a new line keeps one empty row at the end.</summary>
    Friend Sub SetCell(c As Column, Row As Integer, v As String)
        If Row = rows.Count + 1 Then AddRow()
        If GetCell(c, Row) = v Then Exit Sub
        rows(Row - 1)(c.UniqueID) = v
        If c.DataBind.TableName <> "" Then objItem.objForm.Touch()
        If NewLine AndAlso Row = rows.Count AndAlso v <> "" Then AddRow()
    End Sub
End Class

Public Class Columns
    Inherits StubList(Of Column)
    Friend objMatrix As Matrix

    Friend Overrides Function KeyOf(x As Column) As String
        Return x.UniqueID
    End Function

    Public Function Add(UniqueID As String, Type As BoFormItemTypes) As Column
        Dim c = Put(New Column(objMatrix, UniqueID, Type))
        For Each r In objMatrix.rows : r(UniqueID) = "" : Next
        Return c
    End Function
End Class

Public Class Column
    Friend objMatrix As Matrix
    Public ReadOnly UniqueID As String, Type As BoFormItemTypes, DataBind As New DataBind, TitleObject As ColumnTitle, Cells As Cells
    Public Editable As Boolean = True

    Friend Sub New(m As Matrix, UID As String, t As BoFormItemTypes)
        objMatrix = m : UniqueID = UID : Type = t : TitleObject = New ColumnTitle With {.objCol = Me} : Cells = New Cells With {.objCol = Me}
    End Sub
End Class

Public Class ColumnTitle
    Friend objCol As Column, objGrid As Grid, strGridCol As String
    Public Caption As String = "", Sortable As Boolean

    ''' <summary>Sorts a matrix's rows by the column (as numbers when every value is one), or a grid's rows by its column.</summary>
    Public Sub Sort(SortType As BoGridSortType)
        If objGrid IsNot Nothing Then objGrid.Sort(strGridCol, SortType)
        If objCol Is Nothing Then Exit Sub
        Dim m = objCol.objMatrix, u = objCol.UniqueID, d As Double
        Dim num = m.rows.All(Function(r) Double.TryParse(r(u), d))
        Dim k As Func(Of Dictionary(Of String, String), Object) = Function(r) If(num, CObj(CDbl(r(u))), r(u))
        Dim s = If(SortType = BoGridSortType.gst_Ascending, m.rows.OrderBy(k), m.rows.OrderByDescending(k)).ToList()
        m.rows.Clear() : m.rows.AddRange(s)
    End Sub
End Class

Public Class Cells
    Friend objCol As Column

    Public Function Item(Index As Object) As Cell
        Return New Cell With {.objCol = objCol, .intRow = CInt(Index)}
    End Function
End Class

Public Class Cell
    Friend objCol As Column, intRow As Integer

    Public ReadOnly Property Specific As Object
        Get
            Dim s As ItemSpecific = If(objCol.Type = BoFormItemTypes.it_CHECK_BOX, New CheckBox, CType(New EditText, ItemSpecific))
            s.objItem = objCol.objMatrix.objItem : s.objCol = objCol : s.intRow = intRow
            Return s
        End Get
    End Property
End Class
#End Region

#Region "Grid"
''' <summary>Shows a DataTable: grid row n (from 0) is the table's row n, until a column's title sorts the grid.</summary>
Public Class Grid
    Inherits ItemSpecific
    Private objDt As DataTable, lstOrder As List(Of Integer)
    Public ReadOnly Columns As New GridColumns With {.objGrid = Me}, Rows As New GridRows With {.objGrid = Me}, CommonSetting As New CommonSetting

    Public Property DataTable As DataTable
        Get
            Return objDt
        End Get
        Set(v As DataTable)
            objDt = v : Rows.SelectedRows.lst.Clear() : Columns.dic.Clear() : lstOrder = Nothing
        End Set
    End Property

    Public Function GetDataTableRowIndex(RowIndex As Integer) As Integer
        Return If(lstOrder Is Nothing, RowIndex, lstOrder(RowIndex))
    End Function

    Friend Sub Sort(Column As String, SortType As BoGridSortType)
        Dim v As New System.Data.DataView(objDt.dt) With {.Sort = "[" & Column & "]" & If(SortType = BoGridSortType.gst_Ascending, "", " DESC")}
        lstOrder = v.Cast(Of System.Data.DataRowView).Select(Function(r) objDt.dt.Rows.IndexOf(r.Row)).ToList()
    End Sub
End Class

Public Class GridColumns
    Friend objGrid As Grid, dic As New Dictionary(Of String, GridColumn)

    Public ReadOnly Property Count As Integer
        Get
            Return If(objGrid.DataTable Is Nothing, 0, objGrid.DataTable.dt.Columns.Count)
        End Get
    End Property

    Public Function Item(Index As Object) As GridColumn
        Dim strN As String = objGrid.DataTable.Col(Index).ColumnName
        If Not dic.ContainsKey(strN) Then dic(strN) = New GridColumn With {.UniqueID = strN, .TitleObject = New ColumnTitle With {.Caption = strN, .objGrid = objGrid, .strGridCol = strN}}
        Return dic(strN)
    End Function
End Class

Public Class GridColumn
    Public UniqueID As String, TitleObject As ColumnTitle, Editable As Boolean = True, Visible As Boolean = True, RightJustified As Boolean
End Class

Public Class GridRows
    Friend objGrid As Grid
    Public ReadOnly SelectedRows As New SelectedRows

    Public ReadOnly Property Count As Integer
        Get
            Return If(objGrid.DataTable Is Nothing, 0, objGrid.DataTable.dt.Rows.Count)
        End Get
    End Property

    Public Function IsSelected(RowIndex As Integer) As Boolean
        Return SelectedRows.lst.Contains(RowIndex)
    End Function
End Class

Public Class SelectedRows
    Inherits StubList(Of Integer)

    Friend Overrides Function KeyOf(x As Integer) As String
        Return x.ToString()
    End Function

    Public Sub Add(RowIndex As Integer)
        If Not lst.Contains(RowIndex) Then lst.Add(RowIndex) : lst.Sort()
    End Sub

    Public Sub Clear()
        lst.Clear()
    End Sub
End Class

''' <summary>Cells locked for editing, by row and column (both from 1).</summary>
Public Class CommonSetting
    Private locked As New HashSet(Of String)

    Public Sub SetCellEditable(Row As Integer, Column As Integer, Editable As Boolean)
        If Editable Then locked.Remove(Row & "," & Column) Else locked.Add(Row & "," & Column)
    End Sub

    Public Function GetCellEditable(Row As Integer, Column As Integer) As Boolean
        Return Not locked.Contains(Row & "," & Column)
    End Function
End Class
#End Region
