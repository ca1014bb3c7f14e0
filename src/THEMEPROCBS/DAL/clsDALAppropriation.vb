Namespace THEMEPROCBS.DALAppropriation
''' <summary>
''' An account's dues per option of an operation, worked out as of a date from the account
''' (DEP_tDepAcctMst: its schedule and its balance PrinBaln, IntBaln, IntPaid, PnlColl) and its
''' rate (DEP_tPrdIntRateDetl); see db/schema.sql, instalment ledger. The result is XML of DataSet
''' Apprptn with table ApprRec, one row per option: OptnTypeID, OptnName (column 1), BrID, PrdID,
''' AcctID, GLHeadName, MainHead and the amounts OverDueAmt (due now; negative: paid in excess),
''' OSAmt (held), OptnAmt (appropriated, 0 here), PendAmt (= CurrPendingAmt + PrevPendingAmt),
''' CurrDueAmt, CurrPendingAmt (of this month), PrevDueAmt, PrevPendingAmt (of earlier months).
''' </summary>
Public Class clsDALAppropriation

    Private Shared ReadOnly AmtCols() As String = {"OverDueAmt", "OSAmt", "OptnAmt", "PendAmt", "CurrDueAmt", "CurrPendingAmt", "PrevDueAmt", "PrevPendingAmt"}
    Private Shared ReadOnly ClsTypes() As String = {"CLOSURE", "PRECLOSURE", "PRECLOSUREWD"}

    ''' <summary>
    ''' The dues of the account under each option of operation OprID (always a type 1 row, and for a
    ''' closure a type 2 row, even when the operation has no such option), as of
    ''' ValueDt (else BusnDt), for operation type OprtnType. For an account that does not exist, a
    ''' table of one column holding message id V902. A closed account owes nothing.
    '''   type 1: OPENING and RECEIPTS the instalments due (InstallAmt a month from DepEffDt, the
    '''           month of the date current, at most PerdMnth), else the deposit DepAmt, less
    '''           PrinBaln (earlier months paid first); closures PrinBaln, all of it payable.
    '''   type 2: closures the interest earned less IntPaid (OSAmt IntBaln).
    '''   type 8: the RD penalty on instalments late less that collected (FnPenalty), as an earlier due.
    ''' </summary>
    Public Function FnGetODAmt(ByVal UnqID As String, ByVal AcctID As String, ByVal PrdID As String, ByVal BrID As String, ByVal OprID As String,
                               ByVal BusnDt As String, ByVal ValueDt As String, ByVal OprtnType As String) As String
        Dim ds As New DataSet("Apprptn")
        Dim dtAcct As DataTable = FnAcct(UnqID, BrID, PrdID, AcctID)
        If dtAcct.Rows.Count = 0 Then
            ds.Tables.Add("ApprRec").Columns.Add("MSGID")
            ds.Tables(0).Rows.Add("V902")
            Return DAComCon.FnRtnXML(ds)
        End If
        Dim Acct As DataRow = dtAcct.Rows(0)
        Dim AsOf As Date = If(IsDate(ValueDt), CDate(ValueDt), CDate(BusnDt))
        Dim blnCls As Boolean = ClsTypes.Contains(UCase(OprtnType))
        Dim blnOpen As Boolean = CStr(Acct("AcctStatus")) <> "C"
        Dim dt As DataTable = FnNewApprRec(ds)
        Dim dtOptn As DataTable = DAComCon.FnGetDS(UnqID, "SELECT OptnTypeID, OptnName, GLHeadName, MainHead FROM SAM_tOprtnOptn WHERE OprtnID = @opr ORDER BY SeqNo", "@opr", OprID).Tables(0)
        If Not dtOptn.Select("OptnTypeID = 1").Any() Then
            Dim Prin1 As DataRow = dtOptn.NewRow()
            Prin1.ItemArray = {1, "Principal", "", "Y"}
            dtOptn.Rows.InsertAt(Prin1, 0)
        End If
        If blnCls AndAlso Not dtOptn.Select("OptnTypeID = 2").Any() Then dtOptn.Rows.Add(2, "Interest", "", "N")
        For Each Optn As DataRow In dtOptn.Rows
            Dim Amts As New Dictionary(Of String, Double)
            For Each strCol As String In AmtCols
                Amts(strCol) = 0
            Next
            Dim Prin As Double = CDbl(Acct("PrinBaln"))
            Select Case CInt(Optn("OptnTypeID"))
                Case 1
                    Amts("OSAmt") = Prin
                    If Not blnOpen Then
                    ElseIf blnCls Then
                        FnSetDue(Amts, 0, Prin, 0)
                    Else
                        Dim Inst As Double = CDbl(Acct("InstallAmt"))
                        Dim Due As Double = If(Inst > 0, Math.Max(Math.Min(FnMonths(CDate(Acct("DepEffDt")), AsOf) + 1, CInt(Acct("PerdMnth"))), 0) * Inst, CDbl(Acct("DepAmt")))
                        Dim Curr As Double = If(Inst > 0, Math.Min(Inst, Math.Max(Due, 0)), Due)
                        FnSetDue(Amts, Due - Curr, Curr, Prin)
                    End If
                Case 2
                    Amts("OSAmt") = CDbl(Acct("IntBaln"))
                    If blnOpen AndAlso blnCls Then
                        Dim IntDue As Double = Math.Round(FnInterest(Acct, AsOf) - CDbl(Acct("IntPaid")), 2)
                        FnSetDue(Amts, 0, Math.Max(IntDue, 0), 0)
                        Amts("OverDueAmt") = IntDue
                    End If
                Case 8
                    Amts("OSAmt") = CDbl(Acct("PnlColl"))
                    If blnOpen Then FnSetDue(Amts, FnPenalty(UnqID, Acct, AsOf), 0, 0)
            End Select
            dt.Rows.Add({Optn("OptnTypeID"), Optn("OptnName"), BrID, PrdID, AcctID, Optn("GLHeadName"), Optn("MainHead")}.Concat(
                AmtCols.Select(Function(c) CObj(FnAmt(Amts(c))))).ToArray())
        Next
        Return DAComCon.FnRtnXML(ds)
    End Function

    ''' <summary>
    ''' The appropriation as posted in the group InsGrpID of BusnDt for accounts of PrdID: a row per
    ''' account and option of the group's operation, OptnAmt the sum of its ledger lines, the other
    ''' amounts 0. An empty ApprRec when there is no such group.
    ''' </summary>
    Public Function Fn_SAM_sGetODAmt_View(ByVal UnqID As String, ByVal PrdID As String, ByVal BusnDt As String, ByVal InsGrpID As Object) As String
        Dim ds As New DataSet("Apprptn")
        Dim dt As DataTable = FnNewApprRec(ds)
        Dim dtRows As DataTable = DAComCon.FnGetDS(UnqID, "SELECT o.OptnTypeID, o.OptnName, h.BrID, h.PrdID, h.AcctID, o.GLHeadName, o.MainHead, COALESCE(SUM(l.TxnAmt), 0) AS OptnAmt " &
            "FROM DEP_tInstLdgrHdr h JOIN SAM_tOprtnOptn o ON o.OprtnID = h.OprID LEFT JOIN DEP_tInstLdgr l ON l.OprBrID = h.OprBrID AND l.BusnDt = h.BusnDt " &
            "AND l.InsGrpID = h.InsGrpID AND l.BrID = h.BrID AND l.PrdID = h.PrdID AND l.AcctID = h.AcctID AND l.GLHeadName = o.GLHeadName " &
            "WHERE h.BusnDt = @dt AND h.InsGrpID = @grp AND h.PrdID = @prd GROUP BY h.OprBrID, h.BrID, h.PrdID, h.AcctID, o.OptnTypeID, o.OptnName, o.GLHeadName, o.MainHead, o.SeqNo " &
            "ORDER BY h.BrID, h.AcctID, o.SeqNo", "@dt", FnDt(BusnDt), "@grp", InsGrpID, "@prd", PrdID).Tables(0)
        For Each Row As DataRow In dtRows.Rows
            dt.Rows.Add({Row("OptnTypeID"), Row("OptnName"), Row("BrID"), Row("PrdID"), Row("AcctID"), Row("GLHeadName"), Row("MainHead")}.Concat(
                AmtCols.Select(Function(c) CObj(FnAmt(If(c = "OptnAmt", CDbl(Row("OptnAmt")), 0))))).ToArray())
        Next
        Return DAComCon.FnRtnXML(ds)
    End Function

    ''' <summary>
    ''' The RD penalty due of the account as of AsOf: on each instalment due, the whole months it
    ''' was late up to the day it was paid (while unpaid, AsOf) × InstallAmt × the product's rate
    ''' / 100 (RDPnlRate of its operation that carries one), less the penalty collected (PnlColl).
    ''' The posted type 1 lines of the account pay the instalments in turn, by value date; what
    ''' PrinBaln holds beyond them was paid in time. 0 for accounts without instalments.
    ''' </summary>
    Friend Shared Function FnPenalty(ByVal UnqID As String, ByVal Acct As DataRow, ByVal AsOf As Date) As Double
        Dim Inst As Double = CDbl(Acct("InstallAmt"))
        If Inst <= 0 OrElse IsDBNull(Acct("DepEffDt")) Then Return 0
        Dim Rate As Double = CDbl(DAComCon.FnScalar(UnqID, "SELECT COALESCE(MAX(RDPnlRate), 0) FROM SAM_tOprtnMst WHERE PrdID = @prd", "@prd", Acct("PrdID")))
        Dim EffDt As Date = CDate(Acct("DepEffDt"))
        Dim Due As Integer = Math.Min(FnMonths(EffDt, AsOf) + 1, CInt(Acct("PerdMnth")))
        Dim Pays As DataTable = DAComCon.FnGetDS(UnqID, "SELECT COALESCE(l.ValueDt, l.BusnDt) AS PaidDt, IF(COALESCE(s.TxnType, IF(l.SetGLHeadID LIKE 'T%', 'D', 'C')) = 'D', " &
            "-l.TxnAmt, l.TxnAmt) AS Amt FROM DEP_tInstLdgr l LEFT JOIN SAM_tSetlmnt s ON s.SetlmntID = l.SetGLHeadID WHERE l.BrID = @br AND l.PrdID = @prd " &
            "AND l.AcctID = @acct AND l.OptnTypeID = 1 AND l.Approve = 'Y' ORDER BY PaidDt, l.PK_ID", "@br", Acct("BrID"), "@prd", Acct("PrdID"), "@acct", Acct("AcctID")).Tables(0)
        Dim Paid As Double = CDbl(Acct("PrinBaln"))
        For Each PayRow As DataRow In Pays.Rows
            Paid -= CDbl(PayRow("Amt"))
        Next
        Dim PaidDt As Date = Date.MinValue, Pay As Integer = 0, Pnl As Double = 0
        For Inst_i As Integer = 0 To Due - 1
            Do While Paid < (Inst_i + 1) * Inst AndAlso Pay < Pays.Rows.Count
                Paid += CDbl(Pays.Rows(Pay)("Amt"))
                PaidDt = CDate(Pays.Rows(Pay)("PaidDt"))
                Pay += 1
            Loop
            Dim LateTo As Date = If(Paid >= (Inst_i + 1) * Inst AndAlso PaidDt < AsOf, PaidDt, AsOf)
            Pnl += Math.Max(FnMonths(EffDt.AddMonths(Inst_i), LateTo), 0) * Inst * Rate / 100
        Next
        Return Math.Max(Math.Round(Pnl - CDbl(Acct("PnlColl")), 2), 0)
    End Function

    ''' <summary>
    ''' The account with its balance and rate (NETROI, else ROI, else 0); no row when there is none.
    ''' </summary>
    Friend Shared Function FnAcct(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As DataTable
        Return DAComCon.FnGetDS(UnqID, "SELECT a.BrID, a.PrdID, a.AcctID, a.DepEffDt, COALESCE(a.DepAmt, 0) AS DepAmt, COALESCE(a.InstallAmt, 0) AS InstallAmt, " &
            "COALESCE(a.PerdMnth, 0) AS PerdMnth, a.MatDt, COALESCE(a.MatAmt, 0) AS MatAmt, a.PrinBaln, a.IntBaln, a.IntPaid, a.PnlColl, a.AcctStatus, " &
            "COALESCE(r.NETROI, r.ROI, 0) AS ROI FROM DEP_tDepAcctMst a LEFT JOIN DEP_tPrdIntRateDetl r ON r.BrID = a.BrID AND r.PrdID = a.PrdID AND r.AcctID = a.AcctID " &
            "WHERE a.BrID = @br AND a.PrdID = @prd AND a.AcctID = @acct", "@br", BrID, "@prd", PrdID, "@acct", AcctID).Tables(0)
    End Function

    ''' <summary>
    ''' Interest earned by AsOf: on maturity MatAmt less the principal (DepAmt, for an RD InstallAmt
    ''' × PerdMnth); before, simple interest at the account's rate, on PrinBaln for the days since
    ''' DepEffDt, for an RD on its k paid instalments InstallAmt × rate / 1200 × k(k+1)/2.
    ''' </summary>
    Private Function FnInterest(ByVal Acct As DataRow, ByVal AsOf As Date) As Double
        Dim Inst As Double = CDbl(Acct("InstallAmt"))
        If Not IsDBNull(Acct("MatDt")) AndAlso AsOf >= CDate(Acct("MatDt")) AndAlso CDbl(Acct("MatAmt")) > 0 Then
            Return Math.Max(CDbl(Acct("MatAmt")) - If(Inst > 0, Inst * CInt(Acct("PerdMnth")), CDbl(Acct("DepAmt"))), 0)
        End If
        Dim Rate As Double = CDbl(Acct("ROI"))
        If Inst > 0 Then
            Dim k As Double = Math.Floor(CDbl(Acct("PrinBaln")) / Inst)
            Return Inst * Rate / 1200 * k * (k + 1) / 2
        End If
        If IsDBNull(Acct("DepEffDt")) Then Return 0
        Return CDbl(Acct("PrinBaln")) * Rate * Math.Max((AsOf - CDate(Acct("DepEffDt"))).Days, 0) / 36500
    End Function

    ''' <summary>
    ''' Earlier and current dues, Paid covering the earlier first.
    ''' </summary>
    Private Sub FnSetDue(ByVal Amts As Dictionary(Of String, Double), ByVal PrevDue As Double, ByVal CurrDue As Double, ByVal Paid As Double)
        Amts("PrevDueAmt") = PrevDue
        Amts("CurrDueAmt") = CurrDue
        Amts("PrevPendingAmt") = Math.Max(PrevDue - Paid, 0)
        Amts("CurrPendingAmt") = Math.Max(CurrDue - Math.Max(Paid - PrevDue, 0), 0)
        Amts("PendAmt") = Amts("PrevPendingAmt") + Amts("CurrPendingAmt")
        Amts("OverDueAmt") = Amts("PendAmt")
    End Sub

    ''' <summary>
    ''' Whole months from FromDt to ToDt (negative when ToDt is earlier).
    ''' </summary>
    Friend Shared Function FnMonths(ByVal FromDt As Date, ByVal ToDt As Date) As Integer
        Return (ToDt.Year - FromDt.Year) * 12 + ToDt.Month - FromDt.Month - If(ToDt.Day < FromDt.Day, 1, 0)
    End Function

    Private Function FnNewApprRec(ByVal ds As DataSet) As DataTable
        Dim dt As DataTable = ds.Tables.Add("ApprRec")
        For Each strCol As String In {"OptnTypeID", "OptnName", "BrID", "PrdID", "AcctID", "GLHeadName", "MainHead"}.Concat(AmtCols)
            dt.Columns.Add(strCol)
        Next
        Return dt
    End Function

    Friend Shared Function FnAmt(ByVal Amt As Double) As String
        Return Math.Round(Amt, 2).ToString("0.00", Globalization.CultureInfo.InvariantCulture)
    End Function

    Friend Shared Function FnDt(ByVal strDt As Object) As Object
        Return If(IsDate(strDt), CObj(CDate(strDt)), Nothing)
    End Function

End Class
End Namespace
