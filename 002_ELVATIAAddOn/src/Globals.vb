' Holds process-wide UI and company handles plus the right-to-left flag.
Imports System.Windows.Forms

Module Globals

    Friend objSBOApp As SAPbouiCOM.Application
    Friend objSBOCompany As SAPbobsCOM.Company

    Friend boolRightToLeftMode As Boolean
End Module
