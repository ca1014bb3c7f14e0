Imports OM_DEPOSITS.DEPOSITS_OM
Imports OM_DEPOSITS.OM_DEPOSITS

''' <summary>
''' Rows of other screens and modules that the rate screens read: slabs saved once through the slab
''' screen, and a new product (or FRW claim) for each test, so every test has keys of its own.
''' </summary>
Public Module RateData

    ''' <summary>
    ''' Stays Nothing until the first call to Slabs, then holds the two slab IDs for the rest of the
    ''' run, so every test class shares one pair of slab rows.
    ''' </summary>
    Private strSlabs() As String

    ''' <summary>
    ''' SlabIDs of a 0-1 year Duration slab and a 0-100000 Amount slab.
    ''' </summary>
    Public Function Slabs() As String()
        ' The first caller creates both slabs and later callers get the same array. Index 0 is the
        ' Duration slab and index 1 the Amount slab; tests rely on that order when they put
        ' Slabs()(1) in the DurSlab column to force a wrong-type refusal.
        If strSlabs Is Nothing Then
            strSlabs = {NewSlab("SlabType=Duration;LowerLmtYrs=0;LowerLmtMns=0;LowerLmtDays=0;UpperLmtYrs=1;UpperLmtMns=0;UpperLmtDays=0"),
                        NewSlab("SlabType=Amount;LowerLimitAmt=0;UpperLimitAmt=100000")}
        End If
        Return strSlabs
    End Function

    Private Function NewSlab(ByVal Fields As String) As String
        ' A new-mode fetch with a blank SlabID returns the ID the slab screen issues, read from
        ' the reply's second element. The save that follows needs this ID, so the fetch must come
        ' first.
        Dim ID As String = Val(New OM_SlabInfo().FnFetchFrmDB(Xml("N", "SLB01", "MAKER", "SAM_tSlabInfo", "SlabID=;" & Fields & ";SlabDetail="))(1), "SlabID")
        ' The reply of this save is thrown away, so a failed slab save only shows up later, when
        ' tests use the slab ID.
        Call New OM_SlabInfo().FnSetToDB(Xml("NC", "SLB01", "MAKER", "SAM_tSlabInfo", "SlabID=" & ID & ";" & Fields & ";SlabDetail="), False)
        Return ID
    End Function

    ''' <summary>
    ''' A new product id (PrdDesc "Test product"), or a new FRW reference with borrower B1, claim C1.
    ''' </summary>
    Public Function NewID(ByVal Optional FRW As Boolean = False) As String
        ' The key is "T" plus the first 12 hex digits of a hyphen-free GUID, 13 characters in all.
        ' Tests therefore never share header, queue or history rows.
        Dim ID As String = "T" & Guid.NewGuid().ToString("N").Substring(0, 12)
        ' With FRW set, this writes a claim reference with borrower B1 and claim C1, which
        ' FRWprdIRDetlTests.Keys sends back. Otherwise it writes a product row whose description
        ' the product screens return in DPrdID.
        Scalar(If(FRW, "INSERT INTO Ref_tFRWClaim (RefID, BorrwID, ClaimNo, RefDesc) VALUES (@p0, 'B1', 'C1', 'Test reference')",
                  "INSERT INTO SAM_tProductMst (PrdID, PrdDesc) VALUES (@p0, 'Test product')"), ID)
        ' REPLACE INTO lets every test rerun this without a duplicate-key error, so charge TCH1
        ' and rate TSR1 always exist; ProdChargesTests sends ChrgID=TCH1 in its keys.
        Scalar("REPLACE INTO SAM_tChargeMst VALUES ('TCH1', 'Test charge'); REPLACE INTO SAM_tSplRateMst VALUES ('TSR1', 'Test rate')")
        Return ID
    End Function

    Public Function QueueID(ByVal Mnu As String, ByVal ID As String) As String
        ' ScrMVal must start with ID followed by "|", so the pipe stops a key such as T1 from
        ' matching T10. The tests expect Nothing once no entry is left.
        Return CStr(Scalar("SELECT UnAuthID FROM FRW_tUnAuth WHERE MnuID = @p0 AND ScrMVal LIKE CONCAT(@p1, '|%')", Mnu, ID))
    End Function

    Public Function LastDraft() As String
        ' The highest DraftID in the table is taken to be the draft made by the NF save just
        ' before it.
        Return CStr(Scalar("SELECT MAX(DraftID) FROM FRW_tDraft"))
    End Function

