Imports System.IO
Imports OM_DEPOSITS.DEPOSITS_OM

''' <summary>
''' Deposit renewal through OM_RenewalDetails: RNW01 saves without a checker, RNW02 with one; business
''' date 15-12-2026. The matured deposits of examples/RenewalDetails/setup.sql are loaded afresh before
''' each test: FD 100951 (matured 01-12-2026, within FD01's 30 days), 100952 (matured 15-10-2026, past
''' them), 100953 (not matured), 100954, 100974 (to renew into FD03 at 8%).
''' </summary>
Public Class RenewalDetailsTests

    ''' <summary>
    ''' The culture is set before any setup runs, so day-first dates such as "15-12-2026" parse as
    ''' 15 December. The deposit-creation setup runs before the renewal setup, in that order. Each
    ''' script is read from the examples folder and executed as one command through Scalar, and its
    ''' result is discarded.
    ''' </summary>
    Public Sub New()
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("hi-IN")
        Scalar(Example("DepAcctCreation/setup.sql"))
        Scalar(Example("RenewalDetails/setup.sql"))
    End Sub

    ''' <summary>
    ''' The screen's request for job Tag on the old account Old.
    ''' </summary>
    Private Function RXml(ByVal Tag As String, ByVal Old As String, Optional ByVal Mnu As String = "RNW01") As String
        ' Most master fields go out empty for the component to fill, while MatAmt and
        ' RenwlPenalAmt start at 0. The control row carries the product renewed into (RPrdID) and
        ' the old account. RenewIntoOtherProduct swaps RPrdID by replacing the literal text
        ' "<RPrdID>FD01<" that Tbl writes. The screen id stays "RNW" whichever menu is used.
        Return Xml(Tag, Mnu, "MAKER", "DEP_tDepAcctMst", "BrID=001;PrdID=FD01;AcctID=;DepAmt=;DepDt=;DepEffDt=;MatDt=;MatAmt=0;PerdMnth=;PerdDays=;IntDev=;" &
            "IntDevPerc=;PrdSplRateID=;AcctCyID=;AccType=;ApplntLName=;TXTURNNO=;TXTUINO=;TXTMICR=;DBrID=;ODInterest=;RenwlPenalAmt=0",
            Ctrl:="RPrdID=FD01;OldAcctID=" & Old & ";intparameters=;IsODReq=Y;OldDepAmt=;Int=;ODInt=;ROI=;BusnsDate=;OprtnBranch=;MnuID=;ScrMVal=",
            Extra:=Tbl("DEP_tAcctBaln", "TotIntDueTo="), Scr:="RNW")
    End Function

    ''' <summary>
    ''' The screen as a reply left it, sent again as job Tag by Usr (on menu Mnu), with master Fields
    ''' ("F=V;…") and HDU_PK_ID Hdu.
    ''' </summary>
    Private Function Again(ByVal Reply As String, ByVal Tag As String, Optional ByVal Usr As String = "MAKER", Optional ByVal Fields As String = "",
                           Optional ByVal Hdu As String = Nothing, Optional ByVal Mnu As String = Nothing) As String
        ' Starting from a reply keeps every field the component filled, so the next job sees the
        ' form as the screen would show it.
        Dim X As XElement = XElement.Parse(Reply)
        ' The menu changes only when one is given; otherwise the reply's own menu is kept.
        If Mnu IsNot Nothing Then X.Element("ENTITY").Element("evMnuId").Value = Mnu
        X.Element("ENTITY").Element("evOprtnTag").Value = Tag
        X.Element("ENTITY").Element("evUsrId").Value = Usr
        ' Appending a digit makes the timestamp differ from the reply's, e.g. "15-12-2026
        ' 10:00:00.007" becomes "…0071".
        X.Element("ENTITY").Element("evDateTime").Value &= "1"
        ' The previous reply's messages are removed, so Msgs on the next reply reads only that
        ' reply's ids.
        X.Element("ERRMSG").RemoveNodes()
        Dim Det As XElement = X.Element("DETAIL")
        ' Replies can carry several task rows (SlabTypeEvent sees one per control), while a
        ' request carries only the single row that Xml builds.
        Det.Elements("TBLOMTASK").Skip(1).Remove()
        ' Empty entries are skipped, so the default "" changes nothing. SetElementValue adds a
        ' field the row lacks.
        For Each F As String In Fields.Split(";"c).Where(Function(s) s <> "")
            Det.Element("DEP_tDepAcctMst").SetElementValue(F.Split("="c)(0), F.Split("="c)(1))
        Next
        ' HDU_PK_ID carries the queue entry id (U), draft id (G, GC) or history id (H), depending
        ' on the job.
        If Hdu IsNot Nothing Then Det.Element("TBLCONTROLDEF").SetElementValue("HDU_PK_ID", Hdu)
        Return X.ToString(SaveOptions.DisableFormatting)
    End Function

    ''' <summary>
    ''' The renewal of Old started (N) and confirmed (NC) on menu Mnu.
    ''' </summary>
    Private Function Renew(ByVal Old As String, Optional ByVal Mnu As String = "RNW01") As String()
        ' Each step gets a fresh component. Index 1 of the fetch reply is its XML, which is sent
        ' back as NC. The result is the save's status and reply.
        Return New OM_RenewalDetails().FnSetToDB(Again(New OM_RenewalDetails().FnFetchFrmDB(RXml("N", Old, Mnu))(1), "NC"), False)
    End Function

    ''' <summary>
    ''' OM_IntRoutine's interest of the FD01 account AcctID to 31-12-2026.
    ''' </summary>
    Private Function Interest(ByVal AcctID As String) As String()
        ' Ctrl "" yields an empty TBLCONTROL element. The interest runs from the account's start
        ' to 31-12-2026, with the business date as the value date.
        Return New OM_DEPOSITS.OM_IntRoutine().FnSetToDB(Xml("E", "DIR01", "MAKER", "TBLCONTROL", "CalcType=Interest;BrID=001;PrdID=FD01;AcctID=" & AcctID &
            ";CalcToDt=31-12-2026;ValueDt=15-12-2026;TxnID=N", Ctrl:=""), False)
    End Function

    Private Function Acct(ByVal strWhere As String, ByVal strCols As String) As String
        ' CONCAT_WS joins several columns into one scalar for a single comparison. MySQL drops
        ' NULLs from CONCAT_WS, so a missing column shifts the rest left. With no matching row,
        ' the result is Nothing.
        Return CStr(Scalar("SELECT CONCAT_WS('|', " & strCols & ") FROM DEP_tDepAcctMst WHERE BrID = '001' AND " & strWhere))
    End Function

    Private Function Queue(ByVal Old As String) As String
        ' The queue key is branch, product and old account, e.g. "001|FD01|100952". Nothing means
        ' there is no entry, which later tests use to show that approval or deletion removed it.
        Return CStr(Scalar("SELECT UnAuthID FROM FRW_tUnAuth WHERE MnuID = 'RNW02' AND ScrMVal = @p0", "001|FD01|" & Old))
    End Function

    <Fact>
    Public Sub InitPage_BranchAndBusinessDates()
        Dim Reply As String = New OM_RenewalDetails().FnInitPage(RXml("N", ""))(1)
        ' With no old account given, the deposit and effective dates both come back as the
        ' business date, and the branch is taken from the entity's branch.
        Assert.Equal({"001", "15-12-2026", "15-12-2026", "001"}, {Val(Reply, "BrID"), Val(Reply, "DepDt"), Val(Reply, "DepEffDt"), Val(Reply, "OprtnBranch")})
    End Sub

    <Fact>
    Public Sub FetchNew_TermFromOldMaturityWithinGrace_ElseFromBusinessDate()
        ' 100951 matured 14 days before the business date, inside the 30 days, so the new term
        ' runs from the old maturity: 01-12-2026 to 01-12-2027. DepAmt 107018.79 is the old
        ' 100000.00 plus the 7018.79 that the confirm test finds paid out of the old account, of
        ' which 18.79 is overdue interest.
        Dim Reply() As String = New OM_RenewalDetails().FnFetchFrmDB(RXml("N", "100951"))
        ' The sequence is read after the fetch and still gives the shown id as CurrVal + IncrBy,
        ' so fetching N previews the id without taking it.
        Dim Nxt As String = CStr(CLng(Scalar("SELECT CurrVal + IncrBy FROM FRW_tSequence WHERE Purpose = 'FD01' AND BrID = '001'")))
        Assert.Equal({"-1", Nxt, "01-12-2026", "01-12-2027", "107018.79", "18.79", "100000.00", "Main Branch"},
                     {Reply(0), Val(Reply(1), "AcctID"), Val(Reply(1), "DepEffDt"), Val(Reply(1), "MatDt"), Val(Reply(1), "DepAmt"), Val(Reply(1), "ODInterest"), Val(Reply(1), "OldDepAmt"), Val(Reply(1), "DBrID")})
        Reply = New OM_RenewalDetails().FnFetchFrmDB(RXml("N", "100952"))
        ' 100952 matured two months back, past the 30 days. The term therefore starts on the
        ' business date, and its overdue interest (40.95) is larger.
        Assert.Equal({"15-12-2026", "15-12-2027", "40.95"}, {Val(Reply(1), "DepEffDt"), Val(Reply(1), "MatDt"), Val(Reply(1), "ODInterest")})
    End Sub

    <Fact>
    Public Sub FetchNew_NotMaturedV950_UnknownV002_RenewedAlreadyClosedV903()
        Assert.Equal("V950", Msgs(New OM_RenewalDetails().FnFetchFrmDB(RXml("N", "100953"))(1)))
        Assert.Equal("V002", Msgs(New OM_RenewalDetails().FnFetchFrmDB(RXml("N", "999999"))(1)))
        Renew("100951")
        Dim Reply() As String = New OM_RenewalDetails().FnFetchFrmDB(RXml("N", "100951"))
        ' Only this case also checks the status: once renewed, 100951 is refused with 0.
        Assert.Equal({"0", "V903"}, {Reply(0), Msgs(Reply(1))})
    End Sub

    <Fact>
    Public Sub Events_MaturityAmount_RateDialog_ParamDialog()
        ' The same form string serves all three events, since no event call changes it and each
        ' call uses a new component.
        Dim Form As String = Again(New OM_RenewalDetails().FnFetchFrmDB(RXml("N", "100951"))(1), "N")
        Dim Reply As String = New OM_RenewalDetails().FnCallFrmUIEvent(Form, "BTNMaturityAmt", "ServerClick")(1)
        ' 114510.11 is 107018.79 × 1.07 = 114510.1053, rounded: simple interest at 7% for 12
        ' months.
        Assert.Equal("114510.11", Val(Reply, "MatAmt"))
        Assert.Contains("LBLMatAmt", Val(Reply, "evOMSplValue"))
        Reply = New OM_RenewalDetails().FnCallFrmUIEvent(Form, "BTNROint", "ServerClick")(1)
        ' The rate comes back as an attribute NETROI="7.000" of ROI. The dialog page to open is
        ' named in evOMSplValue.
        Assert.Contains("NETROI=""7.000""", Val(Reply, "ROI"))
        Assert.Contains("UL_ROI.aspx", Val(Reply, "evOMSplValue"))
        Assert.Contains("IntParam.aspx", Val(New OM_RenewalDetails().FnCallFrmUIEvent(Form, "BTNintparam", "ServerClick")(1), "evOMSplValue"))
    End Sub

    <Fact>
    Public Sub ConfirmNoChecker_OpensNewAccount_ClosesOldIntoIt()
        Dim Reply() As String = Renew("100951")
        ' On RNW01 the save is approved at once: status -1, then P010 and P020.
        Assert.Equal({"-1", "P010 P020"}, {Reply(0), Msgs(Reply(1))})
        Dim NewID As String = Val(Reply(1), "AcctID")
        ' The new account opens approved, with principal equal to DepAmt, and keeps the old
        ' account's 18.79 overdue interest.
        Assert.Equal("107018.79|114510.11|107018.79|Y|O|18.79", Acct("AcctID = '" & NewID & "' AND OldAcctID = '100951'", "DepAmt, MatAmt, PrinBaln, Approve, AcctStatus, ODInterest"))
        ' The old account is emptied into the new one and closed on the business date, which MySQL
        ' returns as yyyy-mm-dd.
        Assert.Equal("0.00|7018.79|C|2026-12-15", Acct("AcctID = '100951'", "PrinBaln, IntPaid, AcctStatus, ClsDt"))
        ' An account-level interest parameter is stored under key "001|FD01|" plus the new id,
        ' with calculation type SMP, which matches the simple-interest amounts.
        Assert.Equal("SMP", CStr(Scalar("SELECT IntCalcType FROM SAM_tIntParam WHERE IntLvl = 'A' AND LvlID = @p0", "001|FD01|" & NewID)))
    End Sub

    <Fact>
    Public Sub ConfirmChecker_QueuedPending_OldAccountStaysOpen()
        ' On RNW02 the save only queues the new account: P006 replaces P020.
        Dim Reply() As String = Renew("100952", "RNW02")
        Assert.Equal({"-1", "P010 P006"}, {Reply(0), Msgs(Reply(1))})
        Assert.Equal("N|Y", Acct("OldAcctID = '100952'", "Approve, SendToEdit"))
        ' The old account keeps its 50000.00 and stays open until a checker approves.
        Assert.Equal("50000.00|O", Acct("AcctID = '100952'", "PrinBaln, AcctStatus"))
        Assert.NotNull(Queue("100952"))
    End Sub

    ''' <summary>
    ''' 100952, renewed past the grace period, approved by the checker: the new deposit starts on the
    ''' business date, its rate frozen from then, and earns interest from then (16 days to 31-12-2026).
    ''' </summary>
    <Fact>
    Public Sub PendingLoaded_ApprovedByChecker_RateFrozen_OldClosed()
        Renew("100952", "RNW02")
        ' The pending record is loaded by the checker with the queue entry's id as HDU_PK_ID.
        Dim Loaded() As String = New OM_RenewalDetails().FnFetchFrmDB(Again(RXml("U", "100952", "RNW02"), "U", "CHECKER", Hdu:=Queue("100952")))
        Assert.Equal({"-1", "100952"}, {Loaded(0), Val(Loaded(1), "OldAcctID")})
        Dim Reply() As String = New OM_RenewalDetails().FnSetToDB(Again(Loaded(1), "A", "CHECKER"), False)
        Assert.Equal({"-1", "P003"}, {Reply(0), Msgs(Reply(1))})
        ' The rate subquery returns its own NETROI|EffDate pair. MatAmt 57288.82 is 53540.95 ×
        ' 1.07 = 57288.8165, rounded. PrinBaln 53540.95 is the old 50000.00 plus 3540.95 paid out.
        Assert.Equal("Y|53540.95|7.000|2026-12-15|2026-12-15|2027-12-15|57288.82", Acct("OldAcctID = '100952'", "Approve, PrinBaln, (SELECT CONCAT_WS('|', NETROI, EffDate) FROM DEP_tPrdIntRateDetl r " &
                     "WHERE r.AcctID = DEP_tDepAcctMst.AcctID AND r.PrdID = 'FD01'), DepEffDt, MatDt, MatAmt"))
        Assert.Equal("C|3540.95", Acct("AcctID = '100952'", "AcctStatus, IntPaid"))
        Assert.Null(Queue("100952"))
        Interest(Acct("OldAcctID = '100952'", "AcctID"))
        ' 164.29 = 53540.95 × 0.07 × 16 / 365, for the 16 days from 15-12 to 31-12-2026.
        Assert.Equal("16|164.29", CStr(Scalar("SELECT CONCAT_WS('|', Days, Amt) FROM DEP_tIntCalc c JOIN DEP_tDepAcctMst a ON a.AcctID = c.AcctID WHERE a.OldAcctID = '100952'")))
    End Sub

    <Fact>
    Public Sub Reject_MarksRenewal_ThenDeleteRemovesIt()
        Dim Saved As String = Renew("100954", "RNW02")(1)
        Dim Reply() As String = New OM_RenewalDetails().FnSetToDB(Again(Saved, "R", "CHECKER"), False)
        ' The rejection marks the pending renewal Reject Y and leaves SendToEdit Y.
        Assert.Equal({"-1", "P004", "Y|Y"}, {Reply(0), Msgs(Reply(1)), Acct("OldAcctID = '100954'", "Reject, SendToEdit")})
        ' The maker then deletes the rejected renewal, which removes both the new account row and
        ' its queue entry.
        Reply = New OM_RenewalDetails().FnDeleteFrmDB(Again(Saved, "D"))
        Assert.Equal({"-1", "P002"}, {Reply(0), Msgs(Reply(1))})
        Assert.Null(Scalar("SELECT AcctID FROM DEP_tDepAcctMst WHERE OldAcctID = '100954'"))
        Assert.Null(Queue("100954"))
    End Sub

    <Fact>
    Public Sub Approve_ByMakerAfterRejectOrNothingPending_RefusedWithZero()
        Dim Saved As String = Renew("100954", "RNW02")(1)
        ' The maker who saved the renewal is refused approval of it with P007.
        Assert.Equal("0 P007", StatMsgs(New OM_RenewalDetails().FnSetToDB(Again(Saved, "A"), False)))
        Call New OM_RenewalDetails().FnSetToDB(Again(Saved, "R", "CHECKER"), False)
        ' After a rejection, the checker's approval is refused with Prc010.
        Assert.Equal("0 Prc010", StatMsgs(New OM_RenewalDetails().FnSetToDB(Again(Saved, "A", "CHECKER"), False)))
        ' An RNW01 renewal is already approved, so approving it is refused with P014.
        Assert.Equal("0 P014", StatMsgs(New OM_RenewalDetails().FnSetToDB(Again(Renew("100951")(1), "A", "CHECKER"), False)))
        ' None of the refusals changed anything: the renewal is still unapproved and rejected, the
        ' old account is open, and the queue entry is kept with status R.
        Assert.Equal("N|Y|O|R", Acct("OldAcctID = '100954'", "Approve, Reject") & "|" & Acct("AcctID = '100954'", "AcctStatus") & "|" & CStr(Scalar("SELECT Status FROM FRW_tUnAuth WHERE UnAuthID = @p0", Queue("100954"))))
    End Sub

    <Fact>
    Public Sub DeleteApprovedRenewal_RefusedV099()
        Dim Reply() As String = New OM_RenewalDetails().FnDeleteFrmDB(Again(Renew("100951")(1), "D"))
        ' An approved renewal cannot be deleted: status 0, V099, and the new account remains.
        Assert.Equal({"0", "V099"}, {Reply(0), Msgs(Reply(1))})
        Assert.NotNull(Scalar("SELECT AcctID FROM DEP_tDepAcctMst WHERE OldAcctID = '100951'"))
    End Sub

    <Fact>
    Public Sub View_Approved_PendingRefusedP019()
        Dim NewID As String = Val(Renew("100951")(1), "AcctID")
        Dim Reply() As String = New OM_RenewalDetails().FnFetchFrmDB(RXml("V", "100951"))
        ' Viewing by old account returns the approved renewal with its maturity amount and status
        ' "Authorised".
        Assert.Equal({"-1", NewID, "114510.11", "Authorised"}, {Reply(0), Val(Reply(1), "AcctID"), Val(Reply(1), "MatAmt"), Val(Reply(1), "EVRECSTATUS")})
        Renew("100952", "RNW02")
        Reply = New OM_RenewalDetails().FnFetchFrmDB(RXml("V", "100952", "RNW02"))
        ' A renewal still waiting for the checker cannot be viewed: status 0, P019.
        Assert.Equal({"0", "P019"}, {Reply(0), Msgs(Reply(1))})
    End Sub

    ''' <summary>
    ''' The approved renewal of 100951 loaded (M), its term made 24 months and the rate fetched for it.
    ''' </summary>
    Private Function Modified(ByVal Mnu As String) As String
        ' Renew always uses RNW01, so the renewal being modified is already approved; only the
        ' modify job uses Mnu.
        Dim Loaded As String = New OM_RenewalDetails().FnFetchFrmDB(Again(Renew("100951")(1), "M", Mnu:=Mnu))(1)
        ' MatDt 01-12-2028 is 24 months after the 01-12-2026 start.
        Dim Form As String = Again(Loaded, "M", Fields:="PerdMnth=24;MatDt=01-12-2028")
        ' The rate event has to run before MC. Without it, the save is refused with V760, as
        ' ModifyWithoutRate shows.
        Return Again(New OM_RenewalDetails().FnCallFrmUIEvent(Form, "BTNROint", "ServerClick")(1), "MC")
    End Function

    <Fact>
    Public Sub FetchModify_LoadsRenewal_UnknownV952()
        Dim NewID As String = Val(Renew("100951")(1), "AcctID")
        Dim Reply() As String = New OM_RenewalDetails().FnFetchFrmDB(RXml("M", "100951"))
        ' M loads the renewal by old account; evRecModifiedStatus N is asserted.
        Assert.Equal({"-1", NewID, "107018.79", "N"}, {Reply(0), Val(Reply(1), "AcctID"), Val(Reply(1), "DepAmt"), Val(Reply(1), "evRecModifiedStatus")})
        ' 100954 has no renewal to modify, so the fetch gives V952.
        Assert.Equal("V952", Msgs(New OM_RenewalDetails().FnFetchFrmDB(RXml("M", "100954"))(1)))
    End Sub

    <Fact>
    Public Sub ModifyNoChecker_SavedAtOnce_ThenHistoryShowsEarlierVersion()
        Dim Reply() As String = New OM_RenewalDetails().FnSetToDB(Modified("RNW01"), False)
        ' 122001.42 is 107018.79 + 2 × 7491.32 (7% a year): simple interest over 24 months.
        Assert.Equal({"-1", "P010 P001", "24|122001.42|Y"}, {Reply(0), Msgs(Reply(1)), Acct("OldAcctID = '100951'", "PerdMnth, MatAmt, Approve")})
        ' The history row with the highest HistID holds the version that the save replaced.
        Dim Hist As String = CStr(Scalar("SELECT MAX(HistID) FROM DEP_tDepAcctMst_H WHERE OldAcctID = '100951'"))
        Reply = New OM_RenewalDetails().FnFetchFrmDB(Again(Reply(1), "H", Hdu:=Hist))
        Assert.Equal({"-1", "12", "114510.11"}, {Reply(0), Val(Reply(1), "PerdMnth"), Val(Reply(1), "MatAmt")})
    End Sub

    <Fact>
    Public Sub ModifyChecker_OnlyQueuedAndMarked_RejectLeavesItApproved()
        Dim Reply() As String = New OM_RenewalDetails().FnSetToDB(Modified("RNW02"), False)
        ' Under RNW02 the master row keeps 12 months; it is only marked SendToEdit, with the maker
        ' recorded.
        Assert.Equal({"-1", "P010 P001", "12|Y|Y|MAKER"}, {Reply(0), Msgs(Reply(1)), Acct("OldAcctID = '100951'", "PerdMnth, Approve, SendToEdit, LstModBy")})
        ' The queued screen XML carries the 24-month change that waits for approval.
        Assert.Contains("<PerdMnth>24", CStr(Scalar("SELECT ScrXML FROM FRW_tUnAuth WHERE UnAuthID = @p0", Queue("100951"))))
        Reply = New OM_RenewalDetails().FnSetToDB(Again(Reply(1), "R", "CHECKER"), False)
        ' Rejecting a modification restores SendToEdit N and leaves Reject N and the approved
        ' 12-month values. A new renewal's rejection, by contrast, sets Reject Y.
        Assert.Equal({"-1", "P004", "12|114510.11|Y|N|N"}, {Reply(0), Msgs(Reply(1)), Acct("OldAcctID = '100951'", "PerdMnth, MatAmt, Approve, SendToEdit, Reject")})
    End Sub

    ''' <summary>
    ''' 100951 renewed approved at once (NC on RNW01), from a draft (GC) or by the checker (A on
    ''' RNW02): the new account has its rate and earns interest (OM_IntRoutine to 31-12-2026), and the
    ''' overdue interest (18.79, IsODReq Y) is paid out of the old account into the new DepAmt, the
    ''' transfer head of the day book balanced.
    ''' </summary>
    <Theory, InlineData("NC"), InlineData("GC"), InlineData("A")>
    Public Sub Approved_RateFrozen_EarnsInterest_OverdueInterestPosted(ByVal Path As String)
        ' The A path fetches on RNW02 so that its NC queues for the checker; NC and GC use RNW01.
        Dim Form As String = New OM_RenewalDetails().FnFetchFrmDB(RXml("N", "100951", If(Path = "A", "RNW02", "RNW01")))(1)
        ' GC needs a draft first, saved by NF from the same form.
        If Path = "GC" Then Call New OM_RenewalDetails().FnSetToDB(Again(Form, "NF"), False)
        ' COALESCE gives '' when FRW_tDraft is empty. GC confirms the newest draft, the one NF
        ' just saved.
        Dim Saved As String = New OM_RenewalDetails().FnSetToDB(Again(Form, If(Path = "A", "NC", Path), Hdu:=CStr(Scalar("SELECT COALESCE(MAX(DraftID), '') FROM FRW_tDraft"))), False)(1)
        If Path = "A" Then Call New OM_RenewalDetails().FnSetToDB(Again(Saved, "A", "CHECKER"), False)
        Dim NewID As String = Acct("OldAcctID = '100951'", "AcctID")
        Assert.Equal({"107018.79|107018.79|7.000", "7018.79|C"}, {Acct("AcctID = '" & NewID & "'", "DepAmt, PrinBaln, (SELECT NETROI FROM DEP_tPrdIntRateDetl r WHERE r.AcctID = DEP_tDepAcctMst.AcctID AND r.PrdID = 'FD01')"),
                     Acct("AcctID = '100951'", "IntPaid, AcctStatus")})
        ' Debits minus credits on GL1101 for the journal of the new account's ledger entry must
        ' net to 0.
        Assert.Equal(0D, CDec(Scalar("SELECT SUM(IF(DrCr = 'D', Amt, -Amt)) FROM FAS_tDayBook WHERE GLHead = 'GL1101' AND JVNo = (SELECT TxnJVNo FROM DEP_tInstLdgr WHERE AcctID = @p0)", NewID)))
        Dim Reply() As String = Interest(NewID)
        ' 615.72 = 107018.79 × 0.07 × 30 / 365, for the 30 days from the 01-12-2026 start to
        ' 31-12-2026.
        Assert.Equal({"-1", "615.72"}, {Reply(0), CStr(Scalar("SELECT Amt FROM DEP_tIntCalc WHERE BrID = '001' AND AcctID = @p0", NewID))})
    End Sub

    <Fact>
    Public Sub RenewIntoOtherProduct_ShowsAndStoresItsRate()
        Dim Form() As String = New OM_RenewalDetails().FnFetchFrmDB(RXml("N", "100974").Replace("<RPrdID>FD01<", "<RPrdID>FD03<"))
        Assert.Contains("NETROI=""8.000""", Val(Form(1), "ROI"))
        Dim NewID As String = Val(New OM_RenewalDetails().FnSetToDB(Again(Form(1), "NC"), False)(1), "AcctID")
        ' 92893.32 is 86012.33 × 1.08 = 92893.3164, rounded. The rate row is stored under FD03.
        Assert.Equal("FD03|86012.33|92893.32|8.000", Acct("AcctID = '" & NewID & "' AND OldAcctID = '100974'", "PrdID, DepAmt, MatAmt, (SELECT NETROI FROM DEP_tPrdIntRateDetl r WHERE r.AcctID = DEP_tDepAcctMst.AcctID AND r.PrdID = 'FD03')"))
    End Sub

    <Fact>
    Public Sub ModifyWithoutRate_RefusedV760_NothingSaved()
        Dim Loaded As String = New OM_RenewalDetails().FnFetchFrmDB(Again(Renew("100951")(1), "M"))(1)
        ' Because the rate event was not run, the change to 24 months is refused and the stored 12
        ' is kept.
        Dim Reply() As String = New OM_RenewalDetails().FnSetToDB(Again(Loaded, "MC", Fields:="PerdMnth=24"), False)
        Assert.Equal({"0", "V760", "12"}, {Reply(0), Msgs(Reply(1)), Acct("OldAcctID = '100951'", "PerdMnth")})
    End Sub

    <Fact>
    Public Sub Drafts_SaveLoadSaveAgainConfirm()
        Dim Form As String = New OM_RenewalDetails().FnFetchFrmDB(RXml("N", "100954"))(1)
        ' Saving a draft returns P005 and creates a draft row under menu RNW01.
        Assert.Equal("P005", Msgs(New OM_RenewalDetails().FnSetToDB(Again(Form, "NF"), False)(1)))
        Dim Draft As String = CStr(Scalar("SELECT MAX(DraftID) FROM FRW_tDraft WHERE MnuID = 'RNW01'"))
        Dim Loaded() As String = New OM_RenewalDetails().FnFetchFrmDB(Again(RXml("G", "100954"), "G", Hdu:=Draft))
        ' The draft reloads with the old account's 30000.00 principal.
        Assert.Equal({"-1", "30000.00"}, {Loaded(0), Val(Loaded(1), "OldDepAmt")})
        ' GF saves over the same draft with a 6-month term, and P005 comes back again.
        Assert.Equal("P005", Msgs(New OM_RenewalDetails().FnSetToDB(Again(Loaded(1), "GF", Fields:="PerdMnth=6"), False)(1)))
        Loaded = New OM_RenewalDetails().FnFetchFrmDB(Again(RXml("G", "100954"), "G", Hdu:=Draft))
        Dim Reply() As String = New OM_RenewalDetails().FnSetToDB(Again(Loaded(1), "GC"), False)
        ' Confirming the draft saves the 6-month renewal and closes the old account.
        Assert.Equal({"-1", "6|C"}, {Reply(0), Acct("OldAcctID = '100954'", "PerdMnth, (SELECT AcctStatus FROM DEP_tDepAcctMst o WHERE o.AcctID = '100954')")})
        ' The confirmed draft row is deleted.
        Assert.Null(Scalar("SELECT DraftID FROM FRW_tDraft WHERE DraftID = @p0", Draft))
    End Sub

    <Fact>
    Public Sub Lists_SpecialRatesAndChargesOfProduct()
        ' Both lists are read for the FD01 product; the expected values are rows loaded by the
        ' setup.
        Assert.Contains("<Value>SNR</Value>", New OM_RenewalDetails().FnRtnListItem("SplRt", RXml("N", "100951")))
        Assert.Contains("<Value>STAMP</Value>", New OM_RenewalDetails().FnRtnListItem("pchrge", RXml("N", "100951")))
    End Sub

End Class
