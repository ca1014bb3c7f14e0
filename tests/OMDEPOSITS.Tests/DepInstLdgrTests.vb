Imports System.IO
Imports OM_DEPOSITS.DEPOSITS_OM

''' <summary>
''' The instalment ledger's jobs through OM_DepInstLdgr (screen DS130): receipts on DM160 (no
''' checker), closures on DM401 (checker) and DM410, the opening deposit on DM130 (child menu, checker).
''' The accounts of examples/DepInstLdgr/setup.sql are loaded afresh before each test: RD 200901
''' (two of five instalments paid), FD 100901 (interest paid ahead), FD 100902 (matured), FD 100903
''' (being opened on FDA02).
''' </summary>
Public Class DepInstLdgrTests

    Public Sub New()
        ' CDec, number formatting and the code under test run under the hi-IN culture for the
        ' whole test.
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("hi-IN")
        ' The account-creation setup comes first: it loads the branch, customers and products,
        ' which the ledger accounts use.
        Scalar(Example("DepAcctCreation/setup.sql"))
        Scalar(Example("DepInstLdgr/setup.sql"))
    End Sub

    ''' <summary>
    ''' A request of the screen for operation Opr on the account, with the grid Grid in BOXML.
    ''' </summary>
    Private Function LXml(ByVal Tag As String, ByVal Mnu As String, ByVal Opr As String, Optional ByVal Acct As String = "", Optional ByVal Prd As String = "",
                          Optional ByVal Grp As String = "0", Optional ByVal Usr As String = "MAKER", Optional ByVal Grid As String = "", Optional ByVal Hdu As String = "") As String
        ' BOXML carries the grid as escaped text inside the control, not as child elements. HdrCnt
        ' 1 and CHKForIDH N go out on every request.
        Dim Ctl As New XElement("TBLCONTROL", "TxnSrc ScrID Oprtn AppropReq CusID HasLien DepAmt NewClk DeletedRec PendingApp ActualApp".Split(" "c).Select(Function(n) New XElement(n, "")),
            New XElement("OprBrID", "001"), New XElement("HdrCnt", "1"), New XElement("GetGridRowsCnt", "0"), New XElement("BOXML", Grid), New XElement("CHKForIDH", "N"))
        ' Grp "0" means no group yet, and a save then takes a new one. The bank details are fixed
        ' in every request.
        Return Xml(Tag, Mnu, Usr, "DEP_tInstLdgrHdr", "OprID=" & Opr & ";BrID=001;PrdID=" & Prd & ";AcctID=" & Acct & ";InsGrpID=" & Grp & ";DOprID=;DBrID=;DAcctID=;" &
            "BusnDt=15-12-2026;CyID=INR;DDCID=;LnkdAccts=;IFSC=SBIN0000123;BankName=State Bank;BranchName=Pune Camp", Hdu & ";DynTlBrChange=;URL=",
            Ctl.ToString(SaveOptions.DisableFormatting), Scr:="DS130")
    End Function

    ''' <summary>
    ''' A grid row: amounts by option ("PRIN=1000;PNL=60"), settlement Opt, transfer account AcNo.
    ''' </summary>
    Private Function Row(ByVal Acct As String, ByVal Prd As String, ByVal Opr As String, ByVal Heads As String, ByVal Opt As String, Optional ByVal AcNo As String = "") As XElement
        ' For "PRIN=1000;PNL=60" TxnAmount becomes 1060, and PRIN and PNL become attributes of
        ' their own. A head named twice throws, because XElement allows no duplicate attribute.
        ' CDec reads the amounts under the current culture.
        Dim Amts = Heads.Split(";"c).Select(Function(h) h.Split("="c))
        Return New XElement("ITEMDET", {New XAttribute("BrID", "001"), New XAttribute("PrdID", Prd), New XAttribute("AcctID", Acct), New XAttribute("OprID", Opr),
            New XAttribute("TxnAmount", Amts.Sum(Function(a) CDec(a(1)))), New XAttribute("Option", Opt), New XAttribute("TxnACNo", AcNo)}.Concat(
            Amts.Select(Function(a) New XAttribute(a(0), a(1)))).Concat("HeadName AOprtnID DTXTAOprtnID TxnProduct TxnChqNo Purpose".Split(" "c).Select(Function(n) New XAttribute(n, ""))).Concat(
            {New XAttribute("AutoCr", "N"), New XAttribute("HdrUnqID", "1"), New XAttribute("InsGrpSlNo", "1"), New XAttribute("GrdRecStatus", "I"),
             New XAttribute("ValueDt", "15-12-2026"), New XAttribute("CyID", "INR"), New XAttribute("TokenNo", "0")}))
    End Function

    Private Function Grid(ByVal ParamArray Rows() As XElement) As String
        Return New XElement("NewDataSet", Rows).ToString(SaveOptions.DisableFormatting)
    End Function

    ''' <summary>
    ''' The screen as a reply left it, sent again as job Tag by Usr, with AddRow added to its grid.
    ''' </summary>
    Private Function Again(ByVal Reply As String, ByVal Tag As String, Optional ByVal Usr As String = "MAKER", Optional ByVal AddRow As XElement = Nothing) As String
        Dim X As XElement = XElement.Parse(Reply)
        Dim Ent As XElement = X.Element("ENTITY")
        ' The reply comes back as a new request: only the tag and the user change, and the rest of
        ' the screen state is kept.
        Ent.Element("evOprtnTag").Value = Tag
        Ent.Element("evUsrId").Value = Usr
        ' Appending "1" makes each resend carry a different evDateTime from the reply it came
        ' from.
        Ent.Element("evDateTime").Value &= "1"
        ' The reply's tasks and error messages are cleared, and one blank task row is put back, so
        ' none of them are sent again.
        X.Element("DETAIL").Elements("TBLOMTASK").Remove()
        X.Element("DETAIL").Add(New XElement("TBLOMTASK", "CTLID ENABLE VISIBLE READONLY ROWHIDE CLEARCTL FOCUSTOCTRL".Split(" "c).Select(Function(n) New XElement(n, ""))))
        X.Element("ERRMSG").RemoveNodes()
        If AddRow IsNot Nothing Then
            Dim Bo As XElement = X.Descendants("BOXML").First()
            ' When BOXML is blank a new grid is started; otherwise its text is parsed. The row is
            ' appended and the grid is written back as text.
            Dim G As XElement = If(Bo.Value.Trim() = "", New XElement("NewDataSet"), XElement.Parse(Bo.Value))
            G.Add(AddRow)
            Bo.Value = G.ToString(SaveOptions.DisableFormatting)
        End If
        Return X.ToString(SaveOptions.DisableFormatting)
    End Function

    Private Function Acct(ByVal ID As String, ByVal strCols As String) As String
        ' The account is found by id alone within branch 001, without its product.
        Return CStr(Scalar("SELECT CONCAT_WS('|', " & strCols & ") FROM DEP_tDepAcctMst WHERE BrID = '001' AND AcctID = @p0", ID))
    End Function

    Private Function Grp(ByVal Reply As String) As String
        Return Val(Reply, "InsGrpID")
    End Function

    ''' <summary>
    ''' Premature closure of FD 100901 on DM401: the account event frames the reversal line, the
    ''' rest is paid out in cash; saved (NC) and queued.
    ''' </summary>
    Private Function PendingClosure() As String()
        Dim Ev As String = New OM_DepInstLdgr().FnCallFrmUIEvent(LXml("N", "DM401", "104", "100901", "FD01", "1"), "TXTAcctID", "Change")(1)
        ' The first framed row is the reversal, and its PRIN is the amount reversed.
        Dim Rev As Decimal = CDec(XElement.Parse(Val(Ev, "BOXML")).Element("ITEMDET").Attribute("PRIN").Value)
        ' The rest is paid out in cash. For example, 100000 − 490.41 = 99509.59 as PRIN, with INT
        ' 0.
        Return New OM_DepInstLdgr().FnSetToDB(Again(Ev, "NC", AddRow:=Row("100901", "FD01", "104", "PRIN=" & (100000D - Rev) & ";INT=0", "TCSH")), False)
    End Function

    Private Function QueueID(ByVal Mnu As String, ByVal Group As String) As String
        ' The menu is matched to ScrID, together with the group and the business date 15-12-2026.
        Return CStr(Scalar("SELECT UnAuthTxnID FROM FRW_tUnAuthTxn WHERE ScrID = @p0 AND InsGrpID = @p1 AND BusnDt = '2026-12-15'", Mnu, Group))
    End Function

    <Fact>
    Public Sub InitPage_RemapsDM198_AndFromParentTakesOpeningOperation()
        Dim Reply As String = New OM_DepInstLdgr().FnInitPage(LXml("N", "DM198", ""))(1)
        ' DM198 comes back as menu DM130, with the business date and the task HideDepAmt.
        Assert.Equal({"DM130", "15-12-2026", "HideDepAmt"}, {Val(Reply, "evMnuId"), Val(Reply, "BusnDt"), Val(Reply, "evTaskName")})
        Dim OM As New OM_DepInstLdgr With {.ParentMnuId = "FDA02", .ParentXML = "<DETAIL><DEP_tDepAcctMst><PrdID>FD01</PrdID><AcctID>100903</AcctID></DEP_tDepAcctMst></DETAIL>"}
        ' Opened as a child of FDA02 with account 100903, the screen takes operation 101.
        Assert.Equal("101", Val(OM.FnInitPage(LXml("N", "DM130", ""))(1), "OprID"))
    End Sub

    <Fact>
    Public Sub FetchNew_ProductOfOperation_OperationNotOnMenuRefusedV031()
        Dim Reply() As String = New OM_DepInstLdgr().FnFetchFrmDB(LXml("N", "DM160", "102"))
        ' Operation 102 brings product RD01, needs appropriation, and gets group 1.
        Assert.Equal({"-1", "RD01", "Y", "1"}, {Reply(0), Val(Reply(1), "PrdID"), Val(Reply(1), "AppropReq"), Grp(Reply(1))})
        Reply = New OM_DepInstLdgr().FnFetchFrmDB(LXml("N", "DM160", "103"))
        ' Operation 103 is not one of DM160's operations (101 and 102), so it is refused with
        ' V031.
        Assert.Equal({"0", "V031"}, {Reply(0), Msgs(Reply(1))})
    End Sub

    <Fact>
    Public Sub AccountEvent_RDInstalmentsDueWithPenalty()
        Dim Reply() As String = New OM_DepInstLdgr().FnCallFrmUIEvent(LXml("N", "DM160", "102", "200901", "RD01", "1"), "TXTAcctID", "Change")
        ' The dues are keyed by option type: 1 holds the principal overdue and 8 the penalty.
        Dim App = XElement.Parse(Val(Reply(1), "ActualApp")).Elements("ApprRec").ToDictionary(Function(r) r.Element("OptnTypeID").Value, Function(r) CDec(r.Element("OverDueAmt").Value))
        Assert.Equal({"-1", "1000.00", "Asha Rao"}, {Reply(0), Val(Reply(1), "DepAmt"), Val(Reply(1), "DAcctID")})
        ' 3000 is three instalments of 1000 due, with a penalty of 60.
        Assert.Equal({3000D, 60D}, {App("1"), App("8")})
    End Sub

    ''' <summary>
    ''' The penalty stays earned by the instalments paid late and is asked once: none after 1000
    ''' and the penalty 60 are posted, 60 after all three instalments are posted without it.
    ''' </summary>
    <Fact>
    Public Sub AccountEvent_PenaltyEarnedUntilPaid_LessCollected()
        Dim Due As New List(Of Decimal)
        For Each Heads As String In {"PRIN=1000;PNL=60", "PRIN=3000"}
            ' The setup is reloaded on each pass, so the second receipt starts from the same dues
            ' as the first.
            Scalar(Example("DepInstLdgr/setup.sql"))
            Call New OM_DepInstLdgr().FnSetToDB(LXml("NC", "DM160", "102", "200901", "RD01", "1", Grid:=Grid(Row("200901", "RD01", "102", Heads, "BCSH"))), False)
            Dim Reply As String = New OM_DepInstLdgr().FnCallFrmUIEvent(LXml("N", "DM160", "102", "200901", "RD01", "1"), "TXTAcctID", "Change")(1)
            Dim App As New DataSet()
            App.ReadXml(New StringReader(Val(Reply, "ActualApp")))
            ' Only the penalty due (option type 8) is recorded after each receipt.
            Due.Add(CDec(App.Tables("ApprRec").Select("OptnTypeID = '8'")(0)("OverDueAmt")))
        Next
        Assert.Equal({0D, 60D}, Due)
    End Sub

    <Fact>
    Public Sub AccountEvent_PrematureClosureFramesReversalOfExcessInterest()
        Dim Reply As String = New OM_DepInstLdgr().FnCallFrmUIEvent(LXml("N", "DM401", "104", "100901", "FD01", "1"), "TXTAcctID", "Change")(1)
        Dim Line As XElement = XElement.Parse(Val(Reply, "BOXML")).Element("ITEMDET")
        ' The interest already paid ahead is taken back by an automatic reversal line, TREV, of
        ' 490.41.
        Assert.Equal({"Auto", "TREV", "490.41"}, {Line.Attribute("Purpose").Value, Line.Attribute("Option").Value, Line.Attribute("PRIN").Value})
    End Sub

    <Fact>
    Public Sub AccountEvent_RDClosureTakesPenaltyFromInterest()
        Dim Reply As String = New OM_DepInstLdgr().FnCallFrmUIEvent(LXml("N", "DM410", "106", "200901", "RD01", "1"), "TXTAcctID", "Change")(1)
        Dim Line As XElement = XElement.Parse(Val(Reply, "BOXML")).Element("ITEMDET")
        ' On RD closure the penalty is framed as TPNL against interest, INT 17.5.
        Assert.Equal({"TPNL", "17.5"}, {Line.Attribute("Option").Value, Line.Attribute("INT").Value})
    End Sub

    <Fact>
    Public Sub AccountEvent_ClosureBeforeMaturityRefusedV906()
        ' Closing the unmatured FD 100901 on DM410 is refused with V906.
        Dim Reply() As String = New OM_DepInstLdgr().FnCallFrmUIEvent(LXml("N", "DM410", "103", "100901", "FD01", "1"), "TXTAcctID", "Change")
        Assert.Equal({"0", "V906"}, {Reply(0), Msgs(Reply(1))})
    End Sub

    <Fact>
    Public Sub Receipt_NoChecker_PostsBalanceDayBookAndChallan()
        Dim Reply() As String = New OM_DepInstLdgr().FnSetToDB(LXml("NC", "DM160", "102", "200901", "RD01", "1", Grid:=Grid(Row("200901", "RD01", "102", "PRIN=1000;PNL=60", "BCSH"))), False)
        ' With no checker on DM160, the receipt is posted at once.
        Assert.Equal({"-1", "P020 P023"}, {Reply(0), Msgs(Reply(1))})
        ' The balance goes from two paid instalments, 2000, to 3000. The penalty of 60 is counted
        ' as collected.
        Assert.Equal("3000.00|60.00", Acct("200901", "PrinBaln, PnlColl"))
        ' The group's highest voucher number finds its day-book rows, four of them.
        Assert.Equal(4L, CLng(Scalar("SELECT COUNT(*) FROM FAS_tDayBook WHERE JVNo = (SELECT MAX(TxnJVNo) FROM DEP_tInstLdgr WHERE OprBrID = '001' " &
            "AND BusnDt = '2026-12-15' AND InsGrpID = @p0)", Grp(Reply(1)))))
        ' The reply's URL names the challan report.
        Assert.Contains("CHP_DEP", Val(Reply(1), "URL"))
    End Sub

    <Fact>
    Public Sub Closure_Checker_QueuedThenLoadedAndModified()
        Dim Reply() As String = PendingClosure()
        ' On DM401 the closure is only queued (P006). Balance and status stay 100000.00 and O
        ' until approval.
        Assert.Equal({"-1", "P006 P023", "100000.00|O"}, {Reply(0), Msgs(Reply(1)), Acct("100901", "PrinBaln, AcctStatus")})
        Dim Loaded As String = New OM_DepInstLdgr().FnFetchFrmDB(LXml("M", "DM401", "104", Grp:=Grp(Reply(1))))(1)
        ' Loading the group back gives both framed rows: the reversal and the cash payout.
        Assert.Equal(2, XElement.Parse(Val(Loaded, "BOXML")).Elements("ITEMDET").Count())
        Dim X As XElement = XElement.Parse(Again(Loaded, "MC"))
        Dim Bo As XElement = X.Descendants("BOXML").First(), G As XElement = XElement.Parse(Bo.Value)
        ' The payout row is switched from cash to transfer to account SB9.
        G.Elements("ITEMDET").Last().SetAttributeValue("Option", "TTFR")
        G.Elements("ITEMDET").Last().SetAttributeValue("TxnACNo", "SB9")
        Bo.Value = G.ToString()
        Reply = New OM_DepInstLdgr().FnSetToDB(X.ToString(), False)
        Assert.Equal({"-1", "P001"}, {Reply(0), Msgs(Reply(1))})
        ' The change lands on the pending, unapproved ledger rows of the group.
        Assert.Equal("TTFR", CStr(Scalar("SELECT MAX(SetGLHeadID) FROM DEP_tInstLdgr WHERE AcctID = '100901' AND InsGrpID = @p0 AND Approve = 'N'", Grp(Reply(1)))))
    End Sub

    <Fact>
    Public Sub Closure_ApprovedByChecker_PostsAndClosesAccount_NotByMaker()
        Dim Group As String = Grp(PendingClosure()(1))
        ' U loads the queued group by queue id, as the checker.
        Dim Loaded As String = New OM_DepInstLdgr().FnFetchFrmDB(LXml("U", "DM401", "", Usr:="CHECKER", Hdu:=QueueID("DM401", Group)))(1)
        Assert.Equal({Group, "100901"}, {Grp(Loaded), Val(Loaded, "AcctID")})
        ' The maker's approval of her own group is refused with P007.
        Assert.Equal("P007", Msgs(New OM_DepInstLdgr().FnSetToDB(Again(Loaded, "A", "MAKER"), False)(1)))
        Dim Reply() As String = New OM_DepInstLdgr().FnSetToDB(Again(Loaded, "A", "CHECKER"), False)
        ' The checker's approval posts the closure: balance 0.00 and status C.
        Assert.Equal({"-1", "P003 P042", "0.00|C"}, {Reply(0), Msgs(Reply(1)), Acct("100901", "PrinBaln, AcctStatus")})
    End Sub

    ''' <summary>
    ''' Refused approvals answer "0" with their message and post nothing: by the maker (P007), of
    ''' the group once rejected (V040), of a group with nothing pending (P014).
    ''' </summary>
    <Fact>
    Public Sub Approve_Refused_AnswersZeroAndPostsNothing()
        Dim Group As String = Grp(PendingClosure()(1))
        Dim Loaded As String = New OM_DepInstLdgr().FnFetchFrmDB(LXml("U", "DM401", "", Usr:="CHECKER", Hdu:=QueueID("DM401", Group)))(1)
        Dim Replies As New List(Of String())
        Replies.Add(New OM_DepInstLdgr().FnSetToDB(Again(Loaded, "A", "MAKER"), False))
        ' The group is rejected before the checker's approval is tried.
        Call New OM_DepInstLdgr().FnSetToDB(LXml("R", "DM401", "104", "100901", "FD01", Group, "CHECKER"), False)
        Replies.Add(New OM_DepInstLdgr().FnSetToDB(Again(Loaded, "A", "CHECKER"), False))
        ' Replacing the tag with its closing "<" swaps only the whole group id, for 99999, which
        ' has nothing pending.
        Replies.Add(New OM_DepInstLdgr().FnSetToDB(Again(Loaded.Replace("<InsGrpID>" & Group & "<", "<InsGrpID>99999<"), "A", "CHECKER"), False))
        Assert.Equal({"0 P007", "0 V040", "0 P014"}, Replies.Select(Function(r) r(0) & " " & Msgs(r(1))))
        ' None of the three refusals touched the account.
        Assert.Equal("100000.00|O", Acct("100901", "PrinBaln, AcctStatus"))
    End Sub

    <Fact>
    Public Sub Reject_MarksGroup_ThenDelete_ThenDeleteAgainRefusedV900()
        Dim Group As String = Grp(PendingClosure()(1))
        ' VR rejects the group (P004) and marks its queue entry R.
        Dim Reply() As String = New OM_DepInstLdgr().FnSetToDB(LXml("VR", "DM401", "104", "100901", "FD01", Group, "CHECKER"), False)
        Assert.Equal({"-1", "P004"}, {Reply(0), Msgs(Reply(1))})
        Assert.Equal("R", CStr(Scalar("SELECT Status FROM FRW_tUnAuthTxn WHERE UnAuthTxnID = @p0", QueueID("DM401", Group))))
        ' The rejected group is deleted (P002). A second delete finds nothing and is refused with
        ' V900.
        Assert.Equal("P002", Msgs(New OM_DepInstLdgr().FnDeleteFrmDB(LXml("D", "DM401", "104", "100901", "FD01", Group))(1)))
        Reply = New OM_DepInstLdgr().FnDeleteFrmDB(LXml("D", "DM401", "104", "100901", "FD01", Group))
        Assert.Equal({"0", "V900"}, {Reply(0), Msgs(Reply(1))})
    End Sub

    <Fact>
    Public Sub ViewAndHistory_OfPostedGroup_UnknownGroupV002()
        ' The receipt is posted without a checker, and the group is taken from the reply.
        Dim Group As String = Grp(New OM_DepInstLdgr().FnSetToDB(LXml("NC", "DM160", "102", "200901", "RD01", "1", Grid:=Grid(Row("200901", "RD01", "102", "PRIN=1000", "BCSH"))), False)(1))
        For Each Tag As String In {"V", "H"}
            Dim Reply() As String = New OM_DepInstLdgr().FnFetchFrmDB(LXml(Tag, "DM160", "102", Grp:=Group))
            ' View and history both return the account and its PRIN of 1000.00.
            Assert.Equal({"-1", "200901", "1000.00"}, {Reply(0), Val(Reply(1), "AcctID"), XElement.Parse(Val(Reply(1), "BOXML")).Element("ITEMDET").Attribute("PRIN").Value})
        Next
        ' The unknown group 99999 is refused with V002.
        Assert.Equal("V002", Msgs(New OM_DepInstLdgr().FnFetchFrmDB(LXml("V", "DM160", "102", Grp:="99999"))(1)))
    End Sub

    <Fact>
    Public Sub Drafts_SaveLoadUpdateConfirm()
        Dim Req As String = LXml("NF", "DM160", "102", "200901", "RD01", "1", Grid:=Grid(Row("200901", "RD01", "102", "PRIN=1000", "BCSH")))
        Assert.Equal("P005", Msgs(New OM_DepInstLdgr().FnSetToDB(Req, False)(1)))
        Dim Draft As String = CStr(Scalar("SELECT MAX(DraftID) FROM FRW_tDraft WHERE MnuID = 'DM160'"))
        ' G loads the draft by its id with an empty operation. The account comes from the draft.
        Dim Loaded As String = New OM_DepInstLdgr().FnFetchFrmDB(LXml("G", "DM160", "", Hdu:=Draft))(1)
        Assert.Equal("200901", Val(Loaded, "AcctID"))
        Assert.Equal("P005", Msgs(New OM_DepInstLdgr().FnSetToDB(Again(Loaded, "GF"), False)(1)))
        ' GC posts the receipt like a direct save, and the balance rises from 2000 to 3000.
        Assert.Equal("P020 P023", Msgs(New OM_DepInstLdgr().FnSetToDB(Again(Loaded, "GC"), False)(1)))
        Assert.Equal("3000.00", Acct("200901", "PrinBaln"))
        Assert.Null(Scalar("SELECT 1 FROM FRW_tDraft WHERE DraftID = @p0", Draft))
    End Sub

    <Fact>
    Public Sub Print_TransferReceiptGivesVoucher()
        ' A transfer receipt from SB9 prints a voucher, where the cash receipt gave a challan.
        Dim Reply() As String = New OM_DepInstLdgr().FnSetToDB(LXml("P", "DM160", "102", "200901", "RD01", "1", Grid:=Grid(Row("200901", "RD01", "102", "PRIN=1000", "BTFR", "SB9"))), False)
        Assert.Equal("-1", Reply(0))
        Assert.Contains("Report=VCH_Dep", File.ReadAllText(Val(Reply(1), "URL")))
    End Sub

    <Fact>
    Public Sub List_OperationsOfMenu()
        Dim Ops = XElement.Parse(New OM_DepInstLdgr().FnRtnListItem("BSOPR", LXml("N", "DM160", ""))).Descendants("Value").Select(Function(e) e.Value)
        ' DM160 lists exactly operations 101 and 102, in that order.
        Assert.Equal({"101", "102"}, Ops)
    End Sub

    <Fact>
    Public Sub OpeningDeposit_ChildMenu_ApprovalAlsoApprovesAccount()
        ' The opening deposit of 25000 for 100903 is queued on the child menu DM130.
        Dim Reply() As String = New OM_DepInstLdgr().FnSetToDB(LXml("NC", "DM130", "101", "100903", "FD01", Grid:=Grid(Row("100903", "FD01", "101", "PRIN=25000", "BCSH"))), False)
        Assert.Equal("P006 P023", Msgs(Reply(1)))
        Dim Loaded As String = New OM_DepInstLdgr().FnFetchFrmDB(LXml("U", "DM130", "", Usr:="CHECKER", Hdu:=QueueID("DM130", Grp(Reply(1)))))(1)
        Assert.Equal("P003 P042", Msgs(New OM_DepInstLdgr().FnSetToDB(Again(Loaded, "A", "CHECKER"), False)(1)))
        ' Approval posts the deposit and approves the account too.
        Assert.Equal("25000.00|Y", Acct("100903", "PrinBaln, Approve"))
        ' The account's own approval entry on FDA02 is removed.
        Assert.Null(Scalar("SELECT 1 FROM FRW_tUnAuth WHERE MnuID = 'FDA02' AND ScrMVal = '001|FD01|100903'"))
    End Sub

    <Fact>
    Public Sub Dues_MaturedClosure_AndUnknownAccountMessage()
        Dim App As New THEMEPROCBS.DALAppropriation.clsDALAppropriation()
        ' Closure dues are asked for the matured FD 100902, keyed by option type.
        Dim Rows = XElement.Parse(App.FnGetODAmt("T1", "100902", "FD01", "001", "103", "15-12-2026", "15-12-2026", "CLOSURE")).Elements("ApprRec").
            ToDictionary(Function(r) r.Element("OptnTypeID").Value, Function(r) r.Element("OverDueAmt").Value)
        ' The dues hold principal 50000.00 under type 1 and 3500.00 under type 2.
        Assert.Equal({"50000.00", "3500.00"}, {Rows("1"), Rows("2")})
        ' An unknown account returns V902 inside the XML, not as an exception.
        Assert.Contains("<MSGID>V902</MSGID>", App.FnGetODAmt("T1", "X0", "FD01", "001", "103", "15-12-2026", "15-12-2026", "CLOSURE"))
    End Sub

End Class
