Imports SBOBDIBusinessLogic
Imports Xunit

''' <summary>
''' The business logic's rules and the schema build, on the seeded customers: C001 rated 2, C002 rated 8,
''' C003 rated 5, C004 unknown to the service. The built settings freeze from 7; invoices (133) block
''' from 8 and alert from 5.
''' </summary>
Public Class BusinessLogicTests

    <Fact>
    Public Sub SchemaIsBuiltOnceAndRebuiltOverAnOlderOne()
        Using objHost As New AddOnHost()
            ' The database is fresh and no schema has been built yet, so verifying it must fail.
            Assert.False(ELVATIAAddOn.BDIDBBuilder.VerifyDBSchema(objHost.Company))
            objHost.BuildSchema()
            Assert.True(ELVATIAAddOn.BDIDBBuilder.VerifyDBSchema(objHost.Company))
            ' The build must leave exactly four rows with Code '1' in the red-light type table.
            Assert.Equal("4", objHost.Value("SELECT COUNT(*) FROM [@COR_ELVATIA_REDLIGHTTYP] WHERE Code = '1'"))
            ' The forms are sorted first, so the check does not depend on the order BusinessLogic
            ' keeps them in.
            Assert.Equal({"133", "139"}, BusinessLogic.DocBehaiorForms.OrderBy(Function(s) s).ToArray())
            Assert.Equal({1, 2, 3}, BusinessLogic.ShownRedLightTypes.ToArray())

            ' An older schema: built again over what exists, keeping the user's settings.
            objHost.Company.Database.Execute("UPDATE [@COR_ELVATIA_SETTINGS] SET U_DBVer = 2, U_MinDirFrz = 9")
            Assert.False(ELVATIAAddOn.BDIDBBuilder.VerifyDBSchema(objHost.Company))
            Assert.True(ELVATIAAddOn.BDIDBBuilder.BuildDBSchema(objHost.Company))
            Assert.True(ELVATIAAddOn.BDIDBBuilder.VerifyDBSchema(objHost.Company))
            Assert.Equal("9", objHost.Value("SELECT U_MinDirFrz FROM [@COR_ELVATIA_SETTINGS]"))
        End Using
    End Sub

    <Fact>
    Public Sub FreezeIsRecommendedFromThePartnersOwnThresholdOrTheSettings()
        Using objHost As New AddOnHost()
            objHost.BuildSchema()
            ' C002 is rated 8 and the settings freeze from 7, so a freeze is recommended. Raising
            ' the partner's own U_ELVATIAFrzDr to 9, above its rating, then turns the
            ' recommendation off. This shows the partner's own threshold takes precedence over the
            ' settings.
            Dim objBP As SBOBDIInfo = BPActions.GetELVATIAInfo("C002", True, False)
            Assert.True(BPActions.CheckFreezeRecomm(objBP.BusinessPartner))
            objBP.BusinessPartner.UserFields.Fields.Item("U_ELVATIAFrzDr").Value = 9
            Assert.False(BPActions.CheckFreezeRecomm(objBP.BusinessPartner))
            ' C003 is rated 5, below the settings' 7, so no freeze is recommended.
            Assert.False(BPActions.CheckFreezeRecomm(BPActions.GetELVATIAInfo("C003", False, False).BusinessPartner))

            ' Each event handler must leave its result in OCRD: C002 (rated 8) ends frozen and
            ' C001 (rated 2) does not.
            BPActions.OnAddCard("C002")
            Assert.Equal("Y", objHost.Value("SELECT frozenFor FROM OCRD WHERE CardCode = 'C002'"))
            BPActions.OnUpdateCard("C001")
            Assert.Equal("N", objHost.Value("SELECT frozenFor FROM OCRD WHERE CardCode = 'C001'"))
        End Using
    End Sub

    <Fact>
    Public Sub DocumentBehaviourFollowsTheDocumentTypesLine()
        Using objHost As New AddOnHost()
            objHost.BuildSchema()
            ' On invoices (133), C002's 8 reaches the block threshold of 8, C003's 5 reaches only
            ' the alert threshold of 5, and C001's 2 reaches neither. Form 140 is not among
            ' DocBehaiorForms, so the result is Continue. C004 is unknown to the service, so the
            ' result is Error.
            Assert.Equal(BusinessLogic.DocBehaior.Block, DocActions.CheckCardValidity("C002", "133"))
            Assert.Equal(BusinessLogic.DocBehaior.Alert, DocActions.CheckCardValidity("C002", "139"))
            Assert.Equal(BusinessLogic.DocBehaior.Alert, DocActions.CheckCardValidity("C003", "133"))
            Assert.Equal(BusinessLogic.DocBehaior.Continue, DocActions.CheckCardValidity("C001", "133"))
            Assert.Equal(BusinessLogic.DocBehaior.Continue, DocActions.CheckCardValidity("C002", "140"))
            Assert.Equal(BusinessLogic.DocBehaior.Error, DocActions.CheckCardValidity("C004", "133"))
        End Using
    End Sub

    <Fact>
    Public Sub ReportIsKeptUntilForcedOrTheBankIsWanted()
        Using objHost As New AddOnHost()
            objHost.BuildSchema()
            ' Going by the calls, the second argument asks for bank data and the third forces a
            ' new query. A plain call after the first returns the very same report object.
            Dim objFirst As ELVATIA.ELVATIAInfo = BPActions.GetELVATIAInfo("C001", False, True).Info
            Assert.Same(objFirst, BPActions.GetELVATIAInfo("C001", False, False).Info)
            ' Asking for the bank gives a new report that carries BankInfo. A later plain call
            ' reuses that report, while a forced call replaces it. A card code that does not exist
            ' gives Nothing.
            Dim objWithBank As ELVATIA.ELVATIAInfo = BPActions.GetELVATIAInfo("C001", True, False).Info
            Assert.NotSame(objFirst, objWithBank)
            Assert.NotNull(objWithBank.BankInfo)
            Assert.Same(objWithBank, BPActions.GetELVATIAInfo("C001", False, False).Info)
            Assert.NotSame(objWithBank, BPActions.GetELVATIAInfo("C001", False, True).Info)
            Assert.Null(BPActions.GetELVATIAInfo("NOPE", False, False))

            ' A changed tax ID is asked again; a forced query that fails leaves no older report behind.
            objHost.Company.Database.Execute("UPDATE OCRD SET LicTradNum = '522222222', DflAccount = '999999' WHERE CardCode = 'C001'")
            ' After the tax ID in OCRD changes, a plain call already returns a report with DirCode
            ' 8.
            Dim objChanged As ELVATIA.ELVATIAInfo = BPActions.GetELVATIAInfo("C001", False, False).Info
            Assert.Equal(8, objChanged.DirInfo.DirCode)
            ' The forced bank query comes back not Valid. The following plain call then returns a
            ' different report from the one fetched just before it.
            Assert.False(BPActions.GetELVATIAInfo("C001", True, True).Info.Valid)
            Assert.NotSame(objChanged, BPActions.GetELVATIAInfo("C001", False, False).Info)
        End Using
    End Sub
End Class
