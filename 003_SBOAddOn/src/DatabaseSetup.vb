' Registers user tables, user fields and user-defined objects in the company database through the
' DI API metadata objects obtained from Globals.objSBOCompany. Each routine creates a fresh
' metadata object, fills it from its parameters, and calls Add or Update. It then releases the COM
' object and throws the company's last error description when the return code is nonzero.
' AddUserObject refers to its main and child tables by name only and does not create them. Every
' Finally block drops the reference and forces a garbage collection.
Imports System
Imports SAPbobsCOM

Public Module DatabaseSetup

    ''' <summary>
    ''' Creates user table Name, or updates the description of an existing table of the same Type.
    ''' Throws if the table exists with another Type or if Add or Update fails.
    ''' </summary>
    Public Sub AddUserTable(ByVal Name As String, ByVal Description As String, ByVal Type As BoUTBTableType)
        Dim UserTablesMD As SAPbobsCOM.UserTablesMD
        Dim lRetCode As Integer

        Try
            ' Every "@" is removed, so "@MYTAB" and "MYTAB" both become the key "MYTAB" for
            ' GetByKey and TableName.
            Name = Name.Replace("@", "")
            ' GetBusinessObject returns a late-bound object that is converted to UserTablesMD on
            ' assignment.
            UserTablesMD = Globals.objSBOCompany.GetBusinessObject(BoObjectTypes.oUserTables)

            ' Adding Table
            If Not UserTablesMD.GetByKey(Name) Then
                ' Set the table name
                UserTablesMD.TableName = Name

                ' Set the table description
                UserTablesMD.TableDescription = Description

                UserTablesMD.TableType = Type

                ' The return code is stored before the release, and the error text is read from
                ' the company object afterwards, so releasing first does not lose the error.
                lRetCode = UserTablesMD.Add()
                ' check if the table successfully added
                If System.Runtime.InteropServices.Marshal.IsComObject(UserTablesMD) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UserTablesMD)
                If lRetCode <> 0 Then
                    Throw New Exception(Globals.objSBOCompany.GetLastErrorDescription)
                End If
            Else
                If UserTablesMD.TableType = Type Then
                    If UserTablesMD.TableDescription <> Description Then
                        UserTablesMD.TableDescription = Description
                        lRetCode = UserTablesMD.Update()
                        If System.Runtime.InteropServices.Marshal.IsComObject(UserTablesMD) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UserTablesMD)
                        If lRetCode <> 0 Then Throw New Exception(Globals.objSBOCompany.GetLastErrorDescription)
                        Exit Sub
                    End If
                Else
                    If System.Runtime.InteropServices.Marshal.IsComObject(UserTablesMD) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UserTablesMD)
                    Throw New Exception("Table already exists with different Type")
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(UserTablesMD) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UserTablesMD)
            End If

        Catch ex As Exception
            ' Rethrows the original exception unchanged, so callers receive the DI API error text
            ' with its stack.
            Throw
        Finally
            UserTablesMD = Nothing
            ' Forces a collection after every call so released COM wrappers are reclaimed
            ' promptly.
            GC.Collect() 'recover memory
        End Try
    End Sub

    ''' <summary>
    ''' Adds one field to TableName. Size, sub-type, default and valid values are applied only when
    ''' supplied, and a linked field takes only its linked table. Throws the company error text if
    ''' Add fails.
    ''' </summary>
    Public Sub AddUserField(ByVal TableName As String, ByVal Name As String, ByVal Description As String, _
                             ByVal Type As SAPbobsCOM.BoFieldTypes, ByVal Mandatory As Boolean, _
                            Optional ByVal Size As Integer = 0, Optional ByVal SubType As SAPbobsCOM.BoFldSubTypes = BoFldSubTypes.st_None, _
                            Optional ByVal DefaultValue As String = "", Optional ByVal ValidValues As System.Collections.Generic.KeyValuePair(Of String, String)() = Nothing, _
                            Optional ByVal LinkToTable As String = "")
        Dim UserFieldsMD As SAPbobsCOM.UserFieldsMD
        Dim lRetCode As Integer

        Try
            UserFieldsMD = Globals.objSBOCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            ' Adding Fields 
            UserFieldsMD.TableName = TableName
            UserFieldsMD.Name = Name
            UserFieldsMD.Description = Description
            UserFieldsMD.Type = Type
            ' A Size of 0 or less leaves the DI API defaults. A positive Size sets the stored size
            ' and the edit size to the same number.
            If Size > 0 Then
                UserFieldsMD.Size = Size
                UserFieldsMD.EditSize = Size
            End If
            ' A non-empty LinkToTable skips Mandatory, SubType, DefaultValue and ValidValues
            ' entirely, and sets only LinkedTable.
            If LinkToTable = "" Then
                ' IIf returns Object, so the chosen BoYesNoEnum value is converted back on
                ' assignment.
                UserFieldsMD.Mandatory = IIf(Mandatory, BoYesNoEnum.tYES, BoYesNoEnum.tNO)
                UserFieldsMD.SubType = SubType
                If DefaultValue <> "" Then
                    UserFieldsMD.DefaultValue = DefaultValue
                End If
                If Not IsNothing(ValidValues) Then
                    With UserFieldsMD.ValidValues
                        ' The collection already holds one row to fill, so Add is called only from
                        ' the second pair onward. For example, three pairs give two Add calls and
                        ' three filled rows.
                        For i As Integer = 0 To ValidValues.Length - 1
                            If i > 0 Then
                                .Add()
                            End If
                            .Value = ValidValues(i).Key
                            .Description = ValidValues(i).Value
                        Next
                    End With
                End If
            Else
                UserFieldsMD.LinkedTable = LinkToTable
            End If
            lRetCode = UserFieldsMD.Add()
            If System.Runtime.InteropServices.Marshal.IsComObject(UserFieldsMD) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UserFieldsMD)
            If lRetCode <> 0 Then
                Throw New Exception(Globals.objSBOCompany.GetLastErrorDescription)
            End If
        Catch ex As Exception
            Throw
        Finally
            UserFieldsMD = Nothing
            GC.Collect() 'recover memory
        End Try
    End Sub

    ''' <summary>
    ''' Builds a user-defined object over TableName with optional child tables, turning each Boolean
    ''' flag into tYES or tNO. Throws the company error text if Add fails.
    ''' </summary>
    Public Sub AddUserObject(ByVal Code As String, ByVal Name As String, ByVal TableName As String, ByVal type As SAPbobsCOM.BoUDOObjType, _
                        ByVal ChildTables As System.Collections.Generic.KeyValuePair(Of String, String)(), _
                        Optional ByVal ManageSeries As Boolean = True, _
                        Optional ByVal CanLog As Boolean = True, Optional ByVal CanCancel As Boolean = True, _
                        Optional ByVal CanClose As Boolean = True, Optional ByVal CanDelete As Boolean = True, _
                        Optional ByVal CanArchive As Boolean = False, Optional ByVal CanCreateDefaultForm As Boolean = False, _
                        Optional ByVal CanFind As Boolean = False, Optional ByVal CanYearTransfer As Boolean = False)
        Dim UserObjectsMD As SAPbobsCOM.UserObjectsMD
        Dim lRetCode As Integer

        Try
            UserObjectsMD = Globals.objSBOCompany.GetBusinessObject(BoObjectTypes.oUserObjectsMD)

            ' Adding UDO, ALL FIELDS MUST BE IN CAPITAL!!!!!!!
            UserObjectsMD.Code = Code
            UserObjectsMD.Name = Name
            UserObjectsMD.TableName = TableName

            UserObjectsMD.ObjectType = type

            If Not IsNothing(ChildTables) Then
                With UserObjectsMD.ChildTables
                    ' The same fill-then-Add pattern as the field valid values: each pair supplies
                    ' the child's object name as Key and its table name as Value.
                    For i As Integer = 0 To ChildTables.Length - 1
                        If i > 0 Then
                            .Add()
                        End If
                        .ObjectName = ChildTables(i).Key
                        .TableName = ChildTables(i).Value
                        If CanLog Then
                            .LogTableName = "A" & .TableName
                        End If
                    Next
                End With
            End If

            UserObjectsMD.ManageSeries = IIf(ManageSeries, BoYesNoEnum.tYES, BoYesNoEnum.tNO)
            UserObjectsMD.CanLog = IIf(CanLog, BoYesNoEnum.tYES, BoYesNoEnum.tNO)
            If CanLog Then
                ' The main table's log table follows the same rule: "A" plus TableName, set only
                ' when CanLog is True.
                UserObjectsMD.LogTableName = "A" & TableName
            End If
            UserObjectsMD.CanCancel = IIf(CanCancel, BoYesNoEnum.tYES, BoYesNoEnum.tNO)
            UserObjectsMD.CanClose = IIf(CanClose, BoYesNoEnum.tYES, BoYesNoEnum.tNO)
            UserObjectsMD.CanDelete = IIf(CanDelete, BoYesNoEnum.tYES, BoYesNoEnum.tNO)
            UserObjectsMD.CanArchive = IIf(CanArchive, BoYesNoEnum.tYES, BoYesNoEnum.tNO)
            UserObjectsMD.CanCreateDefaultForm = IIf(CanCreateDefaultForm, BoYesNoEnum.tYES, BoYesNoEnum.tNO)
            UserObjectsMD.CanFind = IIf(CanFind, BoYesNoEnum.tYES, BoYesNoEnum.tNO)
            UserObjectsMD.CanYearTransfer = IIf(CanYearTransfer, BoYesNoEnum.tYES, BoYesNoEnum.tNO)

            lRetCode = UserObjectsMD.Add()
            ' Released before the check, as in the other routines. The error is then read from the
            ' company object.
            If System.Runtime.InteropServices.Marshal.IsComObject(UserObjectsMD) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UserObjectsMD)
            If lRetCode <> 0 Then
                Throw New Exception(Globals.objSBOCompany.GetLastErrorDescription)
            End If
        Catch ex As Exception
            Throw
        Finally
            UserObjectsMD = Nothing
            GC.Collect() 'recover memory
        End Try
    End Sub

End Module
