Imports SAPbobsCOM

''' <summary>
''' A minimal add-on on the framework library: its schema (a note table and object) and one menu that opens
''' ExampleForm, on the last note added when there is one.
''' </summary>
Public Class ExampleAddOn
    Inherits SBOAddOn.SBOAddOn

    Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString, True)
    End Sub

    Protected Overrides ReadOnly Property AddOnIdentifier() As String
        Get
            Return ""
        End Get
    End Property

    Friend ReadOnly Property Company() As Company
        Get
            Return objSBOCompany
        End Get
    End Property

    Protected Overrides Function VerifyDBSchema() As Boolean
        Return objSBOCompany.GetBusinessObject(BoObjectTypes.oUserTables).GetByKey("SBOEX_NOTE")
    End Function

    ''' <summary>DatabaseSetup's helpers; the second AddUserField of the same field is refused.</summary>
    Protected Overrides Function BuildDBSchema() As Boolean
        Dim strField As String = "AddUserField(@SBOEX_NOTE, Text)"
        Attempt("AddUserTable(SBOEX_NOTE)", Sub() SBOAddOn.DatabaseSetup.AddUserTable("SBOEX_NOTE", "Example notes", BoUTBTableType.bott_MasterData))
        Attempt(strField, Sub() SBOAddOn.DatabaseSetup.AddUserField("@SBOEX_NOTE", "Text", "Note", BoFieldTypes.db_Alpha, False, 50))
        Attempt(strField, Sub() SBOAddOn.DatabaseSetup.AddUserField("@SBOEX_NOTE", "Text", "Note", BoFieldTypes.db_Alpha, False, 50))
        Attempt("AddUserObject(SBOEX_NOTE)", Sub() SBOAddOn.DatabaseSetup.AddUserObject("SBOEX_NOTE", "Example note", "SBOEX_NOTE", BoUDOObjType.boud_MasterData, Nothing))
        Return True
    End Function

    Private Sub Attempt(ByVal strCall As String, ByVal objCall As Action)
        Try
            objCall()
            Say(strCall & " -> done")
        Catch ex As Exception
            Say(strCall & " -> refused: " & ex.Message)
        End Try
    End Sub

    Protected Overrides Sub SetAppMenus()
        AddUserMenu("43523", "SBOEX_1", SAPbouiCOM.BoMenuType.mt_STRING, "SBOAddOn example", 0, AddressOf HandleMenu)
    End Sub

    ''' <summary>LoadUserForm, with the last note added as RecordID (BrowseToRecord shows it).</summary>
    Private Sub HandleMenu(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        If pVal.BeforeAction Then Exit Sub
        Dim objForm As SBOAddOn.SBOUserForm = colSBOForms.LoadUserForm(Me, GetType(ExampleForm), ExampleForm.LastNote)
        Say("LoadUserForm(ExampleForm, """ & ExampleForm.LastNote & """) -> " & objForm.UniqueID & " in " & objForm.Form.Mode.ToString())
    End Sub

    Protected Overrides Sub AddUserForms()
    End Sub

    Protected Overrides Sub AddForms()
    End Sub

End Class