End Module

''' <summary>
''' The jobs the product-rate, FRW-rate and charge screens share, run by each derived class through
''' its own OM class. Menu Mnu & "01" saves without a checker, Mnu & "02" with one. Each test's
''' record has the key of a new product (or reference), ID.
''' </summary>
Public MustInherit Class GridScreenTests

    ''' <summary>
    ''' Set once in the constructor. xUnit builds a new instance for each test, so each test gets a
    ''' fresh product or reference.
    ''' </summary>
    Protected ReadOnly ID As String
    ''' <summary>
    ''' Each derived class supplies these. Mnu is the menu prefix and Hdr the header table; KeyCol
    ''' is the header column holding ID and IDCol the generated header id. GrdCol is the grid field
    ''' in requests and replies, and RateCol the grid attribute and detail column that carry the
    ''' rate.
    ''' </summary>
    Protected MustOverride ReadOnly Property Mnu As String
    Protected MustOverride ReadOnly Property Hdr As String
    Protected MustOverride ReadOnly Property KeyCol As String
    Protected MustOverride ReadOnly Property IDCol As String
    Protected MustOverride ReadOnly Property GrdCol As String
    Protected MustOverride ReadOnly Property RateCol As String
    Protected MustOverride Function Keys() As String
    ''' <summary>
    ''' Each override makes a new OM object per call, so no object state carries from one call to
    ''' the next within a test.
    ''' </summary>
    Protected MustOverride Function Init(ByVal X As String) As String()
    Protected MustOverride Function Fetch(ByVal X As String) As String()
    Protected MustOverride Function Save(ByVal X As String) As String()
    Protected MustOverride Function Delete(ByVal X As String) As String()
    Protected MustOverride Function UIEvent(ByVal X As String) As String()
    Protected MustOverride Function List(ByVal Purpose As String, ByVal X As String) As String

    Protected Sub New(ByVal FRW As Boolean)
        ID = NewID(FRW)
    End Sub

    ''' <summary>
    ''' A request for this test's record on menu Mnu & Suffix: header id HdrID, grid rows Rows
    ''' (see GrdRow).
    ''' </summary>
    Protected Function Req(ByVal Tag As String, ByVal Optional Suffix As String = "01", ByVal Optional Usr As String = "MAKER", ByVal Optional HdrID As String = "",
                           ByVal Optional Rows As String = "", ByVal Optional Hdu As String = "", ByVal Optional SlabDet As String = "") As String
        ' Keys() comes first, then IDCol, which is blank for new records and set for modifies.
        ' Duration is always the chosen duration slab type and IsRevActLvl is N, which one product
        ' theory rewrites. The grid is wrapped in NewDataSet only when Rows is non-empty. For
        ' example, Mnu "IRT" with Suffix "02" targets menu IRT02.
        Return Xml(Tag, Mnu & Suffix, Usr, Hdr, Keys() & ";" & IDCol & "=" & HdrID & ";DurSlabType=Duration;AmtSlabType=;PerSlabType=;PercSlabType=;IsRevActLvl=N;Allowoverride=N;DPrdID=;DChrgID=",
                   Hdu, "OpBrid=;" & GrdCol & "=" & If(Rows = "", "", "<NewDataSet>" & Rows & "</NewDataSet>") & ";SlabDet=" & SlabDet)
    End Function

    Protected Function GrdRow(ByVal Slab As String, ByVal Rate As String, ByVal Optional Status As String = "NI") As String
        ' NI marks a new row, and the tests also send U and D. Only DurSlab and the rate are
        ' filled. For example, GrdRow(s, "5") on the product screen gives GrdRecStatus="NI" ...
        ' DurSlab=s ... ROI="5".
        Return "<ITEMDET GrdRecStatus=""" & Status & """ PKID="""" " & IDCol & "="""" DurSlab=""" & Slab & """ AmtSlab="""" PerSlab="""" " & RateCol & "=""" & Rate & """ />"
    End Function

    Private Function TwoRows(ByVal Rate As String) As String
        ' Both rows use the same Duration slab, so after a save Rates() reads "5," & Rate, for
        ' example "5,6".
        Return GrdRow(Slabs()(0), "5") & GrdRow(Slabs()(0), Rate)
    End Function

    ''' <summary>
    ''' Saves the record (NC) with rates 5 and Rate on menu Suffix.
    ''' </summary>
    Private Sub SaveNew(ByVal Optional Suffix As String = "01", ByVal Optional Rate As String = "6")
        ' Only for setup that must succeed; tests of refused saves call Save directly.
        Assert.Equal("-1", Save(Req("NC", Suffix, Rows:=TwoRows(Rate)))(0))
    End Sub

    Private Function HdrVal(ByVal Cols As String) As Object
        ' CONCAT_WS joins the columns with "|", so "Approve, SendToEdit" reads as for example
        ' "Y|N". The tests read a missing header row as Null.
        Return Scalar("SELECT CONCAT_WS('|', " & Cols & ") FROM " & Hdr & " WHERE " & KeyCol & " = @p0", ID)
    End Function

    ''' <summary>
    ''' The rates of the record's slab rows, in order.
    ''' </summary>
    Private Function Rates() As Object
        ' Adding 0e0 turns the stored rate into a double, so trailing zeros drop out: 7.50 reads
        ' as 7.5 and 6.00 as 6. PKID order keeps the rows in insertion order.
        Return Scalar("SELECT GROUP_CONCAT(d." & RateCol & " + 0e0 ORDER BY PKID) FROM " & Hdr & " h JOIN " & Det() & " d ON d." & IDCol & " = h." & IDCol & " WHERE h." & KeyCol & " = @p0", ID)
    End Function

    Private Function Det() As String
        ' SAM_tPrdIRHdr becomes SAM_tPrdIRDetl and Ref_tFRWPrdIRHdr becomes Ref_tFRWPrdIRDetl.
        ' Names containing "Chrg" use upper case, so SAM_tPrdChrgHdr becomes SAM_tPrdChrgDETL.
        ' History tables add "_H" to both names.
        Return Hdr.Replace("Hdr", If(Hdr.Contains("Chrg"), "DETL", "Detl"))
    End Function

    <Fact>
    Public Sub InitPage_SetsCurrencyAndBranch()
        Dim Reply() As String = Init(Req("N"))
        Assert.Equal({"-1", "INR", "001"}, {Reply(0), Val(Reply(1), "CyID"), Val(Reply(1), "OpBrid")})
    End Sub

    <Fact>
    Public Sub FetchNew_AcceptsNewKeyOnly()
        ' A new-mode fetch passes while the key is unused. After SaveNew the same key is refused
        ' with status 1 and V730.
        Assert.Equal("-1", Fetch(Req("N"))(0))
        SaveNew()
        Dim Reply() As String = Fetch(Req("N"))
        Assert.Equal({"1", "V730"}, {Reply(0), Msgs(Reply(1))})
    End Sub

    <Fact>
    Public Sub SaveNew_WithoutChecker_SavesApprovedWithSlabRows()
        Dim Reply() As String = Save(Req("NC", Rows:=TwoRows("6")))
        Assert.Equal({"-1", "P020"}, {Reply(0), Msgs(Reply(1))})
        ' On menu 01 the record is approved straight away with LstApprvdBy AUTO, and both slab
        ' rows are stored.
        Assert.Equal("Y|N|AUTO", HdrVal("Approve, SendToEdit, LstApprvdBy"))
        Assert.Equal("5,6", Rates())
    End Sub

    <Fact>
    Public Sub SaveNew_WithChecker_SavesPendingAndQueues()
        Dim Reply() As String = Save(Req("NC", "02", Rows:=TwoRows("6")))
        Assert.Equal({"-1", "P006"}, {Reply(0), Msgs(Reply(1))})
        ' On menu 02 the header stays unapproved with SendToEdit Y, and an entry is queued under
        ' menu Mnu & "02".
        Assert.Equal("N|Y", HdrVal("Approve, SendToEdit"))
        Assert.NotNull(QueueID(Mnu & "02", ID))
    End Sub

    <Theory>
    <InlineData(1, "6")>
    <InlineData(0, "x")>
    <InlineData(0, "")>
    Public Sub SaveNew_WrongSlabTypeOrRate_RefusedV002(ByVal Slab As Integer, ByVal Rate As String)
        ' Slab 1 puts the Amount slab in the DurSlab column, "x" is not a number and "" is empty.
        ' Each case is refused with status 0 and V002, and no header row is written.
        Dim Reply() As String = Save(Req("NC", Rows:=GrdRow(Slabs()(Slab), Rate)))
        Assert.Equal({"0", "V002"}, {Reply(0), Msgs(Reply(1))})
        Assert.Null(HdrVal("Approve"))
    End Sub

    <Fact>
    Public Sub Modify_LoadsHeaderAndGrid()
        SaveNew()
        Dim Reply() As String = Fetch(Req("M"))
        Assert.Equal("-1", Reply(0))
        Assert.Equal(2, XElement.Parse(Val(Reply(1), GrdCol)).Elements("ITEMDET").Count())
        Assert.Equal(HdrVal(IDCol), Val(Reply(1), IDCol))
    End Sub

    <Fact>
    Public Sub Modify_PendingRecord_LoadsQueuedCopy()
        SaveNew("02")
        Dim Reply() As String = Fetch(Req("M", "02"))
        ' Fetching a record still pending on menu 02 returns the queued copy with the text
        ' "Pending authorisation".
        Assert.Equal({"-1", "Pending authorisation", "Y"}, {Reply(0), Val(Reply(1), "EVRECSTATUS"), Val(Reply(1), "SendToEdit")})
    End Sub

    <Fact>
    Public Sub SaveModify_WithoutChecker_UpdatesAndKeepsHistory()
        SaveNew()
        ' The modify sends the stored header id and one U row at 7.5. Afterwards Rates() reads
        ' only "7.5", so the earlier rows 5 and 6 are gone. History then holds two detail rows,
        ' the two rows of the earlier version.
        Dim Reply() As String = Save(Req("MC", HdrID:=CStr(HdrVal(IDCol)), Rows:=GrdRow(Slabs()(0), "7.5", "U")))
        Assert.Equal({"-1", "P001"}, {Reply(0), Msgs(Reply(1))})
        Assert.Equal("7.5", Rates())
        Assert.Equal(2L, Scalar("SELECT COUNT(*) FROM " & Hdr & "_H h JOIN " & Det() & "_H d ON d.HistID = h.HistID WHERE h." & KeyCol & " = @p0", ID))
    End Sub

    <Fact>
    Public Sub SaveModify_WithChecker_AppliesChangeOnApproval()
        SaveNew("02")
        Save(Req("A", "02", "CHECKER"))
        ' This grid updates 5, deletes 6 and adds 8. Until the checker approves, the live rates
        ' stay "5,6" with SendToEdit Y. After approval they read "5,8" and SendToEdit returns to
        ' N.
        Dim Reply() As String = Save(Req("MC", "02", HdrID:=CStr(HdrVal(IDCol)), Rows:=GrdRow(Slabs()(0), "5", "U") & GrdRow(Slabs()(0), "6", "D") & GrdRow(Slabs()(0), "8")))
        Assert.Equal({"-1", "P001"}, {Reply(0), Msgs(Reply(1))})
        Assert.Equal("Y|Y|5,6", HdrVal("Approve, SendToEdit") & "|" & Rates().ToString())
        Assert.Equal("P003", Msgs(Save(Req("A", "02", "CHECKER"))(1)))
        Assert.Equal("Y|N|5,8", HdrVal("Approve, SendToEdit") & "|" & Rates().ToString())
    End Sub

    <Fact>
    Public Sub RejectedChange_LeavesRecordApproved_DeleteRefusedV099()
        SaveNew()
        ' A record approved on menu 01 is changed on menu 02 to rates 5 and 8. After the rejection
        ' it keeps Approve Y and rates 5,6 and also carries Reject Y.
        Save(Req("MC", "02", HdrID:=CStr(HdrVal(IDCol)), Rows:=TwoRows("8")))
        Assert.Equal("P004", Msgs(Save(Req("R", "02", "CHECKER"))(1)))
        Assert.Equal("Y|N|Y|5,6", HdrVal("Approve, SendToEdit, Reject") & "|" & Rates().ToString())
        Dim Reply() As String = Delete(Req("D", "02"))
        Assert.Equal({"0", "V099", "Y"}, {Reply(0), Msgs(Reply(1)), HdrVal("Approve")})
    End Sub

    <Fact>
    Public Sub View_ShowsSavedRecordOnly()
        ' View is refused with status 1 and V017 before any save. Afterwards it shows "Authorised"
        ' and the saved slab.
        Dim Reply() As String = Fetch(Req("V"))
        Assert.Equal({"1", "V017"}, {Reply(0), Msgs(Reply(1))})
        SaveNew()
        Reply = Fetch(Req("V"))
        Assert.Equal({"-1", "Authorised"}, {Reply(0), Val(Reply(1), "EVRECSTATUS")})
        Assert.Contains("DurSlab=""" & Slabs()(0) & """", Val(Reply(1), GrdCol))
    End Sub

    <Fact>
    Public Sub History_LoadsEarlierVersion()
        SaveNew(Rate:="6")
        ' This second save at rate 9 leaves the rate-6 version in history. MAX(HistID) picks that
        ' history row, and Hdu carries it into the H fetch.
        Save(Req("MC", HdrID:=CStr(HdrVal(IDCol)), Rows:=TwoRows("9")))
        Dim HistID As String = CStr(Scalar("SELECT MAX(HistID) FROM " & Hdr & "_H WHERE " & KeyCol & " = @p0", ID))
        Dim Reply() As String = Fetch(Req("H", Hdu:=HistID))
        Assert.Equal("-1", Reply(0))
        Assert.Contains(RateCol & "=""6", Val(Reply(1), GrdCol))
    End Sub

    <Fact>
    Public Sub Pending_LoadsQueuedEntry()
        SaveNew("02")
        ' The checker loads the pending copy by passing the queue entry's UnAuthID in Hdu.
        Dim Reply() As String = Fetch(Req("U", "02", "CHECKER", Hdu:=QueueID(Mnu & "02", ID)))
        Assert.Equal({"-1", "Pending authorisation"}, {Reply(0), Val(Reply(1), "EVRECSTATUS")})
    End Sub

    <Fact>
    Public Sub Approve_ApprovesAndRemovesEntry_NotByMaker()
        SaveNew("02")
        ' The maker cannot approve their own entry (P007). The checker's approval records CHECKER
        ' and removes the queue entry.
        Assert.Equal("P007", Msgs(Save(Req("A", "02", "MAKER"))(1)))
        Assert.Equal("P003", Msgs(Save(Req("A", "02", "CHECKER"))(1)))
        Assert.Equal("Y|N|CHECKER", HdrVal("Approve, SendToEdit, LstApprvdBy"))
        Assert.Null(QueueID(Mnu & "02", ID))
    End Sub

    <Fact>
    Public Sub Approve_NothingPendingByMakerOrAfterReject_RefusedWithZero()
        ' Approval fails with status 0 in three cases: nothing is queued (P014), the maker
        ' approves (P007), or the entry was already rejected (V040). The rejected entry stays
        ' queued with status R.
        Assert.Equal("0 P014", StatMsgs(Save(Req("A", "02", "CHECKER"))))
        SaveNew("02")
        Assert.Equal("0 P007", StatMsgs(Save(Req("A", "02", "MAKER"))))
        Save(Req("R", "02", "CHECKER"))
        Assert.Equal("0 V040", StatMsgs(Save(Req("A", "02", "CHECKER"))))
        Assert.Equal("N|Y|R", HdrVal("Approve, Reject") & "|" & Scalar("SELECT Status FROM FRW_tUnAuth WHERE UnAuthID = @p0", QueueID(Mnu & "02", ID)))
    End Sub

    <Fact>
    Public Sub Reject_MarksRecordAndEntryRejected()
        SaveNew("02")
        Assert.Equal("P004", Msgs(Save(Req("R", "02", "CHECKER"))(1)))
        Assert.Equal("Y", HdrVal("Reject"))
        Assert.Equal("R", Scalar("SELECT Status FROM FRW_tUnAuth WHERE UnAuthID = @p0", QueueID(Mnu & "02", ID)))
    End Sub

    <Fact>
    Public Sub DraftSaveNewThenExisting_KeepsOneDraft()
        ' NF saves a draft. GF, with that draft's id in Hdu, rewrites the same draft instead of
        ' adding one, so LastDraft is unchanged and ScrXML now holds 4.5.
        Assert.Equal("P005", Msgs(Save(Req("NF", Rows:=GrdRow(Slabs()(0), "4")))(1)))
        Dim DraftID As String = LastDraft()
        Dim Reply() As String = Save(Req("GF", Rows:=GrdRow(Slabs()(0), "4.5"), Hdu:=DraftID))
        Assert.Equal({"-1", "P005"}, {Reply(0), Msgs(Reply(1))})
        Assert.Equal(DraftID, LastDraft())
        Assert.Contains("4.5", CStr(Scalar("SELECT ScrXML FROM FRW_tDraft WHERE DraftID = @p0", DraftID)))
    End Sub

    <Fact>
    Public Sub DraftLoad_ShowsDraftUnderItsId()
        Save(Req("NF", Rows:=GrdRow(Slabs()(0), "4")))
        Dim Reply() As String = Fetch(Req("G", Hdu:=LastDraft()))
        ' HDU_PK_ID echoes the id of the draft that was loaded.
        Assert.Equal({"-1", LastDraft()}, {Reply(0), Val(Reply(1), "HDU_PK_ID")})
        Assert.Contains(RateCol & "=""4", Val(Reply(1), GrdCol))
    End Sub

    <Fact>
    Public Sub DraftConfirm_SavesRecordAndRemovesDraft()
        Save(Req("NF", Rows:=GrdRow(Slabs()(0), "4")))
        Dim DraftID As String = LastDraft()
        ' GC turns the draft into the live record with rate 4 and deletes the draft row.
        Assert.Equal("-1", Save(Req("GC", Rows:=GrdRow(Slabs()(0), "4"), Hdu:=DraftID))(0))
        Assert.Equal("4", Rates())
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM FRW_tDraft WHERE DraftID = @p0", DraftID))
    End Sub

    <Fact>
    Public Sub Delete_PendingRecordOnly()
        SaveNew("02")
        ' A record still pending on menu 02 can be deleted, which removes the header row and the
        ' queue entry. A record approved through menu 01 is refused with V099.
        Dim Reply() As String = Delete(Req("D", "02"))
        Assert.Equal({"-1", "P002"}, {Reply(0), Msgs(Reply(1))})
        Assert.Null(HdrVal("Approve"))
        Assert.Null(QueueID(Mnu & "02", ID))
        SaveNew()
        Reply = Delete(Req("D"))
        Assert.Equal({"0", "V099"}, {Reply(0), Msgs(Reply(1))})
    End Sub

    <Fact>
    Public Sub SlabTypeEvent_EnablesChosenSlabFieldsOnly()
        ' The Change event on CBODurSlabType runs with DurSlabType=Duration from Req. Only
        ' controls whose id starts with TXT are compared, and the expected list also fixes their
        ' order.
        Dim Tasks = XElement.Parse(UIEvent(Req("N"))(1)).Descendants("TBLOMTASK").Where(Function(t) t.Element("CTLID").Value.StartsWith("TXT"))
        Assert.Equal({"TXTDurSlab y", "TXTAmtSlab n", "TXTPerSlab n"}, Tasks.Select(Function(t) t.Element("CTLID").Value & " " & t.Element("ENABLE").Value))
    End Sub

    <Fact>
    Public Sub SlabList_KeepsSlabsOfTheType()
        Dim SlabDet As String = "<NewDataSet><ITEMDET SlabID=""1"" SlabType=""Duration"" /><ITEMDET SlabID=""2"" SlabType=""Amount"" /></NewDataSet>"
        ' From one Duration and one Amount slab, the list for purpose "Amount" keeps only SlabID
        ' 2.
        Dim Ids = XElement.Parse(List("Amount", Req("N", SlabDet:=SlabDet))).Elements("ITEMDET").Select(Function(e) e.Attribute("SlabID").Value)
        Assert.Equal({"2"}, Ids)
    End Sub

End Class

''' <summary>
''' Product interest-rate screen on menus IRT01 and IRT02, keyed by the test's product ID.
''' </summary>
Public Class PrdIRDetlTests
    Inherits GridScreenTests
    Public Sub New()
        MyBase.New(False)
    End Sub
    Protected Overrides ReadOnly Property Mnu As String = "IRT"
    Protected Overrides ReadOnly Property Hdr As String = "SAM_tPrdIRHdr"
    Protected Overrides ReadOnly Property KeyCol As String = "PrdID"
    Protected Overrides ReadOnly Property IDCol As String = "IRID"
    Protected Overrides ReadOnly Property GrdCol As String = "GrdIRDET_GrdXml"
    Protected Overrides ReadOnly Property RateCol As String = "ROI"
    Protected Overrides Function Keys() As String
        ' Currency, rate type and effective date are fixed, so only PrdID differs between tests.
        Return "PrdID=" & ID & ";CyID=INR;IRType=CRDT;EffDate=01-04-2026"
    End Function
    Protected Overrides Function Init(ByVal X As String) As String()
        Return New OM_PrdIRDetl().FnInitPage(X, False)
    End Function
    Protected Overrides Function Fetch(ByVal X As String) As String()
        Return New OM_PrdIRDetl().FnFetchFrmDB(X, False)
    End Function
    Protected Overrides Function Save(ByVal X As String) As String()
        Return New OM_PrdIRDetl().FnSetToDB(X, "False")
    End Function
    Protected Overrides Function Delete(ByVal X As String) As String()
        Return New OM_PrdIRDetl().FnDeleteFrmDB(X, False)
    End Function
    Protected Overrides Function UIEvent(ByVal X As String) As String()
        Return New OM_PrdIRDetl().FnCallFrmUIEvent(X, "CBODurSlabType", "Change")
    End Function
    Protected Overrides Function List(ByVal Purpose As String, ByVal X As String) As String
        Return New OM_PrdIRDetl().FnRtnListItem(Purpose, X)
    End Function

    <Fact>
    Public Sub FetchNew_ShowsProductDescription()
        ' DPrdID returns the description of the product row that NewID wrote.
        Assert.Equal("Test product", Val(Fetch(Req("N"))(1), "DPrdID"))
    End Sub

    ''' <summary>
    ''' Two approved FD accounts of the product opened at 7% (100000 and 50000 for 12 months): a change
    ''' of the table to 7.5% revises their rates and maturity amounts with IsRevActLvl Y only.
    ''' </summary>
    <Theory>
    <InlineData("Y", "7.500|107500.00|7.500|53750.00")>
    <InlineData("N", "7.000|107000.00|7.000|53500.00")>
    Public Sub SaveModify_IsRevActLvlY_RevisesAccountRates(ByVal Rev As String, ByVal Expected As String)
        ' Two approved accounts on the product at 7% for 12 months: A1 with 100000 has MatAmt
        ' 107000 (100000 × 1.07), and A2 with 50000 has 53500.
        Scalar("INSERT INTO SAM_tPrdGroup VALUES (@p0, 'FD'); INSERT INTO SAM_tIntParam (IntLvl, LvlID, IntCalcType, IntRepayFreq) VALUES ('P', @p0, 'SMP', 'ONE'); " &
               "INSERT INTO DEP_tDepAcctMst (BrID, PrdID, AcctID, AcctCyID, DepDt, DepAmt, PerdMnth, PerdDays, MatAmt, Approve) VALUES " &
               "('001', @p0, 'A1', 'INR', '2026-12-05', 100000, 12, 0, 107000, 'Y'), ('001', @p0, 'A2', 'INR', '2026-12-10', 50000, 12, 0, 53500, 'Y'); " &
               "INSERT INTO DEP_tPrdIntRateDetl (BrID, PrdID, AcctID, NETROI) VALUES ('001', @p0, 'A1', 7), ('001', @p0, 'A2', 7)", ID)
        Save(Req("NC", Rows:=GrdRow(Slabs()(0), "7")))
        ' The Replace edits the IsRevActLvl element of the built request. With Y, a rate of 7.5
        ' gives 100000 × 1.075 = 107500 and 50000 × 1.075 = 53750. With N, both accounts keep 7
        ' and their old maturity amounts.
        Save(Req("MC", Rows:=GrdRow(Slabs()(0), "7.5", "U")).Replace("<IsRevActLvl>N<", "<IsRevActLvl>" & Rev & "<"))
        ' Each account adds "rate|MatAmt" in AcctID order, so A1's pair comes before A2's.
        Assert.Equal(Expected, Scalar("SELECT GROUP_CONCAT(r.NETROI, '|', a.MatAmt ORDER BY a.AcctID SEPARATOR '|') FROM DEP_tDepAcctMst a " &
                                      "JOIN DEP_tPrdIntRateDetl r USING (BrID, PrdID, AcctID) WHERE a.PrdID = @p0", ID))
    End Sub
