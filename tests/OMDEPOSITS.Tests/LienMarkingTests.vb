Imports OM_DEPOSITS.DEP_OM

''' <summary>
''' The lien screen's jobs through OM_LienMarking: deposit liens on screen DEPLIEN (menus LIN01, no
''' checker, and LIN02), loan liens on LONLIEN; the lien account is loan 735/L0001 (80000).
''' </summary>
Public Class LienMarkingTests

    ''' <summary>
    ''' Builds a one-row lien grid that always points at lien account 001/735/L0001 marked on
    ''' 15-12-2026. An empty LienID makes it a new row for the server to number. Canc and Status let
    ''' a test send back an existing lien, either released (a cancel date with "U") or kept ("U"
    ''' with no date). Tests make a two-row grid by stripping the closing NewDataSet tag from one
    ''' call and the opening tag from the next, then joining them.
    ''' </summary>
    Friend Shared Function Grid(ByVal LienID As String, ByVal Amt As String, Optional ByVal Canc As String = "", Optional ByVal Status As String = "NI") As String
        Return "<NewDataSet><ITEMDET LienID=""" & LienID & """ LienBrID=""001"" LienPrdID=""735"" LienAcctID=""L0001"" LienAmt=""" & Amt &
            """ LienMrkDt=""15-12-2026"" LienCancDt=""" & Canc & """ GrdRecStatus=""" & Status & """ /></NewDataSet>"
    End Function

    ''' <summary>
    ''' Wraps one OM_LienMarking request. It carries the SAM_tLienRefDet key of account 001/Prd/ID,
    ''' the lien account as text spliced into the same field list, and the grid in the TBLCONTROL
    ''' field GrdLienDetails_GrdXml. DepAmt, MatDt, LnAmt and ExpiryDt are sent empty so the server
    ''' can fill them. A loan-side request changes Scr and Prd together (LONLIEN with 735); the
    ''' defaults describe a deposit (DEPLIEN with FD01).
    ''' </summary>
    Friend Shared Function LXml(ByVal Tag As String, ByVal Mnu As String, ByVal ID As String, Optional ByVal Grd As String = "", Optional ByVal Hdu As String = "",
                          Optional ByVal Usr As String = "MAKER", Optional ByVal Lien As String = "LienPrdID=;LienAcctID=", Optional ByVal Scr As String = "DEPLIEN",
                          Optional ByVal Prd As String = "FD01") As String
        ' Lien is spliced between LienBrID and DLienBrID inside one semicolon list, so it must
        ' keep the form "LienPrdID=..;LienAcctID=..". The default gives both fields empty.
        Return Xml(Tag, Mnu, Usr, "SAM_tLienRefDet", "BrID=001;PrdID=" & Prd & ";AcctID=" & ID & ";DBrID=;DPrdID=;DAcctID=;LienBrID=001;" & Lien &
            ";DLienBrID=;DLienPrdID=;DLienAcctID=;LienMrkDt=15-12-2026;LienCancDt=", Hdu, Tbl("TBLCONTROL", "GrdLienDetails_GrdXml=" & Grd & ";Scrid=;OpBrId=;BusnsDt="),
            Tbl("DEP_tDepAcctMst", "DepAmt=;MatDt=") & Tbl("LON_tInstEnt", "LnAmt=;ExpiryDt="), Scr)
    End Function

    ''' <summary>
    ''' Returns the chosen columns, joined by "|", of the account's lien with the highest LienID.
    ''' The CAST makes "10" sort above "9", which a text sort would not. CONCAT_WS skips NULL
    ''' columns, so a NULL LienCancDt turns "Approve, Reject, SendToEdit, LienCancDt" into just
    ''' "Y|Y|N". strCols goes into the SQL as it is, so it must be a valid column list.
    ''' </summary>
    Private Function Lien(ByVal ID As String, ByVal strCols As String) As String
        Return CStr(Scalar("SELECT CONCAT_WS('|', " & strCols & ") FROM SAM_tLienRefDet WHERE AcctID = @p0 ORDER BY CAST(LienID AS UNSIGNED) DESC LIMIT 1", ID))
    End Function

    <Fact>
    Public Sub InitPageAndList_GroupAndDates()
        ' NewAccts is called only to set up the accounts; its returned ids are not needed here.
        NewAccts()
        Dim Reply As String = New OM_LienMarking().FnInitPage(LXml("N", "LIN01", ""))(1)
        ' Both fields come back filled even though LXml sends Scrid and LienCancDt empty.
        Assert.Equal({"DEP", "15-12-2026"}, {Val(Reply, "Scrid"), Val(Reply, "LienCancDt")})
        ' The PRDTOPLVL list has to offer 735, the product of the lien account.
        Assert.Contains("<Value>735</Value>", New OM_LienMarking().FnRtnListItem("PRDTOPLVL", LXml("N", "LIN01", "")))
    End Sub

    <Fact>
    Public Sub NewAndLienAccountEvent_DescriptionsAndAmounts_UnknownLienAccountRefusedV002()
        Dim ID As String = NewAccts()(0)
        ' An N fetch of the deposit account is expected to put the holder's name into DAcctID.
        Assert.Equal("Asha Rao", Val(New OM_LienMarking().FnFetchFrmDB(LXml("N", "LIN01", ID))(1), "DAcctID"))
        ' Entering the lien account on the deposit screen brings back the deposit amount (100000),
        ' the loan amount (80000) and the name.
        Dim Reply As String = New OM_LienMarking().FnCallFrmUIEvent(LXml("N", "LIN01", ID, Lien:="LienPrdID=735;LienAcctID=L0001"), "TXTLienAcctID", "TextChanged")(1)
        Assert.Equal({"100000.00", "80000.00", "Asha Rao"}, {Val(Reply, "DepAmt"), Val(Reply, "LnAmt"), Val(Reply, "DLienAcctID")})
        ' The key is user + menu + the reply's evDateTime. False is expected because, per the
        ' assert message, the event has already closed that connection.
        Assert.False(New TTDataAccess.FRW.TTDataAccess.DAComCon().FuncCloseConnection("MAKERLIN01" & Val(Reply, "evDateTime")), "the event's connection is closed")
        ' Runs the same event from the loan side: screen LONLIEN, account L0001 under 735, with
        ' the deposit as lien account. The deposit amount must still come back.
        Reply = New OM_LienMarking().FnCallFrmUIEvent(LXml("N", "LIN01", "L0001", Lien:="LienPrdID=FD01;LienAcctID=" & ID, Scr:="LONLIEN", Prd:="735"), "TXTLienAcctID", "TextChanged")(1)
        Assert.Equal("100000.00", Val(Reply, "DepAmt"))
        Assert.Equal("-1", New OM_LienMarking().FnCallFrmUIEvent(LXml("N", "LIN01", ID), "btnHidden", "ServerClick")(0))
        ' L9 is not an account under 735, so the event is expected to answer status "0" with V002.
        Dim Refused() As String = New OM_LienMarking().FnCallFrmUIEvent(LXml("N", "LIN01", ID, Lien:="LienPrdID=735;LienAcctID=L9"), "TXTLienAcctID", "TextChanged")
        Assert.Equal({"0", "V002"}, {Refused(0), Msgs(Refused(1))})
    End Sub

    <Fact>
    Public Sub MarkNoChecker_ThenReleaseAndMarkAnother_ViewHistory_ApprovedDeleteRefusedV099()
        Dim ID As String = NewAccts()(0)
        ' LIN01 saves without a checker. The grid row has no LienID, so the server assigns one,
        ' and Lien then reads it as the highest.
        Assert.Equal("-1", New OM_LienMarking().FnSetToDB(LXml("NC", "LIN01", ID, Grid("", "80000")), False)(0))
        Dim LienID As String = Lien(ID, "LienID")
        ' Without a checker the lien is approved at once with approver "Auto", and nothing is
        ' queued for the account.
        Assert.Equal("80000.00|Y|Auto", Lien(ID, "LienAmt, Approve, LstApprvdBy"))
        Assert.Null(AcctQueue("LIN01", "001|FD01|" & ID))
        Assert.Contains("LienID=""" & LienID & """", Val(New OM_LienMarking().FnFetchFrmDB(LXml("M", "LIN01", ID))(1), "GrdLienDetails_GrdXml"))
        ' Two rows: the first lien released (cancel date, status U) and a new 20000 lien.
        Dim Both As String = Grid(LienID, "80000", "15-12-2026", "U").Replace("</NewDataSet>", "") & Grid("", "20000").Replace("<NewDataSet>", "")
        ' After this save the highest LienID is the new 20000 lien, already approved.
        Assert.Equal("P001", Msgs(New OM_LienMarking().FnSetToDB(LXml("MC", "LIN01", ID, Both), False)(1)))
        Assert.Equal("20000.00|Y", Lien(ID, "LienAmt, Approve"))
        Assert.Contains("LienCancDt=""15-12-2026""", Val(New OM_LienMarking().FnFetchFrmDB(LXml("V", "LIN01", ID))(1), "GrdLienDetails_GrdXml"))
        ' The latest history row for the account holds the grid as it was before the release, so
        ' an H fetch shows the cancel date still empty.
        Dim Hist As String = CStr(Scalar("SELECT MAX(HistID) FROM SAM_tLienRefDet_H WHERE AcctID = @p0", ID))
        Assert.Contains("LienCancDt=""""", Val(New OM_LienMarking().FnFetchFrmDB(LXml("H", "LIN01", ID, Hdu:=Hist))(1), "GrdLienDetails_GrdXml"))
        ' Deleting liens that are already approved on the no-checker menu is expected to be
        ' refused with V099.
        Dim Refused() As String = New OM_LienMarking().FnDeleteFrmDB(LXml("D", "LIN01", ID))
        Assert.Equal({"0", "V099"}, {Refused(0), Msgs(Refused(1))})
    End Sub

    <Fact>
    Public Sub Checker_MarkApprove_ReleaseRejected_PendingChangeDeleted()
        ' Uses the second account. LIN02 goes through a checker, so the new lien waits with
        ' Approve N and SendToEdit Y.
        Dim ID As String = NewAccts()(1)
        Call New OM_LienMarking().FnSetToDB(LXml("NC", "LIN02", ID, Grid("", "40000")), False)
        Dim LienID As String = Lien(ID, "LienID")
        Assert.Equal("N|Y", Lien(ID, "Approve, SendToEdit"))
        ' Queue entries are keyed by branch|product|account.
        Dim Queue As String = AcctQueue("LIN02", "001|FD01|" & ID)
        ' While the entry is locked, a modify fetch is expected to answer status "6" with P010 and
        ' the account id.
        Dim Locked() As String = WhileLocked("LIN02", "001|FD01|" & ID, Function() New OM_LienMarking().FnFetchFrmDB(LXml("M", "LIN02", ID)))
        Assert.Equal({"6", "P010", ID}, {Locked(0), Msgs(Locked(1)), Val(Locked(1), "AcctID")})
        ' The checker's U fetch, by queue id, shows the pending 40000 lien.
        Assert.Contains("LienAmt=""40000""", Val(New OM_LienMarking().FnFetchFrmDB(LXml("U", "LIN02", ID, Hdu:=Queue, Usr:="CHECKER"))(1), "GrdLienDetails_GrdXml"))
        Assert.Equal("P003", Msgs(New OM_LienMarking().FnSetToDB(LXml("A", "LIN02", ID, Usr:="CHECKER"), False)(1)))
        Assert.Equal("Y|N|CHECKER", Lien(ID, "Approve, SendToEdit, LstApprvdBy"))
        ' Release is the approved lien with a cancel date and status U.
        Dim Release As String = Grid(LienID, "40000", "15-12-2026", "U")
        Call New OM_LienMarking().FnSetToDB(LXml("MC", "LIN02", ID, Release), False)
        ' Rejecting the release leaves the lien approved, marks it rejected, clears SendToEdit and
        ' leaves LienCancDt NULL, which CONCAT_WS drops from "Y|Y|N".
        Assert.Equal("P004", Msgs(New OM_LienMarking().FnSetToDB(LXml("R", "LIN02", ID, Release, Usr:="CHECKER"), False)(1)))
        Assert.Equal("Y|Y|N", Lien(ID, "Approve, Reject, SendToEdit, LienCancDt"))
        ' The release is queued again, then deleted. After that the account has no SAM_tLienRefDet
        ' rows at all.
        Call New OM_LienMarking().FnSetToDB(LXml("MC", "LIN02", ID, Release), False)
        Assert.Equal("P002", Msgs(New OM_LienMarking().FnDeleteFrmDB(LXml("D", "LIN02", ID))(1)))
        Assert.Null(Scalar("SELECT 1 FROM SAM_tLienRefDet WHERE AcctID = @p0", ID))
    End Sub

    <Fact>
    Public Sub Checker_LienAddedToApprovedLiens_WaitsForApproval_RejectLeavesNone()
        Dim ID As String = NewAccts()(1)
        ' Marked on LIN01 (no checker) so the 10000 lien is already approved before the checker
        ' menu touches it.
        Call New OM_LienMarking().FnSetToDB(LXml("NC", "LIN01", ID, Grid("", "10000")), False)
        Dim Old As String = Grid(Lien(ID, "LienID"), "10000", Status:="U")
        Dim Added As String = Old.Replace("</NewDataSet>", "") & Grid("", "5000").Replace("<NewDataSet>", "")
        ' The first column counts every lien of the account. "1|..." therefore shows that the
        ' added 5000 row is not stored while it waits.
        Dim Cols As String = "(SELECT COUNT(*) FROM SAM_tLienRefDet WHERE AcctID = @p0), LienAmt, Approve, SendToEdit"
        Call New OM_LienMarking().FnSetToDB(LXml("MC", "LIN02", ID, Added), False)
        ' The pending addition only sets SendToEdit on the approved lien.
        Assert.Equal("1|10000.00|Y|Y", Lien(ID, Cols))
        ' The reject carries the old one-row grid. Afterwards there is still one lien and
        ' SendToEdit is back to N.
        Assert.Equal("P004", Msgs(New OM_LienMarking().FnSetToDB(LXml("R", "LIN02", ID, Old, Usr:="CHECKER"), False)(1)))
        Assert.Equal("1|10000.00|Y|N", Lien(ID, Cols))
        Call New OM_LienMarking().FnSetToDB(LXml("MC", "LIN02", ID, Added), False)
        Assert.Equal("P003", Msgs(New OM_LienMarking().FnSetToDB(LXml("A", "LIN02", ID, Usr:="CHECKER"), False)(1)))
        ' Only approval stores the 5000 lien, which becomes the highest LienID, giving two liens.
        Assert.Equal("2|5000.00|Y|N", Lien(ID, Cols))
    End Sub

    <Fact>
    Public Sub Mark_MoreThanTheDeposit_RefusedV821()
        ' A 60000 lien on the second account is expected to be refused with V821, and with status
        ' "0".
        Dim Reply() As String = New OM_LienMarking().FnSetToDB(LXml("NC", "LIN01", NewAccts()(1), Grid("", "60000")), False)
        Assert.Equal({"0", "V821"}, {Reply(0), Msgs(Reply(1))})
    End Sub

    <Fact>
    Public Sub Drafts_SaveLoadUpdateConfirm()
        Dim ID As String = NewAccts()(1)
        ' NF is expected to answer P005.
        Assert.Equal("P005", Msgs(New OM_LienMarking().FnSetToDB(LXml("NF", "LIN01", ID, Grid("", "30000")), False)(1)))
        ' Takes the newest LIN01 draft as the one just saved.
        Dim Draft As String = CStr(Scalar("SELECT MAX(DraftID) FROM FRW_tDraft WHERE MnuID = 'LIN01'"))
        Assert.Contains("30000", Val(New OM_LienMarking().FnFetchFrmDB(LXml("G", "LIN01", ID, Hdu:=Draft))(1), "GrdLienDetails_GrdXml"))
        ' GF with that draft id updates the same draft, and is again expected to answer P005.
        Assert.Equal("P005", Msgs(New OM_LienMarking().FnSetToDB(LXml("GF", "LIN01", ID, Grid("", "35000"), Draft), False)(1)))
        ' GC on the draft saves the lien (approved at once on LIN01) and removes the draft row.
        Assert.Equal("-1", New OM_LienMarking().FnSetToDB(LXml("GC", "LIN01", ID, Grid("", "35000"), Draft), False)(0))
        Assert.Equal("35000.00|Y", Lien(ID, "LienAmt, Approve"))
        Assert.Null(Scalar("SELECT 1 FROM FRW_tDraft WHERE DraftID = @p0", Draft))
    End Sub

End Class
