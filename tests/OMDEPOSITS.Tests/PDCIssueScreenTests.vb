Imports OM_DEPOSITS.OM_Deposits

''' <summary>
''' The post-dated cheque screen's jobs through OM_PDC_IssueScreen. Menu PDC01 saves without a
''' checker, PDC02 with one. Each test registers cheques on an account of its own (the account,
''' its product and the MICR code are rows of other modules, inserted here).
''' </summary>
Public Class PDCIssueScreenTests

    ''' <summary>
    ''' {0} is the account, {1} the receipt number and {2} the first cheque date. Cheque numbers
    ''' 100001 to 100006 give six cheques of 500, one a month. From 15-01-2027 the sixth, 100006,
    ''' falls on 15-06-2027.
    ''' </summary>
    Private Const Fields As String = "BrID=001;PrdID=RDPDC;AcctID={0};PDCReceiptRefNo={1};PDCReceiptDt=15-12-2026;ChequeStatus=PENDING;ChequeDt={2};" &
        "Amount=500;FromChequeNo=100001;ToChequeNo=100006;BankName=State Bank;DraweeBranch=Fort;AssetCode="

    ''' <summary>
    ''' xUnit creates a new class instance for each test, so each test gets a fresh account of "P"
    ''' plus 12 hex digits.
    ''' </summary>
    Private ReadOnly Acct As String = "P" & Guid.NewGuid().ToString("N").Substring(0, 12)

    Public Sub New()
        ' REPLACE INTO resets the shared product and MICR rows to these values for every test.
        ' That undoes the PDCAllowed = 'N' set in the V601 test. The account row is a plain INSERT
        ' because Acct is new each time.
        Scalar("REPLACE INTO SAM_tProductMst (PrdID, PrdDesc, PDCAllowed, Approve) VALUES ('RDPDC', 'Recurring deposit', 'Y', 'Y')")
        Scalar("REPLACE INTO SAM_tMICRMst VALUES ('400002001', 'State Bank', 'Fort, Mumbai')")
        Scalar("INSERT INTO DEP_tDepAcctMst (BrID, PrdID, AcctID, Approve) VALUES ('001', 'RDPDC', @p0, 'Y')", Acct)
    End Sub

    ''' <summary>
    ''' A request for six monthly cheques of 500 on the test's account from ChqDt.
    ''' </summary>
    Private Function PXml(ByVal Tag As String, ByVal Mnu As String, Optional ByVal Ref As String = "", Optional ByVal ChqDt As String = "15-01-2027",
                          Optional ByVal Hdu As String = "", Optional ByVal Usr As String = "MAKER", Optional ByVal AcctID As String = Nothing) As String
        ' AcctID Nothing means the test's own account. The Replace adds evLogTime and evPrdID just
        ' before evLogDt, so the generated XML must contain an "<evLogDt>" tag. The MICR grid
        ' always carries 400002001 of type PDC.
        Return Xml(Tag, Mnu, Usr, "SAM_tPDC", String.Format(Fields, If(AcctID, Acct), Ref, ChqDt), Hdu, "Multi_Bank=N;Details_GrdXml=;BankDetails_GrdXml=",
            Tbl("SAM_tMICRTEST", "MICRNO=400002001;MICR_TYPE=PDC")).Replace("<evLogDt>", "<evLogTime>10:00</evLogTime><evPrdID>RDPDC</evPrdID><evLogDt>")
    End Function

    ''' <summary>
    ''' Saves a receipt (NC) on Mnu under the number that N shows, and returns that number.
    ''' </summary>
    Private Function NewRcpt(ByVal Mnu As String) As String
        ' Takes the receipt number from the N preview and saves under it. Callers on PDC02 then
        ' find the receipt pending.
        Dim Ref As String = Val(New OM_PDC_IssueScreen().FnFetchFrmDB(PXml("N", Mnu))(1), "PDCReceiptRefNo")
        Assert.Equal("-1", New OM_PDC_IssueScreen().FnSetToDB(PXml("NC", Mnu, Ref), False)(0))
        Return Ref
    End Function

    Private Function Rcpt(ByVal Ref As String, ByVal Cols As String) As Object
        ' Joins the chosen columns of the account's receipt with "|". It gives a null result when
        ' no such receipt exists, which the refused-save test relies on.
        Return Scalar("SELECT CONCAT_WS('|', " & Cols & ") FROM SAM_tPDC WHERE AcctID = @p0 AND PDCReceiptRefNo = @p1", Acct, Ref)
    End Function

    Private Function QueueID(ByVal Ref As String) As String
        ' Queue entries of PDC02 are keyed "account|receipt"; the result is Nothing when none is
        ' queued.
        Return CStr(Scalar("SELECT UnAuthID FROM FRW_tUnAuth WHERE MnuID = 'PDC02' AND ScrMVal = @p0", Acct & "|" & Ref))
    End Function

    Private Function Grid(ByVal Reply As String, ByVal Name As String) As XElement
        ' Parses the XML text of one grid field of the reply.
        Return XElement.Parse(Val(Reply, Name))
    End Function

    <Fact>
    Public Sub InitPage_FillsBranchProductDateAndStatus()
        Dim Reply As String = New OM_PDC_IssueScreen().FnInitPage(PXml("N", "PDC01"))(1)
        Assert.Equal({"RDPDC", "15-12-2026", "PENDING", "PDC"}, {Val(Reply, "PrdID"), Val(Reply, "PDCReceiptDt"), Val(Reply, "ChequeStatus"), Val(Reply, "MICR_TYPE")})
    End Sub

    <Fact>
    Public Sub FetchNew_PreviewsNumberAndBuildsMonthlyCheques()
        Dim Reply() As String = New OM_PDC_IssueScreen().FnFetchFrmDB(PXml("N", "PDC01"))
        ' The preview must equal the PDCIssue sequence's current value + 1, read after the fetch,
        ' so the preview does not use up the number.
        Assert.Equal(CLng(Scalar("SELECT CurrVal + 1 FROM FRW_tSequence WHERE Purpose = 'PDCIssue'")), CLng(Val(Reply(1), "PDCReceiptRefNo")))
        Dim Chqs = Grid(Reply(1), "Details_GrdXml").Elements("ITEMDET").ToList()
        ' Count and the sixth cheque's number, date and bank, from the worked example of Fields.
        Assert.Equal({"6", "100006", "15-06-2027", "State Bank"}, {CStr(Chqs.Count), Chqs(5).@ChequeNo, Chqs(5).@ChequeDt, Chqs(5).@BankName})
    End Sub

    <Fact>
    Public Sub FetchNew_AccountUnknownOrProductWithoutPDC_RefusedV601()
        ' An account with no row is refused with V601. So is the test account once its product no
        ' longer allows PDC.
        Assert.Equal("V601", Msgs(New OM_PDC_IssueScreen().FnFetchFrmDB(PXml("N", "PDC01", AcctID:="NOSUCH"))(1)))
        Scalar("UPDATE SAM_tProductMst SET PDCAllowed = 'N' WHERE PrdID = 'RDPDC'")
        Dim Reply() As String = New OM_PDC_IssueScreen().FnFetchFrmDB(PXml("N", "PDC01"))
        Assert.Equal({"0", "V601"}, {Reply(0), Msgs(Reply(1))})
    End Sub

    <Fact>
    Public Sub SaveNew_WithoutChecker_SavesApprovedWithCheques()
        Dim Ref As String = NewRcpt("PDC01")
        Assert.Equal("Y|MAKER", Rcpt(Ref, "Approve, ApprvdBy"))
        ' One SAM_tPDCDetl row per cheque, six in all. The count comes back as a Long.
        Assert.Equal(6L, Scalar("SELECT COUNT(*) FROM SAM_tPDCDetl WHERE AcctID = @p0 AND PDCReceiptRefNo = @p1", Acct, Ref))
        Assert.Null(QueueID(Ref))
    End Sub

    <Fact>
    Public Sub SaveNew_WithChecker_SavesPendingAndQueues()
        Dim Ref As String = NewRcpt("PDC02")
        Assert.Equal("N|Y", Rcpt(Ref, "Approve, SendToEdit"))
        Assert.NotNull(QueueID(Ref))
    End Sub

    <Fact>
    Public Sub SaveNew_ChequeBeyondSixMonths_RefusedV007()
        Dim Ref As String = Val(New OM_PDC_IssueScreen().FnFetchFrmDB(PXml("N", "PDC01"))(1), "PDCReceiptRefNo")
        ' Starting on 15-02-2027 moves the sixth cheque to 15-07-2027. The save is expected to be
        ' refused with V007 and to store no receipt.
        Dim Reply() As String = New OM_PDC_IssueScreen().FnSetToDB(PXml("NC", "PDC01", Ref, "15-02-2027"), False)
        Assert.Equal({"0", "V007"}, {Reply(0), Msgs(Reply(1))})
        Assert.Null(Rcpt(Ref, "Approve"))
    End Sub

    <Fact>
    Public Sub View_ShowsBankAndCheques()
        Dim Reply() As String = New OM_PDC_IssueScreen().FnFetchFrmDB(PXml("V", "PDC01", NewRcpt("PDC01")))
        ' View returns the bank grid with the MICR code and all six cheques. An unknown receipt
        ' number gives P019.
        Assert.Equal("400002001", Grid(Reply(1), "BankDetails_GrdXml").Element("ITEMDET").@MICRNO)
        Assert.Equal(6, Grid(Reply(1), "Details_GrdXml").Elements("ITEMDET").Count())
        Assert.Equal("P019", Msgs(New OM_PDC_IssueScreen().FnFetchFrmDB(PXml("V", "PDC01", "999999"))(1)))
    End Sub

    <Fact>
    Public Sub Modify_PendingLoadsCheques_ApprovedRefusedV038()
        ' Modify loads a pending (PDC02) receipt but is refused with V038 for one already approved
        ' on PDC01.
        Dim Reply() As String = New OM_PDC_IssueScreen().FnFetchFrmDB(PXml("M", "PDC02", NewRcpt("PDC02")))
        Assert.Equal({"-1", "6"}, {Reply(0), CStr(Grid(Reply(1), "Details_GrdXml").Elements("ITEMDET").Count())})
        Reply = New OM_PDC_IssueScreen().FnFetchFrmDB(PXml("M", "PDC01", NewRcpt("PDC01")))
        Assert.Equal({"0", "V038"}, {Reply(0), Msgs(Reply(1))})
    End Sub

    <Fact>
    Public Sub SaveModify_UpdatesChequesQueueAndKeepsHistory()
        Dim Ref As String = NewRcpt("PDC02")
        ' Starting on 15-03-2027 rebuilds the cheques so the last is 15-08-2027. The queue entry
        ' carries the new date, and the history row keeps the old first date for the H fetch.
        Dim Reply() As String = New OM_PDC_IssueScreen().FnSetToDB(PXml("MC", "PDC02", Ref, "15-03-2027"), False)
        Assert.Equal({"-1", "P001"}, {Reply(0), Msgs(Reply(1))})
        Assert.Equal("15-08-2027", CDate(Scalar("SELECT MAX(ChequeDt) FROM SAM_tPDCDetl WHERE AcctID = @p0 AND PDCReceiptRefNo = @p1", Acct, Ref)).ToString("dd-MM-yyyy"))
        Assert.Contains("15-03-2027", CStr(Scalar("SELECT ScrXML FROM FRW_tUnAuth WHERE UnAuthID = @p0", QueueID(Ref))))
        Dim HistID As String = CStr(Scalar("SELECT MAX(HistID) FROM SAM_tPDC_H WHERE AcctID = @p0", Acct))
        Assert.Equal("15-01-2027", Val(New OM_PDC_IssueScreen().FnFetchFrmDB(PXml("H", "PDC02", Ref, Hdu:=HistID))(1), "ChequeDt"))
    End Sub

    <Fact>
    Public Sub Pending_LoadsQueuedReceipt()
        Dim Ref As String = NewRcpt("PDC02")
        ' Positional arguments: no Ref, empty ChqDt, the queue id as Hdu, user CHECKER. The
        ' receipt number comes back from the queued copy.
        Dim Reply() As String = New OM_PDC_IssueScreen().FnFetchFrmDB(PXml("U", "PDC02", "", "", QueueID(Ref), "CHECKER"))
        Assert.Equal({"-1", Ref}, {Reply(0), Val(Reply(1), "PDCReceiptRefNo")})
    End Sub

    <Fact>
    Public Sub Approve_ApprovesReceiptAndRemovesEntry()
        Dim Ref As String = NewRcpt("PDC02")
        Dim Reply() As String = New OM_PDC_IssueScreen().FnSetToDB(PXml("A", "PDC02", Ref, Usr:="CHECKER"), False)
        Assert.Equal({"-1", "P003"}, {Reply(0), Msgs(Reply(1))})
        ' The approver is the checker, while CrtdBy keeps the maker.
        Assert.Equal("Y|N|CHECKER|MAKER", Rcpt(Ref, "Approve, SendToEdit, ApprvdBy, CrtdBy"))
        Assert.Null(QueueID(Ref))
    End Sub

    <Fact>
    Public Sub Approve_ByMakerAfterRejectOrNothingPending_RefusedWithZero()
        Dim Ref As String = NewRcpt("PDC02")
        ' Approval by the default user MAKER is refused with "0 P007". After a reject, the
        ' checker's approval gets V040. Approving a PDC01 receipt, which has nothing queued, gets
        ' P014.
        Assert.Equal("0 P007", StatMsgs(New OM_PDC_IssueScreen().FnSetToDB(PXml("A", "PDC02", Ref), False)))
        Call New OM_PDC_IssueScreen().FnSetToDB(PXml("R", "PDC02", Ref, Usr:="CHECKER"), False)
        Assert.Equal("0 V040", StatMsgs(New OM_PDC_IssueScreen().FnSetToDB(PXml("A", "PDC02", Ref, Usr:="CHECKER"), False)))
        Assert.Equal("0 P014", StatMsgs(New OM_PDC_IssueScreen().FnSetToDB(PXml("A", "PDC02", NewRcpt("PDC01"), Usr:="CHECKER"), False)))
        ' After these refusals the receipt is still rejected and unapproved, and its queue entry
        ' still has status R.
        Assert.Equal("Y|N|R", Rcpt(Ref, "Reject, Approve") & "|" & Scalar("SELECT Status FROM FRW_tUnAuth WHERE UnAuthID = @p0", QueueID(Ref)))
    End Sub

    <Fact>
    Public Sub Reject_MarksReceiptAndEntryRejected()
        Dim Ref As String = NewRcpt("PDC02")
        Dim Reply() As String = New OM_PDC_IssueScreen().FnSetToDB(PXml("R", "PDC02", Ref, Usr:="CHECKER"), False)
        Assert.Equal({"-1", "P004"}, {Reply(0), Msgs(Reply(1))})
        Assert.Equal("Y|N", Rcpt(Ref, "Reject, Approve"))
        Assert.Equal("R", Scalar("SELECT Status FROM FRW_tUnAuth WHERE UnAuthID = @p0", QueueID(Ref)))
    End Sub

    <Fact>
    Public Sub ApprovedReceipt_ChangeAndReject_RefusedLeaveItApproved()
        Dim Ref As String = NewRcpt("PDC01")
        For Each Tag As String In {"MC", "R"}
            ' Both a change and a reject on a receipt approved through PDC01 are refused with
            ' E001. The cheques, flags and history stay as they were.
            Dim Reply() As String = New OM_PDC_IssueScreen().FnSetToDB(PXml(Tag, "PDC02", Ref, "15-03-2027", Usr:="CHECKER"), False)
            Assert.Equal({"0", "E001"}, {Reply(0), Msgs(Reply(1))})
        Next
        Assert.Equal("Y|N|N", Rcpt(Ref, "Approve, Reject, SendToEdit"))
        Assert.Equal("15-06-2027", CDate(Scalar("SELECT MAX(ChequeDt) FROM SAM_tPDCDetl WHERE AcctID = @p0 AND PDCReceiptRefNo = @p1", Acct, Ref)).ToString("dd-MM-yyyy"))
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM SAM_tPDC_H WHERE AcctID = @p0", Acct))
    End Sub

    <Fact>
    Public Sub Delete_RemovesReceiptsOfAccount()
        NewRcpt("PDC01")
        NewRcpt("PDC01")
        ' With no receipt number, delete removes every receipt of the account, both here, along
        ' with their cheques.
        Dim Reply() As String = New OM_PDC_IssueScreen().FnDeleteFrmDB(PXml("D", "PDC01"))
        Assert.Equal({"-1", "P004"}, {Reply(0), Msgs(Reply(1))})
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM SAM_tPDCDetl WHERE AcctID = @p0", Acct))
    End Sub

    <Fact>
    Public Sub MICRChanged_FillsBankAndBranch()
        ' Bank and branch are blanked in the request, so any values in the reply must come from
        ' the MICR lookup.
        Dim Reply() As String = New OM_PDC_IssueScreen().FnCallFrmUIEvent(PXml("N", "PDC01").Replace("State Bank", "").Replace(">Fort<", "><"), "TXTMICRNO", "TextChanged")
        Assert.Equal({"State Bank", "Fort, Mumbai"}, {Val(Reply(1), "BankName"), Val(Reply(1), "DraweeBranch")})
    End Sub

    ''' <summary>
    ''' An unknown MICR code, or none with no bank grid, leaves bank and branch empty; a save under a
    ''' number taken since the preview stores the next one.
    ''' </summary>
    <Fact>
    Public Sub UnknownMICRAndTakenNumber_AnswerWithoutCrash()
        Dim Reply() As String
        ' An unknown code and an empty one both answer status "-1" with bank and branch empty.
        For Each Micr As String In {"999999999", ""}
            Reply = New OM_PDC_IssueScreen().FnCallFrmUIEvent(PXml("N", "PDC01").Replace("400002001", Micr), "TXTMICRNO", "TextChanged")
            Assert.Equal({"-1", "", ""}, {Reply(0), Val(Reply(1), "BankName"), Val(Reply(1), "DraweeBranch")})
        Next
        ' NewRcpt has already used Ref, so a second save under it stores the next number, Ref + 1,
        ' approved, and returns that number.
        Dim Ref As String = NewRcpt("PDC01")
        Reply = New OM_PDC_IssueScreen().FnSetToDB(PXml("NC", "PDC01", Ref), False)
        Assert.Equal({"-1", CStr(CLng(Ref) + 1), "Y"}, {Reply(0), Val(Reply(1), "PDCReceiptRefNo"), Rcpt(CStr(CLng(Ref) + 1), "Approve")})
    End Sub

    <Fact>
    Public Sub ListItem_ListsMICRCodes()
        Assert.Contains("<Value>400002001</Value>", New OM_PDC_IssueScreen().FnRtnListItem("PDCMICR", PXml("N", "PDC01")))
    End Sub

End Class
