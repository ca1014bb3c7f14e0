Imports OM_DEPOSITS.DEPOSITS_OM

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The slab screen's jobs through OM_SlabInfo. Menu SLB01 saves without a checker, SLB02 with one.
''' </summary>
Public Class SlabInfoTests

    ''' <summary>
    ''' The master table name that every request here carries.
    ''' </summary>
    Private Const Slab As String = "SAM_tSlabInfo"

    Private Function Dur(ByVal ID As String, ByVal LoYrs As String, ByVal HiYrs As String) As String
        ' The slab type is Duration, with whole-year limits and zero months and days. SlabDetail
        ' is left empty for the component to compose: years 0 and 1 give "0-1 Years", 2 and 3 give
        ' "2 Years-3 Years".
        Return "SlabID=" & ID & ";SlabType=Duration;LowerLmtYrs=" & LoYrs & ";LowerLmtMns=0;LowerLmtDays=0;UpperLmtYrs=" & HiYrs & ";UpperLmtMns=0;UpperLmtDays=0;SlabDetail="
    End Function

    ''' <summary>
    ''' Saves a new 0-1 year slab (NC) on Mnu with the id that N shows, and returns that id.
    ''' </summary>
    Private Function NewSlab(ByVal Mnu As String) As String
        ' The id comes from N's preview and is then saved with NC. A status other than -1 fails
        ' the test here.
        Dim ID As String = Val(New OM_SlabInfo().FnFetchFrmDB(Xml("N", Mnu, "MAKER", Slab, Dur("", "0", "1")))(1), "SlabID")
        Assert.Equal("-1", New OM_SlabInfo().FnSetToDB(Xml("NC", Mnu, "MAKER", Slab, Dur(ID, "0", "1")), False)(0))
        Return ID
    End Function

    Private Function QueueID(ByVal ID As String) As String
        ' Under SLB02 the queue key is the slab id alone. Nothing means there is no entry.
        Return CStr(Scalar("SELECT UnAuthID FROM FRW_tUnAuth WHERE MnuID = 'SLB02' AND ScrMVal = @p0", ID))
    End Function

    <Fact>
    Public Sub InitPage_SetsOperatingBranch()
        Dim Reply() As String = New OM_SlabInfo().FnInitPage(Xml("N", "SLB01", "MAKER", Slab, Dur("", "0", "1")))
        ' Xml's default control row "OprBrID=" supplies the empty field, which comes back set to
        ' the entity's branch.
        Assert.Equal("001", Val(Reply(1), "OprBrID"))
    End Sub

    <Fact>
    Public Sub FetchNew_PreviewsNextIdWithoutTakingIt()
        Dim First As String = Val(New OM_SlabInfo().FnFetchFrmDB(Xml("N", "SLB01", "MAKER", Slab, Dur("", "0", "1")))(1), "SlabID")
        ' Two previews give the same id, so fetching N takes nothing from the sequence.
        Assert.Equal(First, Val(New OM_SlabInfo().FnFetchFrmDB(Xml("N", "SLB01", "MAKER", Slab, Dur("", "0", "1")))(1), "SlabID"))
        ' The preview is one above CurrVal, e.g. CurrVal 41 shows 42.
        Assert.Equal(CLng(First) - 1, CLng(Scalar("SELECT CurrVal FROM FRW_tSequence WHERE Purpose = 'Slab'")))
    End Sub

    <Fact>
    Public Sub SaveNew_WithoutChecker_SavesApproved()
        Dim ID As String = NewSlab("SLB01")
        ' Saved without a checker, the slab is approved with LstApprvdBy "Auto".
        Assert.Equal("Y|Auto|0-1 Years", Scalar("SELECT CONCAT_WS('|', Approve, LstApprvdBy, SlabDetail) FROM SAM_tSlabInfo WHERE SlabID = @p0", ID))
        ' COUNT returns a MySQL BIGINT, which arrives as Long, hence 0L.
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM FRW_tUnAuth WHERE ScrMVal = @p0", ID))
    End Sub

    <Fact>
    Public Sub SaveNew_WithChecker_SavesPendingAndQueues()
        Dim ID As String = NewSlab("SLB02")
        ' Saved under SLB02, the slab stays unapproved and gets a queue entry.
        Assert.Equal("N", Scalar("SELECT Approve FROM SAM_tSlabInfo WHERE SlabID = @p0", ID))
        Assert.NotNull(QueueID(ID))
    End Sub

    <Fact>
    Public Sub SaveNew_ShownIdTaken_SavesNextIdWithP010()
        Dim Taken As String = NewSlab("SLB01")
        ' Saving again with an id already used does not overwrite that slab.
        Dim Reply() As String = New OM_SlabInfo().FnSetToDB(Xml("NC", "SLB01", "MAKER", Slab, Dur(Taken, "0", "1")), False)
        Assert.Equal("P010", Msgs(Reply(1)))
        ' Instead, the slab is saved under the next id, e.g. 42 taken gives 43, with P010.
        Assert.Equal(CLng(Taken) + 1, CLng(Val(Reply(1), "SlabID")))
    End Sub

    <Theory>
    <InlineData("SlabID=1;SlabType=Days", "V701")>
    <InlineData("SlabID=1;SlabType=Amount;LowerLimitAmt=x;UpperLimitAmt=10", "V002")>
    <InlineData("SlabID=1;SlabType=Percentage;LowerLimitPerc=5;UpperLimitPerc=5", "V702")>
    Public Sub SaveNew_BrokenRange_RefusedWithRequest(ByVal Fields As String, ByVal MsgID As String)
        Dim Reply() As String = New OM_SlabInfo().FnSetToDB(Xml("NC", "SLB01", "MAKER", Slab, Fields), False)
        ' Each refusal returns status 0 and echoes the request (tag NC, SlabID 1), so the screen
        ' keeps what was typed. A Days slab with no limits gives V701, a non-numeric lower amount
        ' V002, and equal percentage limits V702.
        Assert.Equal({"0", MsgID, "NC", "1"}, {Reply(0), Msgs(Reply(1)), Val(Reply(1), "evOprtnTag"), Val(Reply(1), "SlabID")})
    End Sub

    <Fact>
    Public Sub Modify_LoadsSlabWithItsSection()
        Dim Reply() As String = New OM_SlabInfo().FnFetchFrmDB(Xml("M", "SLB01", "MAKER", Slab, "SlabID=" & NewSlab("SLB01")))
        ' Loading for M also returns the task that shows the duration section, plus status
        ' "Authorised".
        Assert.Equal({"-1", "Duration", "show duration", "Authorised"}, {Reply(0), Val(Reply(1), "SlabType"), Val(Reply(1), "evTaskName"), Val(Reply(1), "EVRECSTATUS")})
    End Sub

    <Fact>
    Public Sub Modify_PendingSlab_LoadsQueuedCopy()
        Dim ID As String = NewSlab("SLB02")
        Dim Reply() As String = New OM_SlabInfo().FnFetchFrmDB(Xml("M", "SLB02", "MAKER", Slab, "SlabID=" & ID))
        ' A slab waiting for approval loads with SENDTOEDIT Y.
        Assert.Equal("Y", Val(Reply(1), "SENDTOEDIT"))
    End Sub

    <Fact>
    Public Sub SaveModify_UpdatesAndKeepsEarlierVersionInHistory()
        Dim ID As String = NewSlab("SLB01")
        Assert.Equal("-1", New OM_SlabInfo().FnSetToDB(Xml("MC", "SLB01", "MAKER", Slab, Dur(ID, "0", "5")), False)(0))
        ' Without a checker the change applies at once and SendToEdit stays N.
        Assert.Equal("0-5 Years|MAKER|N", Scalar("SELECT CONCAT_WS('|', SlabDetail, LstModBy, SendToEdit) FROM SAM_tSlabInfo WHERE SlabID = @p0", ID))
        ' The replaced 0-1 year version is kept in SAM_tSlabInfo_H.
        Assert.Equal("0-1 Years", Scalar("SELECT SlabDetail FROM SAM_tSlabInfo_H WHERE SlabID = @p0", ID))
    End Sub

    <Fact>
    Public Sub View_ShowsSlab()
        Dim ID As String = NewSlab("SLB01")
        Assert.Equal("0-1 Years", Val(New OM_SlabInfo().FnFetchFrmDB(Xml("V", "SLB01", "MAKER", Slab, "SlabID=" & ID))(1), "SlabDetail"))
    End Sub

    <Fact>
    Public Sub ViewOrDelete_UnknownSlab_RefusedV002WithRequest()
        Dim Reply() As String = New OM_SlabInfo().FnFetchFrmDB(Xml("V", "SLB01", "MAKER", Slab, "SlabID=999999"))
        ' Unknown ids are refused with status 0 and V002 for both View and Delete, and the
        ' request's SlabID is echoed.
        Assert.Equal({"0", "V002", "999999"}, {Reply(0), Msgs(Reply(1)), Val(Reply(1), "SlabID")})
        Reply = New OM_SlabInfo().FnDeleteFrmDB(Xml("D", "SLB01", "MAKER", Slab, "SlabID=999999"))
        Assert.Equal({"0", "V002", "999999"}, {Reply(0), Msgs(Reply(1)), Val(Reply(1), "SlabID")})
    End Sub

    <Fact>
    Public Sub History_LoadsEarlierVersion()
        Dim ID As String = NewSlab("SLB01")
        Call New OM_SlabInfo().FnSetToDB(Xml("MC", "SLB01", "MAKER", Slab, Dur(ID, "0", "5")), False)
        Dim HistID As String = CStr(Scalar("SELECT MAX(HistID) FROM SAM_tSlabInfo_H WHERE SlabID = @p0", ID))
        ' The history id goes in as HDU_PK_ID, Xml's sixth argument, with SlabID empty.
        Dim Reply() As String = New OM_SlabInfo().FnFetchFrmDB(Xml("H", "SLB01", "MAKER", Slab, "SlabID=", HistID))
        Assert.Equal({"-1", "0-1 Years"}, {Reply(0), Val(Reply(1), "SlabDetail")})
    End Sub

    <Fact>
    Public Sub Pending_LoadsQueuedEntry()
        Dim ID As String = NewSlab("SLB02")
        ' The checker loads the pending slab by the queue entry's id; SlabID is left empty in the
        ' request.
        Dim Reply() As String = New OM_SlabInfo().FnFetchFrmDB(Xml("U", "SLB02", "CHECKER", Slab, "SlabID=", QueueID(ID)))
        Assert.Equal({"-1", ID}, {Reply(0), Val(Reply(1), "SlabID")})
    End Sub

    <Fact>
    Public Sub Approve_AppliesQueuedCopyAndRemovesEntry()
        Dim ID As String = NewSlab("SLB02")
        Dim Reply() As String = New OM_SlabInfo().FnSetToDB(Xml("A", "SLB02", "CHECKER", Slab, "SlabID=" & ID), False)
        Assert.Equal("P003", Msgs(Reply(1)))
        ' Approval records the checker and clears SendToEdit.
        Assert.Equal("Y|N|CHECKER", Scalar("SELECT CONCAT_WS('|', Approve, SendToEdit, LstApprvdBy) FROM SAM_tSlabInfo WHERE SlabID = @p0", ID))
        ' The queue entry is deleted on approval.
        Assert.Null(QueueID(ID))
    End Sub

    <Fact>
    Public Sub Approve_ByMakerAfterRejectOrNothingPending_RefusedWithZero()
        Dim ID As String = NewSlab("SLB02")
        ' The maker's own approval is refused with P007.
        Assert.Equal("0 P007", StatMsgs(New OM_SlabInfo().FnSetToDB(Xml("A", "SLB02", "MAKER", Slab, "SlabID=" & ID), False)))
        Call New OM_SlabInfo().FnSetToDB(Xml("R", "SLB02", "CHECKER", Slab, Dur(ID, "0", "1")), False)
        ' After a rejection, the checker's approval is refused with V040, where the renewal screen
        ' gives Prc010.
        Assert.Equal("0 V040", StatMsgs(New OM_SlabInfo().FnSetToDB(Xml("A", "SLB02", "CHECKER", Slab, "SlabID=" & ID), False)))
        ' A slab saved under SLB01 is already approved, so approving it on SLB02 gives P014.
        Assert.Equal("0 P014", StatMsgs(New OM_SlabInfo().FnSetToDB(Xml("A", "SLB02", "CHECKER", Slab, "SlabID=" & NewSlab("SLB01")), False)))
        ' The join reads both the slab row and the queue entry in one CONCAT_WS. The slab is still
        ' unapproved and rejected, and its entry is kept with status R.
        Assert.Equal("N|Y|R", Scalar("SELECT CONCAT_WS('|', Approve, Reject, Status) FROM SAM_tSlabInfo JOIN FRW_tUnAuth ON UnAuthID = @p1 WHERE SlabID = @p0", ID, QueueID(ID)))
    End Sub

    <Fact>
    Public Sub SaveModify_WithChecker_MarksOnlyUntilApproval()
        Dim ID As String = NewSlab("SLB01")
        Dim Before As Object = Scalar("SELECT CONCAT_WS('|', SlabDetail, UpperLmtYrs, Approve, Reject) FROM SAM_tSlabInfo WHERE SlabID = @p0", ID)
        Assert.Equal("-1", New OM_SlabInfo().FnSetToDB(Xml("MC", "SLB02", "MAKER", Slab, Dur(ID, "0", "5")), False)(0))
        ' The slab's own columns are unchanged by the queued change, e.g. upper limit still 1;
        ' only SendToEdit Y and LstModBy MAKER are added.
        Assert.Equal(Before & "|Y|MAKER", Scalar("SELECT CONCAT_WS('|', SlabDetail, UpperLmtYrs, Approve, Reject, SendToEdit, LstModBy) FROM SAM_tSlabInfo WHERE SlabID = @p0", ID))
        Assert.Equal("P003", Msgs(New OM_SlabInfo().FnSetToDB(Xml("A", "SLB02", "CHECKER", Slab, "SlabID=" & ID), False)(1)))
        ' Approval applies the queued 0-5 year range and clears SendToEdit.
        Assert.Equal("0-5 Years|Y|N", Scalar("SELECT CONCAT_WS('|', SlabDetail, Approve, SendToEdit) FROM SAM_tSlabInfo WHERE SlabID = @p0", ID))
    End Sub

    <Fact>
    Public Sub RejectedChange_LeavesSlabApproved()
        Dim ID As String = NewSlab("SLB01")
        Call New OM_SlabInfo().FnSetToDB(Xml("MC", "SLB02", "MAKER", Slab, Dur(ID, "0", "5")), False)
        Assert.Equal("P004", Msgs(New OM_SlabInfo().FnSetToDB(Xml("R", "SLB02", "CHECKER", Slab, Dur(ID, "0", "5")), False)(1)))
        ' A rejected change leaves the approved 0-1 year slab in place with SendToEdit N, while
        ' Reject is set to Y.
        Assert.Equal("0-1 Years|1|Y|N|Y", Scalar("SELECT CONCAT_WS('|', SlabDetail, UpperLmtYrs, Approve, SendToEdit, Reject) FROM SAM_tSlabInfo WHERE SlabID = @p0", ID))
    End Sub

    <Fact>
    Public Sub Reject_MarksSlabAndEntryRejected()
        Dim ID As String = NewSlab("SLB02")
        Dim Reply() As String = New OM_SlabInfo().FnSetToDB(Xml("R", "SLB02", "CHECKER", Slab, Dur(ID, "0", "1")), False)
        Assert.Equal("P004", Msgs(Reply(1)))
        Assert.Equal("Y", Scalar("SELECT Reject FROM SAM_tSlabInfo WHERE SlabID = @p0", ID))
        ' The queue entry is kept after a rejection, with status R.
        Assert.Equal("R", Scalar("SELECT Status FROM FRW_tUnAuth WHERE UnAuthID = @p0", QueueID(ID)))
    End Sub

    <Fact>
    Public Sub DraftSaveNewThenExisting_KeepsOneDraft()
        Dim Reply() As String = New OM_SlabInfo().FnSetToDB(Xml("NF", "SLB01", "MAKER", Slab, Dur("", "2", "3")), False)
        ' A new draft is saved, with P005.
        Assert.Equal("P005", Msgs(Reply(1)))
        Dim DraftID As String = CStr(Scalar("SELECT MAX(DraftID) FROM FRW_tDraft"))
        ' The draft id goes in as HDU_PK_ID, so GF overwrites that draft instead of adding one.
        Assert.Equal("-1", New OM_SlabInfo().FnSetToDB(Xml("GF", "SLB01", "MAKER", Slab, Dur("", "2", "4"), DraftID), False)(0))
        Assert.Equal(DraftID, CStr(Scalar("SELECT MAX(DraftID) FROM FRW_tDraft")))
        ' The draft's display text follows the new range, "2 Years-4 Years".
        Assert.Equal("2 Years-4 Years", Scalar("SELECT DispVal FROM FRW_tDraft WHERE DraftID = @p0", DraftID))
    End Sub

    <Fact>
    Public Sub DraftLoad_ShowsDraftUnderItsId()
        Call New OM_SlabInfo().FnSetToDB(Xml("NF", "SLB01", "MAKER", Slab, Dur("", "2", "3")), False)
        Dim DraftID As String = CStr(Scalar("SELECT MAX(DraftID) FROM FRW_tDraft"))
        Dim Reply() As String = New OM_SlabInfo().FnFetchFrmDB(Xml("G", "SLB01", "MAKER", Slab, "SlabID=", DraftID))
        ' The draft loads with its composed detail and its id echoed in HDU_PK_ID.
        Assert.Equal({"-1", "2 Years-3 Years", DraftID}, {Reply(0), Val(Reply(1), "SlabDetail"), Val(Reply(1), "HDU_PK_ID")})
    End Sub

    <Fact>
    Public Sub DraftConfirm_SavesSlabAndRemovesDraft()
        Call New OM_SlabInfo().FnSetToDB(Xml("NF", "SLB01", "MAKER", Slab, Dur("", "2", "3")), False)
        Dim DraftID As String = CStr(Scalar("SELECT MAX(DraftID) FROM FRW_tDraft"))
        Dim ID As String = Val(New OM_SlabInfo().FnFetchFrmDB(Xml("N", "SLB01", "MAKER", Slab, Dur("", "0", "1")))(1), "SlabID")
        ' Confirming the draft saves the slab under the previewed id.
        Assert.Equal("-1", New OM_SlabInfo().FnSetToDB(Xml("GC", "SLB01", "MAKER", Slab, Dur(ID, "2", "3"), DraftID), False)(0))
        Assert.Equal("2 Years-3 Years", Scalar("SELECT SlabDetail FROM SAM_tSlabInfo WHERE SlabID = @p0", ID))
        ' The confirmed draft is deleted.
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM FRW_tDraft WHERE DraftID = @p0", DraftID))
    End Sub

    <Fact>
    Public Sub DraftConfirm_UnknownDraft_RollsBackWithP027()
        Dim ID As String = Val(New OM_SlabInfo().FnFetchFrmDB(Xml("N", "SLB01", "MAKER", Slab, Dur("", "0", "1")))(1), "SlabID")
        ' Draft 999999 does not exist, so the confirm is refused with P027.
        Dim Reply() As String = New OM_SlabInfo().FnSetToDB(Xml("GC", "SLB01", "MAKER", Slab, Dur(ID, "2", "3"), "999999"), False)
        Assert.Equal({"0", "P027"}, {Reply(0), Msgs(Reply(1))})
        ' The slab row is not kept either: both steps roll back together.
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM SAM_tSlabInfo WHERE SlabID = @p0", ID))
    End Sub

    <Fact>
    Public Sub Delete_RemovesSlab()
        Dim ID As String = NewSlab("SLB01")
        Dim Reply() As String = New OM_SlabInfo().FnDeleteFrmDB(Xml("D", "SLB01", "MAKER", Slab, "SlabID=" & ID))
        ' Delete succeeds with status -1 and P002.
        Assert.Equal({"-1", "P002"}, {Reply(0), Msgs(Reply(1))})
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM SAM_tSlabInfo WHERE SlabID = @p0", ID))
    End Sub

    <Fact>
    Public Sub SlabTypeEvent_ShowsChosenSectionOnly()
        Dim Reply() As String = New OM_SlabInfo().FnCallFrmUIEvent(Xml("N", "SLB01", "MAKER", Slab, "SlabID=;SlabType=Percentage"), "CBOSlabType", "Change")
        ' Only the task rows that name a control are compared; the empty row that Xml builds is
        ' left out.
        Dim Tasks = XElement.Parse(Reply(1)).Descendants("TBLOMTASK").Where(Function(t) t.Element("CTLID").Value <> "")
        ' The three section rows come back in this order, with only the chosen Percentage section
        ' visible.
        Assert.Equal({"LTXTGN_PercentageSlab Y", "LTXTGN_DurationSlab N", "LTXTGN_AmountSlab N"}, Tasks.Select(Function(t) t.Element("CTLID").Value & " " & t.Element("VISIBLE").Value))
        Assert.Equal("Show percentage", Val(Reply(1), "evTaskName"))
    End Sub

    <Fact>
    Public Sub ListItem_ListsApprovedSlabsOnly()
        Dim Approved As String = NewSlab("SLB01"), Pending As String = NewSlab("SLB02")
        ' The list holds values for approved slabs only; the pending SLB02 slab is absent.
        Dim Values = XElement.Parse(New OM_SlabInfo().FnRtnListItem("SLAB", Xml("N", "SLB01", "MAKER", Slab, "SlabID="))).Descendants("Value").Select(Function(e) e.Value)
        Assert.Contains(Approved, Values)
        Assert.DoesNotContain(Pending, Values)
    End Sub

End Class