End Class

''' <summary>
''' FRW claim-rate screen on menus FRW01 and FRW02, keyed by RefID together with borrower B1 and
''' claim C1.
''' </summary>
Public Class FRWprdIRDetlTests
    Inherits GridScreenTests
    Public Sub New()
        MyBase.New(True)
    End Sub
    Protected Overrides ReadOnly Property Mnu As String = "FRW"
    Protected Overrides ReadOnly Property Hdr As String = "Ref_tFRWPrdIRHdr"
    Protected Overrides ReadOnly Property KeyCol As String = "RefID"
    Protected Overrides ReadOnly Property IDCol As String = "IRID"
    Protected Overrides ReadOnly Property GrdCol As String = "GrdIRDET_GrdXml"
    Protected Overrides ReadOnly Property RateCol As String = "ROI"
    Protected Overrides Function Keys() As String
        Return "RefID=" & ID & ";BorrwID=B1;ClaimNo=C1;CyID=INR;IRType=CRDT;EffDate=01-04-2026"
    End Function
    Protected Overrides Function Init(ByVal X As String) As String()
        Return New OM_FRWprdIRDetl().FnInitPage(X, False)
    End Function
    Protected Overrides Function Fetch(ByVal X As String) As String()
        Return New OM_FRWprdIRDetl().FnFetchFrmDB(X, False)
    End Function
    Protected Overrides Function Save(ByVal X As String) As String()
        Return New OM_FRWprdIRDetl().FnSetToDB(X, "False")
    End Function
    Protected Overrides Function Delete(ByVal X As String) As String()
        Return New OM_FRWprdIRDetl().FnDeleteFrmDB(X, False)
    End Function
    Protected Overrides Function UIEvent(ByVal X As String) As String()
        Return New OM_FRWprdIRDetl().FnCallFrmUIEvent(X, "CBODurSlabType", "Change")
    End Function
    Protected Overrides Function List(ByVal Purpose As String, ByVal X As String) As String
        Return New OM_FRWprdIRDetl().FnRtnListItem(Purpose, X)
    End Function

    <Fact>
    Public Sub FetchNew_UnknownClaim_RefusedV002()
        ' Claim C9 has no Ref_tFRWClaim row for this reference, so the new-mode fetch is refused
        ' with status 1 and V002.
        Dim Reply() As String = Fetch(Req("N").Replace("<ClaimNo>C1<", "<ClaimNo>C9<"))
        Assert.Equal({"1", "V002"}, {Reply(0), Msgs(Reply(1))})
    End Sub
