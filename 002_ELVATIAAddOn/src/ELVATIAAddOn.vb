' Sets up an SAP Business One add-on whose base class connects on construction, after which the
' application and company objects are handed to Globals and BusinessLogic for shared use. Three
' menu entries open the query, settings and bulk-update forms through one handler. When
' BusinessLogic asks for document handling, the constructor merges the event types of
' ELVATIAGeneralDocForm into the application's event filter and routes the listed document form
' types to that class. OpenELVATIAFormForCard opens the query form for one business partner.
Imports SBOAddOn
Imports SAPbouiCOM
Imports ELVATIA
Imports SBOBDIBusinessLogic
Imports System.Collections.Generic

Public NotInheritable Class ELVATIAAddOn
    Inherits SBOAddOn.SBOAddOn
    Const strAddOnIdentifier As String = "" 'Assign your standard prefix in SAP here, e.g. "MY_" 
    Const ADDON_NAME_SPACE As String = "ELVATIA"

    Sub New(ByVal ConnectionString As String)
        ' The base constructor sets objSBOApp and objSBOCompany, which every following line reads,
        ' so it must run first.
        MyBase.New(ConnectionString, True)

        'Set app and company in Global so it will be accessible in Global structs
        Globals.objSBOApp = objSBOApp
        Globals.objSBOCompany = objSBOCompany
        BusinessLogic.SBOCompany = objSBOCompany

        ' The filter reads BusinessLogic.DocBehaiorForms, so it is set up only after BusinessLogic
        ' has its company.
        If BusinessLogic.HandleDocsBehavior Then SetDocBehaviorEventsFilter()
    End Sub

    Protected Overrides ReadOnly Property AddOnIdentifier() As String
        Get
            Return strAddOnIdentifier
        End Get
    End Property

    Protected Overrides Function VerifyDBSchema() As Boolean
        Return BDIDBBuilder.VerifyDBSchema(objSBOCompany)
    End Function

    Protected Overrides Function BuildDBSchema() As Boolean
        Return BDIDBBuilder.BuildDBSchema(objSBOCompany)
    End Function

    Public Shared ReadOnly Property AddOnNameSpace() As String
        Get
            Return "COR_ELVATIA"
        End Get
    End Property
    Friend Overloads ReadOnly Property Application() As SAPbouiCOM.Application
        Get
            Return objSBOApp
        End Get
    End Property


