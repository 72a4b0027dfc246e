' Turns one ELVATIA reply record, given as an XmlElement named RECORD, into an object that holds
' the queried identity and up to four service results: company finance data with a list of
' red-light index entries, bank account status, an obligation amount and director data.
' ELVATIAInfo.FromXML reads the identity first. It then walks the RES_BLOCK children of RES_BLOCKS
' and hands each block to the nested class whose service name, from
' ELVATIARequest.GetELVATIAServiceName, equals the block's RES_BLOCK_ID. A block whose
' RES_BLOCK_DATA has error="true" stops the walk, and ValidateInfo then sets Valid to False,
' stores the message and clears every service result, so callers should check Valid and ErrorMsg
' before reading results. Each nested FromXML checks the block shape and id, throws on a mismatch
' or a service error, and otherwise copies non-empty text nodes into typed fields, keeping
' defaults for the rest.
Option Explicit On
Option Strict On

Imports System.Xml

''' <summary>
''' The identity is fixed at construction because it has no setter, while the four service results
''' are plain settable fields that FromXML fills and callers may overwrite.
''' </summary>
Public Class ELVATIAInfo
    Private Const XML_ELEMENT_NAME As String = "RECORD"
    Public Const MaxRankForBusiness As Integer = 10

    ''' <summary>
    ''' Stays Nothing only with the date-only constructor; the other constructors and FromXML either
    ''' set it or throw.
    ''' </summary>
    Private objBasicInfo As ELVATIAIdentityInfo
    Private objFinanceInfo As ELVATIACompFinanceInfo
    Private objBankInfo As ELVATIABankAccountInfo
    Private objObligeInfo As ELVATIAObligeInfo
    Private objDirInfo As ELVATIADirInfo

    ''' <summary>
    ''' Supplied by the caller and passed through unchanged; nothing here compares it with dates
    ''' found in the reply.
    ''' </summary>
    Private dateValid As Date
    ''' <summary>
    ''' Only ValidateInfo writes these two fields, and only FromXML calls it, so an object made
    ''' directly through a constructor reports Valid = False and an ErrorMsg of Nothing, even after
    ''' its results are set.
    ''' </summary>
    Private boolValidInfo As Boolean
    Private strError As String

    ''' <summary>
    ''' FromXML turns the IDTYPE text into this enum with CByte and then CType, so the text "3"
    ''' yields itCompID; a number such as 7 still converts, gives an unnamed value and is handled
    ''' like the non-bank types.
    ''' </summary>
    Public Enum IDTypes As Byte
        itBankAccount = 0
        itPersonalID = 1
        itForeignID = 2
        itCompID = 3            'Registration Number / Israeli Company ID
    End Enum

    ''' <summary>
    ''' Leaves the identity Nothing; service results can only be assigned through the properties.
    ''' </summary>
    Public Sub New(ValidDate As Date)
        dateValid = ValidDate
    End Sub

    Public Sub New(ValidDate As Date, IdentityInfo As ELVATIAIdentityInfo)
        ' This guard makes ELVATIAInfo.FromXML throw, outside its Try, when
        ' ELVATIAIdentityInfo.FromXML swallows a parse error and returns Nothing, so a bad
        ' identity reaches the caller as an exception rather than as an invalid object.
        If IsNothing(IdentityInfo) Then
            Throw New Exception("Invalid Identity Info")
        End If

        dateValid = ValidDate
        objBasicInfo = IdentityInfo
    End Sub

    ''' <summary>
    ''' The ELVATIAIdentityInfo constructor throws for itBankAccount, so this overload cannot build
    ''' a bank-account identity.
    ''' </summary>
    Public Sub New(ByVal ValidDate As Date, ByVal IDType As IDTypes, ByVal EntityID As String, ByVal CountryCode As String)
        dateValid = ValidDate
        objBasicInfo = New ELVATIAIdentityInfo(IDType, EntityID, CountryCode)
    End Sub

    Public ReadOnly Property ValidDate As Date
        Get
            Return dateValid
        End Get
    End Property

    ''' <summary>
    ''' True only after FromXML read every block without meeting an error flag or an exception
    ''' outside the per-service Try.
    ''' </summary>
    Public ReadOnly Property Valid As Boolean
        Get
            Return boolValidInfo
        End Get
    End Property

    ''' <summary>
    ''' Empty after a successful FromXML, the exception message after a failed one, and Nothing if
    ''' FromXML never ran on this object.
    ''' </summary>
    Public ReadOnly Property ErrorMsg As String
        Get
            Return strError
        End Get
    End Property

    ''' <summary>
    ''' Setting this or the other service properties does not change Valid or ErrorMsg.
    ''' </summary>
    Public Property FinanceInfo As ELVATIACompFinanceInfo
        Get
            Return objFinanceInfo
        End Get
        Set(value As ELVATIACompFinanceInfo)
            objFinanceInfo = value
        End Set
    End Property

    Public Property DirInfo As ELVATIADirInfo
        Get
            Return objDirInfo
        End Get
        Set(value As ELVATIADirInfo)
            objDirInfo = value
        End Set
    End Property

    Public Property BankInfo As ELVATIABankAccountInfo
        Get
            Return objBankInfo
        End Get
        Set(value As ELVATIABankAccountInfo)
            objBankInfo = value
        End Set
    End Property

    Public ReadOnly Property IdentityInfo As ELVATIAIdentityInfo
        Get
            Return objBasicInfo
        End Get
    End Property

    Public Property ObligeInfo As ELVATIAObligeInfo
        Get
            Return objObligeInfo
        End Get
        Set(value As ELVATIAObligeInfo)
            objObligeInfo = value
        End Set
    End Property

    ''' <summary>
    ''' Element must be the RECORD element itself; the identity is parsed before the Try, so an
    ''' invalid element or an unreadable identity throws to the caller instead of coming back as an
    ''' invalid result.
    ''' </summary>
    Public Shared Function FromXML(ValidDate As Date, Element As XmlElement) As ELVATIAInfo
        Dim objIDInfo = ELVATIAIdentityInfo.FromXML(Element)
        Dim objRes = New ELVATIAInfo(ValidDate, objIDInfo)
        Dim strErrMsg As String
        Dim strErrCode As String
        Dim strErrDesc As String

        Try
            'Parse XML Element and populate the fields in the requested object. 
            'Try load the information of a ELVATIA service if exist. Skip those services that are missing.
            For Each elSrv As XmlElement In Element.SelectSingleNode("RES_BLOCKS").ChildNodes
                ' Child nodes with any other name are passed over.
                If elSrv.Name = "RES_BLOCK" Then
                    ' The flag is lower-cased first, so "True" and "TRUE" also count; a missing
                    ' RES_BLOCK_DATA or error attribute raises an exception that the outer Catch
                    ' turns into an invalid result.
                    If elSrv.SelectSingleNode("RES_BLOCK_DATA").Attributes("error").Value.ToLower() = "true" Then
                        strErrMsg = "ELVATIA service had returned Error"
                        strErrCode = elSrv.SelectSingleNode("RES_BLOCK_DATA/ERROR/ERRORCODE").InnerText
                        strErrDesc = elSrv.SelectSingleNode("RES_BLOCK_DATA/ERROR/ERRORDESC").InnerText

                        ' Example result: "ELVATIA service had returned Error: " followed by CRLF
                        ' and then the description. With an empty description, only the prefix
                        ' is used.
                        If (strErrDesc <> "") Then
                            strErrMsg = strErrMsg & ": " & vbCrLf & strErrDesc
                        End If

                        ' Throwing leaves the loop at once, so later blocks are not read and
                        ' results from earlier blocks are wiped by ValidateInfo(False). Example: a
                        ' good finance block followed by a bank block with error="true" gives
                        ' Valid = False, FinanceInfo Nothing, and an ErrorMsg built from the bank
                        ' block's description.
                        Throw New Exception(strErrMsg)
                    Else
                        ' This inner Try swallows any failure of a single service parser, so that
                        ' result stays as it was (Nothing unless an earlier block set it) and the
                        ' remaining blocks are still parsed; a record can therefore be Valid with
                        ' some results missing.
                        Try
                            ' An ID that matches none of the four names is skipped; if the same ID
                            ' appears twice, the later block overwrites the earlier result.
                            Select Case elSrv.SelectSingleNode("RES_BLOCK_ID").InnerText
                                ' Each case builds the name from the nested class's
                                ' ELVATIAServiceType, so a parser and the block name it accepts
                                ' come from the same enum value.
                                Case ELVATIARequest.GetELVATIAServiceName(ELVATIAInfo.ELVATIACompFinanceInfo.ELVATIAServiceType)
                                    objRes.objFinanceInfo = ELVATIAInfo.ELVATIACompFinanceInfo.FromXML(elSrv)
                                Case ELVATIARequest.GetELVATIAServiceName(ELVATIAInfo.ELVATIABankAccountInfo.ELVATIAServiceType)
                                    objRes.objBankInfo = ELVATIAInfo.ELVATIABankAccountInfo.FromXML(elSrv)
                                Case ELVATIARequest.GetELVATIAServiceName(ELVATIAInfo.ELVATIADirInfo.ELVATIAServiceType)
                                    objRes.objDirInfo = ELVATIAInfo.ELVATIADirInfo.FromXML(elSrv)
                                ' This is the same constant that ELVATIAObligeInfo.ELVATIAServiceType
                                ' returns.
                                Case ELVATIARequest.GetELVATIAServiceName(ELVATIASession.ELVATIAServiceTypes.bstObligeInfo)
                                    ' This can store Nothing even in a valid reply, because
                                    ' ELVATIAObligeInfo.FromXML returns Nothing when OBLIGO_MAX is
                                    ' empty.
                                    objRes.objObligeInfo = ELVATIAInfo.ELVATIAObligeInfo.FromXML(elSrv)
                            End Select
                        Catch ex As Exception
                        End Try
                    End If
                End If
            Next

            ' Reached only when every block was read without an error flag; ErrorMsg takes the
            ' optional default.
            objRes.ValidateInfo(True)
        Catch valEx As Exception
            ' The caught message is exposed as ErrorMsg, whether it came from an error block or
            ' from a malformed node.
            objRes.ValidateInfo(False, valEx.Message)
        End Try

        ' Returned in both outcomes; only the identity steps before the Try make this method
        ' throw.
        Return objRes
    End Function

    ''' <summary>
    ''' Clearing on failure keeps partial service data from surviving an error, while the identity
    ''' is kept so the caller still knows which entity failed.
    ''' </summary>
    Private Sub ValidateInfo(Valid As Boolean, Optional ErrorMsg As String = "")
        boolValidInfo = Valid
        strError = ErrorMsg

        If Not Valid Then
            objFinanceInfo = Nothing
            objBankInfo = Nothing
            objObligeInfo = Nothing
            objDirInfo = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Identity of the queried company, person or account. Equality looks only at IDType,
    ''' EntityID, the bank fields and CountryCode. QueryValue and names are ignored.
    ''' </summary>
    Public Class ELVATIAIdentityInfo
        Implements IEquatable(Of ELVATIAIdentityInfo)

        ''' <summary>
        ''' eIDType decides which fields carry data: the bank fields for itBankAccount and EntityID
        ''' for the other types; the six-argument constructor fills both sets without checking.
        ''' </summary>
        Private eIDType As IDTypes
        Private strEntityID As String
        Private strCountryCode As String

        Private strBankID As String
        Private strBankBranch As String
        Private strBankAccount As String

        ''' <summary>
        ''' These three are set only through their properties; no constructor and no FromXML here
        ''' fills them, and Equals ignores them.
        ''' </summary>
        Private decValue As Decimal
        Private strName As String
        Private strLastName As String

        Private Const XML_ELEMENT_NAME As String = "RECORD"

        ''' <summary>
        ''' Bank-account identities must use the five-argument constructor; here the bank fields
        ''' stay Nothing, which Equals treats like empty strings.
        ''' </summary>
        Public Sub New(ByVal IDType As IDTypes, ByVal EntityID As String, ByVal CountryCode As String)
            If IDType = IDTypes.itBankAccount Then
                Throw New Exception("Invalid identity values for this ID Type")
            End If

            eIDType = IDType
            strEntityID = EntityID
            strCountryCode = CountryCode
        End Sub

        ''' <summary>
        ''' Only for itBankAccount. EntityID stays Nothing, so Equals compares these by type, bank
        ''' fields and country.
        ''' </summary>
        Public Sub New(ByVal IDType As IDTypes, ByVal BankID As String, ByVal BankBranch As String, ByVal BankAccount As String, ByVal CountryCode As String)
            If IDType <> IDTypes.itBankAccount Then
                Throw New Exception("Invalid identity values for this ID Type")
            End If

            eIDType = IDType
            strBankID = BankID
            strBankBranch = BankBranch
            strBankAccount = BankAccount
            strCountryCode = CountryCode
        End Sub

        ''' <summary>
        ''' This constructor has no IDType check, so any type may carry both an EntityID and bank
        ''' fields, and Equals then compares all of them.
        ''' </summary>
        Public Sub New(ByVal IDType As IDTypes, ByVal EntityID As String, ByVal BankID As String, ByVal BankBranch As String, ByVal BankAccount As String, ByVal CountryCode As String)
            eIDType = IDType
            strEntityID = EntityID
            strBankID = BankID
            strBankBranch = BankBranch
            strBankAccount = BankAccount
            strCountryCode = CountryCode
        End Sub

        Public ReadOnly Property IDType As IDTypes
            Get
                Return eIDType
            End Get
        End Property

        Public ReadOnly Property EntityID As String
            Get
                Return strEntityID
            End Get
        End Property

        Public ReadOnly Property CountryCode As String
            Get
                Return strCountryCode
            End Get
        End Property

        Public ReadOnly Property BankID As String
            Get
                Return strBankID
            End Get
        End Property

        Public ReadOnly Property BankBranch As String
            Get
                Return strBankBranch
            End Get
        End Property

        Public ReadOnly Property BankAccount As String
            Get
                Return strBankAccount
            End Get
        End Property

        Public Property QueryValue As Decimal
            Get
                Return decValue
            End Get
            Set(value As Decimal)
                decValue = value
            End Set
        End Property

        Public Property Name As String
            Get
                Return strName
            End Get
            Set(value As String)
                strName = value
            End Set
        End Property

        Public Property LastName As String
            Get
                Return strLastName
            End Get
            Set(value As String)
                strLastName = value
            End Set
        End Property

        ''' <summary>
        ''' VB string "=" treats Nothing and "" as equal, so an unset field equals an empty one.
        ''' </summary>
        Public Overloads Function Equals(other As ELVATIAIdentityInfo) As Boolean Implements IEquatable(Of ELVATIAIdentityInfo).Equals
            'For now will check that IDTYpe, EntityID, the bank fields and CountryCode are the same
            If eIDType = other.IDType And _
                strEntityID = other.EntityID And _
                strBankID = other.BankID And strBankBranch = other.BankBranch And strBankAccount = other.BankAccount And _
                strCountryCode = other.CountryCode Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Both operators delegate to Equals(ELVATIAIdentityInfo), so they follow its field rules
        ''' and ignore QueryValue and the names.
        ''' </summary>
        Public Shared Operator =(ByVal left As ELVATIAIdentityInfo, ByVal right As ELVATIAIdentityInfo) As Boolean
            Return left.Equals(right)
        End Operator

        Public Shared Operator <>(ByVal left As ELVATIAIdentityInfo, ByVal right As ELVATIAIdentityInfo) As Boolean
            Return Not left.Equals(right)
        End Operator

        ''' <summary>
        ''' Only the element name is checked before the Try. After that, any failure, such as a
        ''' missing IDTYPE, CCODE, ID or bank node, or IDTYPE text that is not a number from 0 to
        ''' 255, is swallowed and Nothing is returned instead of an exception.
        ''' </summary>
        Public Shared Function FromXML(Element As XmlElement) As ELVATIAIdentityInfo
            Dim objRes As ELVATIAIdentityInfo = Nothing

            If IsNothing(Element) OrElse Element.Name <> XML_ELEMENT_NAME Then
                Throw New Exception("Invalid XML Element")
            End If

            Try
                ' Example: IDTYPE "1" becomes itPersonalID, while IDTYPE "300" overflows CByte,
                ' the Catch below takes it, and the method returns Nothing.
                Dim eIDType As IDTypes = CType(CByte(Element.SelectSingleNode("IDTYPE").InnerText), IDTypes)
                Dim strCountryCode As String = Element.SelectSingleNode("CCODE").InnerText

                ' The bank branch reads BANK, BRANCH and ACCOUNT and never reads ID, while the
                ' other branch reads only ID, so a record must supply the nodes its type needs.
                If eIDType = IDTypes.itBankAccount Then
                    Dim strBankID = Element.SelectSingleNode("BANK").InnerText
                    Dim strBankBranch = Element.SelectSingleNode("BRANCH").InnerText
                    Dim strBankAccount = Element.SelectSingleNode("ACCOUNT").InnerText

                    objRes = New ELVATIAIdentityInfo(eIDType, strBankID, strBankBranch, strBankAccount, strCountryCode)
                Else
                    Dim strEntityID = Element.SelectSingleNode("ID").InnerText
                    objRes = New ELVATIAIdentityInfo(eIDType, strEntityID, strCountryCode)
                End If
            Catch ex As Exception
            End Try

            Return objRes
        End Function
    End Class


#Region "ELVATIA Service Information Classes"

    ''' <summary>
    ''' Holds the result of the bstCompFinanceInfo block; FromXML leaves any field whose node is
    ''' empty at its default (zero, False, or Date.MinValue for dates), so an empty node and a zero
    ''' value look the same.
    ''' </summary>
    Public Class ELVATIACompFinanceInfo
        Private Const XML_ELEMENT_NAME As String = "RES_BLOCK_DATA"
        Private Const ELVATIA_SERVICE_TYPE As ELVATIASession.ELVATIAServiceTypes = ELVATIASession.ELVATIAServiceTypes.bstCompFinanceInfo

        ''' <summary>
        ''' Created together with the object, so FromXML and AddRedLight can append to it without
        ''' creating it first.
        ''' </summary>
        Private lstRedLights As New List(Of RedLight)
        Private intRecomCode As Integer
        Private strRecomDesc As String = ""
        Private boolIsValid As Boolean = False
        Private bIsLimited As Byte
        Private dateLimitedFrom As Date
        Private dateLimitedUntil As Date
        Private intProfSrv As Integer
        Private intCalcGrade As Integer
        Private strCalcGradeDesc As String

        ''' <summary>
        ''' ToArray copies the list, so changing the returned array does not change the stored
        ''' entries; with no entries it returns an empty array.
        ''' </summary>
        ReadOnly Property RedLights As RedLight()
            Get
                Return lstRedLights.ToArray()
            End Get
        End Property

        Public Property RecomCode As Integer
            Get
                Return intRecomCode
            End Get
            Set(value As Integer)
                intRecomCode = value
            End Set
        End Property

        Public Property RecomDesc As String
            Get
                Return strRecomDesc
            End Get
            Set(value As String)
                strRecomDesc = value
            End Set
        End Property

        Public Property IsValid As Boolean
            Get
                Return boolIsValid
            End Get
            Set(value As Boolean)
                boolIsValid = value
            End Set
        End Property

        Public Property IsLimited As Byte
            Get
                Return bIsLimited
            End Get
            Set(value As Byte)
                bIsLimited = value
            End Set
        End Property

        Public Property LimitedFrom As Date
            Get
                Return dateLimitedFrom
            End Get
            Set(value As Date)
                dateLimitedFrom = value
            End Set
        End Property

        Public Property LimitedUntil As Date
            Get
                Return dateLimitedUntil
            End Get
            Set(value As Date)
                dateLimitedUntil = value
            End Set
        End Property

        Public Property ProfSrv As Integer
            Get
                Return intProfSrv
            End Get
            Set(value As Integer)
                intProfSrv = value
            End Set
        End Property

        Public Property CalcGrade As Integer
            Get
                Return intCalcGrade
            End Get
            Set(value As Integer)
                intCalcGrade = value
            End Set
        End Property

        Public Property CalcGradeDesc As String
            Get
                Return strCalcGradeDesc
            End Get
            Set(value As String)
                strCalcGradeDesc = value
            End Set
        End Property

        ''' <summary>
        ''' ELVATIAInfo.FromXML uses this to match RES_BLOCK_ID against the service name.
        ''' </summary>
        Friend Shared ReadOnly Property ELVATIAServiceType As ELVATIASession.ELVATIAServiceTypes
            Get
                Return ELVATIA_SERVICE_TYPE
            End Get
        End Property

        ''' <summary>
        ''' Element is a RES_BLOCK. It must not be Nothing, must contain RES_BLOCK_DATA and must
        ''' have a RES_BLOCK_ID equal to the finance service name, otherwise the final Throw runs.
        ''' </summary>
        Public Shared Function FromXML(ByVal Element As XmlElement) As ELVATIACompFinanceInfo
            Dim objRes As New ELVATIACompFinanceInfo

            If Not IsNothing(Element) Then
                If Not IsNothing(Element.SelectSingleNode(XML_ELEMENT_NAME)) Then
                    If Element.HasChildNodes Then
                        If Element.SelectSingleNode("RES_BLOCK_ID").InnerText = ELVATIARequest.GetELVATIAServiceName(ELVATIASession.ELVATIAServiceTypes.bstCompFinanceInfo) Then
                            Dim objS As ELVATIAInfo.RedLight
                            Dim objInfo As XmlElement = CType(Element.SelectSingleNode(XML_ELEMENT_NAME), XmlElement)

                            ' ELVATIAInfo.FromXML checks this flag before dispatching, so this
                            ' check matters for callers that pass a block directly; unlike that
                            ' caller, it does not read the error code or description.
                            If objInfo.Attributes("error").Value.ToLower() = "true" Then
                                Throw New Exception("ELVATIA service had returned Error")
                            End If

                            ' One Try covers all reads, so the first missing node or bad
                            ' conversion ends reading while earlier values are kept and the object
                            ' is still returned. Example: with ACCLIMIT "300", CByte overflows, so
                            ' RecomCode, RecomDesc and IsValid are set, but the dates, ProfSrv,
                            ' CalcGrade, its description and all red lights keep their defaults.
                            Try
                                ' Each field is read only when its text is non-empty, so an empty
                                ' node keeps the default instead of reaching a conversion.
                                If objInfo.SelectSingleNode("INDEXRECCODE").InnerText <> "" Then
                                    objRes.RecomCode = CInt(objInfo.SelectSingleNode("INDEXRECCODE").InnerText)
                                End If

                                If objInfo.SelectSingleNode("INDEXRECDESC").InnerText <> "" Then
                                    objRes.RecomDesc = objInfo.SelectSingleNode("INDEXRECDESC").InnerText
                                End If

                                If objInfo.SelectSingleNode("ACCISVALID").InnerText <> "" Then
                                    ' CBool accepts "True" or "False" in any letter case, or a
                                    ' number, where any value other than zero gives True.
                                    objRes.IsValid = CBool(objInfo.SelectSingleNode("ACCISVALID").InnerText)
                                End If

                                If objInfo.SelectSingleNode("ACCLIMIT").InnerText <> "" Then
                                    ' IsLimited is a Byte, so values above 255 fail here;
                                    ' ELVATIABankAccountInfo.LimitedDesc maps the codes 0, 1 and 2
                                    ' to fixed texts.
                                    objRes.IsLimited = CByte(objInfo.SelectSingleNode("ACCLIMIT").InnerText)
                                End If

                                If objInfo.SelectSingleNode("ACCLIMITSDATE").InnerText <> "" Then
                                    ' ELVATIASession.ParseDateFromXML handles the date text; a
                                    ' failure there also ends the Try.
                                    objRes.LimitedFrom = ELVATIASession.ParseDateFromXML(objInfo.SelectSingleNode("ACCLIMITSDATE").InnerText)
                                End If

                                If objInfo.SelectSingleNode("ACCLIMITFDATE").InnerText <> "" Then
                                    objRes.LimitedUntil = ELVATIASession.ParseDateFromXML(objInfo.SelectSingleNode("ACCLIMITFDATE").InnerText)
                                End If

                                If objInfo.SelectSingleNode("PEROFSRV").InnerText <> "" Then
                                    objRes.ProfSrv = CInt(objInfo.SelectSingleNode("PEROFSRV").InnerText)
                                End If

                                If objInfo.SelectSingleNode("TZIUNMESH").InnerText <> "" Then
                                    objRes.CalcGrade = CInt(objInfo.SelectSingleNode("TZIUNMESH").InnerText)
                                End If

                                If objInfo.SelectSingleNode("TZIUNMESHDESC").InnerText <> "" Then
                                    objRes.CalcGradeDesc = objInfo.SelectSingleNode("TZIUNMESHDESC").InnerText
                                End If

                                ' INDEXES is optional, and when it is absent or empty no red
                                ' lights are added.
                                Dim eIndexes As XmlElement = CType(objInfo.SelectSingleNode("INDEXES"), XmlElement)

                                If Not IsNothing(eIndexes) AndAlso eIndexes.HasChildNodes Then
                                    ' Each INDEX child has its own Try, so a bad entry, or a child
                                    ' that is not an XmlElement, is skipped and the rest are still
                                    ' added in document order.
                                    For jx As Integer = 0 To eIndexes.ChildNodes.Count - 1
                                        Try
                                            objS = RedLight.FromXML(CType(eIndexes.ChildNodes(jx), XmlElement))

                                            If Not IsNothing(objS) Then
                                                objRes.AddRedLight(objS)
                                            End If
                                        Catch ex As Exception
                                        End Try
                                    Next
                                End If
                            Catch ex As Exception
                            End Try

                            ' Returned even when the Try stopped early, so a non-Nothing result
                            ' does not mean every node was read.
                            Return objRes
                        End If
                    End If
                End If
            End If

            ' Reached when any shape check above fails; ELVATIAInfo.FromXML's inner Try swallows
            ' this exception and leaves FinanceInfo unchanged.
            Throw New Exception("Invalid XML Element")
        End Function

        ''' <summary>
        ''' Appends in call order and does not filter duplicates; FromXML calls it once for each
        ''' INDEX entry it parses.
        ''' </summary>
        Public Sub AddRedLight(RedLight As RedLight)
            If IsNothing(lstRedLights) Then
                lstRedLights = New List(Of RedLight)
            End If

            lstRedLights.Add(RedLight)
        End Sub
    End Class

    ''' <summary>
    ''' One INDEX entry from a finance reply; all values are set in the constructor and exposed
    ''' read-only.
    ''' </summary>
    Public Class RedLight
        Private Const XML_ELEMENT_NAME As String = "INDEX"
        Private strRLType As String
        Private strRLDesc As String
        Private dateRL As Date
        Private strSourceCode As String
        Private strSource As String

        ''' <summary>
        ''' The two source arguments default to empty strings, which FromXML also passes when the
        ''' source nodes could not be read.
        ''' </summary>
        Public Sub New(ByVal Type As String, ByVal Desc As String, ByVal [Date] As Date, _
                       Optional ByVal SourceCode As String = "", Optional ByVal SourceDesc As String = "")
            strRLType = Type
            strRLDesc = Desc
            dateRL = [Date]
            strSourceCode = SourceCode
            strSource = SourceDesc
        End Sub

        ReadOnly Property RLType As String
            Get
                Return strRLType
            End Get
        End Property

        ReadOnly Property RLDesc As String
            Get
                Return strRLDesc
            End Get
        End Property

        ReadOnly Property RLDate As Date
            Get
                Return dateRL
            End Get
        End Property

        ReadOnly Property RLSource As String
            Get
                Return strSource
            End Get
        End Property

        ReadOnly Property RLSourceCode As String
            Get
                Return strSourceCode
            End Get
        End Property

        ''' <summary>
        ''' Throws unless Element is an INDEX with children. SUG and MADOM are read outside the Try,
        ''' so if either is missing the exception reaches the caller, where
        ''' ELVATIACompFinanceInfo.FromXML skips that entry.
        ''' </summary>
        Public Shared Function FromXML(ByVal Element As XmlElement) As RedLight
            Dim objRes As RedLight
            Dim dateRL As Date
            Dim strRLSourceCode As String = ""
            Dim strRLSource As String = ""

            If Not IsNothing(Element) Then
                If Element.Name = XML_ELEMENT_NAME AndAlso Element.HasChildNodes Then
                    ' DYEDIA is read first, so if it is missing or unparsable the Catch also skips
                    ' both source nodes: the date stays Date.MinValue and the sources stay empty
                    ' even when they are present.
                    Try
                        dateRL = ELVATIASession.ParseDateFromXML(Element.SelectSingleNode("DYEDIA").InnerText)
                        strRLSourceCode = Element.SelectSingleNode("C_SUG_MAKOR").InnerText
                        strRLSource = Element.SelectSingleNode("SUG_MAKOR").InnerText
                    Catch ex As Exception
                    End Try

                    ' SUG becomes RLType and MADOM becomes RLDesc.
                    objRes = New RedLight(Element.SelectSingleNode("SUG").InnerText, _
                                      Element.SelectSingleNode("MADOM").InnerText, _
                                      dateRL, _
                                      strRLSourceCode, _
                                      strRLSource)

                    Return objRes
                End If
            End If

            ' Reached for Nothing, for an element with another name, or for an INDEX with no
            ' children.
            Throw New Exception("Invalid XML Element")
        End Function
    End Class

    ''' <summary>
    ''' Holds the result of the bstBankAccountInfo block: the account fields that the finance result
    ''' also has, plus read-only properties that map the codes to fixed display texts.
    ''' </summary>
    Public Class ELVATIABankAccountInfo
        Private Const XML_ELEMENT_NAME As String = "RES_BLOCK_DATA"
        Private Const ELVATIA_SERVICE_TYPE As ELVATIASession.ELVATIAServiceTypes = ELVATIASession.ELVATIAServiceTypes.bstBankAccountInfo

        Private boolIsValid As Boolean
        Private bIsLimited As Byte
        Private dateLimitedFrom As Date
        Private dateLimitedUntil As Date
        Private intProfSrv As Integer

        Public Property IsValid As Boolean
            Get
                Return boolIsValid
            End Get
            Set(value As Boolean)
                boolIsValid = value
            End Set
        End Property

        ''' <summary>
        ''' Picks one of two fixed texts by IsValid; IIf returns Object, hence the CStr.
        ''' </summary>
        Public ReadOnly Property ValidDesc As String
            Get
                Return CStr(IIf(boolIsValid, "חשבון תקין", "חשבון שגוי"))
            End Get
        End Property

        Public Property IsLimited As Byte
            Get
                Return bIsLimited
            End Get
            Set(value As Byte)
                bIsLimited = value
            End Set
        End Property

        ''' <summary>
        ''' The codes 0, 1 and 2 each map to a fixed text; any other code, such as 5, yields an
        ''' empty string.
        ''' </summary>
        Public ReadOnly Property LimitedDesc As String
            Get
                Select Case IsLimited
                    Case 0
                        Return "חשבון לא מוגבל"
                    Case 1
                        Return "חשבון מוגבל בעבר"
                    Case 2
                        Return "חשבון מוגבל"
                    Case Else
                        Return ""
                End Select
            End Get
        End Property

        Public Property LimitedFrom As Date
            Get
                Return dateLimitedFrom
            End Get
            Set(value As Date)
                dateLimitedFrom = value
            End Set
        End Property

        Public Property LimitedUntil As Date
            Get
                Return dateLimitedUntil
            End Get
            Set(value As Date)
                dateLimitedUntil = value
            End Set
        End Property

        Public Property ProfSrv As Integer
            Get
                Return intProfSrv
            End Get
            Set(value As Integer)
                intProfSrv = value
            End Set
        End Property

        ''' <summary>
        ''' The codes 0 to 3 map to fixed texts; any other value, such as -1 or 4, yields an empty
        ''' string.
        ''' </summary>
        Public ReadOnly Property ProfSrvDesc As String
            Get
                Select Case ProfSrv
                    Case 0
                        Return "חסר מידע"
                    Case 1
                        Return "חשבון חדש"
                    Case 2
                        Return "חשבון לא ותיק"
                    Case 3
                        Return "חשבון ותיק"
                    Case Else
                        Return ""
                End Select
            End Get
        End Property

        ''' <summary>
        ''' ELVATIAInfo.FromXML matches blocks against this value through GetELVATIAServiceName.
        ''' </summary>
        Friend Shared ReadOnly Property ELVATIAServiceType As ELVATIASession.ELVATIAServiceTypes
            Get
                Return ELVATIA_SERVICE_TYPE
            End Get
        End Property

        ''' <summary>
        ''' Same contract as ELVATIACompFinanceInfo.FromXML. The reads stop at the first failure,
        ''' and fields already read are kept.
        ''' </summary>
        Public Shared Function FromXML(ByVal Element As XmlElement) As ELVATIABankAccountInfo
            Dim objRes As New ELVATIABankAccountInfo

            If Not IsNothing(Element) Then
                If Not IsNothing(Element.SelectSingleNode(XML_ELEMENT_NAME)) Then
                    If Element.HasChildNodes Then
                        If Element.SelectSingleNode("RES_BLOCK_ID").InnerText = ELVATIARequest.GetELVATIAServiceName(ELVATIASession.ELVATIAServiceTypes.bstBankAccountInfo) Then
                            Dim objInfo As XmlElement = CType(Element.SelectSingleNode(XML_ELEMENT_NAME), XmlElement)

                            If objInfo.Attributes("error").Value.ToLower() = "true" Then
                                Throw New Exception("ELVATIA service had returned Error")
                            End If

                            ' Example: with ACCISVALID "yes", CBool fails at once, so no field is
                            ' read and every field keeps its default, yet the object is still
                            ' returned.
                            Try
                                If objInfo.SelectSingleNode("ACCISVALID").InnerText <> "" Then
                                    objRes.IsValid = CBool(objInfo.SelectSingleNode("ACCISVALID").InnerText)
                                End If

                                If objInfo.SelectSingleNode("ACCLIMIT").InnerText <> "" Then
                                    objRes.IsLimited = CByte(objInfo.SelectSingleNode("ACCLIMIT").InnerText)
                                End If

                                If objInfo.SelectSingleNode("ACCLIMITSDATE").InnerText <> "" Then
                                    objRes.LimitedFrom = ELVATIASession.ParseDateFromXML(objInfo.SelectSingleNode("ACCLIMITSDATE").InnerText)
                                End If

                                If objInfo.SelectSingleNode("ACCLIMITFDATE").InnerText <> "" Then
                                    objRes.LimitedUntil = ELVATIASession.ParseDateFromXML(objInfo.SelectSingleNode("ACCLIMITFDATE").InnerText)
                                End If

                                If objInfo.SelectSingleNode("PEROFSRV").InnerText <> "" Then
                                    objRes.ProfSrv = CInt(objInfo.SelectSingleNode("PEROFSRV").InnerText)
                                End If
                            Catch ex As Exception
                            End Try

                            Return objRes
                        End If
                    End If
                End If
            End If

            Throw New Exception("Invalid XML Element")
        End Function
    End Class

    ''' <summary>
    ''' Holds the single decimal read from OBLIGO_MAX.
    ''' </summary>
    Public Class ELVATIAObligeInfo
        Private Const XML_ELEMENT_NAME As String = "RES_BLOCK_DATA"
        Private Const ELVATIA_SERVICE_TYPE As ELVATIASession.ELVATIAServiceTypes = ELVATIASession.ELVATIAServiceTypes.bstObligeInfo

        Private decOblige As Decimal

        Public Sub New(ByVal Oblige As Decimal)
            decOblige = Oblige
        End Sub

        Public Property Oblige As Decimal
            Get
                Return decOblige
            End Get
            Set(value As Decimal)
                decOblige = value
            End Set
        End Property

        Friend Shared ReadOnly Property ELVATIAServiceType As ELVATIASession.ELVATIAServiceTypes
            Get
                Return ELVATIA_SERVICE_TYPE
            End Get
        End Property

        ''' <summary>
        ''' Unlike the other block parsers, this one starts with Nothing and builds a result only
        ''' when OBLIGO_MAX has text that CDec accepts; a missing node or non-numeric text also
        ''' yields Nothing rather than an exception.
        ''' </summary>
        Public Shared Function FromXML(ByVal Element As XmlElement) As ELVATIAObligeInfo
            Dim objRes As ELVATIAObligeInfo = Nothing

            If Not IsNothing(Element) Then
                If Not IsNothing(Element.SelectSingleNode(XML_ELEMENT_NAME)) Then
                    If Element.HasChildNodes Then
                        If Element.SelectSingleNode("RES_BLOCK_ID").InnerText = ELVATIARequest.GetELVATIAServiceName(ELVATIASession.ELVATIAServiceTypes.bstObligeInfo) Then
                            Dim objInfo As XmlElement = CType(Element.SelectSingleNode(XML_ELEMENT_NAME), XmlElement)

                            If objInfo.Attributes("error").Value.ToLower() = "true" Then
                                Throw New Exception("ELVATIA service had returned Error")
                            End If

                            Try
                                If objInfo.SelectSingleNode("OBLIGO_MAX").InnerText <> "" Then
                                    ' CDec parses with the current culture, so the decimal and
                                    ' group separators in the text must match that culture.
                                    objRes = New ELVATIAObligeInfo(CDec(objInfo.SelectSingleNode("OBLIGO_MAX").InnerText))
                                End If
                            Catch ex As Exception
                            End Try

                            Return objRes
                        End If
                    End If
                End If
            End If

            Throw New Exception("Invalid XML Element")
        End Function
    End Class

    ''' <summary>
    ''' Holds the result of the bstDirInfo block: a code and date, an Anaf code and name, and a
    ''' red-lights grade with its description and date.
    ''' </summary>
    Public Class ELVATIADirInfo
        Private Const XML_ELEMENT_NAME As String = "RES_BLOCK_DATA"
        Private Const ELVATIA_SERVICE_TYPE As ELVATIASession.ELVATIAServiceTypes = ELVATIASession.ELVATIAServiceTypes.bstDirInfo

        Private intDirCode As Integer
        Private dateDir As Date
        Private strAnafCode As String
        Private dateAnaf As Date
        Private strAnafName As String
        Private intRLGrade As Integer
        Private strRLGradeDesc As String
        Private dateRLGrade As Date

        Public Property DirCode As Integer
            Get
                Return intDirCode
            End Get
            Set(value As Integer)
                intDirCode = value
            End Set
        End Property

        Public Property DirDate As Date
            Get
                Return dateDir
            End Get
            Set(value As Date)
                dateDir = value
            End Set
        End Property

        Public Property AnafCode As String
            Get
                Return strAnafCode
            End Get
            Set(value As String)
                strAnafCode = value
            End Set
        End Property

        Public Property AnafDate As Date
            Get
                Return dateAnaf
            End Get
            Set(value As Date)
                dateAnaf = value
            End Set
        End Property

        Public Property AnafName As String
            Get
                Return strAnafName
            End Get
            Set(value As String)
                strAnafName = value
            End Set
        End Property

        Public Property RedLightsGrade As Integer
            Get
                Return intRLGrade
            End Get
            Set(value As Integer)
                intRLGrade = value
            End Set
        End Property

        Public Property RedLightsGradeDesc As String
            Get
                Return strRLGradeDesc
            End Get
            Set(value As String)
                strRLGradeDesc = value
            End Set
        End Property

        Public Property RedLightsGradeDate As Date
            Get
                Return dateRLGrade
            End Get
            Set(value As Date)
                dateRLGrade = value
            End Set
        End Property

        Friend Shared ReadOnly Property ELVATIAServiceType As ELVATIASession.ELVATIAServiceTypes
            Get
                Return ELVATIA_SERVICE_TYPE
            End Get
        End Property

        ''' <summary>
        ''' Applies the same shape checks and throw rules as the other block parsers, matching
        ''' RES_BLOCK_ID against the bstDirInfo service name.
        ''' </summary>
        Public Shared Function FromXML(ByVal Element As XmlElement) As ELVATIADirInfo
            Dim objRes As New ELVATIADirInfo

            If Not IsNothing(Element) Then
                If Not IsNothing(Element.SelectSingleNode(XML_ELEMENT_NAME)) Then
                    If Element.HasChildNodes Then
                        If Element.SelectSingleNode("RES_BLOCK_ID").InnerText = ELVATIARequest.GetELVATIAServiceName(ELVATIASession.ELVATIAServiceTypes.bstDirInfo) Then
                            Dim objInfo As XmlElement = CType(Element.SelectSingleNode(XML_ELEMENT_NAME), XmlElement)

                            If objInfo.Attributes("error").Value.ToLower() = "true" Then
                                Throw New Exception("ELVATIA service had returned Error")
                            End If

                            ' Reads stop at the first failure. Example: DIRCLALI "abc" fails CInt,
                            ' so no later node is read and the object is returned with every field
                            ' at its default.
                            Try
                                If objInfo.SelectSingleNode("DIRCLALI").InnerText <> "" Then
                                    objRes.DirCode = CInt(objInfo.SelectSingleNode("DIRCLALI").InnerText)
                                End If

                                If objInfo.SelectSingleNode("DIRCLALIDATE").InnerText <> "" Then
                                    objRes.DirDate = ELVATIASession.ParseDateFromXML(objInfo.SelectSingleNode("DIRCLALIDATE").InnerText)
                                End If

                                If objInfo.SelectSingleNode("DIRANAFI").InnerText <> "" Then
                                    ' DIRANAFI and SHEMANAF are stored as text with no conversion,
                                    ' so only a missing node, a numeric node or a date node can
                                    ' end the Try early.
                                    objRes.AnafCode = objInfo.SelectSingleNode("DIRANAFI").InnerText
                                End If

                                If objInfo.SelectSingleNode("SHEMANAF").InnerText <> "" Then
                                    objRes.AnafName = objInfo.SelectSingleNode("SHEMANAF").InnerText
                                End If

                                If objInfo.SelectSingleNode("ORODOMMESH").InnerText <> "" Then
                                    objRes.RedLightsGrade = CInt(objInfo.SelectSingleNode("ORODOMMESH").InnerText)
                                End If

                                If objInfo.SelectSingleNode("ORODOMMESHDESC").InnerText <> "" Then
                                    objRes.RedLightsGradeDesc = objInfo.SelectSingleNode("ORODOMMESHDESC").InnerText
                                End If

                                If objInfo.SelectSingleNode("ORODOMMESHDATE").InnerText <> "" Then
                                    objRes.RedLightsGradeDate = ELVATIASession.ParseDateFromXML(objInfo.SelectSingleNode("ORODOMMESHDATE").InnerText)
                                End If
                            Catch ex As Exception
                            End Try

                            Return objRes
                        End If
                    End If
                End If
            End If

            Throw New Exception("Invalid XML Element")
        End Function
    End Class

    Public MustInherit Class ELVATIAInfoType
        Private Const XML_ELEMENT_NAME As String = "RES_BLOCK_DATA"
        Private Const ELVATIA_SERVICE_TYPE As ELVATIASession.ELVATIAServiceTypes = ELVATIASession.ELVATIAServiceTypes.bstBankAccountInfo

        Protected Sub New()

        End Sub

        Public ReadOnly Property ELVATIAServiceType As ELVATIASession.ELVATIAServiceTypes
            Get
                Return ELVATIA_SERVICE_TYPE
            End Get
        End Property

        Public Shared Function FromXML(ByVal Element As XmlElement) As ELVATIAInfoType
            Dim objRes As ELVATIAInfoType = Nothing
            Return objRes
        End Function

    End Class

#End Region

End Class
