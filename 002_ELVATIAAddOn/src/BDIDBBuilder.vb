''' <summary>
''' Creates and checks the add-on's schema in an SAP Business One company through the DI API.
''' VerifyDBSchema compares the version stored in settings record "1" with DB_VERSION, so a caller
''' can tell whether BuildDBSchema has to run. BuildDBSchema works in a fixed order: tables, then
''' their fields, then the settings object that ties the header table to its two line tables, then
''' the document-type rows. Last comes the settings record, which is read and written through that
''' object's general service. The table, field and object helpers each fill one metadata object,
''' release it after use, and turn a nonzero return from Add into an exception with the company's
''' last error description.
''' </summary>
Module BDIDBBuilder

    ''' <summary>
    ''' Version that BuildDBSchema writes into U_DBVer. VerifyDBSchema accepts only an exact match,
    ''' so raising this number makes every schema stamped with a lower number fail verification
    ''' until the build runs again.
    ''' </summary>
    Private Const DB_VERSION As Integer = 3

#Region "Main Validations"

    ''' <summary>
    ''' A read failure (-1), a non-numeric value (0) and any other version, higher or lower, all
    ''' give False.
    ''' </summary>
    Public Function VerifyDBSchema(Company As SAPbobsCOM.Company) As Boolean
        Dim DBVer As Integer = GetCurDBVersion(Company)

        Return (DBVer = DB_VERSION)
    End Function

    ''' <summary>
    ''' Reads U_DBVer from row "1" of COR_ELVATIA_SETTINGS. It returns -1 when any step throws and 0
    ''' when the value is not numeric, so a caller can tell those two cases apart.
    ''' </summary>
    Private Function GetCurDBVersion(Company As SAPbobsCOM.Company) As Integer
        Dim UserTable As SAPbobsCOM.UserTable
        Dim strDBVer As String
        Try
            UserTable = Company.UserTables.Item("COR_ELVATIA_SETTINGS")
            UserTable.GetByKey("1")
            strDBVer = UserTable.UserFields.Fields.Item("U_DBVer").Value

        Catch ex As Exception
            Return -1
        End Try

        ' This test runs outside the Try, so IsNumeric is the only thing that keeps CInt from
        ' throwing on text that is not a number.
        If IsNumeric(strDBVer) Then
            Return CInt(strDBVer)
        Else
            Return 0
        End If
    End Function
#End Region

#Region "Build"
    ''' <summary>
    ''' Builds the schema: user tables, fields, the settings object, the document types and the
    ''' settings record "1" at DB_VERSION with its red-light types and document behaviours. What an
    ''' older schema already holds is kept: existing fields and objects are skipped, and an
    ''' existing record only gets the new version.
    ''' </summary>
    Public Function BuildDBSchema(Company As SAPbobsCOM.Company) As Boolean
        Dim oService As SAPbobsCOM.GeneralService
        Dim oParams As SAPbobsCOM.GeneralDataParams
        Dim oSettings As SAPbobsCOM.GeneralData
        Dim oUserObjectMD As SAPbobsCOM.UserObjectsMD

        Try
            ' Tables come first because every field below needs its table. The settings table is
            ' master data and the two line tables are master-data lines, matching their roles as
            ' header and children of the settings object below. An existing table with another
            ' type makes AddUserTable throw, which ends the build with False.
            AddUserTable(Company, "COR_ELVATIA_SETTINGS", "ELVATIA Settings", SAPbobsCOM.BoUTBTableType.bott_MasterData)
            AddUserTable(Company, "COR_ELVATIA_REDLIGHTTYP", "ELVATIA Red Light Types", SAPbobsCOM.BoUTBTableType.bott_MasterDataLines)
            AddUserTable(Company, "COR_ELVATIA_DOCBEHAVIOR", "ELVATIA Doc Behavior", SAPbobsCOM.BoUTBTableType.bott_MasterDataLines)
            AddUserTable(Company, "COR_DOCTYPES", "Document Types", SAPbobsCOM.BoUTBTableType.bott_NoObject)

            ' User tables are named here with the "@" prefix the DI API gives them, while OCRD and
            ' RCT1 are system tables used by their own names. Because AddMissingField skips any
            ' field whose U_ column already exists, a rerun on an older schema adds only the new
            ' fields.
            AddMissingField(Company, "@COR_ELVATIA_SETTINGS", "DBVer", "DB Version", SAPbobsCOM.BoFieldTypes.db_Numeric)
            ' Alpha fields pass a size, e.g. 254 here and 1 for the Y/N flags; numeric fields
            ' leave Size at 0, so no size is set for them.
            AddMissingField(Company, "@COR_ELVATIA_SETTINGS", "SrvAddr", "Service Address", SAPbobsCOM.BoFieldTypes.db_Alpha, 254)
            AddMissingField(Company, "@COR_ELVATIA_SETTINGS", "MinDirFrz", "Freeze From Rating", SAPbobsCOM.BoFieldTypes.db_Numeric)
            AddMissingField(Company, "@COR_ELVATIA_SETTINGS", "HandleDocs", "Document Behavior", SAPbobsCOM.BoFieldTypes.db_Alpha, 1)
            AddMissingField(Company, "@COR_ELVATIA_REDLIGHTTYP", "Code", "Type Code", SAPbobsCOM.BoFieldTypes.db_Numeric)
            AddMissingField(Company, "@COR_ELVATIA_REDLIGHTTYP", "Name", "Type Name", SAPbobsCOM.BoFieldTypes.db_Alpha, 100)
            AddMissingField(Company, "@COR_ELVATIA_REDLIGHTTYP", "IsShown", "Shown", SAPbobsCOM.BoFieldTypes.db_Alpha, 1)
            AddMissingField(Company, "@COR_ELVATIA_DOCBEHAVIOR", "DocType", "Document Type", SAPbobsCOM.BoFieldTypes.db_Alpha, 20)
            AddMissingField(Company, "@COR_ELVATIA_DOCBEHAVIOR", "DirBlock", "Block From Rating", SAPbobsCOM.BoFieldTypes.db_Numeric)
            AddMissingField(Company, "@COR_ELVATIA_DOCBEHAVIOR", "DirAlert", "Alert From Rating", SAPbobsCOM.BoFieldTypes.db_Numeric)
            AddMissingField(Company, "@COR_DOCTYPES", "FormType", "Form Type", SAPbobsCOM.BoFieldTypes.db_Alpha, 20)
            AddMissingField(Company, "OCRD", "ELVATIAFrzDr", "ELVATIA Freeze Rating", SAPbobsCOM.BoFieldTypes.db_Numeric)
            AddMissingField(Company, "RCT1", "ELVATIAActSt", "ELVATIA Account Status", SAPbobsCOM.BoFieldTypes.db_Alpha, 254)

            ' The settings object is registered only when GetByKey finds none with this code, so
            ' an existing registration is left as it is even if its flags differ.
            oUserObjectMD = Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserObjectsMD)
            If Not oUserObjectMD.GetByKey("COR_ELVATIA_SETTINGS") Then
                ' The flags are positional: series, logging, cancel, close, delete, archive and
                ' default form are off, find is on, and year transfer keeps its default of off.
                ' With logging off, no log tables are named. Each child pair is object name first,
                ' then table name.
                AddUserObject(Company, "COR_ELVATIA_SETTINGS", "COR_ELVATIA_SETTINGS", "COR_ELVATIA_SETTINGS", SAPbobsCOM.BoUDOObjType.boud_MasterData, _
                              {New KeyValuePair(Of String, String)("COR_ELVATIA_REDLIGHTTYP", "COR_ELVATIA_REDLIGHTTYP"), _
                               New KeyValuePair(Of String, String)("COR_ELVATIA_DOCBEHAVIOR", "COR_ELVATIA_DOCBEHAVIOR")}, _
                              False, False, False, False, False, False, False, True)
            End If
            If System.Runtime.InteropServices.Marshal.IsComObject(oUserObjectMD) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserObjectMD)

            ' Rows that exist already are refused by UserTable.Add and stay as they are; any other
            ' refusal throws.
            AddDocType(Company, "23", "הצעת מחיר", "149")
            AddDocType(Company, "17", "הזמנת לקוח", "139")
            AddDocType(Company, "15", "תעודת משלוח", "140")
            AddDocType(Company, "13", "חשבונית מס", "133")

            ' The record is read through the general service of the object registered above, so
            ' this step needs that registration. Any exception from GetByParams for Code "1" is
            ' taken to mean there is no record yet, which leads to creating one.
            oService = Company.GetCompanyService().GetGeneralService("COR_ELVATIA_SETTINGS")
            oParams = oService.GetDataInterface(SAPbobsCOM.BoGeneralServiceDataInterfaces.gsGeneralDataParams)
            oParams.SetProperty("Code", "1")
            Try
                oSettings = oService.GetByParams(oParams)
            Catch ex As Exception
                oSettings = Nothing
            End Try

            ' A new record gets freeze-from rating 7 and document handling switched on. It also
            ' gets four red-light types, the fourth one hidden, and behaviour lines for document
            ' types 17 and 13, which are codes of two of the COR_DOCTYPES rows added above.
            If IsNothing(oSettings) Then
                ' The service address is left empty: the user sets it in the settings form.
                oSettings = oService.GetDataInterface(SAPbobsCOM.BoGeneralServiceDataInterfaces.gsGeneralData)
                oSettings.SetProperty("Code", "1")
                oSettings.SetProperty("Name", "ELVATIA")
                oSettings.SetProperty("U_DBVer", DB_VERSION)
                oSettings.SetProperty("U_SrvAddr", "")
                oSettings.SetProperty("U_MinDirFrz", 7)
                oSettings.SetProperty("U_HandleDocs", "Y")
                AddRedLightType(oSettings, "1", "שיקים חוזרים")
                AddRedLightType(oSettings, "2", "חשבון מוגבל")
                AddRedLightType(oSettings, "3", "שעבודים")
                AddRedLightType(oSettings, "4", "תביעות משפטיות", False)
                ' Type 17 is given block 9 and alert 6, type 13 block 8 and alert 5; types 23 and
                ' 15 get no behaviour line.
                AddDocBehavior(oSettings, "17", 9, 6)
                AddDocBehavior(oSettings, "13", 8, 5)
                ' The lines appended by AddRedLightType and AddDocBehavior are saved together with
                ' the header in this single Add.
                oService.Add(oSettings)
            Else
                ' The update runs even when the stored version already equals DB_VERSION.
                oSettings.SetProperty("U_DBVer", DB_VERSION)
                oService.Update(oSettings)
            End If

            Return True
        Catch ex As Exception
            ' A failure at any step returns False, but the tables, fields, object and rows added
            ' before it stay in place. A second run passes over them through the checks above and
            ' carries on from there.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds the field only when its table has no column U_Name yet.
    ''' </summary>
    Private Sub AddMissingField(Company As SAPbobsCOM.Company, TableName As String, Name As String, Description As String, Type As SAPbobsCOM.BoFieldTypes, Optional Size As Integer = 0)
        Dim rs As SAPbobsCOM.Recordset = Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        ' Only the column names of the result are used, never its rows. Each name is compared with
        ' U_ plus Name, so DBVer is looked for as U_DBVer.
        rs.DoQuery("Select top 1 * From [" & TableName & "]")
        For i As Integer = 0 To rs.Fields.Count - 1
            If rs.Fields.Item(i).Name = "U_" & Name Then Return
        Next
        ' Fields added this way are never mandatory and carry no subtype, default value, valid
        ' values or link.
        AddUserField(Company, TableName, Name, Description, Type, False, Size)
    End Sub
