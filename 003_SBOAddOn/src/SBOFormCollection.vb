''' <summary>
''' Registry of open add-on forms keyed by the client form UniqueID, with factory methods that
''' construct a form, register it and report failures on the status bar. Each loader turns any
''' exception, including one thrown by the form constructor, into a Nothing result, so callers must
''' check the return value.
''' </summary>
Public Class SBOFormCollection
    Inherits Dictionary(Of String, SBOForm)

#Region " Enumerations "
    ''' <summary>
    ''' Mirrors the SAPbobsCOM user-object kinds, with None for forms not tied to one.
    ''' </summary>
    Public Enum SBOFormBasicObjectType
        None
        Document = SAPbobsCOM.BoUDOObjType.boud_Document
        MasterData = SAPbobsCOM.BoUDOObjType.boud_MasterData
    End Enum
#End Region

#Region " Functions and Procedures "
    Public Function LoadUserForm(SBOAddOn As SBOAddOn, FormType As Type, Optional RecordID As String = "", _
                                 Optional OpenAsModal As Boolean = False) As SBOUserForm
        Try
            ' Reflection picks a public constructor of FormType that takes only the add-on; the
            ' form is already loaded and open when it returns.
            Dim objNewUserForm As SBOUserForm = CType(Activator.CreateInstance(FormType, SBOAddOn), SBOUserForm)
            If Not IsNothing(objNewUserForm) Then
                ' Add throws if the UID is already registered; the catch then reports the failure
                ' and returns Nothing.
                Me.Add(objNewUserForm.UniqueID, objNewUserForm)
                ' The SBOUserForm constructor has already called this hook with False; here it is
                ' called again with True, so overrides run twice.
                objNewUserForm.HandleAfterFormLoadEvent(Nothing, True)
                ' An empty RecordID skips browsing and leaves the form as loaded.
                If RecordID <> "" Then objNewUserForm.BrowseToRecord(RecordID)
            End If
            Return objNewUserForm
        Catch ex As Exception
            objSBOApp.StatusBar.SetText("Could not open user from " & FormType.Name, SAPbouiCOM.BoMessageTime.bmt_Medium, _
                                        SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            Return Nothing
        End Try
    End Function

    Public Function LoadUserFormWithParams(SBOAddOn As SBOAddOn, FormType As Type, params() As Object) As SBOUserForm
        Try
            ' Passing two arguments requires a constructor that takes the add-on and an Object
            ' array; no record browse follows.
            Dim objNewUserForm As SBOUserForm = CType(Activator.CreateInstance(FormType, SBOAddOn, params), SBOUserForm)
            If Not IsNothing(objNewUserForm) Then
                Me.Add(objNewUserForm.UniqueID, objNewUserForm)
                objNewUserForm.HandleAfterFormLoadEvent(Nothing, True)
            End If
            Return objNewUserForm
        Catch ex As Exception
            objSBOApp.StatusBar.SetText("Could not open user from " & FormType.Name, SAPbouiCOM.BoMessageTime.bmt_Medium, _
                                        SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            Return Nothing
        End Try
    End Function

    Public Function LoadChooseFromListForm(SBOAddOn As SBOAddOn, ParentForm As SBOForm, ParentItemID As String, Query As String) As SBOUserForm
        Try
            Dim objNewUserForm As SBOUserForm

            ' Constructed directly with AllowAddNew left False; only the constructor's own
            ' after-load call runs.
            objNewUserForm = New SBOChooseFromList(SBOAddOn, ParentForm, ParentItemID, Query)

            If Not IsNothing(objNewUserForm) Then
                Me.Add(objNewUserForm.UniqueID, objNewUserForm)
            End If
            Return objNewUserForm
        Catch ex As Exception
            objSBOApp.StatusBar.SetText("Could not open CFL", SAPbouiCOM.BoMessageTime.bmt_Medium, _
                                        SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            Return Nothing
        End Try
    End Function

    Public Sub SendParams(FormUID As String, params() As Object)
        ' A Nothing array and an unknown UID are both ignored without error.
        If IsNothing(params) Then Exit Sub
        Dim objSBOForm As SBOForm
        If Me.TryGetValue(FormUID, objSBOForm) Then objSBOForm.SetParams(params)
    End Sub
#End Region

End Class
