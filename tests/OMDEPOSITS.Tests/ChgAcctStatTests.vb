Imports System.IO
Imports OM_DEPOSITS.OM_Deposit
Imports OM_DEPOSITS.OM_Deposits
Imports OM_DEPOSITS.DEP_OM

''' <summary>
''' Sample rows for the account status, rate change and lien tests: the rows of
''' examples/DepAcctCreation/setup.sql and examples/AccountChanges.sql, its accounts 900001 (Asha
''' Rao, 100000) and 900002 (Mohan Rao, 50000) under new ids.
''' </summary>
Friend Module AcctSetup

    ''' <summary>
    ''' Every call reruns the setup script and then adds two fresh accounts, so tests never share
    ''' account rows. The new id is one past the largest numeric AcctID starting with 9, or 900001
    ''' when there is none. For example, a largest id of 900004 gives 900005 and 900006. The
    ''' script's placeholder ids are swapped by plain text replacement.
    ''' </summary>
    Public Function NewAccts() As String()
        Scalar(Example("DepAcctCreation/setup.sql"))
        Dim ID As Long = CLng(Scalar("SELECT COALESCE(MAX(CAST(AcctID AS UNSIGNED)), 900000) + 1 FROM DEP_tDepAcctMst WHERE AcctID LIKE '9%'"))
        Scalar(Example("AccountChanges.sql").Replace("900001", CStr(ID)).Replace("900002", CStr(ID + 1)))
        Return {CStr(ID), CStr(ID + 1)}
    End Function

    ''' <summary>
    ''' strCols is spliced into the SQL as written, so it may hold expressions such as DATE_FORMAT.
    ''' CONCAT_WS joins the columns with "|" and skips NULL ones. The row is always looked up under
    ''' branch 001 and product FD01.
    ''' </summary>
    Public Function Acct(ByVal ID As String, ByVal strCols As String) As String
        Return CStr(Scalar("SELECT CONCAT_WS('|', " & strCols & ") FROM DEP_tDepAcctMst WHERE BrID = '001' AND PrdID = 'FD01' AND AcctID = @p0", ID))
    End Function

    ''' <summary>
    ''' Key must be built the way the screen builds ScrMVal: "branch|product|account".
    ''' </summary>
    Public Function AcctQueue(ByVal Mnu As String, ByVal Key As String) As String
        Return CStr(Scalar("SELECT UnAuthID FROM FRW_tUnAuth WHERE MnuID = @p0 AND ScrMVal = @p1", Mnu, Key))
    End Function

End Module

''' <summary>
''' The account status screen's jobs through OM_ChgAcctStat: menus AST01 (no checker), AST02.
''' </summary>
Public Class ChgAcctStatTests

    ''' <summary>
    ''' Freezed and FreezedDt are the status being asked for. PrevStatus is always N, and PrevDate
    ''' is the stored date the click event falls back to. The Replace slips a job role of MGR in
    ''' front of the evBrId element, so it depends on Xml's output containing "&lt;evBrId&gt;".
    ''' </summary>
    Friend Shared Function SXml(ByVal Tag As String, ByVal Mnu As String, ByVal ID As String, Optional ByVal Freezed As String = "N", Optional ByVal FreezedDt As String = "",
                          Optional ByVal Hdu As String = "", Optional ByVal Usr As String = "MAKER", Optional ByVal PrevDate As String = "") As String
        Return Xml(Tag, Mnu, Usr, "DEP_tDepAcctMst", "BrID=001;PrdID=FD01;AcctID=" & ID & ";ApplntLName=Asha Rao;Freezed=" & Freezed & ";FreezedDt=" & FreezedDt, Hdu,
                   "PrevStatus=N;PrevDate=" & PrevDate & ";OprBrID=").Replace("<evBrId>", "<evJobRole>MGR</evJobRole><evBrId>")
    End Function

    <Fact>
    Public Sub InitPageAndList_TaskBranchAndProducts()
        NewAccts()
        ' Unlike OM_ChangeROI, FnInitPage and FnFetchFrmDB here take only the request.
        Dim Reply As String = New OM_ChgAcctStat().FnInitPage(SXml("N", "AST01", ""))(1)
        ' Init reports the task name DisFrezdDt and branch 001.
        Assert.Equal({"DisFrezdDt", "001"}, {Val(Reply, "evTASKNAME"), Val(Reply, "OprBrID")})
        Assert.Contains("<Value>FD01</Value>", New OM_ChgAcctStat().FnRtnListItem("PRDTOPLVL", SXml("N", "AST01", "")))
    End Sub

    <Fact>
    Public Sub Freeze_NoChecker_WrittenAtOnce_ModifyViewAndHistory()
        Dim ID As String = NewAccts()(0)
        ' A modify fetch reports the stored status N as PrevStatus and the branch's name in DBrID.
        Dim Reply() As String = New OM_ChgAcctStat().FnFetchFrmDB(SXml("M", "AST01", ID, ""))
        Assert.Equal({"-1", "N", "Main Branch"}, {Reply(0), Val(Reply(1), "PrevStatus"), Val(Reply(1), "DBrID")})
        ' On AST01 the freeze and its date are written at once, with Auto as approver.
        Assert.Equal("P001", Msgs(New OM_ChgAcctStat().FnSetToDB(SXml("MC", "AST01", ID, "Y", "15-12-2026"), "False")(1)))
        Assert.Equal("Y|15-12-2026|Auto", Acct(ID, "Freezed, DATE_FORMAT(FreezedDt, '%d-%m-%Y'), LstApprvdBy"))
        Assert.Equal("Y", Val(New OM_ChgAcctStat().FnFetchFrmDB(SXml("V", "AST01", ID))(1), "Freezed"))
        ' The newest history row predates the freeze, so it shows N.
        Dim Hist As String = CStr(Scalar("SELECT MAX(HistID) FROM DEP_tDepAcctMst_H WHERE AcctID = @p0", ID))
        Assert.Equal("N", Val(New OM_ChgAcctStat().FnFetchFrmDB(SXml("H", "AST01", ID, Hdu:=Hist))(1), "Freezed"))
    End Sub

    <Fact>
    Public Sub Checker_PendingApprove_ThenRejectAndDelete()
        Dim ID As String = NewAccts()(0)
        ' On AST02 the save is only queued: Freezed stays N and SendToEdit turns Y.
        Call New OM_ChgAcctStat().FnSetToDB(SXml("MC", "AST02", ID, "Y", "15-12-2026"), "False")
        Assert.Equal("N|Y", Acct(ID, "Freezed, SendToEdit"))
        Dim Queue As String = AcctQueue("AST02", "001|FD01|" & ID)
        ' A modify fetch run while this queue entry is locked answers status 6 with P009.
        Dim Locked() As String = WhileLocked("AST02", "001|FD01|" & ID, Function() New OM_ChgAcctStat().FnFetchFrmDB(SXml("M", "AST02", ID)))
        Assert.Equal({"6", "P009"}, {Locked(0), Msgs(Locked(1))})
        ' The checker's pending view shows the queued Y.
        Assert.Equal("Y", Val(New OM_ChgAcctStat().FnFetchFrmDB(SXml("U", "AST02", ID, Hdu:=Queue, Usr:="CHECKER"))(1), "Freezed"))
        Assert.Equal("P003", Msgs(New OM_ChgAcctStat().FnSetToDB(SXml("A", "AST02", ID, Usr:="CHECKER"), "False")(1)))
        Assert.Equal("Y|N|CHECKER", Acct(ID, "Freezed, SendToEdit, LstApprvdBy"))
        ' A second change, back to N, is queued and rejected. The stored freeze Y stays, and
        ' Reject turns Y.
        Call New OM_ChgAcctStat().FnSetToDB(SXml("MC", "AST02", ID, "N", "15-12-2026"), "False")
        Assert.Equal("P004", Msgs(New OM_ChgAcctStat().FnSetToDB(SXml("R", "AST02", ID, Usr:="CHECKER"), "False")(1)))
        Assert.Equal("Y|Y|N", Acct(ID, "Freezed, Reject, SendToEdit"))
        ' A third change is queued and then deleted. The deletion answers P002, clears SendToEdit
        ' and leaves no queue row for the key.
        Call New OM_ChgAcctStat().FnSetToDB(SXml("MC", "AST02", ID, "N", "15-12-2026"), "False")
        Assert.Equal("P002", Msgs(New OM_ChgAcctStat().FnDeleteFrmDB(SXml("D", "AST02", ID))(1)))
        Assert.Equal("Y|N", Acct(ID, "Freezed, SendToEdit"))
        Assert.Null(Scalar("SELECT 1 FROM FRW_tUnAuth WHERE MnuID = 'AST02' AND ScrMVal = @p0", "001|FD01|" & ID))
    End Sub

    <Theory>
    <InlineData("Y", "", "15-12-2026")>
    <InlineData("N", "01-12-2026", "01-12-2026")>
    Public Sub FreezeFlagClicked_DateIsBusinessDateOrBackToStored(ByVal Freezed As String, ByVal PrevDate As String, ByVal Expected As String)
        ' Account "1" is used as-is: the click reply depends on the flag and PrevDate. Ticking
        ' freeze fills in the business date, and unticking restores PrevDate.
        Dim Reply As String = New OM_ChgAcctStat().FnCallFrmUIEvent(SXml("M", "AST01", "1", Freezed, PrevDate:=PrevDate), "CHKFreezed", "Click")(1)
        Assert.Equal(Expected, Val(Reply, "FreezedDt"))
    End Sub

    <Theory>
    <InlineData("M", "X0", "", "V017")>
    <InlineData("D", "X0", "", "V017")>
    <InlineData("MC", "", "16-12-2026", "V820")>
    Public Sub Refused_UnknownAccountOrFreezeDateAfterBusinessDate(ByVal Tag As String, ByVal ID As String, ByVal FreezedDt As String, ByVal Msg As String)
        ' Only the MC case needs a real account; X0 is expected to be unknown.
        If ID = "" Then ID = NewAccts()(0)
        ' Tag picks the call: M fetches, D deletes, and anything else saves a freeze with the
        ' given date. A freeze date one day past the business date is refused with V820.
        Dim Reply() As String = If(Tag = "M", New OM_ChgAcctStat().FnFetchFrmDB(SXml(Tag, "AST01", ID)),
            If(Tag = "D", New OM_ChgAcctStat().FnDeleteFrmDB(SXml(Tag, "AST01", ID)), New OM_ChgAcctStat().FnSetToDB(SXml(Tag, "AST01", ID, "Y", FreezedDt), "False")))
        Assert.Equal({"0", Msg}, {Reply(0), Msgs(Reply(1))})
    End Sub

    <Fact>
    Public Sub RejectWithNothingQueued_RefusedE001_AccountUntouched_ModifyShowsWhoChangedIt()
        Dim ID As String = NewAccts()(0)
        ' The change is saved on AST01, so nothing is queued. A reject on AST02 therefore finds no
        ' entry, answers E001 and leaves Reject at N. A later modify fetch names MAKER as the last
        ' modifier.
        Call New OM_ChgAcctStat().FnSetToDB(SXml("MC", "AST01", ID, "Y", "15-12-2026"), "False")
        Dim Reply() As String = New OM_ChgAcctStat().FnSetToDB(SXml("R", "AST02", ID, Usr:="CHECKER"), "False")
        Assert.Equal({"0", "E001", "N"}, {Reply(0), Msgs(Reply(1)), Acct(ID, "Reject")})
        Assert.Equal("MAKER", Val(New OM_ChgAcctStat().FnFetchFrmDB(SXml("M", "AST01", ID))(1), "evModifiedBy"))
    End Sub

End Class

''' <summary>
''' Refused approvals on the checker menus of account status, rate change and liens: the maker
''' approving his own change (P007), a rejected change (V040) and nothing pending (P014) answer "0"
''' and leave the queue entry as it was.
''' </summary>
Public Class RefusedApprovalTests

    ''' <summary>
    ''' Save routes on the menu. Any menu other than AST02 or ROI02 (LIN02 here) sends a lien grid
    ''' for the account's highest LienID with amount 10000 and status U. COALESCE gives an empty id
    ''' when the account has no lien.
    ''' </summary>
    Private Function Save(ByVal Tag As String, ByVal Mnu As String, ByVal ID As String, Optional ByVal Usr As String = "MAKER") As String()
        Select Case Mnu
            Case "AST02" : Return New OM_ChgAcctStat().FnSetToDB(ChgAcctStatTests.SXml(Tag, Mnu, ID, "Y", "15-12-2026", Usr:=Usr), "False")
            Case "ROI02" : Return New OM_ChangeROI().FnSetToDB(ChangeROITests.CXml(Tag, Mnu, ID, Usr:=Usr), "False")
        End Select
        Dim Grd As String = LienMarkingTests.Grid(CStr(Scalar("SELECT COALESCE(MAX(LienID), '') FROM SAM_tLienRefDet WHERE AcctID = @p0", ID)), "10000", Status:="U")
        Return New OM_LienMarking().FnSetToDB(LienMarkingTests.LXml(Tag, Mnu, ID, Grd, Usr:=Usr), False)
    End Function

    <Theory>
    <InlineData("AST02")>
    <InlineData("ROI02")>
    <InlineData("LIN02")>
    Public Sub RefusedApproval_AnswersZero_EntryStays(ByVal Mnu As String)
        Dim ID() As String = NewAccts()
        ' A lien is marked without a checker on every run, so that the LIN02 case has a lien to
        ' change.
        Call New OM_LienMarking().FnSetToDB(LienMarkingTests.LXml("NC", "LIN01", ID(0), LienMarkingTests.Grid("", "10000")), False)
        ' The maker queues a change, and the maker's own approval is refused with P007. The
        ' checker then rejects it (P004). A checker approval after that is refused with V040. An
        ' approval on the second account, which has nothing queued, is refused with P014.
        Save("MC", Mnu, ID(0))
        Dim Own() As String = Save("A", Mnu, ID(0))
        Assert.Equal("P004", Msgs(Save("R", Mnu, ID(0), "CHECKER")(1)))
        Dim Rejected() As String = Save("A", Mnu, ID(0), "CHECKER")
        Dim None() As String = Save("A", Mnu, ID(1), "CHECKER")
        Assert.Equal({"0 P007", "0 V040", "0 P014"}, {Own(0) & " " & Msgs(Own(1)), Rejected(0) & " " & Msgs(Rejected(1)), None(0) & " " & Msgs(None(1))})
        ' None of the refused approvals moved the entry off its rejected status R.
        Assert.Equal("R", Scalar("SELECT Status FROM FRW_tUnAuth WHERE MnuID = @p0 AND ScrMVal = @p1", Mnu, "001|FD01|" & ID(0)))
    End Sub

End Class
