Imports OM_DEPOSITS.DEPOSITS_OM

''' <summary>
''' Certificate receipts of FD account T7001 (branch 001, FD01), as account opening's print writes
''' them into the receipt register; each test takes new receipt numbers.
''' </summary>
Public Module Certs

    ''' <summary>
    ''' Issues a new certificate receipt to account T7001 as the print does (next number of the
    ''' branch's counter) and returns its number.
    ''' </summary>
    Public Function NewCertRcpt() As String
        ' Runs four statements in one batch. REPLACE rewrites account T7001 as approved, undoing
        ' any change a test made to it. The counter row for branch 001 and type certificate is
        ' then created at 1 or raised by one. A register row is written with that LastNo as
        ' RcptNo, and the final SELECT returns it. For example, a counter at 4 becomes 5, receipt
        ' 5 is issued and "5" returned, so every call yields a number no earlier call used.
        Return CStr(Scalar("REPLACE INTO DEP_tDepAcctMst (BrID, PrdID, AcctID, ApplntLName, Approve) VALUES ('001', 'FD01', 'T7001', 'Asha Rao', 'Y'); " &
            "INSERT INTO DEP_tRcptCounter (BrID, DocType, LastNo) VALUES ('001', 'certificate', 1) ON DUPLICATE KEY UPDATE LastNo = LastNo + 1; " &
            "INSERT INTO DEP_tRcptRegister (BrID, DocType, RcptNo, PrdID, AcctID, IssuedDt) SELECT BrID, DocType, LastNo, 'FD01', 'T7001', '2026-12-01' " &
            "FROM DEP_tRcptCounter WHERE BrID = '001' AND DocType = 'certificate'; SELECT LastNo FROM DEP_tRcptCounter WHERE BrID = '001' AND DocType = 'certificate'"))
    End Function

    ''' <summary>
    ''' Status and message ids of a reply, e.g. "0 V407".
    ''' </summary>
    Public Function StatMsgs(ByVal Reply As Object) As String
        ' Reply is an Object so that the Object replies of CertStatusTests.Om can be passed, which
        ' makes the indexing late-bound. Trim drops the trailing space when there are no message
        ' ids, so a plain success reads "-1".
        Return (Reply(0) & " " & Msgs(Reply(1))).Trim()
    End Function

    Public Function CertQueue(ByVal Mnu As String, ByVal Key As String) As String
        ' The delete tests expect Nothing here once the queue entry is gone.
        Return CStr(Scalar("SELECT UnAuthID FROM FRW_tUnAuth WHERE MnuID = @p0 AND ScrMVal = @p1", Mnu, Key))
    End Function

End Module

''' <summary>
''' Certificate cancellation through OM_CertCancel: menu CRC01 saves without a checker, CRC02 with one.
''' </summary>
Public Class CertCancelTests

    Private Function C(ByVal Tag As String, ByVal Mnu As String, ByVal Rcpt As String, Optional ByVal Usr As String = "MAKER", Optional ByVal Hdu As String = "",
                       Optional ByVal Reason As String = "LOST", Optional ByVal Chq As String = "", Optional ByVal Acct As String = "T7001") As String
        ' ReceiptNo, Reason and Remarks go with the DEP_tInstrCancDetl fields, while PrdID,
        ' AcctID, ChqNo and opbrid form the second group. Acct defaults to T7001, the account
        ' NewCertRcpt issues to, so any other Acct names an account that does not hold the
        ' receipt.
        Return Xml(Tag, Mnu, Usr, "DEP_tInstrCancDetl", "BrID=001;InvType=certificate;ReceiptNo=" & Rcpt & ";Reason=" & Reason & ";Remarks=", Hdu,
                   "PrdID=FD01;AcctID=" & Acct & ";ChqNo=" & Chq & ";opbrid=")
    End Function

    ''' <summary>
    ''' Columns of the cancellation of receipt Rcpt (c) and of the receipt (r), joined by "|".
    ''' </summary>
    Private Function Canc(ByVal Rcpt As String, ByVal strCols As String) As String
        ' Starts from the register and LEFT JOINs the cancellation, and CONCAT_WS skips NULLs.
        ' With no cancellation only the receipt's columns remain, so "c.Approve, r.Cancelled" then
        ' reads just "N".
        Return CStr(Scalar("SELECT CONCAT_WS('|', " & strCols & ") FROM DEP_tRcptRegister r LEFT JOIN DEP_tInstrCancDetl c ON r.BrID = c.BrID AND r.DocType = c.InvType " &
                           "AND r.RcptNo = c.ReceiptNo WHERE r.BrID = '001' AND r.DocType = 'certificate' AND r.RcptNo = @p0", Rcpt))
    End Function

    Private Function Om() As OM_CertCancel
        ' Each job runs on a new OM_CertCancel, so anything one job leaves for the next must be in
        ' the database.
        Return New OM_CertCancel()
    End Function

    <Fact>
    Public Sub InitPage_SetsBranches()
        Dim Reply As String = Om.FnInitPage(C("N", "CRC01", ""))(1)
        ' Both opbrid and BrID are sent empty and come back as 001.
        Assert.Equal({"001", "001"}, {Val(Reply, "opbrid"), Val(Reply, "BrID")})
    End Sub

    <Fact>
    Public Sub NewKey_ValidReceiptPasses_UnknownRefusedV407_CancelledV340()
        Dim Rcpt As String = NewCertRcpt()
        ' A receipt in the register passes with -1 and no message ids. Receipt 0 was never issued
        ' and answers V407, and once cancelled the same receipt answers V340.
        Assert.Equal("-1", StatMsgs(Om.FnFetchFrmDB(C("N", "CRC01", Rcpt))))
        Assert.Equal("0 V407", StatMsgs(Om.FnFetchFrmDB(C("N", "CRC01", "0"))))
        Om.FnSetToDB(C("NC", "CRC01", Rcpt), False)
        Assert.Equal("0 V340", StatMsgs(Om.FnFetchFrmDB(C("N", "CRC01", Rcpt))))
    End Sub

    <Fact>
    Public Sub SaveNew_NoChecker_CancelsReceipt_ThenModifyViewHistory()
        Dim Rcpt As String = NewCertRcpt()
        ' Chq is built from the receipt number so no other cancellation holds the same cheque
        ' number. The duplicate-cheque test shows a second use is refused with V340.
        Assert.Equal("-1 P006", StatMsgs(Om.FnSetToDB(C("NC", "CRC01", Rcpt, Chq:="Q" & Rcpt), False)))
        ' Without a checker the cancellation is approved at once with LstApprvdBy Auto, and the
        ' receipt is flagged cancelled.
        Assert.Equal("Y|Auto|T7001|Y", Canc(Rcpt, "c.Approve, c.LstApprvdBy, c.AcctID, r.Cancelled"))
        ' The screen field ChqNo is filled from the stored cheque number, which the table keeps as
        ' CancelChkNo.
        Assert.Equal("Q" & Rcpt, Val(Om.FnFetchFrmDB(C("M", "CRC01", Rcpt, Reason:=""))(1), "ChqNo"))
        Assert.Equal("-1 P001", StatMsgs(Om.FnSetToDB(C("MC", "CRC01", Rcpt, Reason:="TORN", Chq:="R" & Rcpt), False)))
        Assert.Equal("TORN|R" & Rcpt & "|Y|N", Canc(Rcpt, "c.Reason, c.CancelChkNo, c.Approve, c.SendToEdit"))
        Assert.Equal("TORN", Val(Om.FnFetchFrmDB(C("V", "CRC01", Rcpt, Reason:=""))(1), "Reason"))
        ' Takes the latest history row of this receipt, which the modify wrote. Fetched with H, it
        ' shows the reason from before (LOST) with status Authorised.
        Dim Hist As String = CStr(Scalar("SELECT MAX(HistID) FROM DEP_tInstrCancDetl_H WHERE BrID = '001' AND ReceiptNo = @p0", Rcpt))
        Dim Reply() As String = Om.FnFetchFrmDB(C("H", "CRC01", Rcpt, Hdu:=Hist))
        Assert.Equal({"-1", "LOST", "Authorised"}, {Reply(0), Val(Reply(1), "Reason"), Val(Reply(1), "EVRECSTATUS")})
    End Sub

    <Fact>
    Public Sub Save_ReceiptOfAnotherAccountV407_CancelledV340_ModifyOfAnotherAccountV017()
        Dim Rcpt As String = NewCertRcpt()
        ' The receipt is issued to T7001 but the request names T7002. It is refused with V407, no
        ' cancellation row is written and the receipt stays valid.
        Assert.Equal("0 V407", StatMsgs(Om.FnSetToDB(C("NC", "CRC01", Rcpt, Acct:="T7002"), False)))
        Assert.Equal("N", Canc(Rcpt, "c.Approve, r.Cancelled"))
        Om.FnSetToDB(C("NC", "CRC01", Rcpt, Chq:="Q" & Rcpt), False)
        ' A fresh receipt sent with the cheque number of the cancellation just saved is refused
        ' with V340.
        Assert.Equal("0 V340", StatMsgs(Om.FnSetToDB(C("NC", "CRC01", NewCertRcpt(), Chq:="Q" & Rcpt), False)))
        ' Modifying the cancellation while naming T7002 instead of its own account answers V017.
        Assert.Equal("0 V017", StatMsgs(Om.FnSetToDB(C("MC", "CRC01", Rcpt, Acct:="T7002"), False)))
    End Sub

    <Fact>
    Public Sub Drafts_SaveLoadUpdateConfirm()
        Dim Rcpt As String = NewCertRcpt()
        ' NF keeps the entry as a draft (P005) without cancelling anything. G loads it, GF updates
        ' it, and GC confirms it as a normal new save (P006) and removes the draft.
        Assert.Equal("-1 P005", StatMsgs(Om.FnSetToDB(C("NF", "CRC01", Rcpt, Reason:="DRAFT"), False)))
        Dim Draft As String = LastDraft()
        Assert.Equal("DRAFT", Val(Om.FnFetchFrmDB(C("G", "CRC01", Rcpt, Hdu:=Draft, Reason:=""))(1), "Reason"))
        Assert.Equal("-1 P005", StatMsgs(Om.FnSetToDB(C("GF", "CRC01", Rcpt, Hdu:=Draft, Reason:="DRAFT2"), False)))
        Assert.Equal("-1 P006", StatMsgs(Om.FnSetToDB(C("GC", "CRC01", Rcpt, Hdu:=Draft, Reason:="DRAFT2"), False)))
        Assert.Equal("DRAFT2|Y", Canc(Rcpt, "c.Reason, r.Cancelled"))
        Assert.Null(Scalar("SELECT 1 FROM FRW_tDraft WHERE DraftID = @p0", Draft))
    End Sub

    <Fact>
    Public Sub Checker_PendingCancelsOnlyWhenApproved_ModifyWaitsForApproval_Reject()
        Dim Rcpt As String = NewCertRcpt(), Key As String = "001|certificate|" & Rcpt
        Om.FnSetToDB(C("NC", "CRC02", Rcpt), False)
        ' On CRC02 the cancellation waits unapproved with SendToEdit Y, and the receipt stays
        ' valid until approval.
        Assert.Equal("N|Y|N", Canc(Rcpt, "c.Approve, c.SendToEdit, r.Cancelled"))
        ' The positional arguments are CHECKER as user, the queue entry's UnAuthID as Hdu and an
        ' empty reason.
        Dim Reply() As String = Om.FnFetchFrmDB(C("U", "CRC02", Rcpt, "CHECKER", CertQueue("CRC02", Key), ""))
        ' The pending entry shows its reason, status Pending authorisation and evRecModifiedStatus
        ' Y.
        Assert.Equal({"LOST", "Pending authorisation", "Y"}, {Val(Reply(1), "Reason"), Val(Reply(1), "EVRECSTATUS"), Val(Reply(1), "evRecModifiedStatus")})
        Assert.Equal("-1 P003", StatMsgs(Om.FnSetToDB(C("A", "CRC02", Rcpt, "CHECKER"), False)))
        Assert.Equal("Y|CHECKER|Y", Canc(Rcpt, "c.Approve, c.LstApprvdBy, r.Cancelled"))
        ' A modify on the approved cancellation changes only SendToEdit in the stored row. The new
        ' reason and cheque are applied when the checker approves.
        Om.FnSetToDB(C("MC", "CRC02", Rcpt, Reason:="STOLEN", Chq:="S" & Rcpt), False)
        Assert.Equal("LOST|Y|Y", Canc(Rcpt, "c.Reason, c.Approve, c.SendToEdit"))
        Assert.Equal("-1 P003", StatMsgs(Om.FnSetToDB(C("A", "CRC02", Rcpt, "CHECKER"), False)))
        Assert.Equal("STOLEN|S" & Rcpt & "|Y|N", Canc(Rcpt, "c.Reason, c.CancelChkNo, c.Approve, c.SendToEdit"))
        Om.FnSetToDB(C("MC", "CRC02", Rcpt, Reason:="TORN"), False)
        ' Rejecting a pending modify keeps the approved values and clears SendToEdit.
        Assert.Equal("-1 P004", StatMsgs(Om.FnSetToDB(C("R", "CRC02", Rcpt, "CHECKER"), False)))
        Assert.Equal("STOLEN|Y|N", Canc(Rcpt, "c.Reason, c.Approve, c.SendToEdit"))
        Rcpt = NewCertRcpt()
        Om.FnSetToDB(C("NC", "CRC02", Rcpt), False)
        ' Rejecting a pending new cancellation sets Reject and clears SendToEdit, and the receipt
        ' is never cancelled.
        Assert.Equal("-1 P004", StatMsgs(Om.FnSetToDB(C("R", "CRC02", Rcpt, "CHECKER"), False)))
        Assert.Equal("Y|N|N", Canc(Rcpt, "c.Reject, c.SendToEdit, r.Cancelled"))
    End Sub

    <Fact>
    Public Sub Approve_OwnEntryP007_RejectedPrc008_NothingPendingP014_RejectNothingPending_RefusedWithZero()
        Dim Rcpt As String = NewCertRcpt()
        Om.FnSetToDB(C("NC", "CRC02", Rcpt), False)
        ' The maker approving their own entry gets P007.
        Assert.Equal("0 P007", StatMsgs(Om.FnSetToDB(C("A", "CRC02", Rcpt), False)))
        Om.FnSetToDB(C("R", "CRC02", Rcpt, "CHECKER"), False)
        ' After a reject, approval answers Prc008, and a receipt with nothing pending answers
        ' P014. None of these refusals writes anything, as the next assertion checks.
        Assert.Equal("0 Prc008", StatMsgs(Om.FnSetToDB(C("A", "CRC02", Rcpt, "CHECKER"), False)))
        Assert.Equal("0 P014", StatMsgs(Om.FnSetToDB(C("A", "CRC02", NewCertRcpt(), "CHECKER"), False)))
        Assert.Equal("N|Y|N", Canc(Rcpt, "c.Approve, c.Reject, r.Cancelled"))
        Rcpt = NewCertRcpt()
        Om.FnSetToDB(C("NC", "CRC01", Rcpt), False)
        ' The cancellation saved on CRC01 is already approved, so rejecting it on CRC02 answers
        ' Err001 and leaves it and the receipt as they were.
        Assert.Equal("0 Err001", StatMsgs(Om.FnSetToDB(C("R", "CRC02", Rcpt, "CHECKER"), False)))
        Assert.Equal("Y|N|Y", Canc(Rcpt, "c.Approve, c.Reject, r.Cancelled"))
    End Sub

    <Fact>
    Public Sub Delete_RemovesCancellationAndQueueEntry_ReceiptValidAgain()
        Dim Rcpt As String = NewCertRcpt()
        Om.FnSetToDB(C("NC", "CRC01", Rcpt), False)
        ' Deleting removes the cancellation row, so the receipt reads as not cancelled again.
        Assert.Equal("-1 P002", StatMsgs(Om.FnDeleteFrmDB(C("D", "CRC01", Rcpt))))
        Assert.Equal("N", Canc(Rcpt, "c.Approve, r.Cancelled"))
        Om.FnSetToDB(C("NC", "CRC02", Rcpt), False)
        ' Deleting a pending cancellation also removes its queue entry, which is keyed as
        ' branch|type|receipt.
        Om.FnDeleteFrmDB(C("D", "CRC02", Rcpt))
        Assert.Null(CertQueue("CRC02", "001|certificate|" & Rcpt))
        ' With nothing left to delete, the answer is V017.
        Assert.Equal("0 V017", StatMsgs(Om.FnDeleteFrmDB(C("D", "CRC01", Rcpt))))
    End Sub

    <Fact>
    Public Sub List_DocumentTypesOfTheRegister()
        NewCertRcpt()
        ' NewCertRcpt ensures the register holds at least one certificate receipt, so the InvType
        ' list has a certificate entry.
        Assert.Equal("certificate", Val(Om.FnRtnListItem("InvType", C("N", "CRC01", "")), "Value"))
    End Sub

End Class

''' <summary>
''' Duplicate certificates through OM_DupCertissue (menus DUP01 without, DUP02 with a checker) and
''' the same jobs through OM_PREmeturetitycalcualtion (PMC01, PMC02), which keeps its certificates in
''' DEP_tPreMatCertDetl.
''' </summary>
Public Class CertStatusTests

    Private Shared Function Tbl(ByVal Scr As String) As String
        ' Any Scr other than DUP maps to DEP_tPreMatCertDetl, so the Theory data must be DUP or
        ' PMC.
        Return If(Scr = "DUP", "DEP_tDupCertDetl", "DEP_tPreMatCertDetl")
    End Function

    Private Function Om(ByVal Scr As String) As Object
        ' CObj gives the If a common type, Object. Every call on the result is late-bound, and
        ' both screens are driven through the same FnInitPage, FnFetchFrmDB, FnSetToDB,
        ' FnDeleteFrmDB and FnRtnListItem names.
        Return If(Scr = "DUP", CObj(New OM_DupCertissue()), New OM_PREmeturetitycalcualtion())
    End Function

    Private Function D(ByVal Tag As String, ByVal Mnu As String, ByVal ID As String, Optional ByVal Rcpt As String = "", Optional ByVal Usr As String = "MAKER",
                       Optional ByVal Hdu As String = "", Optional ByVal Courier As String = "Post", Optional ByVal Acct As String = "T7001") As String
        ' ReceiptID is the certificate's own id and ReceiptNo the receipt it duplicates. TXTReson
        ' gets Lost only when Rcpt is given, so requests without a receipt number carry no reason.
        ' Both screens are sent DEP_tDupCertDetl as the table name, though PMC rows are read from
        ' DEP_tPreMatCertDetl.
        Return Xml(Tag, Mnu, Usr, "DEP_tDupCertDetl", "BrID=001;PrdID=FD01;AcctID=" & Acct & ";ReceiptID=" & ID & ";ReceiptNo=" & Rcpt &
                   ";CertType=certificate;CertIssDt=01-12-2026;TXTCorearName=" & Courier & ";TXTReson=" & If(Rcpt = "", "", "Lost") & ";TTDUndeliverdt=", Hdu, "opbrid=;Busnsdate=")
    End Function

    Private Function Cert(ByVal Scr As String, ByVal ID As String, ByVal strCols As String) As String
        ' Returns Nothing when no row matches, as the delete test expects.
        Return CStr(Scalar("SELECT CONCAT_WS('|', " & strCols & ") FROM " & Tbl(Scr) & " WHERE BrID = '001' AND AcctID = 'T7001' AND ReceiptID = @p0", ID))
    End Function

    ''' <summary>
    ''' Saves a new duplicate of receipt Rcpt (NC) with no ReceiptID on Scr's menu Mnu, returns the id drawn.
    ''' </summary>
    Private Function NewDup(ByVal Scr As String, ByVal Mnu As String, ByVal Rcpt As String) As String
        ' Scr & Mnu forms the menu id; for example DUP and 02 give DUP02. The id is drawn by the
        ' save and read from the reply's ReceiptID.
        Dim Reply() As String = Om(Scr).FnSetToDB(D("NC", Scr & Mnu, "", Rcpt), False)
        Assert.Equal("-1 P010", StatMsgs(Reply))
        Return Val(Reply(1), "ReceiptID")
    End Function

    <Theory, InlineData("DUP"), InlineData("PMC")>
    Public Sub InitPage_SetsBranchAndBusinessDate(ByVal Scr As String)
        Dim Reply As String = Om(Scr).FnInitPage(D("N", Scr & "01", ""))(1)
        ' The request sends Busnsdate empty, so the business date comes from the screen.
        Assert.Equal({"001", "15-12-2026", "001"}, {Val(Reply, "opbrid"), Val(Reply, "Busnsdate"), Val(Reply, "BrID")})
    End Sub

    <Theory, InlineData("DUP"), InlineData("PMC")>
    Public Sub New_DefaultsFromLatestCertificateAndNextReceiptID_NoCertificateV850_UnknownAccountV002(ByVal Scr As String)
        Dim Rcpt As String = NewCertRcpt()
        ' Fetching new with no ReceiptID fills ReceiptNo with the certificate receipt just issued
        ' to the account, along with its issue date.
        Dim Reply() As String = Om(Scr).FnFetchFrmDB(D("N", Scr & "01", "", Courier:=""))
        ' This is read after the fetch and is still one ahead of the sequence's current value, so
        ' the fetch shows the next id without drawing it.
        Dim NextID As Long = CLng(Scalar("SELECT CurrVal + 1 FROM FRW_tSequence WHERE Purpose = 'ReceiptID'"))
        Assert.Equal({"-1", Rcpt, NextID.ToString(), "01-12-2026"}, {Reply(0), Val(Reply(1), "ReceiptNo"), Val(Reply(1), "ReceiptID"), Val(Reply(1), "CertIssDt")})
        Scalar("REPLACE INTO DEP_tDepAcctMst (BrID, PrdID, AcctID, Approve) VALUES ('001', 'FD01', 'T7002', 'Y')")
        ' T7002 exists but holds no certificate receipt, giving V850; T7009 is not in
        ' DEP_tDepAcctMst, giving V002.
        Assert.Equal("0 V850", StatMsgs(Om(Scr).FnFetchFrmDB(D("N", Scr & "01", "", Acct:="T7002"))))
        Assert.Equal("0 V002", StatMsgs(Om(Scr).FnFetchFrmDB(D("N", Scr & "01", "", Acct:="T7009"))))
    End Sub

    <Theory, InlineData("DUP"), InlineData("PMC")>
    Public Sub SaveNew_NoChecker_NumberFromSequence_ThenModifyViewHistory(ByVal Scr As String)
        Dim Rcpt As String = NewCertRcpt()
        Dim ID As String = NewDup(Scr, "01", Rcpt)
        ' The certificate is approved at once with LstApprvdBy AUTO, in capitals unlike the
        ' cancellation screen's Auto.
        Assert.Equal(Rcpt & "|Post|Y|AUTO", Cert(Scr, ID, "ReceiptNo, TXTCorearName, Approve, LstApprvdBy"))
        Assert.Equal("Post", Val(Om(Scr).FnFetchFrmDB(D("M", Scr & "01", ID, Courier:=""))(1), "TXTCorearName"))
        Assert.Equal("-1 P001", StatMsgs(Om(Scr).FnSetToDB(D("MC", Scr & "01", ID, Rcpt, Courier:="Hand"), False)))
        Assert.Equal("Hand", Val(Om(Scr).FnFetchFrmDB(D("V", Scr & "01", ID, Courier:=""))(1), "TXTCorearName"))
        ' Takes the latest history row, which the modify wrote; the H fetch shows the courier from
        ' before.
        Dim Hist As String = CStr(Scalar("SELECT MAX(HistID) FROM " & Tbl(Scr) & "_H WHERE ReceiptID = @p0", ID))
        Assert.Equal("Post", Val(Om(Scr).FnFetchFrmDB(D("H", Scr & "01", ID, Hdu:=Hist, Courier:=""))(1), "TXTCorearName"))
        ' No certificate has ReceiptID X, so the answer is P019.
        Assert.Equal("0 P019", StatMsgs(Om(Scr).FnFetchFrmDB(D("V", Scr & "01", "X"))))
    End Sub

    <Theory, InlineData("DUP"), InlineData("PMC")>
    Public Sub SaveNew_ReceiptNotOfAccountV407_NoReasonV711(ByVal Scr As String)
        ' Receipt 0 was never issued, so the answer is V407.
        Assert.Equal("0 V407", StatMsgs(Om(Scr).FnSetToDB(D("NC", Scr & "01", "", "0"), False)))
        ' Replace strips Lost from the request text, its only occurrence since the courier is
        ' Post. That leaves a receipt with no reason, refused with V711.
        Assert.Equal("0 V711", StatMsgs(Om(Scr).FnSetToDB(D("NC", Scr & "01", "", NewCertRcpt()).Replace("Lost", ""), False)))
    End Sub

    <Theory, InlineData("DUP"), InlineData("PMC")>
    Public Sub Drafts_SaveLoadUpdateConfirm(ByVal Scr As String)
        Dim Rcpt As String = NewCertRcpt()
        Assert.Equal("-1 P005", StatMsgs(Om(Scr).FnSetToDB(D("NF", Scr & "01", "", Rcpt, Courier:="Draft"), False)))
        Dim Draft As String = LastDraft()
        Assert.Equal("Draft", Val(Om(Scr).FnFetchFrmDB(D("G", Scr & "01", "", Hdu:=Draft, Courier:=""))(1), "TXTCorearName"))
        Assert.Equal("-1 P005", StatMsgs(Om(Scr).FnSetToDB(D("GF", Scr & "01", "", Rcpt, Hdu:=Draft, Courier:="Draft2"), False)))
        Dim Reply() As String = Om(Scr).FnSetToDB(D("GC", Scr & "01", "", Rcpt, Hdu:=Draft, Courier:="Draft2"), False)
        ' The confirm draws the ReceiptID and returns it in the reply.
        Assert.Equal("Draft2|Y", Cert(Scr, Val(Reply(1), "ReceiptID"), "TXTCorearName, Approve"))
        Assert.Null(Scalar("SELECT 1 FROM FRW_tDraft WHERE DraftID = @p0", Draft))
    End Sub

    <Theory, InlineData("DUP"), InlineData("PMC")>
    Public Sub Checker_PendingLoadApprove_ModifyAppliedAtApproval_Reject(ByVal Scr As String)
        Dim Rcpt As String = NewCertRcpt(), Mnu As String = Scr & "02"
        ' This screen keys its queue entries by branch, product, account and ReceiptID joined by
        ' |.
        Dim ID As String = NewDup(Scr, "02", Rcpt), Key As String = "001|FD01|T7001|" & ID
        Assert.Equal("N|Y", Cert(Scr, ID, "Approve, SendToEdit"))
        Dim Reply() As String = Om(Scr).FnFetchFrmDB(D("U", Mnu, ID, Usr:="CHECKER", Hdu:=CertQueue(Mnu, Key)))
        Assert.Equal({"Post", "Pending authorisation"}, {Val(Reply(1), "TXTCorearName"), Val(Reply(1), "EVRECSTATUS")})
        Assert.Equal("-1 P003", StatMsgs(Om(Scr).FnSetToDB(D("A", Mnu, ID, Usr:="CHECKER"), False)))
        Assert.Equal("Y|N|CHECKER", Cert(Scr, ID, "Approve, SendToEdit, LstApprvdBy"))
        Om(Scr).FnSetToDB(D("MC", Mnu, ID, Rcpt, Courier:="Hand"), False)
        ' The pending modify leaves the stored courier at Post with SendToEdit Y, while a modify
        ' fetch already shows Hand.
        Assert.Equal("Post|Y", Cert(Scr, ID, "TXTCorearName, SendToEdit"))
        Assert.Equal("Hand", Val(Om(Scr).FnFetchFrmDB(D("M", Mnu, ID, Courier:=""))(1), "TXTCorearName"))
        Om(Scr).FnSetToDB(D("A", Mnu, ID, Usr:="CHECKER"), False)
        ' Approval applies the change and clears SendToEdit.
        Assert.Equal("Hand|N", Cert(Scr, ID, "TXTCorearName, SendToEdit"))
        ID = NewDup(Scr, "02", Rcpt)
        Assert.Equal("-1 P004", StatMsgs(Om(Scr).FnSetToDB(D("R", Mnu, ID, Rcpt, Usr:="CHECKER"), False)))
        ' A rejected new certificate stays unapproved with Reject Y.
        Assert.Equal("N|Y|N", Cert(Scr, ID, "Approve, Reject, SendToEdit"))
    End Sub

    <Theory, InlineData("DUP"), InlineData("PMC")>
    Public Sub Approve_OwnEntryP007_RejectedPrc008_NothingPendingP014_ModifyOfNoCertificate_RefusedWithZero(ByVal Scr As String)
        Dim Rcpt As String = NewCertRcpt(), Mnu As String = Scr & "02"
        Dim ID As String = NewDup(Scr, "02", Rcpt)
        ' The answers are P007 for the maker's own entry, Prc008 after the reject and P014 for an
        ' id with nothing pending. The row stays rejected throughout.
        Assert.Equal("0 P007", StatMsgs(Om(Scr).FnSetToDB(D("A", Mnu, ID), False)))
        Om(Scr).FnSetToDB(D("R", Mnu, ID, Rcpt, Usr:="CHECKER"), False)
        Assert.Equal("0 Prc008", StatMsgs(Om(Scr).FnSetToDB(D("A", Mnu, ID, Usr:="CHECKER"), False)))
        Assert.Equal("0 P014", StatMsgs(Om(Scr).FnSetToDB(D("A", Mnu, "X", Usr:="CHECKER"), False)))
        Assert.Equal("N|Y", Cert(Scr, ID, "Approve, Reject"))
        ' Modifying id X, which has no certificate, on the no-checker menu answers Err001.
        Assert.Equal("0 Err001", StatMsgs(Om(Scr).FnSetToDB(D("MC", Scr & "01", "X", Rcpt), False)))
    End Sub

    <Theory, InlineData("DUP"), InlineData("PMC")>
    Public Sub Delete_RemovesCertificateAndQueueEntry_UnknownV017(ByVal Scr As String)
        Dim ID As String = NewDup(Scr, "02", NewCertRcpt())
        ' Deleting the pending certificate removes its row and its queue entry, so a second delete
        ' answers V017.
        Assert.Equal("-1 P002", StatMsgs(Om(Scr).FnDeleteFrmDB(D("D", Scr & "02", ID))))
        Assert.Null(Cert(Scr, ID, "Approve"))
        Assert.Null(CertQueue(Scr & "02", "001|FD01|T7001|" & ID))
        Assert.Equal("0 V017", StatMsgs(Om(Scr).FnDeleteFrmDB(D("D", Scr & "02", ID))))
    End Sub

    <Theory, InlineData("DUP"), InlineData("PMC")>
    Public Sub List_CertificateTypes(ByVal Scr As String)
        NewCertRcpt()
        ' The CertType list reads certificate as its Value once a certificate receipt exists.
        Assert.Equal("certificate", Val(Om(Scr).FnRtnListItem("CertType", D("N", Scr & "01", "")), "Value"))
    End Sub

End Class
