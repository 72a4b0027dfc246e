''' <summary>
''' Add-on-wide state: the UI application, the company connection and a right-to-left flag.
''' </summary>
Module Globals
#Region " Objects "
    Friend objSBOApp As SAPbouiCOM.Application
    Friend objSBOCompany As SAPbobsCOM.Company
#End Region

#Region " Variables "

    Friend boolRightToLeftMode As Boolean
#End Region

#Region " Consts "
#End Region
End Module
