Imports OM_DEPOSITS.OM_Deposits

''' <summary>
''' The rate change screen's jobs through OM_ChangeROI (screen CHGROI): menus ROI01 (no checker,
''' history kept), ROI02. The sample account was opened at 7% and now takes the senior rate 7.5%.
''' </summary>
Public Class ChangeROITests

    ''' <summary>
    ''' The deposit's fields as "name=value;" pairs that follow the account key in every request.
    ''' MatAmt 107000 is 100000 plus 7% for the 12-month term. The tests expect it to stay at that
    ''' figure until a save on ROI01, or an approval on ROI02, writes the new one.
    ''' </summary>
    Private Const Terms As String = "DepEffDt=15-12-2026;MatDt=15-12-2027;DAcctID=;LstApprvdDt=;DepDt=15-12-2026;DepAmt=100000;InstallAmt=;PerdDays=0;PerdMnth=12;" &
        "PerdYrs=;PrdSplRateID=SNR;AcctCyID=INR;MatAmt=107000;IntDev=;IntDevPerc="
    ''' <summary>
    ''' The product's rate settings go to the screen as a dataset inside the extra fields: fixed
    ''' rate, simple calculation, one repayment. On that basis 100000 at 7.5% for 12 months gives
    ''' the 107500 that the later asserts expect.
    ''' </summary>
    Private Const Param As String = "<NewDataSet><ITEMDET IntRateType=""FIXED"" IntCalcType=""SMP"" IntRepayFreq=""ONE"" /></NewDataSet>"

    ''' <summary>
    ''' Tag picks the job (N, M, MC, V, H, U, A, R or D below). Hdu carries a history or queue id,
    ''' and Usr defaults to MAKER. OldROI, ROI, GROSSROI and NetROI are sent empty, so any rate seen
    ''' in a reply comes from the class, not from the request.
    ''' </summary>
    Friend Shared Function CXml(ByVal Tag As String, ByVal Mnu As String, ByVal ID As String, Optional ByVal Hdu As String = "", Optional ByVal Usr As String = "MAKER") As String
        Return Xml(Tag, Mnu, Usr, "DEP_tDepAcctMst", "BrID=001;PrdID=FD01;AcctID=" & ID & ";" & Terms, Hdu,
                   "OldROI=;IntRepayFreq=ONE;param=" & Param & ";ROI=;GROSSROI=;NetROI=;OprBrID=", Scr:="CHGROI")
    End Function

    <Fact>
    Public Sub InitPageAndList_BranchAndProducts()
        ' NewAccts runs first so that branch 001 and product FD01 exist for the init and list
        ' calls to return.
        NewAccts()
        Assert.Equal("001", Val(New OM_ChangeROI().FnInitPage(CXml("N", "ROI01", ""), False)(1), "OprBrID"))
        Assert.Contains("<Value>FD01</Value>", New OM_ChangeROI().FnRtnListItem("PRDTOPLVL", CXml("N", "ROI01", "")))
    End Sub

    <Fact>
    Public Sub ModifyShowsNewRate_SaveWritesRateAndMaturity_ViewAndHistory()
        Dim ID As String = NewAccts()(0)
        ' A modify fetch on the fresh account returns the stored 7.000 as OldROI and the 7.500 it
        ' now earns as NetROI. DAcctID comes back holding the holder's name.
        Dim Reply() As String = New OM_ChangeROI().FnFetchFrmDB(CXml("M", "ROI01", ID), False)
        Assert.Equal({"-1", "7.000", "7.500", "Asha Rao"}, {Reply(0), Val(Reply(1), "OldROI"), Val(Reply(1), "NetROI"), Val(Reply(1), "DAcctID")})
        ' With no checker, the save applies at once.
        Assert.Equal("P001", Msgs(New OM_ChangeROI().FnSetToDB(CXml("MC", "ROI01", ID), "False")(1)))
        ' The maturity is recomputed to 107500.00 and the approver is recorded as Auto, not as a
        ' user.
        Assert.Equal("107500.00|Auto", Acct(ID, "MatAmt, LstApprvdBy"))
        ' After the save, a view reports 7.500 as OldROI: the new rate has become the stored one.
        Assert.Equal("7.500", Val(New OM_ChangeROI().FnFetchFrmDB(CXml("V", "ROI01", ID), False)(1), "OldROI"))
        ' The newest history row is the account as it stood before the save, so loading it returns
        ' the old 107000.00 and 7.000.
        Dim Hist As String = CStr(Scalar("SELECT MAX(HistID) FROM DEP_tDepAcctMst_H WHERE AcctID = @p0", ID))
        Reply = New OM_ChangeROI().FnFetchFrmDB(CXml("H", "ROI01", ID, Hist), False)
        Assert.Equal({"107000.00", "7.000"}, {Val(Reply(1), "MatAmt"), Val(Reply(1), "OldROI")})
    End Sub

    <Fact>
    Public Sub Checker_PendingShowsNewMaturity_ApproveThenReject()
        Dim ID As String = NewAccts()(0)
        ' On ROI02 the save only queues the change, leaving maturity at 107000.00 with SendToEdit
        ' set to Y.
        Call New OM_ChangeROI().FnSetToDB(CXml("MC", "ROI02", ID), "False")
        Assert.Equal("107000.00|Y", Acct(ID, "MatAmt, SendToEdit"))
        ' Queue entries are keyed "branch|product|account".
        Dim Queue As String = AcctQueue("ROI02", "001|FD01|" & ID)
        ' The checker's pending view shows the queued maturity as 107500, without the two decimals
        ' the stored column has.
        Assert.Equal("107500", Val(New OM_ChangeROI().FnFetchFrmDB(CXml("U", "ROI02", ID, Queue, "CHECKER"), False)(1), "MatAmt"))
        ' Approval writes the queued maturity, clears SendToEdit and records CHECKER as approver.
        ' It also stores 7.5 as NETROI in the product rate row for this account.
        Assert.Equal("P003", Msgs(New OM_ChangeROI().FnSetToDB(CXml("A", "ROI02", ID, Usr:="CHECKER"), "False")(1)))
        Assert.Equal("107500.00|N|CHECKER", Acct(ID, "MatAmt, SendToEdit, LstApprvdBy"))
        Assert.Equal(7.5D, CDec(Scalar("SELECT NETROI FROM DEP_tPrdIntRateDetl WHERE PrdID = 'FD01' AND AcctID = @p0", ID)))
        ' A second change is queued and then rejected: Reject becomes Y and SendToEdit returns to
        ' N.
        Call New OM_ChangeROI().FnSetToDB(CXml("MC", "ROI02", ID), "False")
        Assert.Equal("P004", Msgs(New OM_ChangeROI().FnSetToDB(CXml("R", "ROI02", ID, Usr:="CHECKER"), "False")(1)))
        Assert.Equal("Y|N", Acct(ID, "Reject, SendToEdit"))
    End Sub

    <Fact>
    Public Sub EventAndDelete_EchoTheRequestWriteNothing()
        Dim ID As String = NewAccts()(0)
        ' The account text-changed event answers with the request's own AcctID.
        Assert.Equal(ID, Val(New OM_ChangeROI().FnCallFrmUIEvent(CXml("M", "ROI01", ID), "TXTAcctID", "TextChanged", False)(1), "AcctID"))
        ' Delete answers -1 yet writes nothing, so the maturity is still the original 107000.00.
        Dim Reply() As String = New OM_ChangeROI().FnDeleteFrmDB(CXml("D", "ROI01", ID), False)
        Assert.Equal({"-1", ID, "107000.00"}, {Reply(0), Val(Reply(1), "AcctID"), Acct(ID, "MatAmt")})
    End Sub

    <Theory>
    <InlineData("<IntDev></IntDev><IntDevPerc></IntDevPerc>", "<IntDev>N</IntDev><IntDevPerc>10</IntDevPerc>")>
    <InlineData("<DepDt>15-12-2026</DepDt>", "<DepDt>01-01-2026</DepDt>")>
    <InlineData("<PrdID>FD01</PrdID>", "<PrdID>T0GROUP</PrdID>")>
    Public Sub Save_NoRate_DeviationOrBeforeAnyRateOrNoProductGroup_RefusedV760(ByVal Field As String, ByVal Value As String)
        Dim ID As String = NewAccts()(0)
        ' A refused save answers "0" with V760 and leaves the account as opened: maturity
        ' 107000.00, SendToEdit N.
        Dim Reply() As String = New OM_ChangeROI().FnSetToDB(CXml("MC", "ROI01", ID).Replace(Field, Value), "False")
        Assert.Equal({"0", "V760", "107000.00|N"}, {Reply(0), Msgs(Reply(1)), Acct(ID, "MatAmt, SendToEdit")})
    End Sub

    <Fact>
    Public Sub View_UnknownAccountRefusedP019()
        ' X0 is used as an account that does not exist, so the view is refused with P019.
        Dim Reply() As String = New OM_ChangeROI().FnFetchFrmDB(CXml("V", "ROI01", "X0"), False)
        Assert.Equal({"0", "P019"}, {Reply(0), Msgs(Reply(1))})
    End Sub

End Class
