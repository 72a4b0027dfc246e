''' <summary>
''' The add-on's settings, read from the settings object COR_ELVATIA_SETTINGS (record "1") with its
''' red-light types and document behaviour lines. InitSettings reads them again after a save.
''' </summary>
Public Class BusinessLogic

#Region "Enumerations"
    ''' <summary>
    ''' What a document does with its customer: go on, warn, stop, or the rating could not be had.
    ''' </summary>
    Public Enum DocBehaior
        [Continue] = 0
        Alert = 1
        Block = 2
        [Error] = 3
    End Enum
#End Region

#Region "Private members"
    Private Const SETTINGS_OBJECT As String = "COR_ELVATIA_SETTINGS"
    Private Const SETTINGS_CODE As String = "1"

    Private Shared objCompany As SAPbobsCOM.Company
    Private Shared strServiceAddress As String = ""
    Private Shared intMinDirToFreezeCard As Integer
    Private Shared boolHandleDocsBehavior As Boolean
    Private Shared lstShownRLTypes As New List(Of Integer)
    ''' <summary>
    ''' Form type to its document type's behaviour line: rating that blocks, rating that alerts.
    ''' </summary>
    Private Shared dicDocBehavior As New Dictionary(Of String, Integer())
#End Region

#Region "Properties"
    ''' <summary>
    ''' Setting the company loads the settings from it.
    ''' </summary>
    Public Shared Property SBOCompany As SAPbobsCOM.Company
        Get
            Return objCompany
        End Get
        Set(value As SAPbobsCOM.Company)
            objCompany = value
            InitSettings()
        End Set
    End Property

    Public Shared ReadOnly Property ServiceAddress As String
        Get
            Return strServiceAddress
        End Get
    End Property

    Public Shared ReadOnly Property MinDirToFreezeCard As Integer
        Get
            Return intMinDirToFreezeCard
        End Get
    End Property

    Public Shared ReadOnly Property HandleDocsBehavior As Boolean
        Get
            Return boolHandleDocsBehavior
        End Get
    End Property

    ''' <summary>
    ''' The form types of the document types that have a behaviour line.
    ''' </summary>
    Public Shared ReadOnly Property DocBehaiorForms As String()
        Get
            Return dicDocBehavior.Keys.ToArray()
        End Get
    End Property

    ''' <summary>
    ''' The red-light types marked to be shown.
    ''' </summary>
    Public Shared ReadOnly Property ShownRedLightTypes As List(Of Integer)
        Get
            Return lstShownRLTypes
        End Get
    End Property
#End Region

#Region "Functions"
    ''' <summary>
    ''' Reads the settings record. Without a record (schema not built yet) GetByParams throws.
    ''' </summary>
    Public Shared Sub InitSettings()
        Dim oService As SAPbobsCOM.GeneralService
        Dim oParams As SAPbobsCOM.GeneralDataParams
        Dim oSettings As SAPbobsCOM.GeneralData
        Dim dicFormTypes As New Dictionary(Of String, String)
        Dim rs As SAPbobsCOM.Recordset

        oService = objCompany.GetCompanyService().GetGeneralService(SETTINGS_OBJECT)
        oParams = oService.GetDataInterface(SAPbobsCOM.BoGeneralServiceDataInterfaces.gsGeneralDataParams)
        oParams.SetProperty("Code", SETTINGS_CODE)
        oSettings = oService.GetByParams(oParams)

        strServiceAddress = oSettings.GetProperty("U_SrvAddr").ToString()
        intMinDirToFreezeCard = Val(oSettings.GetProperty("U_MinDirFrz"))
        boolHandleDocsBehavior = oSettings.GetProperty("U_HandleDocs").ToString() = "Y"

        lstShownRLTypes.Clear()
        With oSettings.Child("COR_ELVATIA_REDLIGHTTYP")
            For i As Integer = 0 To .Count - 1
                If .Item(i).GetProperty("U_IsShown").ToString() = "Y" Then lstShownRLTypes.Add(Val(.Item(i).GetProperty("U_Code")))
            Next
        End With

        ' Document types are matched to their form types in code.
        rs = objCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rs.DoQuery("Select Code, U_FormType From [@COR_DOCTYPES]")
        While Not rs.EoF
            dicFormTypes(rs.Fields.Item("Code").Value.ToString()) = rs.Fields.Item("U_FormType").Value.ToString()
            rs.MoveNext()
        End While

        dicDocBehavior.Clear()
        With oSettings.Child("COR_ELVATIA_DOCBEHAVIOR")
            For i As Integer = 0 To .Count - 1
                Dim strDocType As String = .Item(i).GetProperty("U_DocType").ToString()
                If dicFormTypes.ContainsKey(strDocType) Then
                    dicDocBehavior(dicFormTypes(strDocType)) = New Integer() {Val(.Item(i).GetProperty("U_DirBlock")), Val(.Item(i).GetProperty("U_DirAlert"))}
                End If
            Next
        End With
    End Sub

    ''' <summary>
    ''' The behaviour line (block, alert) of the document type with this form type, or Nothing.
    ''' </summary>
    Friend Shared Function GetDocBehavior(ByVal FormType As String) As Integer()
        Dim intLine() As Integer = Nothing
        dicDocBehavior.TryGetValue(FormType, intLine)
        Return intLine
    End Function
#End Region

End Class
