Imports System.IO
Imports OM_DEPOSITS.DEPOSITS_OM

''' <summary>
''' The account opening screen's jobs through OM_DepAcctCreation: FD on menus FDA01 (no checker) and
''' FDA02 (checker), RD on RDA01 (screens DEPFD, DEPRD). The sample branch, customers and products
''' of examples/DepAcctCreation/setup.sql are loaded before each test; accounts take new ids.
''' </summary>
Public Class DepAcctCreationTests

    ''' <summary>
    ''' The default FD request: customer C001, 100000 deposited for 12 months from the business date
    ''' 15-12-2026. MatAmt is left empty, so the amount must come from the code under test.
    ''' </summary>
    Private Const FdFields As String = "BrID=001;PrdID=FD01;AcctID=;AltID=;AcctBrID=001;AcctCyID=INR;CusID=C001;ApplntLName=Asha Rao;AccType=SLF;" &
        "AcctLvlAddr=N;SplAcctType=;CBOINTTYPE=;IntrodNo=;DepDt=15-12-2026;DepEffDt=15-12-2026;DepAmt=100000;InstallAmt=;PerdMnth=12;PerdDays=0;" &
        "MatDt=15-12-2027;MatAmt=;IntDev=;IntDevPerc=;PrdSplRateID=;PayModeID=;AutoRenwl=N;onMaturity=;DDCNo=;AreaCd=;NoofAllowPersn=;" &
        "SettlemntPur=;DeliveryMode=;Remarks=;DBrID=;DAcctID=;DAcctBrID="
    ''' <summary>
    ''' Laid over FdFields on RD menus: product RD01, no lump sum, an instalment of 1000, and the
    ''' address at account level.
    ''' </summary>
    Private Const RdFields As String = "PrdID=RD01;AcctLvlAddr=Y;DepAmt=;InstallAmt=1000;PerdDays="
    ''' <summary>
    ''' Address STATUS "I" marks a row to insert. AXml and Nom rewrite it to "U" for the account
    ''' address and for stored nominees.
    ''' </summary>
    Private Const Addr As String = "<NewDataSet><ITEMDET AddType=""PER"" Address1=""12 MG Road"" City=""Pune"" PinCode=""411001"" STATUS=""I"" /></NewDataSet>"
    ''' <summary>
    ''' Base and net rate of 7.000. MaturityButton_NoRateRefusedV760 sends "0.00" instead of this
    ''' table.
    ''' </summary>
    Private Const Roi As String = "<NewDataSet><Table ROI=""7.000"" NETROI=""7.000"" /></NewDataSet>"

    Public Sub New()
        ' xUnit makes a new instance for each test, so the sample data is loaded again before
        ' every test.
        Scalar(Example("DepAcctCreation/setup.sql"))
    End Sub

    ''' <summary>
    ''' IntCalcType SMP is sent for FD and CMP for RD. The FD maturities checked below match simple
    ''' interest. For example, 100000 at 7% for 12 months gives 107000.
    ''' </summary>
    Private Function Params(ByVal Calc As String) As String
        Return "<NewDataSet><Table><IntRateType>FIXED</IntRateType><IntCalcType>" & Calc & "</IntCalcType><IntRepayFreq>ONE</IntRepayFreq></Table></NewDataSet>"
    End Function

    ''' <summary>
    ''' A request of the screen: account fields (FD, or RD on an RD menu) with Fields in place of
    ''' the defaults, the hidden fields (the nominee Grid, one nominee when Nominee; the account
    ''' address at Address) and the other tables.
    ''' </summary>
    Private Function AXml(ByVal Tag As String, ByVal Mnu As String, Optional ByVal Fields As String = "", Optional ByVal Nominee As Boolean = False,
                          Optional ByVal Hdu As String = "", Optional ByVal Usr As String = "MAKER", Optional ByVal RoiXml As String = Roi,
                          Optional ByVal GuardID As String = "", Optional ByVal NominID As String = "", Optional ByVal Grid As String = "",
                          Optional ByVal Address As String = "12 MG Road") As String
        ' An RD menu is recognised only by the prefix "RD". It switches the RD fields, the CMP
        ' calculation and the DEPRD screen.
        Dim blnRD As Boolean = Mnu.StartsWith("RD")
        Dim Map As New Dictionary(Of String, String)
        ' Later entries overwrite earlier keys, so Fields wins over RdFields, and RdFields wins
        ' over FdFields. For example, "PrdID=;DepEffDt=" clears both fields. Empty pieces left by
        ' ";;" are skipped.
        For Each strField As String In (FdFields & ";" & If(blnRD, RdFields, "") & ";" & Fields).Split(";"c).Where(Function(f) f <> "")
            ' Only the first "=" splits the name from the value, so a value may itself hold "=".
            Map(strField.Split("="c)(0)) = strField.Substring(strField.IndexOf("="c) + 1)
        Next
        ' Nominee replaces any Grid passed in with the single nominee Ravi Rao.
        If Nominee Then Grid = Noms(Nom("Ravi Rao"))
        ' The request's account address always travels with STATUS "U" and its first line set to
        ' Address. History tests pass a different Address to show that the reply comes from stored
        ' data.
        Dim Ctl As New XElement("TBLCONTROL", {New XElement("param", Params(If(blnRD, "CMP", "SMP"))), New XElement("ApplnAddr", Addr.Replace("""I""", """U""").Replace("12 MG Road", Address)),
            New XElement("NominDtls_GrdXml", Grid)}.Concat("NominDtls_TotXml NominDtls_DelRows NominDtls_GridRecCnt IfExists NomAddrs HDNAddr HdnSettlemt IsDDCNo MatReq".Split(" "c).
            Select(Function(n) New XElement(n, ""))).Concat({New XElement("ROI", RoiXml), New XElement("BusnsDate", "15-12-2026"), New XElement("OprtnBranch", "001"),
            New XElement("MnuID", ""), New XElement("ScrMVal", "")}))
        ' The hidden fields end with empty DisableAll, DynTlBrChange and URL entries after Hdu.
        ' Hdu carries the history, draft or queue id on the jobs that need one.
        Return Xml(Tag, Mnu, Usr, "DEP_tDepAcctMst", String.Join(";", Map.Select(Function(kv) kv.Key & "=" & kv.Value)), Hdu & ";DisableAll=;DynTlBrChange=;URL=",
            Ctl.ToString(SaveOptions.DisableFormatting), Tbl("CUS_tCusMst", "DOB_CUS_tCusMst=;PANNo=;MemLName=") &
            Tbl("DEP_tAcctGuardLnk", "GuardBrID=001;GuardID_DEP_tAcctGuardLnk=" & GuardID & ";GuardnReln=") &
            Tbl("DEP_tApplntNomneeDetl", "NominID=" & NominID & ";Nomin_BrID=001;Title_DEP_tApplntNomneeDetl=;Initial_DEP_tApplntNomneeDetl=;ApplnLName=;IsMinor=N") &
            Tbl("DEP_tAcctNominLnk", "NominID=;NominReln=") & Tbl("DEP_tNominGuardnLnk", "GuardBr_ID=001;GuardID_DEP_tNominGuardnLnk=;RelnID=") &
            Tbl("Dep_tAcctCharges", "ChargeID="), If(blnRD, "DEPRD", "DEPFD"))
    End Function

    ''' <summary>
    ''' A nominee grid row: Name, new (no ID: IfExists N, address to insert) or stored, with the
    ''' address "Name Road".
    ''' </summary>
    Private Function Nom(ByVal Name As String, Optional ByVal ID As String = "", Optional ByVal Status As String = "N") As XElement
        ' Without an ID the row is a new nominee: IfExists is N and the address is to be inserted.
        ' With an ID, IfExists is Y and the address is updated. Status goes into GrdRecStatus: N
        ' new, U kept, D dropped.
        Return New XElement("ITEMDET", New XAttribute("NominID", ID), New XAttribute("Nomin_BrID", "001"), New XAttribute("Title_DEP_tApplntNomneeDetl", "Mr"),
            New XAttribute("ApplnLName", Name), New XAttribute("IsMinor", "N"), New XAttribute("NominReln", "SON"), New XAttribute("IfExists", If(ID = "", "N", "Y")),
            New XAttribute("GrdRecStatus", Status), New XAttribute("NomAddr", Addr.Replace("12 MG Road", Name & " Road").Replace("""I""", If(ID = "", """I""", """U"""))))
    End Function

    Private Function Noms(ByVal ParamArray Rows() As XElement) As String
        Return New XElement("NewDataSet", Rows).ToString()
    End Function

    ''' <summary>
    ''' The FD account's nominees by name, each with the first line of her address.
    ''' </summary>
    Private Function Nominees(ByVal ID As String) As String
        ' The LEFT JOIN keeps a nominee who has no NOM address, giving "Name:" as in "Arjun:".
        ' Names are sorted, and an account without nominees gives "".
        Return CStr(Scalar("SELECT COALESCE(GROUP_CONCAT(CONCAT(n.ApplnLName, ':', COALESCE(a.Address1, '')) ORDER BY n.ApplnLName), '') FROM DEP_tAcctNominLnk l JOIN DEP_tApplntNomneeDetl n " &
            "ON n.NominID = l.NominID LEFT JOIN SAM_tAddDetl a ON a.PURPOSE = 'NOM' AND a.ID = l.NominID WHERE l.PrdID = 'FD01' AND l.AcctID = @p0", ID))
    End Function

    Private Function AcctAddr(ByVal ID As String) As String
        ' Addresses are keyed by branch|product|account, here "001|FD01|" & ID. MAX with COALESCE
        ' turns a missing account address into "".
        Return CStr(Scalar("SELECT COALESCE(MAX(Address1), '') FROM SAM_tAddDetl WHERE PURPOSE = 'DepCus' AND ID = @p0", "001|FD01|" & ID))
    End Function

    Private Function NomID(ByVal ID As String, ByVal Name As String) As String
        ' This gives the stored id of a named nominee, so a later grid can mark that nominee as
        ' kept (U) or dropped (D).
        Return CStr(Scalar("SELECT l.NominID FROM DEP_tAcctNominLnk l JOIN DEP_tApplntNomneeDetl n ON n.NominID = l.NominID WHERE l.PrdID = 'FD01' AND l.AcctID = @p0 AND n.ApplnLName = @p1", ID, Name))
    End Function

    ''' <summary>
    ''' Opens an account (NC) on Mnu and returns its AcctID.
    ''' </summary>
    Private Function NewAcct(ByVal Mnu As String, Optional ByVal Nominee As Boolean = False) As String
        Dim Reply() As String = New OM_DepAcctCreation().FnSetToDB(AXml("NC", Mnu, Nominee:=Nominee), False)
        ' A refused save fails the calling test here, rather than going on with an empty AcctID.
        Assert.Equal("-1", Reply(0))
        Return Val(Reply(1), "AcctID")
    End Function

    Private Function Acct(ByVal Prd As String, ByVal ID As String, ByVal strCols As String) As String
        ' strCols goes into the SQL as written. CONCAT_WS skips NULL values, so a NULL column
        ' moves the later values left instead of leaving a gap.
        Return CStr(Scalar("SELECT CONCAT_WS('|', " & strCols & ") FROM DEP_tDepAcctMst WHERE BrID = '001' AND PrdID = @p0 AND AcctID = @p1", Prd, ID))
    End Function

    <Fact>
    Public Sub InitPage_TakesProductOfMenuAndBusinessDate_FDTaskOfSpecialAccountType()
        ' PrdID and DepEffDt go out empty. RD01 must come from the RDA01 menu, and the date from
        ' the BusnsDate control.
        Dim Reply As String = New OM_DepAcctCreation().FnInitPage(AXml("N", "RDA01", "PrdID=;DepEffDt="))(1)
        Assert.Equal({"RD01", "15-12-2026"}, {Val(Reply, "PrdID"), Val(Reply, "DepEffDt")})
        Reply = New OM_DepAcctCreation().FnInitPage(AXml("N", "FDA01", "PrdID=;DepEffDt="))(1)
        ' On FDA01 the reply's task list names CBOSplAcctType.
        Assert.Contains("CBOSplAcctType", XElement.Parse(Reply).Descendants("CTLID").Select(Function(e) e.Value))
    End Sub

    <Fact>
    Public Sub FetchNew_NextAccountIdChargesAndRateWithSpecialRate()
        Dim Reply() As String = New OM_DepAcctCreation().FnFetchFrmDB(AXml("N", "FDA01", "PrdSplRateID=SNR"))
        ' The offered id is one past the sequence's current value read after the fetch, so
        ' fetching a new account does not advance FRW_tSequence.
        Assert.Equal(CLng(Scalar("SELECT CurrVal + 1 FROM FRW_tSequence WHERE Purpose = 'FD01' AND BrID = '001'")), CLng(Val(Reply(1), "AcctID")))
        Assert.Equal({"-1", "STAMP", "Main Branch"}, {Reply(0), Val(Reply(1), "ChargeID"), Val(Reply(1), "DBrID")})
        ' The special rate SNR raises the net rate in the reply above the 7.000 the request sent.
        Assert.Contains("NETROI=""7.500""", Val(Reply(1), "ROI"))
    End Sub

    <Theory>
    <InlineData("SplRt", "SNR")>
    <InlineData("pchrge", "STAMP")>
    Public Sub Lists_OfTheMenusProduct(ByVal Purpose As String, ByVal Expected As String)
        ' Both lists follow the product of the FDA01 menu: special rate SNR and charge STAMP.
        Assert.Equal(Expected, Val(New OM_DepAcctCreation().FnRtnListItem(Purpose, AXml("N", "FDA01")), "Value"))
    End Sub

    <Fact>
    Public Sub SaveNew_NoChecker_ApprovesWithMaturityAmountNomineeAndParams_ThenViewShowsIt()
        Dim ID As String = NewAcct("FDA01", Nominee:=True)
        ' With no checker on FDA01 the account is approved at once by "Auto". MatAmt 107000.00 is
        ' 100000 plus 7% for 12 months.
        Assert.Equal("Y|Auto|107000.00", Acct("FD01", ID, "Approve, LstApprvdBy, MatAmt"))
        ' The interest parameters are stored at account level (IntLvl A) under the same
        ' branch|product|account key, and are approved too.
        Assert.Equal("Y", CStr(Scalar("SELECT Approve FROM SAM_tIntParam WHERE IntLvl = 'A' AND LvlID = @p0", "001|FD01|" & ID)))
        Assert.Equal(7D, CDec(Scalar("SELECT NETROI FROM DEP_tPrdIntRateDetl WHERE PrdID = 'FD01' AND AcctID = @p0", ID)))
        Dim Reply() As String = New OM_DepAcctCreation().FnFetchFrmDB(AXml("V", "FDA01", "AcctID=" & ID))
        ' The view shows the branch name rather than its code, and the status Authorised.
        Assert.Equal({"-1", "Main Branch", "Authorised"}, {Reply(0), Val(Reply(1), "DBrID"), Val(Reply(1), "EVRECSTATUS")})
        Assert.Contains("Ravi Rao", Val(Reply(1), "NominDtls_GrdXml"))
    End Sub

    <Fact>
    Public Sub View_UnknownAccountRefusedV002()
        Dim Reply() As String = New OM_DepAcctCreation().FnFetchFrmDB(AXml("V", "FDA01", "AcctID=X0"))
        ' A refusal answers "0" in the first slot, with the message id in the reply.
        Assert.Equal({"0", "V002"}, {Reply(0), Msgs(Reply(1))})
    End Sub

    <Fact>
    Public Sub SaveNew_MissingCustomerRefusedV711()
        ' Emptying CusID is enough for the save to be refused with V711.
        Dim Reply() As String = New OM_DepAcctCreation().FnSetToDB(AXml("NC", "FDA01", "CusID="), False)
        Assert.Equal({"0", "V711"}, {Reply(0), Msgs(Reply(1))})
    End Sub

    <Fact>
    Public Sub ModifySave_NoChecker_WritesChangeKeepsHistory()
        Dim ID As String = NewAcct("FDA01")
        Dim Reply() As String = New OM_DepAcctCreation().FnFetchFrmDB(AXml("M", "FDA01", "AcctID=" & ID))
        ' Fetching for modify answers DynTlBrChange "D|Y".
        Assert.Equal({"-1", "D|Y"}, {Reply(0), Val(Reply(1), "DynTlBrChange")})
        Assert.Equal("-1", New OM_DepAcctCreation().FnSetToDB(AXml("MC", "FDA01", "AcctID=" & ID & ";DepAmt=150000"), False)(0))
        ' The change is written at once, and the maturity is recalculated: 150000 × 1.07 =
        ' 160500.00.
        Assert.Equal("150000.00|160500.00|Y", Acct("FD01", ID, "DepAmt, MatAmt, Approve"))
        ' The lowest HistID is the oldest history row, the version from before the change.
        Dim Hist As String = CStr(Scalar("SELECT MIN(HistID) FROM DEP_tDepAcctMst_H WHERE PrdID = 'FD01' AND AcctID = @p0", ID))
        ' Address "X" in the request makes sure the 12 MG Road in the reply comes from the stored
        ' version.
        Reply = New OM_DepAcctCreation().FnFetchFrmDB(AXml("H", "FDA01", "AcctID=" & ID, Hdu:=Hist, Address:="X"))
        Assert.Equal({"-1", "100000.00"}, {Reply(0), Val(Reply(1), "DepAmt")})
        Assert.Contains("12 MG Road", Val(Reply(1), "ApplnAddr"))
    End Sub

    <Fact>
    Public Sub ModifySave_NomineeDroppedAndOneAdded_EachStoredOnceWithHerAddress()
        ' Opened with two new nominees. AcctID is read directly, without the success check in
        ' NewAcct.
        Dim ID As String = Val(New OM_DepAcctCreation().FnSetToDB(AXml("NC", "FDA01", Grid:=Noms(Nom("Kavya"), Nom("Arjun"))), False)(1), "AcctID")
        ' Kavya is kept (U), Arjun is dropped (D) and Lakshmi is added as new. Each stored row
        ' needs its real id from NomID.
        Dim Grid As String = Noms(Nom("Kavya", NomID(ID, "Kavya"), "U"), Nom("Arjun", NomID(ID, "Arjun"), "D"), Nom("Lakshmi"))
        Assert.Equal("-1", New OM_DepAcctCreation().FnSetToDB(AXml("MC", "FDA01", "AcctID=" & ID, Grid:=Grid), False)(0))
        ' Arjun is gone, and Kavya and Lakshmi each appear once with their own address, so no
        ' nominee row was duplicated.
        Assert.Equal("Kavya:Kavya Road,Lakshmi:Lakshmi Road", Nominees(ID))
    End Sub

    <Fact>
    Public Sub History_ShowsTheAccountAddressOfThatVersion()
        ' The account starts with the account-level address 12 MG Road, which the modify below
        ' changes to 5 FC Road.
        Dim ID As String = Val(New OM_DepAcctCreation().FnSetToDB(AXml("NC", "FDA01", "AcctLvlAddr=Y"), False)(1), "AcctID")
        Call New OM_DepAcctCreation().FnSetToDB(AXml("MC", "FDA01", "AcctLvlAddr=Y;AcctID=" & ID, Address:="5 FC Road"), False)
        Dim Hist As String = CStr(Scalar("SELECT MIN(HistID) FROM DEP_tDepAcctMst_H WHERE PrdID = 'FD01' AND AcctID = @p0", ID))
        ' The request carries the new address, yet the oldest history version must answer with the
        ' old one.
        Dim Reply() As String = New OM_DepAcctCreation().FnFetchFrmDB(AXml("H", "FDA01", "AcctLvlAddr=Y;AcctID=" & ID, Hdu:=Hist, Address:="5 FC Road"))
        Assert.Contains("12 MG Road", Val(Reply(1), "ApplnAddr"))
    End Sub

    <Fact>
    Public Sub Checker_ChangeWaitsForApproval_ApprovalAppliesIt_RejectLeavesAccountApproved()
        Dim ID As String = NewAcct("FDA01", Nominee:=True)
        Dim NoAddr As XElement = Nom("Arjun")
        NoAddr.SetAttributeValue("NomAddr", "")
        ' Ravi Rao is dropped, Kavya is new, and Arjun is new with an empty NomAddr.
        Dim Grid As String = Noms(Nom("Ravi Rao", NomID(ID, "Ravi Rao"), "D"), Nom("Kavya"), NoAddr)
        Dim Fields As String = "AcctID=" & ID & ";DepAmt=150000;AcctLvlAddr=Y"
        ' On FDA02 the change only waits: P001.
        Assert.Equal("P001", Msgs(New OM_DepAcctCreation().FnSetToDB(AXml("MC", "FDA02", Fields, Grid:=Grid, Address:="5 FC Road"), False)(1)).Trim())
        ' Until approval the stored account keeps its old amount, nominee and AcctLvlAddr N, and
        ' has no account address. Only SendToEdit Y and LstModBy MAKER show the pending change.
        Assert.Equal("100000.00|107000.00|N|Y|Y|MAKER|Ravi Rao:Ravi Rao Road|", Acct("FD01", ID, "DepAmt, MatAmt, AcctLvlAddr, Approve, SendToEdit, LstModBy") & "|" & Nominees(ID) & "|" & AcctAddr(ID))
        Assert.Equal("P003", Msgs(New OM_DepAcctCreation().FnSetToDB(AXml("A", "FDA02", "AcctID=" & ID, Usr:="CHECKER"), False)(1)))
        ' Approval applies everything at once. It writes the new amount and maturity, clears
        ' SendToEdit, replaces the nominees (Arjun without an address), and writes the account
        ' address 5 FC Road.
        Assert.Equal("150000.00|160500.00|Y|N|Arjun:,Kavya:Kavya Road|5 FC Road", Acct("FD01", ID, "DepAmt, MatAmt, Approve, SendToEdit") & "|" & Nominees(ID) & "|" & AcctAddr(ID))
        ' A second change waits for approval. It is then rejected.
        Call New OM_DepAcctCreation().FnSetToDB(AXml("MC", "FDA02", "AcctID=" & ID & ";DepAmt=200000"), False)
        Assert.Equal("P004", Msgs(New OM_DepAcctCreation().FnSetToDB(AXml("R", "FDA02", "AcctID=" & ID, Usr:="CHECKER"), False)(1)))
        ' Rejecting leaves the approved 150000 values in place and sets the Reject flag.
        Assert.Equal("150000.00|160500.00|Y|N|Y", Acct("FD01", ID, "DepAmt, MatAmt, Approve, SendToEdit, Reject"))
    End Sub

    <Fact>
    Public Sub Approve_Refused_NothingPendingOwnChangeOrRejected_CommitsNothing()
        Dim ID As String = NewAcct("FDA01")
        Dim Reply() As String = New OM_DepAcctCreation().FnSetToDB(AXml("A", "FDA02", "AcctID=" & ID, Usr:="CHECKER"), False)
        ' Nothing is pending on an account that has just been approved, so approval is refused
        ' with P014.
        Assert.Equal({"0", "P014"}, {Reply(0), Msgs(Reply(1))})
        Call New OM_DepAcctCreation().FnSetToDB(AXml("MC", "FDA02", "AcctID=" & ID & ";DepAmt=150000"), False)
        ' The approval comes from MAKER, the default Usr, who made the change. It is refused with
        ' P007, and the change stays pending.
        Reply = New OM_DepAcctCreation().FnSetToDB(AXml("A", "FDA02", "AcctID=" & ID), False)
        Assert.Equal({"0", "P007", "100000.00|Y"}, {Reply(0), Msgs(Reply(1)), Acct("FD01", ID, "DepAmt, SendToEdit")})
        Call New OM_DepAcctCreation().FnSetToDB(AXml("R", "FDA02", "AcctID=" & ID, Usr:="CHECKER"), False)
        Reply = New OM_DepAcctCreation().FnSetToDB(AXml("A", "FDA02", "AcctID=" & ID, Usr:="CHECKER"), False)
        ' After a rejection, approval is refused with V040. The queue entry stays R and the amount
        ' is unchanged.
        Assert.Equal({"0", "V040", "100000.00", "R"}, {Reply(0), Msgs(Reply(1)), Acct("FD01", ID, "DepAmt"),
                      CStr(Scalar("SELECT Status FROM FRW_tUnAuth WHERE MnuID = 'FDA02' AND ScrMVal = @p0", "001|FD01|" & ID))})
    End Sub

    <Fact>
    Public Sub Drafts_SaveLoadUpdateConfirm()
        ' Tag NF stores a draft (P005) and opens no account.
        Dim Reply() As String = New OM_DepAcctCreation().FnSetToDB(AXml("NF", "FDA01", "ApplntLName=Draft"), False)
        Assert.Equal("P005", Msgs(Reply(1)))
        ' The newest draft of the menu is taken as the one just saved.
        Dim Draft As String = CStr(Scalar("SELECT MAX(DraftID) FROM FRW_tDraft WHERE MnuID = 'FDA01'"))
        Assert.Equal("Draft", Val(New OM_DepAcctCreation().FnFetchFrmDB(AXml("G", "FDA01", Hdu:=Draft))(1), "ApplntLName"))
        ' GF updates the draft and still answers P005.
        Assert.Equal("P005", Msgs(New OM_DepAcctCreation().FnSetToDB(AXml("GF", "FDA01", "DepAmt=50000", Hdu:=Draft), False)(1)))
        Reply = New OM_DepAcctCreation().FnSetToDB(AXml("GC", "FDA01", "DepAmt=50000", Hdu:=Draft), False)
        ' GC opens the account from the draft: 50000 × 1.07 = 53500.00. The draft is then removed.
        Assert.Equal("53500.00", Acct("FD01", Val(Reply(1), "AcctID"), "MatAmt"))
        Assert.Null(Scalar("SELECT 1 FROM FRW_tDraft WHERE DraftID = @p0", Draft))
    End Sub

    <Fact>
    Public Sub Checker_PendingLoadApproveAndReject()
        Dim ID As String = NewAcct("FDA02")
        ' A save on FDA02 leaves the account unapproved and marks it as sent for approval.
        Assert.Equal("N|Y", Acct("FD01", ID, "Approve, SendToEdit"))
        ' Queue entries are keyed by menu and branch|product|account.
        Dim Queue As String = CStr(Scalar("SELECT UnAuthID FROM FRW_tUnAuth WHERE MnuID = 'FDA02' AND ScrMVal = @p0", "001|FD01|" & ID))
        ' U loads the pending account by queue id, as the checker.
        Assert.Equal(ID, Val(New OM_DepAcctCreation().FnFetchFrmDB(AXml("U", "FDA02", "AcctID=" & ID, Hdu:=Queue, Usr:="CHECKER"))(1), "AcctID"))
        Assert.Equal("P003", Msgs(New OM_DepAcctCreation().FnSetToDB(AXml("A", "FDA02", "AcctID=" & ID, Usr:="CHECKER"), False)(1)))
        Assert.Equal("Y|CHECKER", Acct("FD01", ID, "Approve, LstApprvdBy"))
        ID = NewAcct("FDA02")
        Assert.Equal("P004", Msgs(New OM_DepAcctCreation().FnSetToDB(AXml("R", "FDA02", "AcctID=" & ID, Usr:="CHECKER"), False)(1)))
        ' The rejected account's queue entry is marked R.
        Assert.Equal("R", CStr(Scalar("SELECT Status FROM FRW_tUnAuth WHERE MnuID = 'FDA02' AND ScrMVal = @p0", "001|FD01|" & ID)))
    End Sub

    <Fact>
    Public Sub PrintThenDelete_ReceiptNumberedReportWrittenDeleteRefusedV761()
        Dim ID As String = NewAcct("FDA01")
        Dim Reply() As String = New OM_DepAcctCreation().FnSetToDB(AXml("P", "FDA01", "AcctID=" & ID), False)
        ' Printing registers a receipt for the account, marked as the original print.
        Dim RcptNo As String = CStr(Scalar("SELECT RcptNo FROM DEP_tRcptRegister WHERE PrdID = 'FD01' AND AcctID = @p0 AND OrgPrinted = 'Y'", ID))
        ' The reply quotes that receipt's number. The report file it names holds the account id.
        Assert.Contains("Receipt Number " & RcptNo, Reply(1))
        Assert.Contains("AcctID=" & ID, File.ReadAllText(Val(Reply(1), "URL")))
        Reply = New OM_DepAcctCreation().FnDeleteFrmDB(AXml("D", "FDA01", "AcctID=" & ID))
        ' An account whose receipt has been printed can no longer be deleted: V761.
        Assert.Equal({"0", "V761"}, {Reply(0), Msgs(Reply(1))})
        ID = NewAcct("FDA01")
        ' A fresh, unprinted account is deleted (P002) and removed from the master.
        Assert.Equal("P002", Msgs(New OM_DepAcctCreation().FnDeleteFrmDB(AXml("D", "FDA01", "AcctID=" & ID))(1)))
        Assert.Null(Scalar("SELECT 1 FROM DEP_tDepAcctMst WHERE PrdID = 'FD01' AND AcctID = @p0", ID))
    End Sub

    <Fact>
    Public Sub RD_MaturityButtonAndSave_PrincipalIsInstallmentsTimesMonths()
        Dim Reply As String = New OM_DepAcctCreation().FnCallFrmUIEvent(AXml("N", "RDA01"), "BTNMaturityAmt", "ServerClick")(1)
        ' The principal is the instalment times the months: 1000 × 12 = 12000. The maturity uses
        ' the CMP calculation.
        Assert.Equal({"12000", "12462.13"}, {Val(Reply, "DepAmt"), Val(Reply, "MatAmt")})
        Dim ID As String = NewAcct("RDA01")
        Assert.Equal("12000.00|12462.13", Acct("RD01", ID, "DepAmt, MatAmt"))
        ' The saved RD keeps the request's address under "001|RD01|" & ID.
        Assert.Equal("Pune", CStr(Scalar("SELECT City FROM SAM_tAddDetl WHERE PURPOSE = 'DepCus' AND ID = @p0", "001|RD01|" & ID)))
    End Sub

    <Fact>
    Public Sub MaturityButton_FDWhoseInstallmentEqualsItsAmount_IsNoRD()
        ' An instalment equal to the amount on FDA01 is treated as an FD. Simple interest gives
        ' 250000 × 7.9% × 18 / 12 = 29625, so the maturity is 279625.
        Dim Reply As String = New OM_DepAcctCreation().FnCallFrmUIEvent(AXml("N", "FDA01", "DepAmt=250000;InstallAmt=250000;PerdMnth=18", RoiXml:=Roi.Replace("7.000", "7.900")),
                                                                         "BTNMaturityAmt", "ServerClick")(1)
        Assert.Equal("279625", Val(Reply, "MatAmt"))
    End Sub

    <Fact>
    Public Sub MaturityButton_NoRateRefusedV760()
        ' When the ROI control holds no rate table, the button is refused with V760.
        Dim Reply() As String = New OM_DepAcctCreation().FnCallFrmUIEvent(AXml("N", "FDA01", RoiXml:="0.00"), "BTNMaturityAmt", "ServerClick")
        Assert.Equal({"0", "V760"}, {Reply(0), Msgs(Reply(1))})
    End Sub

    <Fact>
    Public Sub CustomerEvent_FillsCustomerOrRefusesV150()
        ' The default customer C001 fills date of birth, PAN and the address.
        Dim Reply() As String = New OM_DepAcctCreation().FnCallFrmUIEvent(AXml("N", "RDA01"), "TXTCusID", "TextChanged")
        Assert.Equal({"-1", "02-04-1980", "ABCPR1234K"}, {Reply(0), Val(Reply(1), "DOB_CUS_tCusMst"), Val(Reply(1), "PANNo")})
        Assert.Contains("12 MG Road", Val(Reply(1), "ApplnAddr"))
        Reply = New OM_DepAcctCreation().FnCallFrmUIEvent(AXml("N", "RDA01", "CusID=C003"), "TXTCusID", "TextChanged")
        ' Customer C003 is refused with V150.
        Assert.Equal({"0", "V150"}, {Reply(0), Msgs(Reply(1))})
    End Sub

    <Fact>
    Public Sub GuardianAndNomineeEvents_FillNames()
        ' Guardian id C002 fills the member name.
        Assert.Equal("Mohan Rao", Val(New OM_DepAcctCreation().FnCallFrmUIEvent(AXml("N", "FDA01", GuardID:="C002"), "TXTGuardID_DEP_tAcctGuardLnk", "TextChanged")(1), "MemLName"))
        NewAcct("FDA01", Nominee:=True)
        ' CAST makes the newest id the numeric maximum, so "10" comes after "9".
        Dim Nom As String = CStr(Scalar("SELECT MAX(CAST(NominID AS UNSIGNED)) FROM DEP_tApplntNomneeDetl"))
        Dim Reply As String = New OM_DepAcctCreation().FnCallFrmUIEvent(AXml("N", "FDA01", NominID:=Nom), "TXTNominID", "TextChanged")(1)
        Assert.Equal("Ravi Rao", Val(Reply, "ApplnLName"))
        ' The nominee address saved with the account comes back in NomAddrs.
        Assert.Contains("Pune", Val(Reply, "NomAddrs"))
    End Sub

    <Theory>
    <InlineData("CHKAcctLvlAddr", "AcctLvlAddr=Y", "HDNAddr", "N")>
    <InlineData("CBOAccType", "AccType=MINACCT", "CTLID", "CBOSplAcctType")>
    <InlineData("CHKIfExists", "AutoRenwl=Y", "CTLID", "TXTNominID")>
    <InlineData("CHKIsMinor", "", "CTLID", "TTDDOB_DEP_tApplntNomneeDetl_TEXT")>
    <InlineData("CHKAutoRenwl", "AutoRenwl=Y", "CTLID", "CBOSplAcctType")>
    <InlineData("BTNintparam", "", "evOMSplValue", "IntParam.aspx")>
    <InlineData("BTNRateofInt", "", "evOMSplValue", "UL_ROI.aspx")>
    Public Sub ScreenEvents_SetTheirControls(ByVal Ctrl As String, ByVal Fields As String, ByVal Name As String, ByVal Expected As String)
        Dim Reply() As String = New OM_DepAcctCreation().FnCallFrmUIEvent(AXml("N", "FDA01", Fields), Ctrl, "ServerClick")
        Assert.Equal("-1", Reply(0))
        ' For CTLID the first match is skipped and the next one is checked. FirstOrDefault gives
        ' Nothing when nothing matches, and Assert.Contains then fails.
        Assert.Contains(Expected, XElement.Parse(Reply(1)).Descendants(Name).Skip(If(Name = "CTLID", 1, 0)).Select(Function(e) e.Value).FirstOrDefault())
    End Sub

End Class