#Region "Menus"
    Protected Overrides Sub SetAppMenus()
        ' The popup _001 must be added before _002 and _004, which are placed under it. Menu
        ' IDs take the form "COR_ELVATIA_001".
        AddUserMenu("43535", AddOnNameSpace & "_001", BoMenuType.mt_POPUP, "מודיעין עסקי", 3, Nothing)
        ' Entry _003 goes under another existing menu rather than the popup, so it does not depend
        ' on _001 being added first.
        AddUserMenu("43523", AddOnNameSpace & "_003", BoMenuType.mt_STRING, "הגדרות ELVATIA", 4, AddressOf HandleCysavikMenus)
        AddUserMenu(AddOnNameSpace & "_001", AddOnNameSpace & "_002", BoMenuType.mt_STRING, "מודיעין עסקי", 0, AddressOf HandleCysavikMenus)
        AddUserMenu(AddOnNameSpace & "_001", AddOnNameSpace & "_004", BoMenuType.mt_STRING, "עדכון גורף", 1, AddressOf HandleCysavikMenus)

    End Sub
    Private Sub HandleCysavikMenus(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        ' The handler acts only on the after-action event, so the menu click has already been
        ' processed and BubbleEvent is left unchanged.
        If pVal.BeforeAction Then Exit Sub
        Select Case pVal.MenuUID
            Case AddOnNameSpace & "_002"
                colSBOForms.LoadUserForm(Me, GetType(ELVATIAQueryForm), "", False)
            Case AddOnNameSpace & "_003"
                colSBOForms.LoadUserForm(Me, GetType(ELVATIASettingsForm), "", False)
            Case AddOnNameSpace & "_004"
                colSBOForms.LoadUserForm(Me, GetType(ELVATIACardsReportSettingsForm), "", False)
        End Select
    End Sub

#End Region


#Region "Forms"

    Private Sub SetDocBehaviorEventsFilter()
        Dim dctDocFormTypesToPos As New Dictionary(Of BoEventTypes, Integer)
        Dim objEventFilter As EventFilter
        Dim efltrs As EventFilters = objSBOApp.GetFilter

        'Make sure we will not destroy existing filter item
        For i As Integer = 0 To efltrs.Count - 1
            ' Records each existing filter's position by event type so that filters already
            ' present are extended rather than added a second time.
            dctDocFormTypesToPos.Add(efltrs.Item(i).EventType, i)
        Next

        For Each fe In ELVATIAGeneralDocForm.FormEvents
            Try
                ' A missing event type makes the dictionary lookup throw; the catch then adds a
                ' new filter. For example, if only one event type is filtered now, each other type
                ' in FormEvents gets a new filter.
                objEventFilter = efltrs.Item(dctDocFormTypesToPos(fe))
            Catch ex As Exception
                objEventFilter = efltrs.Add(fe)
            End Try

            'Add filter
            For i As Integer = 0 To SBOBDIBusinessLogic.BusinessLogic.DocBehaiorForms.Length - 1
                Try
                    ' Errors are ignored per form type, so one failed AddEx does not stop the
                    ' others or the other event types.
                    objEventFilter.AddEx(SBOBDIBusinessLogic.BusinessLogic.DocBehaiorForms(i))
                Catch ex As Exception
                End Try
            Next
        Next

        'Save the changes
        objSBOApp.SetFilter(efltrs)

        'Give the new filter to ELVATIAGeneralDocForm to handle
        For i As Integer = 0 To SBOBDIBusinessLogic.BusinessLogic.DocBehaiorForms.Length - 1
            Try
                ' A failed Add is ignored so the remaining form types are still mapped to
                ' ELVATIAGeneralDocForm.
                colHandledFormTypes.Add(SBOBDIBusinessLogic.BusinessLogic.DocBehaiorForms(i), GetType(ELVATIAGeneralDocForm))
            Catch ex As Exception
            End Try
        Next
    End Sub
    ''' <summary>
    ''' When GetCardDetails is False, or GetByKey finds no partner, the caller's values are used
    ''' unchanged.
    ''' </summary>
    Friend Sub OpenELVATIAFormForCard(ByVal GetCardDetails As Boolean, ByVal CardCode As String, Optional ByVal CardName As String = "", Optional ByVal ID As String = "", _
                                   Optional ByVal Bank As String = "", Optional ByVal BankBranch As String = "", Optional ByVal BankAccount As String = "", Optional ByVal Country As String = "212")

        If GetCardDetails Then
            Dim oCard As SAPbobsCOM.BusinessPartners = objSBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)

            If oCard.GetByKey(CardCode) Then
                CardName = oCard.CardName
                ID = oCard.FederalTaxID
                Bank = oCard.DefaultBankCode
                BankBranch = oCard.DefaultBranch
                BankAccount = oCard.DefaultAccount
            End If
        End If

        ' The identity type is always itCompID, whatever kind of partner is passed.
        Dim oELVATIAInfo As New ELVATIA.ELVATIAInfo.ELVATIAIdentityInfo( _
        ELVATIA.ELVATIAInfo.IDTypes.itCompID, _
        ID, _
        Bank, _
        BankBranch, _
        BankAccount, Country)

        ' The query form receives the identity info, card code and card name in this order.
        OpenUserFormWithParams(GetType(ELVATIAQueryForm), New Object() {oELVATIAInfo, CardCode, CardName})

    End Sub


    Private Sub HandleMenu2(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    End Sub

    ''' <summary>
    ''' Left empty, as are the handled forms here: forms open on demand through the menu handler and
    ''' OpenELVATIAFormForCard, and document forms are mapped in SetDocBehaviorEventsFilter.
    ''' </summary>
    Protected Overrides Sub AddUserForms()
    End Sub

    Protected Overrides Sub AddForms()
    End Sub

#End Region

End Class
