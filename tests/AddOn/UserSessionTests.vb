Imports Xunit

''' <summary>
''' What the add-on does for its user, each played as a user would on a session of the client stand-in through
''' ELVATIAAddOn.exe itself.
''' </summary>
Public Class UserSessionTests

    ''' <summary>
    ''' Only this test runs without calling BuildSchema first, so the settings table read below must
    ''' have been created by starting the add-on itself, which records "3" in U_DBVer. The
    ''' transcript has to hold both a form opened by menu COR_ELVATIA_002 and the client's shut-down
    ''' line, so the session runs to its end.
    ''' </summary>
    <Fact>
    Public Sub StartBuildsTheSchemaAddsTheMenusAndEndsWithTheClient()
        Using objHost As New AddOnHost()
            ' Run plays the commands against one client session and returns the session's printed
            ' text, which the asserts search with Contains.
            Dim strOut As String = objHost.Run("menu COR_ELVATIA_002", "print")
            Assert.Contains("[form COR_ELVATIA_FQ_", strOut)
            Assert.Contains("[client shut down]", strOut)
            Assert.Equal("3", objHost.Value("SELECT U_DBVer FROM [@COR_ELVATIA_SETTINGS] WHERE Code = '1'"))
        End Using
    End Sub

    <Fact>
    Public Sub SettingsAreSavedAndTheNewAddressIsUsed()
        Using objHost As New AddOnHost()
            ' U_SrvAddr is later compared with objHost.Url, so "${ELVATIA_URL}" reaches item 5 as
            ' the host's service address. After saving and closing, the query form is opened again
            ' and menu 1290 is used, so the C001 line can only come from the newly saved address.
            Dim strOut As String = objHost.Run("menu COR_ELVATIA_003", "set 5 ${ELVATIA_URL}", "set 7 6", "press 1", "close",
                                               "menu COR_ELVATIA_002", "menu 1290", "print")
            Assert.Equal(objHost.Url, objHost.Value("SELECT U_SrvAddr FROM [@COR_ELVATIA_SETTINGS]"))
            Assert.Equal("6", objHost.Value("SELECT U_MinDirFrz FROM [@COR_ELVATIA_SETTINGS]"))
            Assert.Contains("C001 Alpha Ltd (511111111)", strOut)
        End Using
    End Sub

    <Fact>
    Public Sub QueryFormBrowsesCustomersAroundAndShowsServiceErrors()
        Using objHost As New AddOnHost()
            objHost.BuildSchema()
            ' Two prints are taken: one after the browse menus and one after pressing 45. The
            ' asserts below look at both.
            Dim strOut As String = objHost.Run("menu COR_ELVATIA_002", "menu 1291", "menu 1288", "print", "menu 1289", "press 45", "print")
            Assert.Contains("No data for ID 599999999", strOut)
            Assert.Contains("C001 Alpha Ltd (511111111)", strOut)
            Assert.Contains("15 = 750,000", strOut)
            Assert.Contains("  15 = " & vbLf, strOut.Substring(strOut.LastIndexOf("> print")))
        End Using
    End Sub

    <Fact>
    Public Sub BulkUpdateWritesTheThresholdAndFreezesTheRecommended()
        Using objHost As New AddOnHost()
            objHost.BuildSchema()
            ' The VB literal sends `set 5 ""`, which clears item 5 after the run on C005 that must
            ' end in "[status Error]". The second run takes 100 from item 9 and 6 from item 11,
            ' and then the two "press 1" lines answer what follows.
            Dim strOut As String = objHost.Run("menu COR_ELVATIA_004", "set 5 C005", "press btnRun", "set 5 """"", "set 9 100", "set 11 6", "press btnRun", "press 1", "press 1")
            Assert.Contains("[status Error]", strOut)
            ' Freezing is decided per customer. The same run writes 6 to C001 but leaves it
            ' unfrozen, while C002 ends frozen.
            Assert.Equal("6", objHost.Value("SELECT U_ELVATIAFrzDr FROM OCRD WHERE CardCode = 'C001'"))
            Assert.Equal("Y", objHost.Value("SELECT frozenFor FROM OCRD WHERE CardCode = 'C002'"))
            Assert.Equal("N", objHost.Value("SELECT frozenFor FROM OCRD WHERE CardCode = 'C001'"))
        End Using
    End Sub

    <Fact>
    Public Sub PartnerFormOpensTheQueryAndChecksAChangedIdentity()
        Using objHost As New AddOnHost()
            objHost.BuildSchema()
            ' After the query for C003 is closed, the partner form's print shows etELVATIAFrz
            ' empty. Then the form is saved with a new value there and a new name, and C003 stays
            ' unfrozen.
            Dim strOut As String = objHost.Run("open 134 C003", "press btnELVATIA_ID", "print", "close", "print",
                                               "set etELVATIAFrz 5", "set 7 Gamma", "press 1")
            Assert.Contains("C003 Gamma Works (533333333)", strOut)
            Assert.Contains("etELVATIAFrz = ", strOut)
            Assert.Equal("N", objHost.Value("SELECT frozenFor FROM OCRD WHERE CardCode = 'C003'"))
            ' 522222222 is the identity that ELVATIASessionTests shows carrying a report with
            ' RecomCode 4. Saving C003 with it in item 41 freezes C003.
            objHost.Run("open 134 C003", "set 41 522222222", "press 1")
            Assert.Equal("Y", objHost.Value("SELECT frozenFor FROM OCRD WHERE CardCode = 'C003'"))
        End Using
    End Sub

    <Fact>
    Public Sub PaymentMeansChecksEachCheckRowsAccount()
        Using objHost As New AddOnHost()
            objHost.BuildSchema()
            ' "answer 1" replies to the message box raised on opening. Bank, branch and account
            ' are then typed into row 1 of matrix 28, in the same values as the bank-account query
            ' in ELVATIASessionTests.
            Dim strOut As String = objHost.Run("open 146 1", "answer 1", "press 1", "cell 28 10 1 654321", "cell 28 4 1 800", "cell 28 2 1 10", "print")
            Assert.Contains("[message] בדיקת חשבון הבנק שצוין בשורה 2", strOut)
            Assert.Contains("1: 10 | 800 | 654321 | 1001 | ", strOut)
            ' The check reports its message but must leave form F_1 open.
            Assert.DoesNotContain("[form F_1 closed]", strOut)
        End Using
    End Sub

    <Fact>
    Public Sub DocumentsAlertOrBlockTheCustomer()
        Using objHost As New AddOnHost()
            objHost.BuildSchema()
            ' "answer 2" replies with the second button to the box raised after the
            ' choose-from-list on item 4. C003 and then C002 are entered as the customer before
            ' the document is saved with "press 1".
            Dim strOut As String = objHost.Run("open 133", "cfl 4", "answer 2", "set 4 C003", "set 4 C002", "press 1")
            Assert.DoesNotContain("[status Error]", strOut)
            Assert.Contains("[message] הלקוח מוגדר ע""י ELVATIA ברמת סיכון גבוהה!!", strOut)
            Assert.Contains("[message] הלקוח נחסם ע""י ELVATIA !! [1", strOut)
            ' Blocking is written to OCRD, not just shown as a message. With no "[status Error]",
            ' the save itself went through.
            Assert.Equal("Y", objHost.Value("SELECT frozenFor FROM OCRD WHERE CardCode = 'C002'"))
        End Using
    End Sub
End Class
