Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS.DAL_DEPOSITS
''' <summary>
''' The rate of an approved deposit account: its terms in DEP_tDepAcctMst, its rate in
''' DEP_tPrdIntRateDetl (ROI, SPLROI, IntDevPerc, GROSSROI, NETROI) and its maturity amount. A change
''' that waits for a checker only marks the account (SendToEdit Y); the rate, MatAmt and DepAmt are
''' written when it is applied. With history the account and its rate as they stood are copied into
''' DEP_tDepAcctMst_H and DEP_tPrdIntRateDetl_H under the key's next LnkID.
''' </summary>
Public Class DAL_ChangeROI

    Private Const AcctKey As String = "BrID = @br AND PrdID = @prd AND AcctID = @acct"

    ''' <summary>
    ''' The product's group (FD, RD, SB, NOSB), which is also its type; "" for none.
    ''' </summary>
    Public Function FnGetPrdType(ByVal UnqID As String, ByVal PrdID As String) As String
        Return CStr(If(DAComCon.FnScalar(UnqID, "SELECT GroupID FROM SAM_tPrdGroup WHERE PrdID = @prd", "@prd", PrdID), ""))
    End Function

    Public Function FnGetGroupID(ByVal UnqID As String, ByVal PrdID As String) As String()
        Return DAComCon.FnRtnArr(DAComCon.FnGetDS(UnqID, "SELECT GroupID FROM SAM_tPrdGroup WHERE PrdID = @prd", "@prd", PrdID))
    End Function

    ''' <summary>
    ''' "Y" when the screen on the menu (or on any menu, '*') keeps history, else "N".
    ''' </summary>
    Public Function FnIsHistoryReq(ByVal UnqID As String, ByVal ScrID As String, ByVal MnuID As String) As String
        Return CStr(If(DAComCon.FnScalar(UnqID, "SELECT HistReq FROM SAM_tScrHistReq WHERE ScrID = @scr AND MnuID IN (@mnu, '*') ORDER BY MnuID = '*' LIMIT 1",
                                         "@scr", ScrID, "@mnu", MnuID), "N"))
    End Function

    ''' <summary>
    ''' The approved account's terms, its rate (OldROI, the NETROI) and IntRepayFreq, in a table
    ''' TBLCONTROL; "0" when there is no such approved account.
    ''' </summary>
    Public Function FnGetData(ByVal UnqID As String, ByVal BrID As String, ByVal AcctID As String, ByVal PrdID As String) As String()
        Dim ds As DataSet = DAComCon.FnGetDS(UnqID, "SELECT a.DepEffDt, r.NETROI AS OldROI, a.MatDt, a.ApplntLName, p.IntRepayFreq, a.LstApprvdDt, a.DepDt, a.DepAmt, " &
            "a.InstallAmt, a.PerdDays, a.PerdMnth, NULL AS PerdYrs, a.PrdSplRateID, a.AcctCyID FROM DEP_tDepAcctMst a " &
            "LEFT JOIN DEP_tPrdIntRateDetl r ON r.BrID = a.BrID AND r.PrdID = a.PrdID AND r.AcctID = a.AcctID " &
            "LEFT JOIN SAM_tIntParam p ON p.IntLvl = 'A' AND p.LvlID = CONCAT(a.BrID, '|', a.PrdID, '|', a.AcctID) " &
            "WHERE a.BrID = @br AND a.PrdID = @prd AND a.AcctID = @acct AND a.Approve = 'Y'", FnKeyPrms(BrID, PrdID, AcctID))
        ds.Tables(0).TableName = "TBLCONTROL"
        Return DEPOSITS_DAL.DAL_DepAcctCreation.FnRtn(ds)
    End Function

    Public Function FnFetchRecStat(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As String()
        Return DEPOSITS_DAL.DAL_DepAcctCreation.FnRtn(DAComCon.FnGetDS(UnqID, "SELECT SendToEdit, LstModBy, LstModDt FROM DEP_tDepAcctMst WHERE " & AcctKey, FnKeyPrms(BrID, PrdID, AcctID)))
    End Function

    ''' <summary>
    ''' History row HduKey: the account's terms (DEP_tDepAcctMst) and its rate then (TBLCONTROL).
    ''' Every deposit group keeps its history in the same tables.
    ''' </summary>
    Public Function FnGetHist(ByVal UnqID As String, ByVal PrdType As String, ByVal HduKey As String) As String()
        Dim ds As DataSet = DAComCon.FnGetDS(UnqID, "SELECT BrID, PrdID, AcctID, ApplntLName AS DAcctID, DepDt, DepEffDt, DepAmt, InstallAmt, PerdMnth, PerdDays, MatDt, MatAmt, " &
            "PrdSplRateID, AcctCyID FROM DEP_tDepAcctMst_H WHERE HistID = @pk; SELECT r.NETROI AS OldROI, r.GROSSROI, r.NETROI AS NetROI FROM DEP_tDepAcctMst_H h " &
            "JOIN DEP_tPrdIntRateDetl_H r ON r.BrID = h.BrID AND r.PrdID = h.PrdID AND r.AcctID = h.AcctID AND r.LnkID = h.LnkID WHERE h.HistID = @pk",
            "@pk", If(IsNumeric(HduKey), HduKey, Nothing))
        ds.Tables(0).TableName = "DEP_tDepAcctMst"
        ds.Tables(1).TableName = "TBLCONTROL"
        Return DEPOSITS_DAL.DAL_DepAcctCreation.FnRtn(ds)
    End Function

    ''' <summary>
    ''' Saves the rate of XMLStr (table DEP_tDepAcctMst with MatAmt and DepAmt, TBLCONTROL.ROI the
    ''' rate XML). State "R": the pending change is rejected (Reject Y, SendToEdit N). "Y" on a menu
    ''' that needs a checker: the account is marked pending. "Y" on a menu without one, and "N" (an
    ''' approval, the queued screen with the approver's LstApprvdBy/Dt): rate, MatAmt and DepAmt are
    ''' written and approved, after history when HistReq is "Y". "0" with V017 when there is no such
    ''' account.
    ''' </summary>
    Public Function FnupdInstEnt(ByVal MnuID As String, ByVal UnqID As String, ByVal XMLStr As String, ByVal DtTime As String, ByVal UsrID As String,
                                 ByVal State As String, ByVal HistReq As String, ByVal Oprtn As String, ByVal Lang As String, ByVal AllowOverride As String,
                                 ByVal CaptionXML As String, ByVal LogDt As String, ByVal LogUsr As String, ByVal ScrID As String, ByVal BrID As String) As String()
        Dim objStr As New TTDeveloper.StrManip
        Dim ds As DataSet = objStr.FnXMLToDS(XMLStr)
        Dim Mst As DataRow = ds.Tables("DEP_tDepAcctMst").Rows(0)
        Dim Prms() As Object = FnKeyPrms(Mst("BrID"), Mst("PrdID"), Mst("AcctID"))
        Dim Upd As New Dictionary(Of String, Object) From {{"BrID", Mst("BrID")}, {"PrdID", Mst("PrdID")}, {"AcctID", Mst("AcctID")}}
        If State = "R" Then
            Upd("Reject") = "Y" : Upd("SendToEdit") = "N"
        ElseIf State = "Y" AndAlso New TTUnAuthorized.TTUnAuthorized().FnChkApprv(UnqID, MnuID)(0) <> "0" Then
            Upd("SendToEdit") = "Y" : Upd("LstModBy") = UsrID : Upd("LstModDt") = DtTime
        Else
            If HistReq = "Y" Then
                Dim LnkID As Object = DAComCon.FnScalar(UnqID, "SELECT COALESCE(MAX(LnkID), 0) + 1 FROM DEP_tDepAcctMst_H WHERE " & AcctKey, Prms)
                DAComCon.FnExecute(UnqID, "INSERT INTO DEP_tDepAcctMst_H SELECT NULL, @lnk, t.* FROM DEP_tDepAcctMst t WHERE " & AcctKey, Prms.Concat({"@lnk", LnkID}).ToArray())
                DAComCon.FnExecute(UnqID, "INSERT INTO DEP_tPrdIntRateDetl_H SELECT @lnk, t.* FROM DEP_tPrdIntRateDetl t WHERE " & AcctKey, Prms.Concat({"@lnk", LnkID}).ToArray())
            End If
            Upd("MatAmt") = Mst("MatAmt") : Upd("DepAmt") = Mst("DepAmt")
            Upd("Approve") = "Y" : Upd("Reject") = "N" : Upd("SendToEdit") = "N"
            If State = "N" AndAlso Mst.Table.Columns.Contains("LstApprvdBy") Then
                Upd("LstApprvdBy") = Mst("LstApprvdBy") : Upd("LstApprvdDt") = Mst("LstApprvdDt")
            Else
                Upd("LstModBy") = UsrID : Upd("LstModDt") = DtTime : Upd("LstApprvdBy") = "Auto" : Upd("LstApprvdDt") = DtTime
            End If
        End If
        Dim RetArr(2) As String
        RetArr(0) = If(DAComCon.FnUpdRow(UnqID, "DEP_tDepAcctMst", DEPOSITS_DAL.DAL_ChgAcctStat.FnRow(Upd), "BrID", "PrdID", "AcctID") > 0, "-1", "0")
        If RetArr(0) = "-1" AndAlso Upd.ContainsKey("MatAmt") Then
            FnSetRate(UnqID, New Dictionary(Of String, Object) From {{"BrID", Mst("BrID")}, {"PrdID", Mst("PrdID")}, {"AcctID", Mst("AcctID")},
                {"LstApprvdBy", Upd("LstApprvdBy")}, {"LstApprvdDt", Upd("LstApprvdDt")}, {"DepAmt", Mst("DepAmt")}}, ds.Tables("TBLCONTROL").Rows(0)("ROI").ToString())
        End If
        RetArr(1) = TTXMLMessage.clsXMLMessage.EmptyMsg
        If RetArr(0) = "0" Then RetArr(1) = New TTXMLMessage.clsXMLMessage().FuncAppendMessage(RetArr(1), "V017", "VALIDATION", objStr.FNReadResource("V017", Lang, "MSG"))
        Return RetArr
    End Function

    ''' <summary>
    ''' Writes the account's row in DEP_tPrdIntRateDetl: the columns of Rate (with BrID, PrdID and
    ''' AcctID) and of the rate XML Roi (FnGetROI's ROI, SPLROI, IntDevPerc, GROSSROI, NETROI); nothing
    ''' when Roi holds no rate.
    ''' </summary>
    Friend Shared Sub FnSetRate(ByVal UnqID As String, ByVal Rate As Dictionary(Of String, Object), ByVal Roi As String)
        Dim dsRoi As DataSet = New TTDeveloper.StrManip().FnXMLToDS(Roi)
        If dsRoi.Tables.Count = 0 OrElse dsRoi.Tables(0).Rows.Count = 0 Then Exit Sub
        For Each Col As DataColumn In dsRoi.Tables(0).Columns
            Rate(Col.ColumnName) = dsRoi.Tables(0).Rows(0)(Col)
        Next
        Dim RateRow As DataRow = DEPOSITS_DAL.DAL_ChgAcctStat.FnRow(Rate)
        If DAComCon.FnUpdRow(UnqID, "DEP_tPrdIntRateDetl", RateRow, "BrID", "PrdID", "AcctID") = 0 Then DAComCon.FnInsRow(UnqID, "DEP_tPrdIntRateDetl", RateRow)
    End Sub

    Private Function FnKeyPrms(ByVal BrID As Object, ByVal PrdID As Object, ByVal AcctID As Object) As Object()
        Return {"@br", BrID, "@prd", PrdID, "@acct", AcctID}
    End Function

End Class
End Namespace
