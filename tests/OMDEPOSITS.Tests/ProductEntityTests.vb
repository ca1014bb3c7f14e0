Imports OM_DEPOSITS.DEPOSITS_OM

''' <summary>
''' The product screen's jobs through OM_ProductEntity. Menu PRD01 saves without a checker, PRD02
''' with one. Each test makes products of its own, under new ids.
''' </summary>
Public Class ProductEntityTests

    ''' <summary>
    ''' Main table name passed to Xml for every product request.
    ''' </summary>
    Private Const Prd As String = "SAM_tProductMst"
    ''' <summary>
    ''' Interest parameters sent by default. The history test swaps FIXED for FLOAT to check that
    ''' the earlier version keeps FIXED.
    ''' </summary>
    Private Const IntParam As String = "<NewDataSet><Table><IntRateType>FIXED</IntRateType><IRTAllowOverride>1</IRTAllowOverride></Table></NewDataSet>"

    ''' <summary>
    ''' Defaults with both minimum rules off and their values zero. Fields overrides them by key.
    ''' </summary>
    Private Const PrdFields As String = "PrdID=;PrdDesc=;InterPrdId=;PrdTopLvl=;DPrdTopLvl=;IsReqMinIntDue=N;MinIntDueDay=0;IsReqMonthBaln=N;MonthBalnDays=0"

    ''' <summary>
    ''' A product request: the SAM_tProductMst fields with Fields in place of the defaults, the
    ''' SAM_tPrdParams row and the interest parameters.
    ''' </summary>
    Private Function PXml(ByVal Tag As String, ByVal Mnu As String, ByVal Fields As String, Optional ByVal Params As String = "IsMinBaln=N;MinBalnAmt=0",
                          Optional ByVal Hdu As String = "", Optional ByVal Usr As String = "MAKER", Optional ByVal Ip As String = IntParam) As String
        ' The indexer overwrites a key seen before, so "PrdDesc=D;IsReqMinIntDue=Y" replaces the
        ' defaults "PrdDesc=" and "IsReqMinIntDue=N" and keeps the rest. Empty pieces from doubled
        ' or trailing ";" are skipped. The value is everything after the first "=".
        Dim Map As New Dictionary(Of String, String)
        For Each strField As String In (PrdFields & ";" & Fields).Split(";"c)
            If strField <> "" Then Map(strField.Split("="c)(0)) = strField.Substring(strField.IndexOf("="c) + 1)
        Next
        Return Xml(Tag, Mnu, Usr, Prd, String.Join(";", Map.Select(Function(kv) kv.Key & "=" & kv.Value)), Hdu, "OprnBranch=;intparam=" & Ip, Tbl("SAM_tPrdParams", Params))
    End Function

    Private Function NewID() As String
        ' Gives a fresh PrdID of "T" plus 12 hex digits, so tests never share products.
        Return "T" & Guid.NewGuid().ToString("N").Substring(0, 12)
    End Function

    ''' <summary>
    ''' Saves a new product (NC) on Mnu with the internal id that N shows, and returns its PrdID.
    ''' </summary>
    Private Function NewPrd(ByVal Mnu As String, Optional ByVal Desc As String = "Deposit") As String
        Dim ID As String = NewID()
        ' The internal id shown by the N preview is sent back in the NC save.
        Dim Inter As String = Val(New OM_ProductEntity().FnFetchFrmDB(PXml("N", Mnu, "PrdID=" & ID))(1), "InterPrdId")
        Assert.Equal("-1", New OM_ProductEntity().FnSetToDB(PXml("NC", Mnu, "PrdID=" & ID & ";PrdDesc=" & Desc & ";InterPrdId=" & Inter), "False")(0))
        Return ID
    End Function

    Private Function QueueID(ByVal ID As String) As String
        Return CStr(Scalar("SELECT UnAuthID FROM FRW_tUnAuth WHERE MnuID = 'PRD02' AND ScrMVal = @p0", ID))
    End Function

    Private Function Status(ByVal ID As String) As String
        ' Gives product description, Approve, Reject, SendToEdit and approver, plus Approve of the
        ' product's 'P'-level SAM_tIntParam row. The inner join gives nothing if that row is
        ' missing. CONCAT_WS drops NULLs, which is why a pending product shows five values instead
        ' of six.
        Return CStr(Scalar("SELECT CONCAT_WS('|', p.PrdDesc, p.Approve, p.Reject, p.SendToEdit, p.LstApprvdBy, i.Approve) FROM SAM_tProductMst p " &
            "JOIN SAM_tIntParam i ON i.IntLvl = 'P' AND i.LvlID = p.PrdID WHERE p.PrdID = @p0", ID))
    End Function

    <Fact>
    Public Sub InitPage_SetsOperatingBranch()
        Assert.Equal("001", Val(New OM_ProductEntity().FnInitPage(PXml("N", "PRD01", "PrdID="))(1), "OprnBranch"))
    End Sub

    <Fact>
    Public Sub FetchNew_PreviewsInternalIdOrRefusesExistingKeyV710()
        Dim Reply() As String = New OM_ProductEntity().FnFetchFrmDB(PXml("N", "PRD01", "PrdID=" & NewID() & ";InterPrdId="))
        ' The preview must equal the PRO sequence's current value + 1, read after the fetch. A
        ' PrdID that already exists is refused with V710.
        Assert.Equal(CLng(Scalar("SELECT CurrVal + 1 FROM FRW_tSequence WHERE Purpose = 'PRO'")), CLng(Val(Reply(1), "InterPrdId")))
        Reply = New OM_ProductEntity().FnFetchFrmDB(PXml("N", "PRD01", "PrdID=" & NewPrd("PRD01")))
        Assert.Equal({"0", "V710"}, {Reply(0), Msgs(Reply(1))})
    End Sub

    <Fact>
    Public Sub SaveNew_WithoutChecker_SavesApprovedWithIntParams()
        Dim ID As String = NewPrd("PRD01")
        ' A no-checker save is approved by AUTO, and its interest parameters are approved too.
        Assert.Equal("Deposit|Y|N|N|AUTO|Y", Status(ID))
        Assert.Null(QueueID(ID))
    End Sub

    <Fact>
    Public Sub SaveNew_WithChecker_SavesPendingAndQueues()
        Dim ID As String = NewPrd("PRD02")
        Assert.Equal("Deposit|N|N|Y|N", Status(ID))
        Assert.NotNull(QueueID(ID))
    End Sub

    <Fact>
    Public Sub SaveNew_ShownIdTaken_SavesNextIdWithP010()
        ' Sending the internal id of a saved product makes the new save take the next one, Taken +
        ' 1, and answer P010 instead of failing.
        Dim Taken As String = CStr(Scalar("SELECT InterPrdId FROM SAM_tProductMst WHERE PrdID = @p0", NewPrd("PRD01")))
        Dim Reply() As String = New OM_ProductEntity().FnSetToDB(PXml("NC", "PRD01", "PrdID=" & NewID() & ";PrdDesc=Deposit;InterPrdId=" & Taken), "False")
        Assert.Equal({"-1", "P010"}, {Reply(0), Msgs(Reply(1))})
        Assert.Equal(CLng(Taken) + 1, CLng(Val(Reply(1), "InterPrdId")))
    End Sub

    ''' <summary>
    ''' Each row breaks one rule: empty description, unknown parent product, minimum balance on with
    ''' no amount, minimum interest due on with day 0, or month-balance days that are not a number.
    ''' No product row may be stored.
    ''' </summary>
    <Theory>
    <InlineData("PrdDesc=", "IsMinBaln=N", "V711")>
    <InlineData("PrdDesc=D;PrdTopLvl=NOSUCH", "IsMinBaln=N", "V002")>
    <InlineData("PrdDesc=D", "IsMinBaln=Y;MinBalnAmt=", "V711")>
    <InlineData("PrdDesc=D;IsReqMinIntDue=Y;MinIntDueDay=0", "IsMinBaln=N", "V002")>
    <InlineData("PrdDesc=D;IsReqMonthBaln=Y;MonthBalnDays=x", "IsMinBaln=N", "V002")>
    Public Sub SaveNew_BrokenRule_Refused(ByVal Fields As String, ByVal Params As String, ByVal MsgID As String)
        Dim ID As String = NewID()
        Dim Reply() As String = New OM_ProductEntity().FnSetToDB(PXml("NC", "PRD01", "PrdID=" & ID & ";InterPrdId=;" & Fields, Params), "False")
        Assert.Equal({"0", MsgID}, {Reply(0), Msgs(Reply(1))})
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM SAM_tProductMst WHERE PrdID = @p0", ID))
    End Sub

    <Fact>
    Public Sub SaveModify_BrokenRule_RefusedUnchanged()
        Dim ID As String = NewPrd("PRD01")
        ' A modify with an empty description is refused with V711, and the stored description
        ' stays.
        Dim Reply() As String = New OM_ProductEntity().FnSetToDB(PXml("MC", "PRD01", "PrdID=" & ID & ";PrdDesc="), "False")
        Assert.Equal({"0", "V711"}, {Reply(0), Msgs(Reply(1))})
        Assert.Equal("Deposit", Scalar("SELECT PrdDesc FROM SAM_tProductMst WHERE PrdID = @p0", ID))
    End Sub

    <Fact>
    Public Sub Modify_LoadsProductWithParentAndIntParamsAsOneZero()
        Dim Parent As String = NewPrd("PRD01", "Parent")
        Dim ID As String = NewID()
        ' A child of Parent with minimum balance on (100), which is why evTASKNAME comes back as
        ' EnMiniBal.
        Call New OM_ProductEntity().FnSetToDB(PXml("NC", "PRD01", "PrdID=" & ID & ";PrdDesc=Child;InterPrdId=;PrdTopLvl=" & Parent, "IsMinBaln=Y;MinBalnAmt=100"), "False")
        Dim Reply() As String = New OM_ProductEntity().FnFetchFrmDB(PXml("M", "PRD01", "PrdID=" & ID))
        Dim Params As XElement = XElement.Parse(Val(Reply(1), "intparam"))
        ' DPrdTopLvl carries the parent's description. On modify, the override flags come back as
        ' 1/0, including ICTAllowOverride, which was never sent, while View returns "True" for the
        ' same flag.
        Assert.Equal({"-1", "Parent", "EnMiniBal", "1", "0"}, {Reply(0), Val(Reply(1), "DPrdTopLvl"), Val(Reply(1), "evTASKNAME"),
            Params...<IRTAllowOverride>.Value, Params...<ICTAllowOverride>.Value})
    End Sub

    <Fact>
    Public Sub Modify_PendingProduct_LoadsQueuedCopy()
        Dim ID As String = NewPrd("PRD02", "Queued")
        Dim Reply() As String = New OM_ProductEntity().FnFetchFrmDB(PXml("M", "PRD02", "PrdID=" & ID))
        ' A pending product's modify loads the queued copy, marked "Pending authorisation".
        Assert.Equal({"-1", "Queued", "Pending authorisation"}, {Reply(0), Val(Reply(1), "PrdDesc"), Val(Reply(1), "EVRECSTATUS")})
    End Sub

    <Fact>
    Public Sub SaveModify_WithoutChecker_UpdatesAndKeepsEarlierVersionInHistory()
        Dim ID As String = NewPrd("PRD01")
        Dim Reply() As String = New OM_ProductEntity().FnSetToDB(PXml("MC", "PRD01", "PrdID=" & ID & ";PrdDesc=Changed"), "False")
        Assert.Equal({"-1", "P001"}, {Reply(0), Msgs(Reply(1))})
        Assert.Equal("Changed|Y|N|N|AUTO|Y", Status(ID))
        ' The history rows of the product and of its interest parameters both hold the earlier
        ' description, each with LnkID 1.
        Assert.Equal("Deposit|1|1", Scalar("SELECT CONCAT_WS('|', h.PrdDesc, h.LnkID, i.LnkID) FROM SAM_tProductMst_H h JOIN SAM_tIntParam_H i ON i.LvlID = h.PrdID WHERE h.PrdID = @p0", ID))
    End Sub

    <Fact>
    Public Sub SaveModify_WithChecker_MarksProductAndQueuesChange_RejectKeepsItApproved()
        Dim ID As String = NewPrd("PRD01")
        ' With a checker, a change to an approved product only sets SendToEdit. The new
        ' description waits in the queue entry.
        Assert.Equal("-1", New OM_ProductEntity().FnSetToDB(PXml("MC", "PRD02", "PrdID=" & ID & ";PrdDesc=Changed"), "False")(0))
        Assert.Equal("Deposit|Y|N|Y|AUTO|Y", Status(ID))
        Assert.Contains("Changed", CStr(Scalar("SELECT ScrXML FROM FRW_tUnAuth WHERE UnAuthID = @p0", QueueID(ID))))
        Assert.Equal("-1", New OM_ProductEntity().FnSetToDB(PXml("R", "PRD02", "PrdID=" & ID, Usr:="CHECKER"), "False")(0))
        ' A reject leaves the stored version approved, sets Reject and clears SendToEdit.
        Assert.Equal("Deposit|Y|Y|N|AUTO|Y", Status(ID))
    End Sub

    <Fact>
    Public Sub View_ShowsProductOrRefusesUnknownV002()
        Dim Reply() As String = New OM_ProductEntity().FnFetchFrmDB(PXml("V", "PRD01", "PrdID=" & NewPrd("PRD01")))
        Assert.Equal({"-1", "Deposit", "True"}, {Reply(0), Val(Reply(1), "PrdDesc"), XElement.Parse(Val(Reply(1), "intparam"))...<IRTAllowOverride>.Value})
        Reply = New OM_ProductEntity().FnFetchFrmDB(PXml("V", "PRD01", "PrdID=" & NewID()))
        Assert.Equal({"0", "V002"}, {Reply(0), Msgs(Reply(1))})
    End Sub

    <Fact>
    Public Sub History_LoadsEarlierVersionWithItsIntParams()
        Dim ID As String = NewPrd("PRD01")
        Call New OM_ProductEntity().FnSetToDB(PXml("MC", "PRD01", "PrdID=" & ID & ";PrdDesc=Changed", Ip:=IntParam.Replace("FIXED", "FLOAT")), "False")
        Dim HistID As String = CStr(Scalar("SELECT MAX(HistID) FROM SAM_tProductMst_H WHERE PrdID = @p0", ID))
        Dim Reply() As String = New OM_ProductEntity().FnFetchFrmDB(PXml("H", "PRD01", "PrdID=" & ID, Hdu:=HistID))
        ' The history row returns the interest parameters as they were before the change, still
        ' FIXED.
        Assert.Equal({"-1", "Deposit", "FIXED"}, {Reply(0), Val(Reply(1), "PrdDesc"), XElement.Parse(Val(Reply(1), "intparam"))...<IntRateType>.Value})
    End Sub

    <Fact>
    Public Sub Pending_LoadsQueuedEntry()
        Dim ID As String = NewPrd("PRD02")
        ' PrdID is sent empty. The reply takes it from the queued entry and flags
        ' evRecModifiedStatus Y.
        Dim Reply() As String = New OM_ProductEntity().FnFetchFrmDB(PXml("U", "PRD02", "PrdID=", Hdu:=QueueID(ID), Usr:="CHECKER"))
        Assert.Equal({"-1", ID, "Y"}, {Reply(0), Val(Reply(1), "PrdID"), Val(Reply(1), "evRecModifiedStatus")})
    End Sub

    <Fact>
    Public Sub Approve_AppliesQueuedCopyAndRemovesEntry()
        Dim ID As String = NewPrd("PRD02")
        Dim Reply() As String = New OM_ProductEntity().FnSetToDB(PXml("A", "PRD02", "PrdID=" & ID, Usr:="CHECKER"), "False")
        Assert.Equal({"-1", "P003"}, {Reply(0), Msgs(Reply(1))})
        Assert.Equal("Deposit|Y|N|N|CHECKER|Y", Status(ID))
        Assert.Null(QueueID(ID))
    End Sub

    <Fact>
    Public Sub Approve_ByMakerAfterRejectOrNothingPending_RefusedWithZero()
        Dim ID As String = NewPrd("PRD02")
        ' Same refusals as on the cheque screen: P007 for MAKER, V040 after a reject, P014 for a
        ' product with nothing queued. The trailing R is the queue entry's status, after five
        ' status values with one NULL dropped.
        Assert.Equal("0 P007", StatMsgs(New OM_ProductEntity().FnSetToDB(PXml("A", "PRD02", "PrdID=" & ID), "False")))
        Call New OM_ProductEntity().FnSetToDB(PXml("R", "PRD02", "PrdID=" & ID, Usr:="CHECKER"), "False")
        Assert.Equal("0 V040", StatMsgs(New OM_ProductEntity().FnSetToDB(PXml("A", "PRD02", "PrdID=" & ID, Usr:="CHECKER"), "False")))
        Assert.Equal("0 P014", StatMsgs(New OM_ProductEntity().FnSetToDB(PXml("A", "PRD02", "PrdID=" & NewID(), Usr:="CHECKER"), "False")))
        Assert.Equal("Deposit|N|Y|Y|N|R", Status(ID) & "|" & Scalar("SELECT Status FROM FRW_tUnAuth WHERE UnAuthID = @p0", QueueID(ID)))
    End Sub

    <Fact>
    Public Sub Reject_MarksProductAndEntryRejected()
        Dim ID As String = NewPrd("PRD02")
        Dim Reply() As String = New OM_ProductEntity().FnSetToDB(PXml("R", "PRD02", "PrdID=" & ID, Usr:="CHECKER"), "False")
        Assert.Equal({"-1", "P004"}, {Reply(0), Msgs(Reply(1))})
        ' A rejected new product stays unapproved, with Reject and SendToEdit both set.
        Assert.Equal("Deposit|N|Y|Y|N", Status(ID))
        Assert.Equal("R", Scalar("SELECT Status FROM FRW_tUnAuth WHERE UnAuthID = @p0", QueueID(ID)))
    End Sub

    <Fact>
    Public Sub DraftSaveNewThenExisting_KeepsOneDraft()
        Dim ID As String = NewID()
        Assert.Equal("P005", Msgs(New OM_ProductEntity().FnSetToDB(PXml("NF", "PRD01", "PrdID=" & ID & ";PrdDesc=First"), "False")(1)))
        ' Takes the newest draft of any menu as this one, so nothing may save a draft between
        ' these calls.
        Dim DraftID As String = CStr(Scalar("SELECT MAX(DraftID) FROM FRW_tDraft"))
        ' GF with the draft id updates in place: the highest DraftID is unchanged and its ScrXML
        ' now holds "Second".
        Assert.Equal("-1", New OM_ProductEntity().FnSetToDB(PXml("GF", "PRD01", "PrdID=" & ID & ";PrdDesc=Second", Hdu:=DraftID), "False")(0))
        Assert.Equal(DraftID, CStr(Scalar("SELECT MAX(DraftID) FROM FRW_tDraft")))
        Assert.Contains("Second", CStr(Scalar("SELECT ScrXML FROM FRW_tDraft WHERE DraftID = @p0", DraftID)))
    End Sub

    <Fact>
    Public Sub DraftLoad_ShowsDraftUnderItsId()
        Dim ID As String = NewID()
        Call New OM_ProductEntity().FnSetToDB(PXml("NF", "PRD01", "PrdID=" & ID & ";PrdDesc=Drafted;IsReqMinIntDue=N"), "False")
        Dim DraftID As String = CStr(Scalar("SELECT MAX(DraftID) FROM FRW_tDraft"))
        Dim Reply() As String = New OM_ProductEntity().FnFetchFrmDB(PXml("G", "PRD01", "PrdID=", Hdu:=DraftID))
        ' The G fetch returns the draft id in HDU_PK_ID. Minimum balance is off by default, hence
        ' DiMiniBal.
        Assert.Equal({"-1", ID, DraftID, "DiMiniBal"}, {Reply(0), Val(Reply(1), "PrdID"), Val(Reply(1), "HDU_PK_ID"), Val(Reply(1), "evTASKNAME")})
    End Sub

    <Fact>
    Public Sub DraftConfirm_SavesProductAndRemovesDraft()
        Dim ID As String = NewID()
        Call New OM_ProductEntity().FnSetToDB(PXml("NF", "PRD01", "PrdID=" & ID & ";PrdDesc=Drafted"), "False")
        Dim DraftID As String = CStr(Scalar("SELECT MAX(DraftID) FROM FRW_tDraft"))
        ' GC saves the drafted product as approved by AUTO and removes the draft.
        Assert.Equal("-1", New OM_ProductEntity().FnSetToDB(PXml("GC", "PRD01", "PrdID=" & ID & ";PrdDesc=Drafted;InterPrdId=", Hdu:=DraftID), "False")(0))
        Assert.Equal("Drafted|Y|N|N|AUTO|Y", Status(ID))
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM FRW_tDraft WHERE DraftID = @p0", DraftID))
    End Sub

    <Theory>
    <InlineData("CHKIsMinBaln", "MinBalnAmt")>
    <InlineData("CHKIsReqMinIntDue", "MinIntDueDay")>
    <InlineData("CHKIsReqMonthBaln", "MonthBalnDays")>
    Public Sub FlagEvent_FlagNo_DisablesAndZeroesItsField(ByVal Ctrl As String, ByVal Field As String)
        ' All three flags are N while their fields hold 7. Clicking one flag's control must zero
        ' its field and return a TBLOMTASK entry for "TTN" + field with ENABLE "n".
        Dim Reply() As String = New OM_ProductEntity().FnCallFrmUIEvent(PXml("N", "PRD01", "PrdID=;IsReqMinIntDue=N;MinIntDueDay=7;IsReqMonthBaln=N;MonthBalnDays=7",
            "IsMinBaln=N;MinBalnAmt=7"), Ctrl, "Click")
        Dim Task As XElement = XElement.Parse(Reply(1))...<TBLOMTASK>.First(Function(t) t.<CTLID>.Value = "TTN" & Field)
        Assert.Equal({"0", "n"}, {Val(Reply(1), Field), Task.<ENABLE>.Value})
    End Sub

    <Fact>
    Public Sub IntParamButton_ReturnsDialogScript()
        ' The interest parameter button answers with script in evOMSplValue that opens the
        ' interest parameter page.
        Dim Reply() As String = New OM_ProductEntity().FnCallFrmUIEvent(PXml("M", "PRD01", "PrdID=;IsReqMinIntDue=Y;MinIntDueDay=5;IsReqMonthBaln=N"), "BTNIntParameters", "ServerClick")
        Assert.Contains("/Includes/IntParam.aspx", Val(Reply(1), "evOMSplValue"))
    End Sub

    <Fact>
    Public Sub ListItem_ListsApprovedProductsOnly()
        Dim Approved As String = NewPrd("PRD01"), Pending As String = NewPrd("PRD02")
        ' The PRDTOPLVL list offers the product approved on PRD01 but not the one still pending on
        ' PRD02.
        Dim Values = XElement.Parse(New OM_ProductEntity().FnRtnListItem("PRDTOPLVL", PXml("N", "PRD01", "PrdID="))).Descendants("Value").Select(Function(e) e.Value)
        Assert.Contains(Approved, Values)
        Assert.DoesNotContain(Pending, Values)
    End Sub

End Class
