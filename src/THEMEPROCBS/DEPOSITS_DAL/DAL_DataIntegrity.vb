Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS.DEPOSITS_DAL
''' <summary>
''' Data-integrity check of deposit accounts: what the instalment ledger, its history and the
''' day book hold for each account.
''' </summary>
Public Class DAL_DataIntegrity

    ''' <summary>
    ''' For each deposit account of branch BrID (account AccNo, "" for all) with entries dated from
    ''' FromDate to AsOnDate (either "" for no bound): Ledger, the amount of its posted ledger lines
    ''' (DEP_tInstLdgr); History, that of the posted lines of the last copy of each of its groups
    ''' (DEP_IDH); DayBookCnt, its day-book legs (FAS_tDayBook); GL, the amount of its debit legs;
    ''' Status "Matched" when History and GL equal Ledger, there are two legs a line and debits
    ''' equal credits, else "Mismatch". (0) "-1" and (1) the grid
    ''' &lt;NewDataSet&gt;&lt;ITEMDET PrdID AcctID Ledger History DayBookCnt GL Status/&gt;…, or "0" when
    ''' PrdType is not DEP or no account has entries.
    ''' </summary>
    Public Function FnDIDetails(ByVal UnqID As String, ByVal BrID As String, ByVal AccNo As String, ByVal PrdType As String, ByVal FromDate As String, ByVal AsOnDate As String) As String()
        If UCase(PrdType) <> "DEP" Then Return {"0", "", ""}
        Dim strAcct As String = " x.BrID = k.BrID AND x.PrdID = k.PrdID AND x.AcctID = k.AcctID AND (@from IS NULL OR x.BusnDt >= @from) AND (@to IS NULL OR x.BusnDt <= @to)"
        Dim strDB As String = " FROM FAS_tDayBook d WHERE d.AcctBrID = k.BrID AND d.PrdID = k.PrdID AND d.AcctID = k.AcctID AND (@from IS NULL OR d.VchDt >= @from) AND (@to IS NULL OR d.VchDt <= @to)"
        Dim ds As DataSet = DAComCon.FnGetDS(UnqID, "SELECT t.*, IF(t.History = t.Ledger AND t.GL = t.Ledger AND t.DayBookCnt = 2 * t.LnCnt AND t.Cr = t.GL, 'Matched', 'Mismatch') AS Status FROM (" &
            "SELECT k.PrdID, k.AcctID, (SELECT COALESCE(SUM(x.TxnAmt), 0) FROM DEP_tInstLdgr x WHERE x.Approve = 'Y' AND" & strAcct & ") AS Ledger, " &
            "(SELECT COUNT(*) FROM DEP_tInstLdgr x WHERE x.Approve = 'Y' AND" & strAcct & ") AS LnCnt, " &
            "(SELECT COALESCE(SUM(x.TxnAmt), 0) FROM DEP_IDH x WHERE x.Approve = 'Y' AND" & strAcct & " AND x.CopyNo = (SELECT MAX(c.CopyNo) FROM DEP_IDH c " &
            "WHERE c.OprBrID = x.OprBrID AND c.BusnDt = x.BusnDt AND c.InsGrpID = x.InsGrpID)) AS History, (SELECT COUNT(*)" & strDB & ") AS DayBookCnt, " &
            "(SELECT COALESCE(SUM(IF(d.DrCr = 'D', d.Amt, 0)), 0)" & strDB & ") AS GL, (SELECT COALESCE(SUM(IF(d.DrCr = 'C', d.Amt, 0)), 0)" & strDB & ") AS Cr " &
            "FROM DEP_tDepAcctMst k WHERE k.BrID = @br AND (@acct = '' OR k.AcctID = @acct)) t WHERE t.LnCnt > 0 OR t.History <> 0 OR t.DayBookCnt > 0 ORDER BY t.PrdID, t.AcctID",
            "@br", BrID, "@acct", If(AccNo, ""), "@from", DALAppropriation.clsDALAppropriation.FnDt(FromDate), "@to", DALAppropriation.clsDALAppropriation.FnDt(AsOnDate))
        Dim dt As DataTable = ds.Tables(0)
        If dt.Rows.Count = 0 Then Return {"0", "", ""}
        dt.Columns.Remove("LnCnt")
        dt.Columns.Remove("Cr")
        ds.DataSetName = "NewDataSet"
        dt.TableName = "ITEMDET"
        Return {"-1", New TTDeveloper.StrManip().FnXMLInAttrFrmt(ds), ""}
    End Function

End Class
End Namespace
