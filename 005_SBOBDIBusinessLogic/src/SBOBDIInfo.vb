''' <summary>
''' A business partner together with its ELVATIA report.
''' </summary>
Public Class SBOBDIInfo
    Public Property BusinessPartner As SAPbobsCOM.BusinessPartners
    Public Property Info As ELVATIA.ELVATIAInfo
End Class
