''' <summary>
''' Base for menu entries; subclasses supply Click.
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
    Public Delegate Sub fff()
    Public Sub bb()


    End Sub

    Public Sub qq(rr As fff)

    End Sub

    Public Sub gg(ss As [Delegate])
        ' Wraps this entry's Click in an fff delegate and passes it to qq.
        Dim aa As New fff(AddressOf Click)
        qq(aa)
    End Sub
#End Region

#Region " Functions and Procedures "

    Public MustOverride Sub Click()
#End Region

End Class
