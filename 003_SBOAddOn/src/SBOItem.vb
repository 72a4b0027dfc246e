''' <summary>
''' Abstract base holding a client UI item reference; its constructor is protected, so only derived
''' classes create instances.
''' </summary>
Public MustInherit Class SBOItem

#Region " Variables "
    Private objSBOItem As SAPbouiCOM.Item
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
#End Region

#Region " Functions and Procedures "
#End Region

End Class