#End Region

#Region "Create DB Items"
    ''' <summary>
    ''' Ensures a user table of the given type exists. A missing table is added, an existing one of
    ''' the same type only has its description updated when that differs, and an existing one of
    ''' another type raises an exception.
    ''' </summary>
    Private Sub AddUserTable(Company As SAPbobsCOM.Company, Name As String, Description As String, Type As SAPbobsCOM.BoUTBTableType)
        Dim oUserTables As SAPbobsCOM.UserTablesMD
        Dim RetVal As Integer

        Try
            oUserTables = Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)

            ' GetByKey loads the stored definition into this same object, which is why a changed
            ' description can be written back with Update rather than Add.
            If oUserTables.GetByKey(Name) = True Then
                If oUserTables.TableType <> Type Then
                    Throw New Exception("Table already exists with different Type")
                ElseIf oUserTables.TableDescription <> Description Then
                    oUserTables.TableDescription = Description
                    oUserTables.Update()

                    If System.Runtime.InteropServices.Marshal.IsComObject(oUserTables) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserTables)
                    Return
                Else
                    If System.Runtime.InteropServices.Marshal.IsComObject(oUserTables) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserTables)
                    Return
                End If
            End If

            'The user defined table's name
            'The user defined table's description
            'The user defined table's type. SAPbobsCOM.BoUTBTableType
            oUserTables.TableName = Name
            oUserTables.TableDescription = Description
            oUserTables.TableType = Type

            RetVal = oUserTables.Add 'Add the user table

            If System.Runtime.InteropServices.Marshal.IsComObject(oUserTables) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserTables)

            If RetVal <> 0 Then Throw New Exception(Company.GetLastErrorDescription)

        Catch ex As Exception
            Throw

        Finally
            oUserTables = Nothing
            System.GC.Collect()
        End Try
    End Sub

    ''' <summary>
    ''' Adds one field definition. A non-empty LinkToTable makes it a link field, and then
    ''' Mandatory, SubType, DefaultValue and ValidValues are not applied.
    ''' </summary>
    Private Sub AddUserField(Company As SAPbobsCOM.Company, TableName As String, Name As String, Description As String, Type As SAPbobsCOM.BoFieldTypes, Mandatory As Boolean, _
                                    Optional Size As Integer = 0, Optional SubType As SAPbobsCOM.BoFldSubTypes = Nothing, Optional DefaultValue As String = "", Optional ValidValues() As KeyValuePair(Of String, String) = Nothing, Optional LinkToTable As String = "")
        Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD
        Dim RetVal As Integer

        Try
            oUserFieldsMD = Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            'UDF Table
            'UDF Name
            'UDF Description
            'UDF Type : SAPbobsCOM.BoFieldTypes
            'UDF Size
            'UDF Subtype
            'UDF Default value
            'UDF Table Name of linked table

            oUserFieldsMD.TableName = TableName
            oUserFieldsMD.Name = Name
            oUserFieldsMD.Description = Description
            oUserFieldsMD.Type = Type

            ' With Size 0, neither Size nor EditSize is set and the DI default stays; otherwise
            ' both get the same value, e.g. 254 for SrvAddr.
            If Size > 0 Then
                oUserFieldsMD.Size = Size
                oUserFieldsMD.EditSize = Size
            End If

            If LinkToTable = "" Then 'UDF
                ' VB stores True as -1, so Math.Abs(CInt(...)) gives 1 for True and 0 for False,
                ' the values the DI Yes/No enum uses.
                oUserFieldsMD.Mandatory = Math.Abs(CInt(Mandatory))
                oUserFieldsMD.SubType = SubType
                If DefaultValue <> "" Then oUserFieldsMD.DefaultValue = DefaultValue

                'Handle Valid Values
                If Not IsNothing(ValidValues) Then
                    With oUserFieldsMD.ValidValues

                        ' The collection already holds one entry, so the first pair fills it and
                        ' Add runs only before each later pair; three pairs mean two Add calls.
                        For i As Integer = 0 To ValidValues.Length - 1
                            If i > 0 Then
                                .Add()
                            End If
                            .Value = ValidValues(i).Key
                            .Description = ValidValues(i).Value
                        Next
                    End With
                End If
            Else 'Links
                oUserFieldsMD.LinkedTable = LinkToTable
            End If


            RetVal = oUserFieldsMD.Add


            If System.Runtime.InteropServices.Marshal.IsComObject(oUserFieldsMD) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)

            If RetVal <> 0 Then Throw New Exception(Company.GetLastErrorDescription)

        Catch ex As Exception
            Throw

        Finally
            oUserFieldsMD = Nothing
            System.GC.Collect()
        End Try
    End Sub

    ''' <summary>
    ''' Registers a user-defined object over TableName with optional child tables. Every flag is
    ''' mapped to 1 or 0 the same way as in AddUserField, and with CanLog the header's log table
    ''' follows the same "A" naming rule as its children.
    ''' </summary>
    Private Sub AddUserObject(Company As SAPbobsCOM.Company, Code As String, Name As String, TableName As String, type As SAPbobsCOM.BoUDOObjType, ChildTables() As KeyValuePair(Of String, String), _
                        Optional ManageSeries As Boolean = True, Optional CanLog As Boolean = True, Optional CanCancel As Boolean = True, Optional CanClose As Boolean = True, _
                        Optional CanDelete As Boolean = True, Optional CanArchive As Boolean = False, Optional CanCreateDefaultForm As Boolean = False, Optional CanFind As Boolean = False, _
                        Optional CanYearTransfer As Boolean = False)
        Dim oUserObjectMD As SAPbobsCOM.UserObjectsMD
        Dim RetVal As Integer

        Try
            oUserObjectMD = Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserObjectsMD)


            'UDO Code
            'UDO Name
            'UDO Table
            'UDO Type : SAPbobsCOM.BoUDOObjType
            'Array of Child Tables - Each one is a pair of "Object Name - Table Name"
            'Can Cancel : SAPbobsCOM.BoYesNoEnum
            'Can Delete : SAPbobsCOM.BoYesNoEnum
            'Can Close : SAPbobsCOM.BoYesNoEnum
            'Can Create Forms : SAPbobsCOM.BoYesNoEnum
            'Can Manage Series : SAPbobsCOM.BoYesNoEnum
            'Can Log : SAPbobsCOM.BoYesNoEnum
            'Log Table
            'Can Find : SAPbobsCOM.BoYesNoEnum
            'Can Year Transfer : SAPbobsCOM.BoYesNoEnum

            oUserObjectMD.Code = Code
            oUserObjectMD.Name = Name
            oUserObjectMD.TableName = TableName
            oUserObjectMD.ObjectType = type

            'Child Tables
            If Not IsNothing(ChildTables) Then
                With oUserObjectMD.ChildTables
                    ' Same pattern as for valid values: the first child fills the entry already
                    ' present, and Add runs before each later one.
                    For i As Integer = 0 To ChildTables.Length - 1
                        If i > 0 Then
                            .Add()
                        End If
                        .ObjectName = ChildTables(i).Key
                        .TableName = ChildTables(i).Value
                        ' Each child's log table is "A" plus its table name, e.g.
                        ' COR_ELVATIA_DOCBEHAVIOR logs to ACOR_ELVATIA_DOCBEHAVIOR.
                        If CanLog Then .LogTableName = "A" & .TableName
                    Next
                End With
            End If

            ' ManageSeries, CanLog, CanCancel, CanClose and CanDelete default to True, so a caller
            ' that wants them off has to pass False, as BuildDBSchema does.
            oUserObjectMD.ManageSeries = Math.Abs(CInt(ManageSeries))
            oUserObjectMD.CanLog = Math.Abs(CInt(CanLog))
            If CanLog Then oUserObjectMD.LogTableName = "A" & TableName
            oUserObjectMD.CanCancel = Math.Abs(CInt(CanCancel))
            oUserObjectMD.CanClose = Math.Abs(CInt(CanClose))
            oUserObjectMD.CanDelete = Math.Abs(CInt(CanDelete))
            oUserObjectMD.CanArchive = Math.Abs(CInt(CanArchive))
            oUserObjectMD.CanCreateDefaultForm = Math.Abs(CInt(CanCreateDefaultForm))
            oUserObjectMD.CanFind = Math.Abs(CInt(CanFind))
            oUserObjectMD.CanYearTransfer = Math.Abs(CInt(CanYearTransfer))

            RetVal = oUserObjectMD.Add

            If System.Runtime.InteropServices.Marshal.IsComObject(oUserObjectMD) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserObjectMD)

            If RetVal <> 0 Then Throw New Exception(Company.GetLastErrorDescription)

        Catch ex As Exception
            Throw

        Finally
            oUserObjectMD = Nothing
            System.GC.Collect()
        End Try
    End Sub

    ''' <summary>
    ''' Adds one COR_DOCTYPES row keyed by Code, with the form type in U_FormType.
    ''' </summary>
    Private Sub AddDocType(Company As SAPbobsCOM.Company, Code As String, Name As String, FormType As String)
        Dim TblTypes As SAPbobsCOM.UserTable

        TblTypes = Company.UserTables.Item("COR_DOCTYPES")

        TblTypes.Code = Code
        TblTypes.Name = Name
        TblTypes.UserFields.Fields.Item("U_FormType").Value = FormType

        ' A failed Add is accepted only when the row can then be loaded by Code. An existing row
        ' therefore stays unchanged even when its name or form type differ from the values passed.
        If TblTypes.Add() <> 0 AndAlso Not TblTypes.GetByKey(Code) Then Throw New Exception(Company.GetLastErrorDescription)

    End Sub

    ''' <summary>
    ''' Appends a line to the COR_ELVATIA_REDLIGHTTYP child of the settings data. Nothing is stored
    ''' until the caller saves SettingsUDO. IsShown is written as "Y" or "N".
    ''' </summary>
    Private Sub AddRedLightType(SettingsUDO As SAPbobsCOM.GeneralData, Code As String, Name As String, Optional IsShown As Boolean = True)
        Dim LineToAdd As SAPbobsCOM.GeneralData

        ' Child(...).Add appends a new line after any already in the settings data and returns it
        ' for filling.
        LineToAdd = SettingsUDO.Child("COR_ELVATIA_REDLIGHTTYP").Add

        LineToAdd.SetProperty("U_Code", Code)
        LineToAdd.SetProperty("U_Name", Name)
        LineToAdd.SetProperty("U_IsShown", IIf(IsShown, "Y", "N"))
    End Sub

    ''' <summary>
    ''' Appends a COR_ELVATIA_DOCBEHAVIOR line for DocType. DirBlock and DirAlert default to 0.
    ''' </summary>
    Private Sub AddDocBehavior(SettingsUDO As SAPbobsCOM.GeneralData, DocType As String, Optional DirBlock As Integer = 0, Optional DirAlert As Integer = 0)
        Dim LineToAdd As SAPbobsCOM.GeneralData

        LineToAdd = SettingsUDO.Child("COR_ELVATIA_DOCBEHAVIOR").Add

        LineToAdd.SetProperty("U_DocType", DocType)
        LineToAdd.SetProperty("U_DirBlock", DirBlock)
        LineToAdd.SetProperty("U_DirAlert", DirAlert)
    End Sub
#End Region


End Module