End Class

''' <summary>
''' Product charge screen on menus CHG01 and CHG02. It uses the same slab grid with the charge
''' amount in ChrgAmt.
''' </summary>
Public Class ProdChargesTests
    Inherits GridScreenTests
    Public Sub New()
        MyBase.New(False)
    End Sub
    Protected Overrides ReadOnly Property Mnu As String = "CHG"
    Protected Overrides ReadOnly Property Hdr As String = "SAM_tPrdChrgHdr"
    Protected Overrides ReadOnly Property KeyCol As String = "PrdID"
    Protected Overrides ReadOnly Property IDCol As String = "PrdChrgID"
    Protected Overrides ReadOnly Property GrdCol As String = "ChargeDetails_GrdXml"
    Protected Overrides ReadOnly Property RateCol As String = "ChrgAmt"
    Protected Overrides Function Keys() As String
        Return "PrdID=" & ID & ";CyID=INR;ChrgID=TCH1"
    End Function
    Protected Overrides Function Init(ByVal X As String) As String()
        ' Unlike the two rate screens, these OM_ProdCharges calls take no extra Boolean argument.
        Return New OM_ProdCharges().FnInitPage(X)
    End Function
    Protected Overrides Function Fetch(ByVal X As String) As String()
        Return New OM_ProdCharges().FnFetchFrmDB(X)
    End Function
    Protected Overrides Function Save(ByVal X As String) As String()
        Return New OM_ProdCharges().FnSetToDB(X, "False")
    End Function
    Protected Overrides Function Delete(ByVal X As String) As String()
        Return New OM_ProdCharges().FnDeleteFrmDB(X)
    End Function
    Protected Overrides Function UIEvent(ByVal X As String) As String()
        Return New OM_ProdCharges().FnCallFrmUIEvent(X, "CBODurSlabType", "Change")
    End Function
    Protected Overrides Function List(ByVal Purpose As String, ByVal X As String) As String
        Return New OM_ProdCharges().FnRtnListItem(Purpose, X)
    End Function

    <Fact>
    Public Sub FetchNew_ShowsProductAndChargeNames()
        Dim Reply() As String = Fetch(Req("N"))
        ' DChrgID shows the name of charge TCH1 that NewID wrote.
        Assert.Equal({"Test product", "Test charge"}, {Val(Reply(1), "DPrdID"), Val(Reply(1), "DChrgID")})
    End Sub
End Class
