''' <summary>
''' Abstract base for a menu entry whose derived class implements Click. RegisterClick binds that
''' Click to a ClickHandler delegate and passes it to SetClickHandler.
''' </summary>
Public MustInherit Class SBOUserMenu

#Region " Variables "
    Private objMenu As SAPbouiCOM.MenuItem
#End Region

#Region " Constructors & Destructors "
    Protected Sub New()

    End Sub
#End Region

#Region " Properties "
#End Region

#Region " Custom Events Handlers "
#End Region

#Region " Event Handlers "
    Public Delegate Sub ClickHandler()
    Public Sub bb()


    End Sub

    Public Sub SetClickHandler(Handler As ClickHandler)

    End Sub

    Public Sub RegisterClick(Handler As [Delegate])
        ' Wraps this entry's Click in a ClickHandler delegate and passes it to SetClickHandler.
        Dim objClickHandler As New ClickHandler(AddressOf Click)
        SetClickHandler(objClickHandler)
    End Sub
#End Region

#Region " Functions and Procedures "

    ''' <summary>
    ''' RegisterClick binds this through AddressOf, so the delegate invokes the derived override.
    ''' </summary>
    Public MustOverride Sub Click()
#End Region

End Class
