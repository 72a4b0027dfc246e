' Base for forms the add-on creates itself. The constructor takes a unique UID from a shared
' counter, builds the form either by XML batch load or from creation parameters, and lets the
' derived class add its items in SetItems while the form is frozen. A failed load closes any
' partly created form, rolls the counter back and rethrows. FORM_LOAD is removed from the event
' set, and the constructor calls HandleAfterFormLoadEvent itself once loading succeeds.
Imports System.Xml

Public MustInherit Class SBOUserForm
    Inherits SBOForm

#Region " Constants "
    ''' <summary>
    ''' Separator placed between the form type and the counter in generated UIDs.
    ''' </summary>
    Protected Const FORM_PREFIX As String = "_"
#End Region

#Region " Variables "
    Private strInitialRecordID As String
    Private boolIsLoaded As Boolean = False
#End Region

#Region " Constructors & Destructors "
    Public Sub New(SBOAddOn As SBOAddOn, Form As SAPbouiCOM.Form)
        MyBase.New(SBOAddOn, Form)
    End Sub

    Public Sub New(SBOAddOn As SBOAddOn, _
          Optional ShowModal As Boolean = False)

        MyBase.New(SBOAddOn)

        Dim strError As String = ""

        Try
            ' Incremented before loading so LoadUserForm builds the UID from the new value; the
            ' catch undoes it, so a failed attempt frees its number.
            intFormCounter += 1
            If Not (LoadUserForm(FormTypeEX, UseLoadBatch, strError)) Then
                If strError = "" Then strError = "Error creating form"
                Throw New Exception(strError)
            End If
            If IsNothing(objSBOForm) Then Throw New Exception("Error creating form")
        Catch objException As Exception
            ' Closes a form that was created but failed in SetItems or later, so it does not stay
            ' open unregistered.
            If Not IsNothing(objSBOForm) Then objSBOForm.Close()
            intFormCounter -= 1
            Throw
        End Try

        ' Reached only after a successful load.
        HandleAfterFormLoadEvent(Nothing, False)
    End Sub

#End Region

#Region " Properties "
    Public Shared Shadows ReadOnly Property FormEvents() As Collection
        Get
            Dim dict As Collection = SBOForm.FormEvents()
            ' Contains is checked first because Remove throws on an absent key.
            If dict.Contains(SAPbouiCOM.BoEventTypes.et_FORM_LOAD.ToString()) Then _
                dict.Remove(SAPbouiCOM.BoEventTypes.et_FORM_LOAD.ToString())
            Return dict
        End Get
    End Property
    ''' <summary>
    ''' True loads the form from strXMLData through LoadBatchActions; False creates it through
    ''' FormCreationParams.
    ''' </summary>
    Protected MustOverride ReadOnly Property UseLoadBatch() As Boolean

#End Region

#Region " Custom Events Handlers "
#End Region

#Region " Event Handlers "
#End Region

#Region " Functions and Procedures "
    ''' <summary>
    ''' Shared across all user forms. With type "COR_F_CFL" and a counter of 3, the UID is "COR_F_CFL_3".
    ''' </summary>
    Private Shared intFormCounter As Integer = 0
    Private Function LoadUserForm(strFormType As String, boolUseLoadBatch As Boolean, _
                                 ByRef strError As String) As Boolean
        Dim objFormCreationParams As SAPbouiCOM.FormCreationParams
        Dim strFormUID As String = strFormType & FORM_PREFIX & intFormCounter.ToString()
        Try
            If boolUseLoadBatch Then
                ' The batch path needs XML, and an empty string here means neither XMLData nor
                ' XMLDataFile supplied any.
                If strXMLData = "" Then Throw New Exception("No form data found")
                Dim objXmlDoc As XmlDocument = New XmlDocument()
                objXmlDoc.LoadXml(strXMLData)
                ' Searches under the document's second top-level node, at index 1; a Nothing
                ' result is reported as a wrong format.
                Dim objFormNode As XmlNode = GeneralFuncs.FindChildNode(objXmlDoc.ChildNodes(1), "Form")
                If objFormNode Is Nothing Then
                    Throw New Exception("Wrong file format")
                Else
                    ' Overwriting the type and uid attributes lets one XML file produce many
                    ' instances with distinct UIDs. If either attribute is absent, the indexer
                    ' yields Nothing, and the resulting exception's message is returned as the
                    ' error.
                    objFormNode.Attributes("FormType").Value = strFormType
                    objFormNode.Attributes("uid").Value = strFormUID
                    strXMLData = objXmlDoc.OuterXml
                    objSBOApp.LoadBatchActions(strXMLData)
                    ' Fetched by the UID just written into the XML.
                    objSBOForm = objsboapp.Forms.Item(strFormUID)
                    ' The size as loaded becomes the minimum size.
                    intMinFormHeight = objSBOForm.Height
                    intMinFormWidth = objSBOForm.Width
                End If
            Else
                objFormCreationParams = CType(objSBOApp.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_FormCreationParams), SAPbouiCOM.FormCreationParams)
                ' Uses FormTypeEX, which equals strFormType when called from the constructor.
                objFormCreationParams.FormType = FormTypeEX
                objFormCreationParams.UniqueID = strFormUID
                If Not strXMLData = "" Then objFormCreationParams.XmlData = strXMLData
                objSBOForm = objSBOApp.Forms.AddEx(objFormCreationParams)
            End If
            boolIsLoaded = True
            If IsNothing(objSBOForm) Then
                strError = "Could not load form"
                Return False
            End If
            ' Frozen so SetItems can add items without redraws; the Finally unfreezes on every
            ' outcome where a form exists.
            objSBOForm.Freeze(True)
            ' SetItems decides success; a False result makes the constructor throw with the
            ' message SetItems put in strError.
            Return SetItems(strError)
        Catch e As Exception
            strError = e.Message
            Return False
        Finally
            If Not IsNothing(objSBOForm) Then
                objSBOForm.Freeze(False)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Shows record RecordID of the form's user object: the client's find on its key, Code.
    ''' </summary>
    Public Sub BrowseToRecord(RecordID As String)
        ' Requires a DB data source at index 0 with a Code field, and an item 1 that runs the
        ' search when clicked in find mode.
        objSBOForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
        objSBOForm.DataSources.DBDataSources.Item(0).SetValue("Code", 0, RecordID)
        objSBOForm.Items.Item("1").Click()
    End Sub

    ''' <summary>
    ''' Shares the counter with form creation, so an ID from here and a form UID built on the same
    ''' prefix never take the same number.
    ''' </summary>
    Protected Shared Function GetNewUniqueID(Prefix As String) As String
        intFormCounter += 1
        Return Prefix & FORM_PREFIX & intFormCounter.ToString()
    End Function

#End Region

End Class
