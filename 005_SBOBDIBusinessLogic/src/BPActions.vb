''' <summary>
''' Business partner actions: its ELVATIA report, the freeze recommendation and freezing.
''' </summary>
Public Class BPActions

    Private Const COUNTRY_CODE As String = "212"

    ''' <summary>
    ''' Reports kept per card code until their ValidDate, with whether they include the bank.
    ''' </summary>
    Private Shared dicReports As New Dictionary(Of String, KeyValuePair(Of ELVATIA.ELVATIAInfo, Boolean))

    ''' <summary>
    ''' The partner and its report; Nothing when the partner does not exist. The identity is the
    ''' partner's tax ID, with its default bank, branch and account when IncludeBank. A kept report
    ''' is reused until its ValidDate while the partner's tax ID is the one it was asked for, unless
    ''' the bank is wanted and it lacks it; ForceUpdate drops it before asking again.
    ''' </summary>
    Public Shared Function GetELVATIAInfo(ByVal CardCode As String, ByVal IncludeBank As Boolean, ByVal ForceUpdate As Boolean) As SBOBDIInfo
        Dim objBP As SAPbobsCOM.BusinessPartners
        Dim objIdentity As ELVATIA.ELVATIAInfo.ELVATIAIdentityInfo
        Dim lstServices As New List(Of ELVATIA.ELVATIASession.ELVATIAServiceTypes)
        Dim kvpKept As KeyValuePair(Of ELVATIA.ELVATIAInfo, Boolean)

        objBP = BusinessLogic.SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)
        If Not objBP.GetByKey(CardCode) Then Return Nothing

        If ForceUpdate Then dicReports.Remove(CardCode)
        If dicReports.TryGetValue(CardCode, kvpKept) AndAlso kvpKept.Key.ValidDate >= Today _
            AndAlso kvpKept.Key.IdentityInfo.EntityID = objBP.FederalTaxID AndAlso (kvpKept.Value Or Not IncludeBank) Then
            Return New SBOBDIInfo With {.BusinessPartner = objBP, .Info = kvpKept.Key}
        End If

        lstServices.AddRange({ELVATIA.ELVATIASession.ELVATIAServiceTypes.bstCompFinanceInfo, ELVATIA.ELVATIASession.ELVATIAServiceTypes.bstDirInfo, ELVATIA.ELVATIASession.ELVATIAServiceTypes.bstObligeInfo})
        If IncludeBank Then
            objIdentity = New ELVATIA.ELVATIAInfo.ELVATIAIdentityInfo(ELVATIA.ELVATIAInfo.IDTypes.itCompID, objBP.FederalTaxID, objBP.DefaultBankCode, objBP.DefaultBranch, objBP.DefaultAccount, COUNTRY_CODE)
            lstServices.Add(ELVATIA.ELVATIASession.ELVATIAServiceTypes.bstBankAccountInfo)
        Else
            objIdentity = New ELVATIA.ELVATIAInfo.ELVATIAIdentityInfo(ELVATIA.ELVATIAInfo.IDTypes.itCompID, objBP.FederalTaxID, COUNTRY_CODE)
        End If

        Dim objInfo As ELVATIA.ELVATIAInfo = New ELVATIA.ELVATIASession(BusinessLogic.ServiceAddress).GetInfo(objIdentity, lstServices.ToArray())
        If objInfo.Valid Then dicReports(CardCode) = New KeyValuePair(Of ELVATIA.ELVATIAInfo, Boolean)(objInfo, IncludeBank)
        Return New SBOBDIInfo With {.BusinessPartner = objBP, .Info = objInfo}
    End Function

    ''' <summary>
    ''' True when the partner's rating reaches its own U_ELVATIAFrzDr, or MinDirToFreezeCard where
    ''' that is empty. No rating, or a zero threshold, recommends nothing.
    ''' </summary>
    Public Shared Function CheckFreezeRecomm(ByVal BP As SAPbobsCOM.BusinessPartners) As Boolean
        Dim intThreshold As Integer = Val(BP.UserFields.Fields.Item("U_ELVATIAFrzDr").Value)
        Dim objResult As SBOBDIInfo

        If intThreshold <= 0 Then intThreshold = BusinessLogic.MinDirToFreezeCard
        If intThreshold <= 0 Then Return False

        Try
            objResult = GetELVATIAInfo(BP.CardCode, False, False)
        Catch ex As Exception
            Return False
        End Try
        If IsNothing(objResult) OrElse Not objResult.Info.Valid OrElse IsNothing(objResult.Info.DirInfo) Then Return False
        Return objResult.Info.DirInfo.DirCode >= intThreshold
    End Function

    ''' <summary>
    ''' Sets the partner frozen and saves it.
    ''' </summary>
    Public Shared Sub FreezeBP(ByVal CardCode As String)
        Dim objBP As SAPbobsCOM.BusinessPartners = BusinessLogic.SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)

        If objBP.GetByKey(CardCode) Then
            objBP.Frozen = SAPbobsCOM.BoYesNoEnum.tYES
            If objBP.Update() <> 0 Then Throw New Exception(BusinessLogic.SBOCompany.GetLastErrorDescription())
        End If
    End Sub

    Public Shared Sub OnAddCard(ByVal CardCode As String)
        CheckNewIdentity(CardCode)
    End Sub

    Public Shared Sub OnUpdateCard(ByVal CardCode As String)
        CheckNewIdentity(CardCode)
    End Sub

    ''' <summary>
    ''' A fresh report for the partner's new identity, and the partner frozen when recommended.
    ''' </summary>
    Private Shared Sub CheckNewIdentity(ByVal CardCode As String)
        Dim objResult As SBOBDIInfo = GetELVATIAInfo(CardCode, True, True)

        If Not IsNothing(objResult) AndAlso CheckFreezeRecomm(objResult.BusinessPartner) Then FreezeBP(CardCode)
    End Sub

End Class
