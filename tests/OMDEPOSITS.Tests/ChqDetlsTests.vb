Imports OM_DEPOSITS.OM_Deposits

''' <summary>
''' Requests of the issue-cheque and stop-payment screens, and an account of their own for each
''' test (account and product are rows of other modules, inserted here).
''' </summary>
Public Module ChqReq

    ''' <summary>
    ''' The id is "C" plus 12 hex digits of a new Guid, so each call gets its own account. REPLACE
    ''' INTO keeps a single SBCHQ product row, with a leaf amount of 2.50, however many times it
    ''' runs. The account is inserted already approved.
    ''' </summary>
    Public Function NewAcct() As String
        Dim Acct As String = "C" & Guid.NewGuid().ToString("N").Substring(0, 12)
        Scalar("REPLACE INTO SAM_tProductMst (PrdID, PrdDesc, ChqLeafAmt, Approve) VALUES ('SBCHQ', 'Savings bank', 2.50, 'Y')")
        Scalar("INSERT INTO DEP_tDepAcctMst (BrID, PrdID, AcctID, Approve) VALUES ('001', 'SBCHQ', @p0, 'Y')", Acct)
        Return Acct
    End Function

    ''' <summary>
    ''' A request on account Acct with the cheque numbers Chqs ("n,n,…") in the grid. The hidden
    ''' HdnChqleafamt goes into the second table, where the issue screen writes it.
    ''' </summary>
    Public Function CXml(ByVal Tag As String, ByVal Mnu As String, ByVal Acct As String, Optional ByVal Instr As String = "", Optional ByVal Chqs As String = "",
                         Optional ByVal Hdu As String = "", Optional ByVal Usr As String = "MAKER", Optional ByVal ChqType As String = "ORDER") As String
        ' "101,102" becomes two ITEMDET rows with those ChqNo values. An empty Chqs sends empty
        ' grid text rather than an empty dataset.
        Dim Grid As String = If(Chqs = "", "", "<NewDataSet>" & String.Concat(Chqs.Split(","c).Select(Function(c) "<ITEMDET ChqNo=""" & c & """ />")) & "</NewDataSet>")
        ' Instr is sent as InstruId. Hdu goes ahead of an empty HdnChqleafamt in the hidden
        ' fields, and the grid travels in its own field.
        Return Xml(Tag, Mnu, Usr, "SAM_tIssueChqDetls", "BrId=001;PrId=SBCHQ;AcctId=" & Acct & ";ChqType=" & ChqType & ";InstruId=" & Instr & ";InstrcDt=15-12-2026;BRDID=",
                   Hdu & ";HdnChqleafamt=", "GrdIssueChqDetl_GrdXml=" & Grid)
    End Function

    ''' <summary>
    ''' The row of instruction Instr (kind "I" or "S") as "Col|Col…", or Nothing.
    ''' </summary>
    Public Function Instr(ByVal Kind As String, ByVal ID As String, ByVal Cols As String) As Object
        ' Kind "I" reads issues and "S" reads stop requests. Cols is spliced into the SQL, and
        ' CONCAT_WS skips NULL columns.
        Return Scalar("SELECT CONCAT_WS('|', " & Cols & ") FROM SAM_tIssueChqDetls WHERE InstrKind = @p0 AND InstruId = @p1", Kind, ID)
    End Function

    Public Function Leaves(ByVal Kind As String, ByVal ID As String) As Object
        ' Returns the cheque numbers sorted and comma-joined. When there are no leaf rows,
        ' GROUP_CONCAT yields NULL.
        Return Scalar("SELECT GROUP_CONCAT(ChqNo ORDER BY ChqNo) FROM SAM_tIssueChqLeafDetl WHERE InstrKind = @p0 AND InstruId = @p1", Kind, ID)
    End Function

    Public Function ChqQueueID(ByVal Mnu As String, ByVal Acct As String, ByVal ID As String) As String
        ' The key has the form "branch|product|account|type|instruction", with the type fixed at
        ' ORDER to match CXml's default.
        Return CStr(Scalar("SELECT UnAuthID FROM FRW_tUnAuth WHERE MnuID = @p0 AND ScrMVal = @p1", Mnu, "001|SBCHQ|" & Acct & "|ORDER|" & ID))
    End Function

    ''' <summary>
    ''' The grid's cheques with their Stopped flag ("n:Y,n:N…").
    ''' </summary>
    Public Function GridChqs(ByVal Reply As String) As String
        ' A grid row without a Stopped attribute gives an empty flag, as in "101:" for draft
        ' grids.
        Return String.Join(",", XElement.Parse(Val(Reply, "GrdIssueChqDetl_GrdXml")).Elements("ITEMDET").Select(Function(e) e.@ChqNo & ":" & e.@Stopped))
    End Function

    ''' <summary>
    ''' Issues cheques Chqs on Acct (N then NC on menu Mnu) and returns the instruction number.
    ''' </summary>
    Public Function Issue(ByVal Acct As String, ByVal Chqs As String, Optional ByVal Mnu As String = "IPC01") As String
        ' Issue follows the screen's order: a new-record fetch, then the confirming save. It
        ' returns the number reported by the save.
        Call New OM_IssuePaymentChqDetls().FnFetchFrmDB(CXml("N", Mnu, Acct))
        Dim Reply() As String = New OM_IssuePaymentChqDetls().FnSetToDB(CXml("NC", Mnu, Acct, "", Chqs), False)
        ' A refused save fails the calling test here, so callers always get a number that was
        ' really taken.
        Assert.Equal("-1", Reply(0))
        Return Val(Reply(1), "InstruId")
    End Function

    Public Function StopChqs(ByVal Acct As String, ByVal Chqs As String, Optional ByVal Mnu As String = "SPC01") As String()
        ' StopChqs returns the raw reply so that tests can check refusals and message ids.
        Return New OM_StopPaymentChqDetls().FnSetToDB(CXml("NC", Mnu, Acct, "", Chqs), False)
    End Function

