Imports OM_DEPOSITS

''' <summary>
''' The interest routines through OM_IntRoutine (menu DIR01), on accounts of branch 011 set afresh
''' before each test: FD 1 (100000 from 15-06-2026 at 7%), FD 2 (50000 from 15-09-2026 at 7.5%,
''' interest paid out monthly), RD 3 (matured on 15-11-2026), RD 5 (a standing instruction of 1000
''' due on 15-12-2026), daily deposit 4 of collector D1 (two collections of 500; charge 10).
''' </summary>
Public Class IntRoutineTests

    ''' <summary>
    ''' Clears branch 011's calculations, ledgers, day book, instructions and FASTXN numbering, then
    ''' reloads the masters with REPLACE so each run starts alike; the charge detail is deleted
    ''' before its INSERT for the same reason. FD 1's maturity of 107000 is 100000 plus 7% for one
    ''' year; DD 4's principal of 1000 is its two collections of 500.
    ''' </summary>
    Private Const Setup As String =
        "DELETE FROM DEP_tIntCalc WHERE BrID = '011'; DELETE FROM DEP_tInstLdgr WHERE BrID = '011'; DELETE FROM DEP_tInstLdgrHdr WHERE BrID = '011'; " &
        "DELETE FROM DEP_IDH WHERE BrID = '011'; DELETE FROM FAS_tDayBook WHERE AcctBrID = '011'; DELETE FROM DEP_tSIDetl WHERE BrID = '011'; " &
        "DELETE FROM FRW_tSequence WHERE Purpose = 'FASTXN' AND BrID = '011'; " &
        "REPLACE INTO DEP_tDepAcctMst (BrID, PrdID, AcctID, AcctCyID, DepEffDt, DepAmt, MatDt, MatAmt, DDCNo, Approve, PrinBaln) VALUES " &
        "('011', 'IRFD', '1', 'INR', '2026-06-15', 100000, '2027-06-15', 107000, NULL, 'Y', 100000), ('011', 'IRFD', '2', 'INR', '2026-09-15', 50000, '2027-09-15', 53750, NULL, 'Y', 50000), " &
        "('011', 'IRRD', '3', 'INR', '2025-11-15', 1000, '2026-11-15', 12455, NULL, 'Y', 12000), ('011', 'IRDD', '4', 'INR', '2026-12-01', 500, '2027-12-01', NULL, 'D1', 'Y', 1000), " &
        "('011', 'IRRD', '5', 'INR', '2026-11-15', 1000, '2027-11-15', 12455, NULL, 'Y', 1000); " &
        "REPLACE INTO DEP_tPrdIntRateDetl (BrID, PrdID, AcctID, ROI, NETROI) VALUES ('011', 'IRFD', '1', 7, 7), ('011', 'IRFD', '2', 7.5, 7.5), ('011', 'IRRD', '3', 7, 7); " &
        "REPLACE INTO SAM_tIntParam (IntLvl, LvlID, IntRepayFreq, Approve) VALUES ('A', '011|IRFD|2', 'MLY', 'Y'); " &
        "REPLACE INTO SAM_tProductMst (PrdID, PrdDesc, Approve) VALUES ('IRFD', 'Test deposit', 'Y'); " &
        "REPLACE INTO SAM_tPrdChrgHdr (PrdID, CyID, ChrgID, PrdChrgID, Approve) VALUES ('IRDD', 'INR', '27', 'CHIRDD', 'Y'); DELETE FROM SAM_tPrdChrgDETL WHERE PrdChrgID = 'CHIRDD'; " &
        "INSERT INTO SAM_tPrdChrgDETL (PrdChrgID, ChrgAmt) VALUES ('CHIRDD', 10); " &
        "INSERT INTO DEP_tInstLdgr (OprBrID, BusnDt, InsGrpID, InsGrpSlNo, GLHeadName, OptnTypeID, TxnAmt, BrID, PrdID, AcctID, OprID, SetGLHeadID, DDCID, Approve) VALUES " &
        "('011', '2026-12-02', 1, 1, 'PRIN', 1, 500, '011', 'IRDD', '4', '102', 'BCSH', 'D1', 'Y'), ('011', '2026-12-03', 1, 1, 'PRIN', 1, 500, '011', 'IRDD', '4', '102', 'BCSH', 'D1', 'Y'); " &
        "INSERT INTO DEP_tSIDetl (BrID, PrdID, AcctID, OprID, GLHeadName, SetlmntID, Amt, FreqMnths, NextDt, EndDt) VALUES ('011', 'IRRD', '5', '102', 'PRIN', 'BTFR', 1000, 1, '2026-12-15', '2027-01-15');"

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from this data.
    ''' </summary>
    Public Sub New()
        Scalar(Setup)
    End Sub

    Private Function Run(ByVal Calc As String, Optional ByVal Br As String = "011", Optional ByVal Prd As String = "IRFD", Optional ByVal Acct As String = "",
                         Optional ByVal TxnID As String = "N", Optional ByVal ToDt As String = "15-12-2026") As String()
        ' CalcToDt and ValueDt both take ToDt, which defaults to the business date that FnInitPage
        ' returns; an empty Acct covers every account, and an empty Br covers every branch of the
        ' product.
        Return New OM_IntRoutine().FnSetToDB(Xml("E", "DIR01", "MAKER", "TBLCONTROL", "CalcType=" & Calc & ";BrID=" & Br & ";PrdID=" & Prd & ";AcctID=" & Acct &
            ";CalcToDt=" & ToDt & ";ValueDt=" & ToDt & ";TxnID=" & TxnID, Ctrl:=""), False)
    End Function

    Private Function Calc(ByVal Acct As String, ByVal Cols As String) As String
        ' Joins the chosen columns of each calculation row with "|" and the rows with a space, in
        ' CalcID order; GROUP_CONCAT gives NULL when there are no rows, which is returned as
        ' Nothing.
        Dim Rows As Object = Scalar("SELECT GROUP_CONCAT(CONCAT_WS('|', " & Cols & ") ORDER BY CalcID SEPARATOR ' ') FROM DEP_tIntCalc WHERE BrID = '011' AND AcctID = @p0", Acct)
        Return If(IsDBNull(Rows), Nothing, CStr(Rows))
    End Function

    Private Function Baln(ByVal Acct As String) As String
        Return CStr(Scalar("SELECT CONCAT_WS('|', PrinBaln, IntBaln, IntPaid) FROM DEP_tDepAcctMst WHERE BrID = '011' AND AcctID = @p0", Acct))
    End Function

    <Fact>
    Public Sub InitPage_SetsBothDatesToBusinessDate()
        Dim Reply As String = New OM_IntRoutine().FnInitPage(Xml("N", "DIR01", "MAKER", "TBLCONTROL", "CalcToDt=;ValueDt=", Ctrl:=""), False)(1)
        Assert.Equal("15-12-2026|15-12-2026", Val(Reply, "CalcToDt") & "|" & Val(Reply, "ValueDt"))
    End Sub

    <Fact>
    Public Sub Interest_Account_CalculatesThatAccountOnly()
        Assert.Equal("P020", Msgs(Run("Interest", Acct:="1")(1)))
        ' The connection name is the user, menu and date joined; False from the close shows that
        ' nothing is left open under that name.
        Assert.False(New TTDataAccess.FRW.TTDataAccess.DAComCon().FuncCloseConnection("MAKERDIR0115-12-2026"), "the run's connection is closed")
        ' There are 183 days from 15-06-2026 to 15-12-2026: 100000 × 7% × 183 / 365 = 3509.589,
        ' rounded to 3509.59.
        Assert.Equal("C|2026-06-15|2026-12-15|183|3509.59", Calc("1", "Status, FromDt, ToDt, Days, Amt"))
        ' FD 2 gets no row because the run named account 1.
        Assert.Null(Calc("2", "Amt"))
    End Sub

    <Fact>
    Public Sub Interest_BranchProduct_CalculatesEachAccountAsTheUser()
        Run("Interest")
        ' There are 91 days from 15-09-2026: 50000 × 7.5% × 91 / 365 = 934.93.
        Assert.Equal("934.93|MAKER", Calc("2", "Amt, CrtdBy"))
        Assert.Equal("3509.59|MAKER", Calc("1", "Amt, CrtdBy"))
    End Sub

    <Fact>
    Public Sub Interest_Product_AllBranches_ThenNothingNewIsRefused()
        Assert.Equal("-1", Run("Interest", Br:="")(0))
        Assert.Equal("3509.59", Calc("1", "Amt"))
        Dim Reply() As String = Run("Interest", Br:="")
        ' The second run finds no period left to calculate and is refused with V970.
        Assert.Equal("0|V970", Reply(0) & "|" & Msgs(Reply(1)))
    End Sub

    <Fact>
    Public Sub Reports_KeepsAReportThatDoesNotCountAsCalculated()
        Run("Reports")
        Run("Reports")
        Run("Interest")
        ' The two Reports runs leave a single R row, and the Interest run after them still
        ' calculates the same period as C.
        Assert.Equal("R|3509.59 C|3509.59", Calc("1", "Status, Amt"))
    End Sub

    <Fact>
    Public Sub Capitalise_CreditsTheCalculatedInterestThroughTheLedger()
        Run("Interest")
        Assert.Equal("P020", Msgs(Run("Capitalise")(1)))
        ' The calculated interest moves into IntBaln while the principal stays unchanged.
        Assert.Equal("100000.00|3509.59|0.00", Baln("1"))
        Assert.Equal("50000.00|934.93|0.00", Baln("2"))
        Assert.Equal("P|2026-12-15", Calc("2", "Status, CapzDt"))
        ' The capitalisation posts one credit and one debit of the same amount.
        Assert.Equal("GL2105 C 934.93|GL5101 D 934.93", Scalar("SELECT GROUP_CONCAT(CONCAT_WS(' ', GLHead, DrCr, Amt) ORDER BY DBID SEPARATOR '|') FROM FAS_tDayBook WHERE AcctBrID = '011' AND AcctID = '2'"))
        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM DEP_IDH WHERE BrID = '011' AND AcctID = '2' AND Approve = 'Y'"))
    End Sub

    <Fact>
    Public Sub Reversal_TakesTheCreditBackAndLetsThePeriodBeCalculatedAgain()
        Run("Interest")
        Run("Capitalise")
        ' This second period runs to 15-01-2027: 100000 × 7% × 31 / 365 = 594.52.
        Run("Interest", ToDt:="15-01-2027")
        ' Reversal takes back the capitalised interest and marks both calculation rows V,
        ' including the later, uncapitalised one.
        Assert.Equal("-1", Run("Reversal")(0))
        Assert.Equal("100000.00|0.00|0.00", Baln("1"))
        Assert.Equal("V971", Msgs(Run("Reversal")(1)))
        ' With the earlier rows voided, the run to the default date calculates 15-06 to 15-12
        ' afresh, and capitalising it restores IntBaln.
        Run("Interest", Br:="")
        Run("Capitalise")
        Assert.Equal("V|3509.59 V|594.52 P|3509.59", Calc("1", "Status, Amt"))
        Assert.Equal("100000.00|3509.59|0.00", Baln("1"))
    End Sub

    <Fact>
    Public Sub Payout_PaysOutCreditedInterestOfMonthlyAccountsOnly()
        Run("Interest")
        Run("Capitalise")
        ' With every product selected, only FD 2, whose interest parameter has frequency MLY,
        ' moves IntBaln into IntPaid.
        Assert.Equal("-1", Run("Payout", Prd:="")(0))
        Assert.Equal("50000.00|0.00|934.93", Baln("2"))
        Assert.Equal("100000.00|3509.59|0.00", Baln("1"))
    End Sub

    <Fact>
    Public Sub SI_PostsTheInstructionAndMovesItToItsLastDate()
        Assert.Equal("P020", Msgs(Run("SI", Prd:="")(1)))
        ' The instruction's 1000 adds to account 5's principal of 1000, and NextDt moves on one
        ' month, reaching EndDt.
        Assert.Equal("2000.00|0.00|0.00", Baln("5"))
        Assert.Equal("A|2027-01-15", Scalar("SELECT CONCAT_WS('|', Status, NextDt) FROM DEP_tSIDetl WHERE BrID = '011'"))
    End Sub

    <Fact>
    Public Sub ChrgCapz_DebitsTheChargeOnThePeriodsCollections()
        Assert.Equal("P020", Msgs(Run("ChrgCapz", Prd:="IRDD")(1)))
        ' The charge of 10 from the product's charge detail is debited from the principal of 1000;
        ' the row records charge ID 27 as CalcCd, the balance charged on, and Days 2.
        Assert.Equal("990.00|0.00|0.00", Baln("4"))
        Assert.Equal("27|1000.00|2|10.00", Calc("4", "CalcCd, Baln, Days, Amt"))
        ' A second run over the same period is refused with V978.
        Assert.Equal("V978", Msgs(Run("ChrgCapz", Prd:="IRDD")(1)))
    End Sub

    <Fact>
    Public Sub ChrgVRDCapz_ChargesOnThePrincipalHeldWithoutDays()
        Run("ChrgCapz", Prd:="IRDD")
        Assert.Equal("-1", Run("ChrgVRDCapz", Prd:="IRDD")(0))
        ' The VRD row uses the principal left after the first charge, 990, and records 0 days.
        Assert.Equal("ChrgCapz|1000.00|2 ChrgVRDCapz|990.00|0", Calc("4", "CalcType, Baln, Days"))
    End Sub

    <Fact>
    Public Sub AProposal_ProvidesAccruedInterestInTheGLOnly_OnceUntilReversed()
        ' A reversal with nothing proposed runs first; the proposal after it still goes through.
        Run("AReversal", Prd:="")
        Assert.Equal("P020", Msgs(Run("AProposal", Prd:="")(1)))
        Assert.Equal("ACR|P|183|3509.59", Calc("1", "CalcCd, Status, Days, Amt"))
        ' The provision touches only the GL: the balances stay unchanged and the day book gets two
        ' entries.
        Assert.Equal("100000.00|0.00|0.00", Baln("1"))
        Assert.Equal(2L, Scalar("SELECT COUNT(*) FROM FAS_tDayBook WHERE AcctBrID = '011' AND AcctID = '1'"))
        ' A second proposal is refused with V975.
        Assert.Equal("V975", Msgs(Run("AProposal", Prd:="")(1)))
    End Sub

    <Fact>
    Public Sub AReversal_ReversesTheProposedAccruals()
        Run("AProposal", Prd:="")
        Assert.Equal("-1", Run("AReversal", Prd:="")(0))
        Assert.Equal("V", Calc("1", "Status"))
        ' The reversal adds the mirror of the original pair, with debit and credit swapped on both
        ' heads.
        Assert.Equal("GL2106 C|GL5101 D|GL2106 D|GL5101 C", Scalar("SELECT GROUP_CONCAT(CONCAT_WS(' ', GLHead, DrCr) ORDER BY DBID SEPARATOR '|') FROM FAS_tDayBook WHERE AcctBrID = '011' AND AcctID = '1'"))
    End Sub

    <Fact>
    Public Sub ODProposal_ProvidesInterestOnTheMaturityAmountSinceMaturity()
        Assert.Equal("-1", Run("ODProposal", Prd:="")(0))
        ' RD 3 matured on 15-11-2026, giving 30 days on the maturity amount: 12455 × 7% × 30 / 365
        ' = 71.66.
        Assert.Equal("ODI|2026-11-15|12455.00|71.66", Calc("3", "CalcCd, FromDt, Baln, Amt"))
        ' FD 1 has not matured, so it gets no row.
        Assert.Null(Calc("1", "Amt"))
    End Sub

    <Fact>
    Public Sub TxnID_GivesTheBranchItsOwnTransactionNumbering()
        Run("Interest")
        Run("Capitalise", TxnID:="Y")
        ' Setup reset the branch's FASTXN sequence, so its current value must equal the highest
        ' transaction number written to the day book.
        Assert.Equal(CLng(Scalar("SELECT MAX(CAST(FASTxnID AS UNSIGNED)) FROM FAS_tDayBook WHERE BrID = '011'")),
                     CLng(Scalar("SELECT CurrVal FROM FRW_tSequence WHERE Purpose = 'FASTXN' AND BrID = '011'")))
    End Sub

    <Fact>
    Public Sub ListItem_ProductsWithAccountsAtTheBranch()
        ' The request's branch is changed from 001 to 011 so that the list covers the test
        ' accounts.
        Dim strXml As String = New OM_IntRoutine().FnRtnListItem("IRPRD", Xml("N", "DIR01", "MAKER", "TBLCONTROL", "CalcToDt=").Replace(">001</evBrId>", ">011</evBrId>"))
        Assert.Contains("<Value>IRFD</Value>", strXml)
    End Sub

End Class
