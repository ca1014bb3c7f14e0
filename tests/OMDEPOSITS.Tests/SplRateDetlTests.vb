Imports OM_DEPOSITS.OM_DEPOSITS

''' <summary>
''' The special-rate screen's jobs through OM_SplRateDetl: rate TSR1 of a new product from
''' 01-04-2026. Menu SPR01 saves without a checker, SPR02 with one.
''' </summary>
Public Class SplRateDetlTests

    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so every test gets its own product
    ''' ID from NewID. Every query below filters on this ID, so rows written by one test never show
    ''' up in another.
    ''' </summary>
    Private ReadOnly ID As String = NewID()

    ''' <summary>
    ''' The key is always the same (rate TSR1, effective 01-04-2026, under product ID). Only the
    ''' tag, menu, user, rate and Hdu change between calls. SRID, DSplRateID and DPrdID are sent
    ''' empty, so any value the tests check for them must come from the component itself.
    ''' </summary>
    Private Function Req(ByVal Tag As String, ByVal Optional Mnu As String = "SPR01", ByVal Optional Usr As String = "MAKER", ByVal Optional Rate As String = "0.5", ByVal Optional Hdu As String = "") As String
        Return Xml(Tag, Mnu, Usr, "SAM_tPrdSPLRates", "PrdId=" & ID & ";SplRateID=TSR1;EffDate=01-04-2026;SRID=;SplRate=" & Rate & ";IsParent=Y;DSplRateID=;DPrdID=", Hdu, "BusnsDt=;OpBrid=")
    End Function

    ''' <summary>
    ''' Every action that writes goes through FnSetToDB with "False" as its second argument: new,
    ''' modify, approve, reject and the draft tags. Element 0 of the reply is the status, and
    ''' element 1 carries the messages.
    ''' </summary>
    Private Function Save(ByVal X As String) As String()
        Return New OM_SplRateDetl().FnSetToDB(X, "False")
    End Function

    Private Function Fetch(ByVal X As String) As String()
        Return New OM_SplRateDetl().FnFetchFrmDB(X)
    End Function

    ''' <summary>
    ''' CONCAT_WS joins the listed columns with '|', so one string such as "0.50|Y|N|AUTO" checks
    ''' several columns at once. When no row exists for the product, the tests expect Nothing back.
    ''' </summary>
    Private Function RateVal(ByVal Cols As String) As Object
        Return Scalar("SELECT CONCAT_WS('|', " & Cols & ") FROM SAM_tPrdSPLRates WHERE PrdID = @p0", ID)
    End Function

    <Fact>
    Public Sub InitPage_SetsBusinessDateAndBranch()
        Dim Reply() As String = New OM_SplRateDetl().FnInitPage(Req("N"))
        ' The request sends BusnsDt and OpBrid empty, so the date and branch in the reply are
        ' filled in by FnInitPage.
        Assert.Equal({"-1", "15-12-2026", "001"}, {Reply(0), Val(Reply(1), "BusnsDt"), Val(Reply(1), "OpBrid")})
    End Sub

    <Fact>
    Public Sub FetchNew_ShowsNamesForNewKeyOnly()
        Dim Reply() As String = Fetch(Req("N"))
        Assert.Equal({"-1", "Test product", "Test rate"}, {Reply(0), Val(Reply(1), "DPrdID"), Val(Reply(1), "DSplRateID")})
        ' After the key is saved, the same new-mode fetch is refused with V730. Names are only
        ' given for a key that is not yet in the table.
        Save(Req("NC"))
        Assert.Equal("V730", Msgs(Fetch(Req("N"))(1)))
    End Sub

    <Fact>
    Public Sub SaveNew_WithoutChecker_SavesApprovedWithNewSRID()
        Dim Reply() As String = Save(Req("NC"))
        Assert.Equal({"-1", "P020"}, {Reply(0), Msgs(Reply(1))})
        ' With no checker, the row is approved at once, is not sent to edit, and is stamped AUTO.
        ' The rate 0.5 reads back as 0.50.
        Assert.Equal("0.50|Y|N|AUTO", RateVal("SplRate, Approve, SendToEdit, LstApprvdBy"))
        ' The stored SRID equals the current value of the SRID sequence, so a new save takes its
        ' number from FRW_tSequence.
        Assert.Equal(Scalar("SELECT CurrVal FROM FRW_tSequence WHERE Purpose = 'SRID'").ToString(), RateVal("SRID"))
    End Sub

    <Fact>
    Public Sub SaveNew_KeySavedAlready_RefusedV730()
        Save(Req("NC"))
        ' A repeat save of an existing key under the checker menu is refused with status 0. It
        ' must not leave a queue entry behind.
        Dim Reply() As String = Save(Req("NC", "SPR02"))
        Assert.Equal({"0", "V730"}, {Reply(0), Msgs(Reply(1))})
        Assert.Null(QueueID("SPR02", ID))
    End Sub

    <Fact>
    Public Sub SaveNew_WithChecker_SavesPendingAndQueues()
        Assert.Equal("-1", Save(Req("NC", "SPR02"))(0))
        ' Under the checker menu, a new rate is stored unapproved and marked for edit until a
        ' checker acts.
        Assert.Equal("N|Y", RateVal("Approve, SendToEdit"))
        Assert.NotNull(QueueID("SPR02", ID))
    End Sub

    <Fact>
    Public Sub Modify_LoadsRateWithNames()
        Save(Req("NC"))
        ' The rate is sent empty, so the 0.50 in the reply can only have come from the saved row.
        Dim Reply() As String = Fetch(Req("M", Rate:=""))
        Assert.Equal({"-1", "0.50", "Test rate"}, {Reply(0), Val(Reply(1), "SplRate"), Val(Reply(1), "DSplRateID")})
    End Sub

    <Fact>
    Public Sub Modify_PendingRate_LoadsQueuedCopy()
        Save(Req("NC", "SPR02"))
        Dim Reply() As String = Fetch(Req("M", "SPR02"))
        Assert.Equal({"-1", "Pending authorisation"}, {Reply(0), Val(Reply(1), "EVRECSTATUS")})
    End Sub

    <Fact>
    Public Sub SaveModify_WithoutChecker_UpdatesAndKeepsHistory()
        Save(Req("NC"))
        Dim SRID As Object = RateVal("SRID")
        Dim Reply() As String = Save(Req("MC", Rate:="0.75"))
        Assert.Equal({"-1", "P001"}, {Reply(0), Msgs(Reply(1))})
        ' A modify without a checker keeps the original SRID and overwrites the rate. The old 0.50
        ' is copied into the _H history table.
        Assert.Equal("0.75|" & SRID.ToString(), RateVal("SplRate, SRID"))
        Assert.Equal("0.50", Scalar("SELECT SplRate FROM SAM_tPrdSPLRates_H WHERE PrdID = @p0", ID).ToString())
    End Sub

    <Fact>
    Public Sub SaveModify_WithChecker_AppliesChangeOnApproval()
        Save(Req("NC", "SPR02"))
        Save(Req("A", "SPR02", "CHECKER"))
        Save(Req("MC", "SPR02", Rate:="0.75"))
        ' The first approval makes 0.50 live. The later change leaves the live row at 0.50 with
        ' SendToEdit Y, and only the second approval writes 0.75 and clears SendToEdit.
        Assert.Equal("0.50|Y|Y", RateVal("SplRate, Approve, SendToEdit"))
        Assert.Equal("P003", Msgs(Save(Req("A", "SPR02", "CHECKER"))(1)))
        Assert.Equal("0.75|Y|N", RateVal("SplRate, Approve, SendToEdit"))
    End Sub

    <Fact>
    Public Sub RejectedChange_LeavesRateApproved_DeleteRefusedV099()
        Save(Req("NC"))
        Save(Req("MC", "SPR02", Rate:="0.75"))
        Assert.Equal("P004", Msgs(Save(Req("R", "SPR02", "CHECKER"))(1)))
        ' Rejecting the change keeps the approved 0.50 and only sets Reject.
        Assert.Equal("0.50|Y|N|Y", RateVal("SplRate, Approve, SendToEdit, Reject"))
        Dim Reply() As String = New OM_SplRateDetl().FnDeleteFrmDB(Req("D", "SPR02"))
        ' A rate that is already approved cannot be deleted: the delete returns V099 and Approve
        ' stays Y.
        Assert.Equal({"0", "V099", "Y"}, {Reply(0), Msgs(Reply(1)), RateVal("Approve")})
    End Sub

    <Fact>
    Public Sub View_ShowsSavedRateOnly()
        ' Viewing a key with no saved row returns status 1, not the 0 used for refusals, together
        ' with V017.
        Assert.Equal({"1", "V017"}, {Fetch(Req("V"))(0), Msgs(Fetch(Req("V"))(1))})
        Save(Req("NC"))
        Dim Reply() As String = Fetch(Req("V"))
        Assert.Equal({"-1", "0.50", "Authorised"}, {Reply(0), Val(Reply(1), "SplRate"), Val(Reply(1), "EVRECSTATUS")})
    End Sub

    <Fact>
    Public Sub History_LoadsEarlierVersion()
        Save(Req("NC"))
        Save(Req("MC", Rate:="0.75"))
        ' MAX(HistID) picks the newest history row, which holds the 0.50 from before the change.
        ' It is passed in through Hdu.
        Dim HistID As String = CStr(Scalar("SELECT MAX(HistID) FROM SAM_tPrdSPLRates_H WHERE PrdID = @p0", ID))
        Dim Reply() As String = Fetch(Req("H", Hdu:=HistID))
        Assert.Equal({"-1", "0.50", "Authorised"}, {Reply(0), Val(Reply(1), "SplRate"), Val(Reply(1), "EVRECSTATUS")})
    End Sub

    <Fact>
    Public Sub Pending_LoadsQueuedEntry()
        Save(Req("NC", "SPR02"))
        ' For the U tag, the queue entry's ID is passed through Hdu.
        Dim Reply() As String = Fetch(Req("U", "SPR02", "CHECKER", Hdu:=QueueID("SPR02", ID)))
        Assert.Equal({"-1", "Pending authorisation"}, {Reply(0), Val(Reply(1), "EVRECSTATUS")})
    End Sub

    <Fact>
    Public Sub Approve_ApprovesAndRemovesEntry()
        Save(Req("NC", "SPR02"))
        Assert.Equal("P003", Msgs(Save(Req("A", "SPR02", "CHECKER"))(1)))
        Assert.Equal("Y|N|CHECKER", RateVal("Approve, SendToEdit, LstApprvdBy"))
        Assert.Null(QueueID("SPR02", ID))
    End Sub

    <Fact>
    Public Sub Approve_NothingPendingByMakerOrAfterReject_RefusedWithZero()
        ' Each refusal returns status 0. The cases are: nothing queued (P014), the maker approving
        ' their own save (P007), and approval after a reject (V040).
        Assert.Equal("0 P014", StatMsgs(Save(Req("A", "SPR02", "CHECKER"))))
        Save(Req("NC", "SPR02"))
        Assert.Equal("0 P007", StatMsgs(Save(Req("A", "SPR02", "MAKER"))))
        Save(Req("R", "SPR02", "CHECKER"))
        Assert.Equal("0 V040", StatMsgs(Save(Req("A", "SPR02", "CHECKER"))))
        ' The refused approval changes nothing: the row stays unapproved and rejected, and the
        ' queue entry keeps status R.
        Assert.Equal("N|Y|R", RateVal("Approve, Reject") & "|" & Scalar("SELECT Status FROM FRW_tUnAuth WHERE UnAuthID = @p0", QueueID("SPR02", ID)))
    End Sub

    <Fact>
    Public Sub Reject_MarksRateAndEntryRejected()
        Save(Req("NC", "SPR02"))
        Assert.Equal("P004", Msgs(Save(Req("R", "SPR02", "CHECKER"))(1)))
        Assert.Equal("Y", RateVal("Reject"))
        Assert.Equal("R", Scalar("SELECT Status FROM FRW_tUnAuth WHERE UnAuthID = @p0", QueueID("SPR02", ID)))
    End Sub

    <Fact>
    Public Sub DraftSaveNewThenExisting_KeepsOneDraft()
        Assert.Equal("P005", Msgs(Save(Req("NF", Rate:="0.25"))(1)))
        Dim DraftID As String = LastDraft()
        ' Saving with the existing draft ID in Hdu updates that same draft. LastDraft still
        ' returns the same ID, so no second draft is created.
        Dim Reply() As String = Save(Req("GF", Rate:="0.3", Hdu:=DraftID))
        Assert.Equal({"-1", "P005"}, {Reply(0), Msgs(Reply(1))})
        Assert.Equal(DraftID, LastDraft())
        Assert.Contains("<SplRate>0.3<", CStr(Scalar("SELECT ScrXML FROM FRW_tDraft WHERE DraftID = @p0", DraftID)))
    End Sub

    <Fact>
    Public Sub DraftLoad_ShowsDraftUnderItsId()
        Save(Req("NF", Rate:="0.25"))
        Dim Reply() As String = Fetch(Req("G", Hdu:=LastDraft()))
        ' A loaded draft returns its own ID in HDU_PK_ID.
        Assert.Equal({"-1", "0.25", LastDraft()}, {Reply(0), Val(Reply(1), "SplRate"), Val(Reply(1), "HDU_PK_ID")})
    End Sub

    <Fact>
    Public Sub DraftConfirm_SavesRateAndRemovesDraft()
        Save(Req("NF", Rate:="0.25"))
        Dim DraftID As String = LastDraft()
        Assert.Equal("-1", Save(Req("GC", Rate:="0.25", Hdu:=DraftID))(0))
        Assert.Equal("0.25", RateVal("SplRate"))
        ' COUNT(*) is compared with 0L because the scalar comes back as a Long.
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM FRW_tDraft WHERE DraftID = @p0", DraftID))
    End Sub

    <Fact>
    Public Sub Delete_PendingRateOnly()
        Save(Req("NC", "SPR02"))
        ' A rate that is still pending can be deleted (P002), and the row is removed completely.
        Dim Reply() As String = New OM_SplRateDetl().FnDeleteFrmDB(Req("D", "SPR02"))
        Assert.Equal({"-1", "P002"}, {Reply(0), Msgs(Reply(1))})
        Assert.Null(RateVal("Approve"))
        Save(Req("NC"))
        Reply = New OM_SplRateDetl().FnDeleteFrmDB(Req("D"))
        ' After a save without a checker the rate is approved, so the same delete is refused with
        ' V099.
        Assert.Equal({"0", "V099"}, {Reply(0), Msgs(Reply(1))})
    End Sub

    <Fact>
    Public Sub ParentEvent_DisablesTopLevel()
        ' The Click event on CHKIsParent replies with TopLevelDi as its evTASKNAME.
        Assert.Equal("TopLevelDi", Val(New OM_SplRateDetl().FnCallFrmUIEvent(Req("N"), "CHKIsParent", "Click")(1), "evTASKNAME"))
    End Sub

    <Fact>
    Public Sub ListItem_GivesFrameworkList()
        Dim Slab As String = Slabs()(0)
        ' The list for SLAB is XML, and the first entry from Slabs must appear among its Value
        ' elements.
        Assert.Contains(Slab, XElement.Parse(New OM_SplRateDetl().FnRtnListItem("SLAB", Req("N"))).Descendants("Value").Select(Function(e) e.Value))
    End Sub

End Class