End Module

''' <summary>
''' The issue-cheque screen's jobs through OM_IssuePaymentChqDetls. Menu IPC01 saves without a
''' checker, IPC02 with one.
''' </summary>
Public Class IssuePaymentChqDetlsTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own account.
    ''' </summary>
    Private ReadOnly Acct As String = NewAcct()

    <Fact>
    Public Sub InitPage_FillsDateAndBranch()
        Dim Reply As String = New OM_IssuePaymentChqDetls().FnInitPage(CXml("N", "IPC01", ""))(1)
        Assert.Equal({"15-12-2026", "001"}, {Val(Reply, "InstrcDt"), Val(Reply, "BrId")})
    End Sub

    <Fact>
    Public Sub FetchNew_PreviewsNumberAndLeafAmount()
        Dim Reply() As String = New OM_IssuePaymentChqDetls().FnFetchFrmDB(CXml("N", "IPC01", Acct))
        ' The preview is one past the sequence's current value. SaveNew later shows that only the
        ' save moves CurrVal.
        Assert.Equal(CLng(Scalar("SELECT CurrVal + 1 FROM FRW_tSequence WHERE Purpose = 'DEPIPC'")), CLng(Val(Reply(1), "InstruId")))
        ' The leaf amount comes from the product row (2.50), returned in the hidden field.
        Assert.Equal("2.50", Val(Reply(1), "HdnChqleafamt"))
    End Sub

    <Theory>
    <InlineData("NOSUCH", "ORDER", "V801")>
    <InlineData("", "CASH", "V002")>
    Public Sub FetchNew_BadAccountOrChequeType_Refused(ByVal AcctID As String, ByVal ChqType As String, ByVal MsgID As String)
        ' An unknown account is refused with V801. A real account with cheque type CASH is refused
        ' with V002.
        Dim Reply() As String = New OM_IssuePaymentChqDetls().FnFetchFrmDB(CXml("N", "IPC01", If(AcctID = "", Acct, AcctID), ChqType:=ChqType))
        Assert.Equal({"0", MsgID}, {Reply(0), Msgs(Reply(1))})
    End Sub

    <Fact>
    Public Sub SaveNew_WithoutChecker_SavesApprovedTakesNumber()
        ' Without a checker the issue is approved at once, with Auto as approver. CurrVal equals
        ' the number taken, and no queue entry exists.
        Dim ID As String = Issue(Acct, "101,102")
        Assert.Equal("Y|N|Auto", Instr("I", ID, "Approve, SendToEdit, LstApprvdBy"))
        Assert.Equal("101,102", Leaves("I", ID))
        Assert.Equal(CLng(ID), CLng(Scalar("SELECT CurrVal FROM FRW_tSequence WHERE Purpose = 'DEPIPC'")))
        Assert.Null(ChqQueueID("IPC01", Acct, ID))
    End Sub

    <Fact>
    Public Sub SaveNew_WithChecker_SavesPendingAndQueuesOnce()
        ' On IPC02 the issue is stored as not approved and pending, and it gets a queue entry.
        Dim ID As String = Issue(Acct, "101", "IPC02")
        Assert.Equal("N|Y", Instr("I", ID, "Approve, SendToEdit"))
        Assert.NotNull(ChqQueueID("IPC02", Acct, ID))
    End Sub

    <Fact>
    Public Sub View_ShowsChequesAndUnknownRefusedP019()
        ' The view lists both cheques as not stopped and reports Authorised. Number 999999 is
        ' expected to be unknown and is refused with P019.
        Dim Reply() As String = New OM_IssuePaymentChqDetls().FnFetchFrmDB(CXml("V", "IPC01", Acct, Issue(Acct, "101,102")))
        Assert.Equal({"-1", "101:N,102:N", "Authorised"}, {Reply(0), GridChqs(Reply(1)), Val(Reply(1), "EVRECSTATUS")})
        Assert.Equal("P019", Msgs(New OM_IssuePaymentChqDetls().FnFetchFrmDB(CXml("V", "IPC01", Acct, "999999"))(1)))
    End Sub

    <Fact>
    Public Sub Modify_PendingLoadsQueuedCopy()
        Dim ID As String = Issue(Acct, "101", "IPC02")
        Dim Reply() As String = New OM_IssuePaymentChqDetls().FnFetchFrmDB(CXml("M", "IPC02", Acct, ID))
        Assert.Equal({"-1", "Pending authorisation"}, {Reply(0), Val(Reply(1), "EVRECSTATUS")})
    End Sub

    <Fact>
    Public Sub SaveModify_ReplacesChequesKeepsCreator()
        Dim ID As String = Issue(Acct, "101")
        ' A modify by another user replaces the cheque list outright: 102 becomes 101,103. CrtdBy
        ' keeps the creator, while LstModBy takes the modifier.
        Dim Reply() As String = New OM_IssuePaymentChqDetls().FnSetToDB(CXml("MC", "IPC01", Acct, ID, "101,103", Usr:="OTHER"), False)
        Assert.Equal("-1", Reply(0))
        Assert.Equal("101,103", Leaves("I", ID))
        Assert.Equal("MAKER|OTHER", Instr("I", ID, "CrtdBy, LstModBy"))
    End Sub

    <Fact>
    Public Sub Pending_LoadsQueuedEntry()
        Dim ID As String = Issue(Acct, "101", "IPC02")
        ' A pending fetch passes the queue id in Hdu and leaves the instruction number empty. The
        ' number in the reply comes from the queued entry.
        Dim Reply() As String = New OM_IssuePaymentChqDetls().FnFetchFrmDB(CXml("U", "IPC02", Acct, "", "", ChqQueueID("IPC02", Acct, ID), "CHECKER"))
        Assert.Equal({"-1", ID}, {Reply(0), Val(Reply(1), "InstruId")})
    End Sub

    <Fact>
    Public Sub Approve_AppliesQueuedCopyAndRemovesEntry()
        Dim ID As String = Issue(Acct, "101", "IPC02")
        ' Approval stores the queued copy as approved, names the checker, keeps the maker as
        ' creator and deletes the queue entry.
        Dim Reply() As String = New OM_IssuePaymentChqDetls().FnSetToDB(CXml("A", "IPC02", Acct, ID, Usr:="CHECKER"), False)
        Assert.Equal({"-1", "P003"}, {Reply(0), Msgs(Reply(1))})
        Assert.Equal("Y|N|MAKER|CHECKER", Instr("I", ID, "Approve, SendToEdit, CrtdBy, LstApprvdBy"))
        Assert.Null(ChqQueueID("IPC02", Acct, ID))
    End Sub

    <Theory, InlineData("I", "IPC02"), InlineData("S", "SPC02")>
    Public Sub Approve_ByMakerAfterRejectOrNothingPending_RefusedWithZero(ByVal Kind As String, ByVal Mnu As String)
        ' For stop requests the issue is saved on IPC01 so that cheque 101 is issued and approved,
        ' and can then be stopped on Mnu.
        Dim ID As String = Issue(Acct, "101", If(Kind = "I", Mnu, "IPC01"))
        If Kind = "S" Then ID = Val(StopChqs(Acct, "101", Mnu)(1), "InstruId")
        ' The lambda captures the variable ID, not its value, so assigning 999999 further down
        ' redirects later calls.
        Dim Approve As Func(Of String, String, String()) = Function(Tag, Usr) If(Kind = "I",
            New OM_IssuePaymentChqDetls().FnSetToDB(CXml(Tag, Mnu, Acct, ID, Usr:=Usr), False), New OM_StopPaymentChqDetls().FnSetToDB(CXml(Tag, Mnu, Acct, ID, Usr:=Usr), False))
        ' The sequence is: the maker's own approval is refused (P007), then the checker rejects.
        ' An approval after that rejection is refused (V040). Finally, an approval of an unknown
        ' number finds nothing pending (P014).
        Assert.Equal("0 P007", StatMsgs(Approve("A", "MAKER")))
        Approve("R", "CHECKER")
        Assert.Equal("0 V040", StatMsgs(Approve("A", "CHECKER")))
        ' After the refused approval, the instruction is still unapproved and rejected, and its
        ' queue entry is still R.
        Assert.Equal("N|Y|R", Instr(Kind, ID, "Approve, Reject") & "|" & Scalar("SELECT Status FROM FRW_tUnAuth WHERE UnAuthID = @p0", ChqQueueID(Mnu, Acct, ID)))
        ID = "999999"
        Assert.Equal("0 P014", StatMsgs(Approve("A", "CHECKER")))
    End Sub

    <Fact>
    Public Sub Reject_MarksInstructionAndEntryRejected()
        Dim ID As String = Issue(Acct, "101", "IPC02")
        ' Reject flags the instruction, records the checker as LstModBy and sets the queue entry
        ' to R.
        Dim Reply() As String = New OM_IssuePaymentChqDetls().FnSetToDB(CXml("R", "IPC02", Acct, ID, Usr:="CHECKER"), False)
        Assert.Equal({"-1", "P004"}, {Reply(0), Msgs(Reply(1))})
        Assert.Equal("Y|CHECKER", Instr("I", ID, "Reject, LstModBy"))
        Assert.Equal("R", Scalar("SELECT Status FROM FRW_tUnAuth WHERE UnAuthID = @p0", ChqQueueID("IPC02", Acct, ID)))
    End Sub

    ''' <summary>
    ''' A change of an approved issue (or stop request) on IPC02 (SPC02) waits: the instruction
    ''' keeps its cheques and approval, so the issue's cheques can still be stopped and the stop
    ''' still holds (V800); the approval applies the change (cheque 102 dropped); a rejected change
    ''' leaves the instruction approved as it was.
    ''' </summary>
    <Theory>
    <InlineData("I", "IPC02", "-1")>
    <InlineData("S", "SPC02", "0")>
    Public Sub ChangeOnCheckerMenu_WaitsForApproval_RejectKeepsApproved(ByVal Kind As String, ByVal Mnu As String, ByVal StopStatus As String)
        ' The issue is saved on IPC01, so the instruction starts out approved.
        Dim ID As String = Issue(Acct, "101,102,103")
        If Kind = "S" Then ID = Val(StopChqs(Acct, "101,102")(1), "InstruId")
        Dim Save As Func(Of String, String, String()) = Function(Tag, Chqs) If(Kind = "I",
            New OM_IssuePaymentChqDetls().FnSetToDB(CXml(Tag, Mnu, Acct, ID, Chqs, Usr:=If(Tag = "MC", "MAKER", "CHECKER")), False),
            New OM_StopPaymentChqDetls().FnSetToDB(CXml(Tag, Mnu, Acct, ID, Chqs, Usr:=If(Tag = "MC", "MAKER", "CHECKER")), False))
        Dim Before As String = Leaves(Kind, ID)
        ' A change on the checker menu only queues. The stored instruction keeps Approve Y and its
        ' old cheques, and SendToEdit turns Y.
        Assert.Equal("-1", Save("MC", "101")(0))
        Assert.Equal("Y|Y|" & Before, Instr(Kind, ID, "Approve, SendToEdit") & "|" & Leaves(Kind, ID))
        ' Cheque 102 still belongs to the stored instruction. When Kind is "I" it is still issued,
        ' so stopping it works (-1). When Kind is "S" it is still stopped, so a new stop is
        ' refused (0).
        Assert.Equal(StopStatus, StopChqs(Acct, "102")(0))
        ' Approval applies the queued change, leaving only cheque 101 and clearing SendToEdit.
        Assert.Equal("P003", Msgs(Save("A", "")(1)))
        Assert.Equal("Y|N|101", Instr(Kind, ID, "Approve, SendToEdit") & "|" & Leaves(Kind, ID))
        ' A further change is queued and rejected. The instruction keeps its approved state and
        ' cheque 101, with Reject left at N.
        Assert.Equal("-1", Save("MC", "101,103")(0))
        Assert.Equal("P004", Msgs(Save("R", "")(1)))
        Assert.Equal("Y|N|N|101", Instr(Kind, ID, "Approve, SendToEdit, Reject") & "|" & Leaves(Kind, ID))
    End Sub

    <Fact>
    Public Sub DraftSaveLoadUpdate_KeepsOneDraft()
        ' NF saves a draft (P005); the newest DraftID is taken as that draft. GF then updates the
        ' same draft to 101,102, and G reloads it. The reloaded grid has no Stopped flags and
        ' echoes the draft id as HDU_PK_ID.
        Dim Reply() As String = New OM_IssuePaymentChqDetls().FnSetToDB(CXml("NF", "IPC01", Acct, "", "101"), False)
        Assert.Equal("P005", Msgs(Reply(1)))
        Dim DraftID As String = CStr(Scalar("SELECT MAX(DraftID) FROM FRW_tDraft"))
        Assert.Equal("-1", New OM_IssuePaymentChqDetls().FnSetToDB(CXml("GF", "IPC01", Acct, "", "101,102", DraftID), False)(0))
        Reply = New OM_IssuePaymentChqDetls().FnFetchFrmDB(CXml("G", "IPC01", Acct, "", "", DraftID))
        Assert.Equal({"-1", "101:,102:", DraftID}, {Reply(0), GridChqs(Reply(1)), Val(Reply(1), "HDU_PK_ID")})
    End Sub

    <Fact>
    Public Sub DraftConfirm_SavesAndRemovesDraft()
        Call New OM_IssuePaymentChqDetls().FnSetToDB(CXml("NF", "IPC01", Acct, "", "101"), False)
        Dim DraftID As String = CStr(Scalar("SELECT MAX(DraftID) FROM FRW_tDraft"))
        ' GC saves the draft as a real instruction and removes the draft row.
        Dim Reply() As String = New OM_IssuePaymentChqDetls().FnSetToDB(CXml("GC", "IPC01", Acct, "", "101", DraftID), False)
        Assert.Equal("-1", Reply(0))
        Assert.Equal("101", Leaves("I", Val(Reply(1), "InstruId")))
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM FRW_tDraft WHERE DraftID = @p0", DraftID))
    End Sub

    <Fact>
    Public Sub Delete_RemovesInstructionOrRefusesUnknownV099()
        Dim ID As String = Issue(Acct, "101")
        ' After the delete the instruction row is gone, so a second delete of the same number is
        ' refused with V099.
        Dim Reply() As String = New OM_IssuePaymentChqDetls().FnDeleteFrmDB(CXml("D", "IPC01", Acct, ID))
        Assert.Equal({"-1", "P002"}, {Reply(0), Msgs(Reply(1))})
        Assert.Null(Instr("I", ID, "Approve"))
        Assert.Equal("V099", Msgs(New OM_IssuePaymentChqDetls().FnDeleteFrmDB(CXml("D", "IPC01", Acct, ID))(1)))
    End Sub

    <Fact>
    Public Sub History_NeverLoadsV017()
        ' A history fetch answers V017 even with ids of "1".
        Assert.Equal("V017", Msgs(New OM_IssuePaymentChqDetls().FnFetchFrmDB(CXml("H", "IPC01", Acct, "1", "", "1"))(1)))
    End Sub

    <Fact>
    Public Sub AccountChanged_EchoesScreen()
        ' The account text-changed event echoes the request's AcctId.
        Dim Reply() As String = New OM_IssuePaymentChqDetls().FnCallFrmUIEvent(CXml("N", "IPC01", Acct), "TXTAcctID", "TextChanged")
        Assert.Equal({"-1", Acct}, {Reply(0), Val(Reply(1), "AcctId")})
    End Sub

    <Fact>
    Public Sub ListItem_ListsChequeTypes()
        ' The cheque-type list includes BEARER.
        Assert.Contains("<Value>BEARER</Value>", New OM_IssuePaymentChqDetls().FnRtnListItem("CHQTYPE", CXml("N", "IPC01", Acct)))
    End Sub

End Class

''' <summary>
''' The stop-payment screen's jobs through OM_StopPaymentChqDetls. Menu SPC01 saves without a
''' checker, SPC02 with one. A cheque is stopped while an approved stop request lists it.
''' </summary>
Public Class StopPaymentChqDetlsTests

    ''' <summary>
    ''' Initializers run in order, so Acct exists before the issue of cheques 101 to 103 is saved on
    ''' IPC01 for each test.
    ''' </summary>
    Private ReadOnly Acct As String = NewAcct()
    Private ReadOnly IssueID As String = Issue(Acct, "101,102,103")

    ''' <summary>
    ''' The issued cheques with their Stopped flag, as the issue screen shows them.
    ''' </summary>
    Private Function Issued() As String
        Return GridChqs(New OM_IssuePaymentChqDetls().FnFetchFrmDB(CXml("V", "IPC01", Acct, IssueID))(1))
    End Function

    <Fact>
    Public Sub InitAndFetchNew_FillDateAndNextNumber()
        Assert.Equal("15-12-2026", Val(New OM_StopPaymentChqDetls().FnInitPage(CXml("N", "SPC01", ""))(1), "InstrcDt"))
        Dim Reply() As String = New OM_StopPaymentChqDetls().FnFetchFrmDB(CXml("N", "SPC01", Acct))
        ' The stop screen's preview is expected to be the issue number just taken plus one. An
        ' unknown account is refused with V801.
        Assert.Equal(CLng(IssueID) + 1, CLng(Val(Reply(1), "InstruId")))
        Assert.Equal("V801", Msgs(New OM_StopPaymentChqDetls().FnFetchFrmDB(CXml("N", "SPC01", "NOSUCH"))(1)))
    End Sub

    <Fact>
    Public Sub SaveNew_WithoutChecker_StopsCheques()
        ' Without a checker the stop is approved at once, and the issue view then flags 102 as
        ' stopped.
        Dim Reply() As String = StopChqs(Acct, "102")
        Assert.Equal("-1", Reply(0))
        Assert.Equal("Y|102", Instr("S", Val(Reply(1), "InstruId"), "Approve") & "|" & Leaves("S", Val(Reply(1), "InstruId")))
        Assert.Equal("101:N,102:Y,103:N", Issued())
    End Sub

    <Fact>
    Public Sub SaveNew_ChequeStoppedNotIssuedOrIssuePending_RefusedV800()
        ' Cheque 102 is already stopped, 999 was never issued, 201 is issued but pending, and only
        ' 103 is valid. There is one V800 for each bad cheque, and nothing is saved, not even for
        ' 103.
        StopChqs(Acct, "102")
        Issue(Acct, "201", "IPC02")
        Dim Reply() As String = StopChqs(Acct, "102,999,201,103")
        Assert.Equal({"0", "V800 V800 V800"}, {Reply(0), Msgs(Reply(1))})
        Assert.Null(Instr("S", Val(Reply(1), "InstruId"), "Approve"))
    End Sub

    <Fact>
    Public Sub SaveNewWithChecker_StopsOnlyOnceApproved()
        ' A pending stop does not stop the cheque yet, but it already blocks another stop of it
        ' (V800). Only after approval does the issue view flag 101.
        Dim ID As String = Val(StopChqs(Acct, "101", "SPC02")(1), "InstruId")
        Assert.Equal("101:N,102:N,103:N", Issued())
        Assert.Equal("V800", Msgs(StopChqs(Acct, "101")(1)))
        Dim Reply() As String = New OM_StopPaymentChqDetls().FnSetToDB(CXml("A", "SPC02", Acct, ID, Usr:="CHECKER"), False)
        Assert.Equal({"-1", "P003"}, {Reply(0), Msgs(Reply(1))})
        Assert.Equal("101:Y,102:N,103:N", Issued())
    End Sub

    <Fact>
    Public Sub ViewAndModify_ShowStoppedCheques()
        ' Both view and modify show the request's cheque as stopped.
        Dim ID As String = Val(StopChqs(Acct, "103")(1), "InstruId")
        For Each Tag As String In {"V", "M"}
            Dim Reply() As String = New OM_StopPaymentChqDetls().FnFetchFrmDB(CXml(Tag, "SPC01", Acct, ID))
            Assert.Equal({"-1", "103:Y"}, {Reply(0), GridChqs(Reply(1))})
        Next
    End Sub

    <Fact>
    Public Sub SaveModify_ReplacesStoppedCheques()
        Dim ID As String = Val(StopChqs(Acct, "101")(1), "InstruId")
        ' Replacing the list with 101,103 stops 103 as well.
        Assert.Equal("-1", New OM_StopPaymentChqDetls().FnSetToDB(CXml("MC", "SPC01", Acct, ID, "101,103"), False)(0))
        Assert.Equal("101:Y,102:N,103:Y", Issued())
    End Sub

    <Fact>
    Public Sub Pending_LoadsQueuedRequest()
        Dim ID As String = Val(StopChqs(Acct, "101", "SPC02")(1), "InstruId")
        Dim Reply() As String = New OM_StopPaymentChqDetls().FnFetchFrmDB(CXml("U", "SPC02", Acct, "", "", ChqQueueID("SPC02", Acct, ID), "CHECKER"))
        Assert.Equal({"-1", ID}, {Reply(0), Val(Reply(1), "InstruId")})
    End Sub

    <Fact>
    Public Sub Reject_LeavesChequeUnstoppedAndFreesIt()
        ' After a rejection, cheque 101 is not stopped and can be stopped again.
        Dim ID As String = Val(StopChqs(Acct, "101", "SPC02")(1), "InstruId")
        Dim Reply() As String = New OM_StopPaymentChqDetls().FnSetToDB(CXml("R", "SPC02", Acct, ID, Usr:="CHECKER"), False)
        Assert.Equal({"-1", "P004"}, {Reply(0), Msgs(Reply(1))})
        Assert.Equal("Y", Instr("S", ID, "Reject"))
        Assert.Equal("-1", StopChqs(Acct, "101")(0))
    End Sub

    <Fact>
    Public Sub Drafts_SaveLoadConfirm()
        ' A draft is saved with 101, updated to 102 and then confirmed. Only 102 ends up stopped,
        ' and the draft row is gone.
        Assert.Equal("P005", Msgs(New OM_StopPaymentChqDetls().FnSetToDB(CXml("NF", "SPC01", Acct, "", "101"), False)(1)))
        Dim DraftID As String = CStr(Scalar("SELECT MAX(DraftID) FROM FRW_tDraft"))
        Assert.Equal("-1", New OM_StopPaymentChqDetls().FnSetToDB(CXml("GF", "SPC01", Acct, "", "102", DraftID), False)(0))
        Assert.Equal("102:", GridChqs(New OM_StopPaymentChqDetls().FnFetchFrmDB(CXml("G", "SPC01", Acct, "", "", DraftID))(1)))
        Assert.Equal("-1", New OM_StopPaymentChqDetls().FnSetToDB(CXml("GC", "SPC01", Acct, "", "102", DraftID), False)(0))
        Assert.Equal("101:N,102:Y,103:N", Issued())
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM FRW_tDraft WHERE DraftID = @p0", DraftID))
    End Sub

    <Fact>
    Public Sub Delete_ClearsStop()
        Dim ID As String = Val(StopChqs(Acct, "102")(1), "InstruId")
        ' Deleting the stop request lifts the stop on 102.
        Dim Reply() As String = New OM_StopPaymentChqDetls().FnDeleteFrmDB(CXml("D", "SPC01", Acct, ID))
        Assert.Equal({"-1", "P002"}, {Reply(0), Msgs(Reply(1))})
        Assert.Equal("101:N,102:N,103:N", Issued())
    End Sub

    <Fact>
    Public Sub AccountChangedAndList_EchoAndListChequeTypes()
        ' The account event answers -1, and the cheque-type list includes ORDER.
        Assert.Equal("-1", New OM_StopPaymentChqDetls().FnCallFrmUIEvent(CXml("N", "SPC01", Acct), "TXTAcctID", "TextChanged")(0))
        Assert.Contains("<Value>ORDER</Value>", New OM_StopPaymentChqDetls().FnRtnListItem("CHQTYPE", CXml("N", "SPC01", Acct)))
    End Sub

End Class
