Imports OM_DEPOSITS
Imports OM_DEPOSITS.DEPOSITS_OM

''' <summary>
''' The data-integrity check through OM_DataIntegrity (menu DIC01, branch 001): FD D1 of product DIFD
''' gets interest credited through OM_IntRoutine; FD D2 has a posted ledger line without its day book.
''' </summary>
Public Class DataIntegrityTests

    ''' <summary>
    ''' Every request leaves OprBrID empty and puts both dates on the business date 15-12-2026. Only
    ''' the tag and the product type change between tests. DGrdDID goes out empty, so any grid in a
    ''' reply is built by the check itself.
    ''' </summary>
    Private Function DXml(ByVal Tag As String, ByVal PrdType As String) As String
        Return Xml(Tag, "DIC01", "MAKER", "TBLCONTROL", "OprBrID=;PrdType=" & PrdType & ";FromDate=15-12-2026;AsOnDate=15-12-2026;DGrdDID=", Ctrl:="")
    End Function

    <Fact>
    Public Sub InitPage_HidesTheGridAndSetsTheDefaults()
        Dim Reply As String = New OM_DataIntegrity().FnInitPage(DXml("N", ""))(1)
        ' With nothing filled in, initialising answers with task HideGrid, branch 001 and product
        ' type DEP.
        Assert.Equal("HideGrid|001|DEP", Val(Reply, "evTaskName") & "|" & Val(Reply, "OprBrID") & "|" & Val(Reply, "PrdType"))
    End Sub

    <Fact>
    Public Sub Check_ShowsEachAccountMatchedOrNot()
        ' Rows of product DIFD are cleared and both accounts are replaced, so each run starts
        ' alike. D1 is approved with 100000 at a rate of 7. D2 is unapproved and has one approved
        ' ledger line of 100, with no history, day book or interest rows.
        Scalar("DELETE FROM DEP_tIntCalc WHERE PrdID = 'DIFD'; DELETE FROM DEP_tInstLdgr WHERE PrdID = 'DIFD'; DELETE FROM DEP_IDH WHERE PrdID = 'DIFD'; " &
               "DELETE FROM FAS_tDayBook WHERE PrdID = 'DIFD'; REPLACE INTO DEP_tDepAcctMst (BrID, PrdID, AcctID, DepEffDt, Approve, PrinBaln) VALUES " &
               "('001', 'DIFD', 'D1', '2026-06-15', 'Y', 100000), ('001', 'DIFD', 'D2', '2026-06-15', 'N', 100); " &
               "REPLACE INTO DEP_tPrdIntRateDetl (BrID, PrdID, AcctID, ROI) VALUES ('001', 'DIFD', 'D1', 7); " &
               "INSERT INTO DEP_tInstLdgr (OprBrID, BusnDt, InsGrpID, InsGrpSlNo, GLHeadName, OptnTypeID, TxnAmt, BrID, PrdID, AcctID, OprID, Approve) " &
               "VALUES ('001', '2026-12-15', 0, 1, 'PRIN', 1, 100, '001', 'DIFD', 'D2', '101', 'Y')")
        ' Interest runs before Capitalise. Both run up to 15-12-2026 for the whole product, since
        ' AcctID is empty.
        For Each strCalc As String In {"Interest", "Capitalise"}
            Call New OM_IntRoutine().FnSetToDB(Xml("E", "DIR01", "MAKER", "TBLCONTROL", "CalcType=" & strCalc & ";BrID=001;PrdID=DIFD;AcctID=;CalcToDt=15-12-2026;ValueDt=15-12-2026;TxnID=N", Ctrl:=""), False)
        Next
        Dim Reply() As String = New OM_DataIntegrity().FnSetToDB(DXml("E", "DEP"), False)
        Dim Grid As XElement = XElement.Parse(Val(Reply(1), "DGrdDID"))
        ' Single fails the test when an account has no grid row or more than one.
        Dim Row = Function(Acct As String) Grid.Elements("ITEMDET").Where(Function(e) e.@PrdID = "DIFD" AndAlso e.@AcctID = Acct).Select(
            Function(e) String.Join("|", e.@Ledger, e.@History, e.@DayBookCnt, e.@GL, e.@Status)).Single()
        Assert.Equal("ShowGrid", Val(Reply(1), "evTaskName"))
        ' 3509.59 equals 100000 × 7% × 183 / 365, where 183 is the number of days from 15-06-2026
        ' to 15-12-2026. Ledger, history and GL all agree on it, so D1 is Matched.
        Assert.Equal("3509.59|3509.59|2|3509.59|Matched", Row("D1"))
        ' D2 keeps the ledger's 100.00 but has nothing in history, day book or GL, so it is
        ' Mismatch.
        Assert.Equal("100.00|0.00|0|0.00|Mismatch", Row("D2"))
    End Sub

    <Fact>
    Public Sub Check_OtherProductType_LeavesTheGridHidden()
        ' For product type LON no grid is built, so DGrdDID stays empty.
        Assert.Equal("", Val(New OM_DataIntegrity().FnSetToDB(DXml("E", "LON"), False)(1), "DGrdDID"))
    End Sub

    <Fact>
    Public Sub ListItem_ProductTypes()
        Assert.Contains("<Value>DEP</Value>", New OM_DataIntegrity().FnRtnListItem("DIPRDTYPE", DXml("N", "")))
    End Sub

End Class
