Namespace THEMEPROCBS
''' <summary>
''' End-of-day and year-end interest provisions of a branch's deposit accounts, kept in
''' DEP_tIntCalc and posted to the GL through the instalment ledger (option type 9: no balance
''' changes). See db/schema.sql, interest routines.
''' </summary>
Public Class clsYrEndRoutine

    ''' <summary>
    ''' Task AccruProposal: the interest each approved, open account of BrID has earned since its
    ''' last interest calculation (else DepEffDt) up to CalcToDt (at most MatDt), provided
    ''' (operation 123, settlement BACR) and kept as accrual (CalcCd ACR, Status P); refused (V975)
    ''' while earlier accruals wait to be reversed. AccruReversal: the accruals up to CalcToDt
    ''' reversed (TACR) and marked V. ODProposal: on each deposit matured before CalcToDt, interest
    ''' at its rate on MatAmt (else PrinBaln) from MatDt, or the end of its last proposal, to
    ''' CalcToDt, provided (operation 124) and kept (CalcCd ODI). Posted on CalcToDt. (0) "-1" and
    ''' (1) the lines, or "0" and V970, V976 or V977 when there is nothing.
    ''' </summary>
    Public Function FnAccruEODTask(ByVal UnqID As String, ByVal BrID As String, ByVal CalcToDt As String, ByVal UsrID As String, ByVal Task As String) As String()
        Dim ToDt As Date = CDate(CalcToDt)
        Dim Lines As DataTable = IntPosting.FnLines()
        Select Case Task
            Case "AccruProposal"
                If CInt(DAComCon.FnScalar(UnqID, "SELECT COUNT(*) FROM DEP_tIntCalc WHERE BrID = @br AND CalcCd = 'ACR' AND Status = 'P'", "@br", BrID)) > 0 Then Return {"0", "V975", ""}
                For Each Acct As DataRow In IntPosting.FnAccts(UnqID, "", BrID, "", "INT", "C,P", ToDt, " AND a.DepEffDt < @dt").Rows
                    Dim FromDt As Date = CDate(If(IsDBNull(Acct("LastDt")), Acct("DepEffDt"), Acct("LastDt")))
                    Dim UpTo As Date = If(Not IsDBNull(Acct("MatDt")) AndAlso CDate(Acct("MatDt")) < ToDt, CDate(Acct("MatDt")), ToDt)
                    FnAdd(UnqID, Lines, Acct, "ACR", FromDt, UpTo, Acct("PrinBaln"), "123", UsrID)
                Next
                If Lines.Rows.Count = 0 Then Return {"0", "V970", ""}
            Case "AccruReversal"
                For Each Row As DataRow In DAComCon.FnGetDS(UnqID, "SELECT BrID, PrdID, AcctID, Amt, CalcID FROM DEP_tIntCalc WHERE BrID = @br AND CalcCd = 'ACR' " &
                                                            "AND Status = 'P' AND ToDt <= @dt ORDER BY CalcID", "@br", BrID, "@dt", ToDt).Tables(0).Rows
                    IntPosting.FnAddLine(Lines, Row, "123", "ACR", "TACR", Row("Amt"), "Interest accrual reversed", Row("CalcID"))
                Next
                If Lines.Rows.Count = 0 Then Return {"0", "V976", ""}
                IntPosting.FnPost(UnqID, ToDt, ToDt, UsrID, Lines)
                IntPosting.FnMark(UnqID, Lines, ToDt, "Status = 'V', RevGrpID = @grp")
                Return {"-1", IntPosting.FnGrid(Lines), ""}
            Case "ODProposal"
                For Each Acct As DataRow In IntPosting.FnAccts(UnqID, "", BrID, "", "ODI", "P", ToDt, " AND a.MatDt < @dt").Rows
                    Dim FromDt As Date = CDate(If(IsDBNull(Acct("LastDt")), Acct("MatDt"), Acct("LastDt")))
                    FnAdd(UnqID, Lines, Acct, "ODI", FromDt, ToDt, If(CDec(Acct("MatAmt")) > 0, Acct("MatAmt"), Acct("PrinBaln")), "124", UsrID)
                Next
                If Lines.Rows.Count = 0 Then Return {"0", "V977", ""}
        End Select
        If Lines.Rows.Count = 0 Then Return {"0", "", ""}
        IntPosting.FnPost(UnqID, ToDt, ToDt, UsrID, Lines)
        IntPosting.FnMark(UnqID, Lines, ToDt, "OprBrID = @obr, BusnDt = @dt, InsGrpID = @grp")
        Return {"-1", IntPosting.FnGrid(Lines), ""}
    End Function

    ''' <summary>
    ''' The provision of interest on Baln from FromDt to ToDt, when there is any: a row of CalcCd
    ''' (Status P) and its line of operation OprID (option CalcCd, settlement BACR).
    ''' </summary>
    Private Sub FnAdd(ByVal UnqID As String, ByVal Lines As DataTable, ByVal Acct As DataRow, ByVal CalcCd As String, ByVal FromDt As Date, ByVal ToDt As Date,
                      ByVal Baln As Object, ByVal OprID As String, ByVal UsrID As String)
        Dim Amt As Decimal = IntPosting.FnInterest(Baln, Acct("ROI"), FromDt, ToDt)
        If Amt <= 0 Then Return
        Dim strID As String = IntPosting.FnAddCalc(UnqID, Acct, CalcCd, If(CalcCd = "ACR", "AccruProposal", "ODProposal"), FromDt, ToDt, ToDt, Baln, Acct("ROI"), Amt, "P", UsrID)
        IntPosting.FnAddLine(Lines, Acct, OprID, CalcCd, "BACR", Amt, If(CalcCd = "ACR", "Interest accrued to ", "Overdue interest to ") & ToDt.ToString("dd-MM-yyyy"), strID)
    End Sub

End Class
End Namespace
