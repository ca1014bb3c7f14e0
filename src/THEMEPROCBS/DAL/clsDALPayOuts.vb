Namespace THEMEPROCBS
''' <summary>
''' Interest payouts of deposit accounts.
''' </summary>
Public Class clsDALPayOuts

    ''' <summary>
    ''' Pays out on CalcToDt the interest credited to and held by (IntBaln) each approved, open
    ''' account of branch BrID in currency CyID whose interest is repaid periodically (IntRepayFreq
    ''' of its own interest parameters, else its product's, not ONE): a line of operation 122 (option
    ''' INT, type 2) by transfer (TTFR) per account. (0) "-1" and (1) the lines (the ledger grid), or
    ''' "0" and V973 when no payout is due.
    ''' </summary>
    Public Function FnReturnBOXML(ByVal UnqID As String, ByVal CalcToDt As String, ByVal BrID As String, ByVal CyID As String, ByVal UsrID As String, ByVal Lang As String) As String()
        Dim ToDt As Date = CDate(CalcToDt)
        Dim Lines As DataTable = IntPosting.FnLines()
        For Each Acct As DataRow In IntPosting.FnAccts(UnqID, "", BrID, "", "INT", "C,P", ToDt, " AND a.IntBaln > 0 AND COALESCE(a.AcctCyID, @cy) = @cy " &
            "AND COALESCE((SELECT IntRepayFreq FROM SAM_tIntParam WHERE IntLvl = 'A' AND LvlID = CONCAT_WS('|', a.BrID, a.PrdID, a.AcctID)), " &
            "(SELECT IntRepayFreq FROM SAM_tIntParam WHERE IntLvl = 'P' AND LvlID = a.PrdID), 'ONE') NOT IN ('ONE', '')", "@cy", CyID).Rows
            IntPosting.FnAddLine(Lines, Acct, "122", "INT", "TTFR", Acct("IntBaln"), "Interest paid out on " & CalcToDt, Nothing)
        Next
        If Lines.Rows.Count = 0 Then Return {"0", "V973", ""}
        IntPosting.FnPost(UnqID, ToDt, ToDt, UsrID, Lines)
        Return {"-1", IntPosting.FnGrid(Lines), ""}
    End Function

End Class
End Namespace
