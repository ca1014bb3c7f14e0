Namespace THEMEPROCBS
''' <summary>
''' Standing instructions (DEP_tSIDetl) on deposit accounts.
''' </summary>
Public Class ClsDALSISettings

    ''' <summary>
    ''' Executes on CalcToDt the active standing instructions of branch BrID in currency CyID due by
    ''' then (NextDt) on approved, open accounts: a line of the instruction's operation and option,
    ''' by its settlement, from its other account, per instruction; then NextDt moves on FreqMnths
    ''' months and an instruction whose next date passes EndDt is done (C). (0) "-1" and (1) the
    ''' lines, or "0" and V974 when none is due.
    ''' </summary>
    Public Function FnReturnBOXML(ByVal UnqID As String, ByVal CalcToDt As String, ByVal BrID As String, ByVal CyID As String, ByVal UsrID As String, ByVal Lang As String) As String()
        Dim ToDt As Date = CDate(CalcToDt)
        Dim Lines As DataTable = IntPosting.FnLines()
        For Each SI As DataRow In DAComCon.FnGetDS(UnqID, "SELECT s.* FROM DEP_tSIDetl s JOIN DEP_tDepAcctMst a ON a.BrID = s.BrID AND a.PrdID = s.PrdID AND a.AcctID = s.AcctID " &
            "WHERE s.BrID = @br AND s.CyID = @cy AND s.Status = 'A' AND s.NextDt <= @dt AND a.Approve = 'Y' AND a.AcctStatus = 'O' ORDER BY s.SIID",
            "@br", BrID, "@cy", CyID, "@dt", ToDt).Tables(0).Rows
            IntPosting.FnAddLine(Lines, SI, CStr(SI("OprID")), CStr(SI("GLHeadName")), CStr(SI("SetlmntID")), SI("Amt"), "Standing instruction " & CStr(SI("SIID")), SI("SIID"))
            Dim Line As DataRow = Lines.Rows(Lines.Rows.Count - 1)
            Line("TxnBrID") = SI("TxnBrID")
            Line("TxnPrdID") = SI("TxnPrdID")
            Line("TxnAcctNo") = SI("TxnAcctNo")
        Next
        If Lines.Rows.Count = 0 Then Return {"0", "V974", ""}
        IntPosting.FnPost(UnqID, ToDt, ToDt, UsrID, Lines)
        For Each Line As DataRow In Lines.Rows
            DAComCon.FnExecute(UnqID, "UPDATE DEP_tSIDetl SET Status = IF(EndDt IS NOT NULL AND DATE_ADD(NextDt, INTERVAL FreqMnths MONTH) > EndDt, 'C', 'A'), " &
                "NextDt = DATE_ADD(NextDt, INTERVAL FreqMnths MONTH), LstExecDt = @dt, InsGrpID = @grp, LstModBy = @usr, LstModDt = NOW() WHERE SIID = @id",
                "@dt", ToDt, "@grp", Line("InsGrpID"), "@usr", UsrID, "@id", Line("Ref"))
        Next
        Return {"-1", IntPosting.FnGrid(Lines), ""}
    End Function

End Class
End Namespace
