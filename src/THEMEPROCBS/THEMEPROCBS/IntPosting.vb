Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS
''' <summary>
''' What the batch routines (interest, charges, payouts, standing instructions, accruals) share: the
''' accounts of a scope, their rows in DEP_tIntCalc, and the posting of their lines through the
''' instalment ledger (clsInstLdgrPosting.FnPost), one group per branch of the accounts. See
''' db/schema.sql, interest routines.
''' </summary>
Friend Class IntPosting

    ''' <summary>
    ''' The approved, open accounts of product PrdID, branch BrID and account AcctID (each "" for
    ''' any), and meeting strWhere (on alias a, with @dt the date given and Prms), with their
    ''' balance, rate (NETROI, else ROI, else 0) and the last ToDt of their rows of calculation
    ''' code CalcCd in the statuses Statuses ("C,P"), LastDt.
    ''' </summary>
    Friend Shared Function FnAccts(ByVal UnqID As String, ByVal PrdID As String, ByVal BrID As String, ByVal AcctID As String, ByVal CalcCd As String,
                                   ByVal Statuses As String, ByVal Dt As Date, ByVal strWhere As String, ByVal ParamArray Prms() As Object) As DataTable
        Return DAComCon.FnGetDS(UnqID, "SELECT a.BrID, a.PrdID, a.AcctID, a.DepEffDt, a.MatDt, COALESCE(a.MatAmt, 0) AS MatAmt, a.PrinBaln, a.IntBaln, " &
            "COALESCE(r.NETROI, r.ROI, 0) AS ROI, (SELECT MAX(c.ToDt) FROM DEP_tIntCalc c WHERE c.BrID = a.BrID AND c.PrdID = a.PrdID AND c.AcctID = a.AcctID " &
            "AND c.CalcCd = @cd AND FIND_IN_SET(c.Status, @st)) AS LastDt FROM DEP_tDepAcctMst a " &
            "LEFT JOIN DEP_tPrdIntRateDetl r ON r.BrID = a.BrID AND r.PrdID = a.PrdID AND r.AcctID = a.AcctID WHERE a.Approve = 'Y' AND a.AcctStatus = 'O' " &
            "AND (@prd = '' OR a.PrdID = @prd) AND (@br = '' OR a.BrID = @br) AND (@acct = '' OR a.AcctID = @acct)" & strWhere & " ORDER BY a.BrID, a.PrdID, a.AcctID",
            New Object() {"@prd", If(PrdID, ""), "@br", If(BrID, ""), "@acct", If(AcctID, ""), "@cd", CalcCd, "@st", Statuses, "@dt", Dt}.Concat(Prms).ToArray()).Tables(0)
    End Function

    ''' <summary>
    ''' Simple interest on Baln at ROI for the days from FromDt to ToDt, to 2 decimals.
    ''' </summary>
    Friend Shared Function FnInterest(ByVal Baln As Object, ByVal ROI As Object, ByVal FromDt As Date, ByVal ToDt As Date) As Decimal
        Return Math.Round(CDec(Baln) * CDec(ROI) * Math.Max((ToDt - FromDt).Days, 0) / 36500D, 2)
    End Function

    ''' <summary>
    ''' A row of DEP_tIntCalc for the account of Acct (BrID, PrdID, AcctID); returns its CalcID.
    ''' </summary>
    Friend Shared Function FnAddCalc(ByVal UnqID As String, ByVal Acct As DataRow, ByVal CalcCd As String, ByVal CalcType As String, ByVal FromDt As Date, ByVal ToDt As Date,
                                     ByVal ValueDt As Object, ByVal Baln As Object, ByVal ROI As Object, ByVal Amt As Decimal, ByVal Status As String, ByVal UsrID As String,
                                     Optional ByVal Days As Integer = -1) As String
        DAComCon.FnExecute(UnqID, "INSERT INTO DEP_tIntCalc (BrID, PrdID, AcctID, CalcCd, CalcType, FromDt, ToDt, ValueDt, Baln, ROI, Days, Amt, Status, CrtdBy, CrtdDt, LstModBy, LstModDt) " &
            "VALUES (@br, @prd, @acct, @cd, @type, @from, @to, @vdt, @baln, @roi, @days, @amt, @st, @usr, NOW(), @usr, NOW())", "@br", Acct("BrID"), "@prd", Acct("PrdID"),
            "@acct", Acct("AcctID"), "@cd", CalcCd, "@type", CalcType, "@from", FromDt, "@to", ToDt, "@vdt", ValueDt, "@baln", Baln, "@roi", ROI,
            "@days", If(Days < 0, (ToDt - FromDt).Days, Days), "@amt", Amt, "@st", Status, "@usr", UsrID)
        Return CStr(DAComCon.FnScalar(UnqID, "SELECT LAST_INSERT_ID()"))
    End Function

    ''' <summary>
    ''' A table for lines to post: the account, operation OprID and its option GLHeadName,
    ''' settlement SetGLHeadID, TxnAmt, Narration, the account on the other side (TxnBrID,
    ''' TxnPrdID, TxnAcctNo), the ids (Ref) of the rows the line is for; FnPost fills OprBrID and InsGrpID.
    ''' </summary>
    Friend Shared Function FnLines() As DataTable
        Dim dt As New DataTable("ITEMDET")
        For Each strCol As String In {"BrID", "PrdID", "AcctID", "OprID", "GLHeadName", "SetGLHeadID", "TxnAmt", "Narration", "TxnBrID", "TxnPrdID", "TxnAcctNo", "Ref", "OprBrID", "InsGrpID"}
            dt.Columns.Add(strCol, GetType(Object))
        Next
        Return dt
    End Function

    Friend Shared Sub FnAddLine(ByVal Lines As DataTable, ByVal Acct As DataRow, ByVal OprID As String, ByVal GLHeadName As String, ByVal SetGLHeadID As String,
                                ByVal Amt As Object, ByVal Narration As String, ByVal Ref As Object)
        Lines.Rows.Add(Acct("BrID"), Acct("PrdID"), Acct("AcctID"), OprID, GLHeadName, SetGLHeadID, Amt, Narration, Nothing, Nothing, Nothing, Ref)
    End Sub

    ''' <summary>
    ''' Posts the lines on BusnDt with value date ValueDt: per branch of the accounts a group (the
    ''' next InsGrpID of the branch and date) with a header row per account and a line, and a
    ''' transaction, per row of Lines, posted by clsInstLdgrPosting.FnPost and then copied into
    ''' DEP_IDH as a posted group is.
    ''' </summary>
    Friend Shared Sub FnPost(ByVal UnqID As String, ByVal BusnDt As Date, ByVal ValueDt As Date, ByVal UsrID As String, ByVal Lines As DataTable)
        Dim Brs As New List(Of String)
        For Each Line As DataRow In Lines.Rows
            If Not Brs.Contains(CStr(Line("BrID"))) Then Brs.Add(CStr(Line("BrID")))
        Next
        For Each OprBrID As String In Brs
            Dim InsGrpID As Integer = clsInstLdgrPosting.FnNextGrp(UnqID, OprBrID, BusnDt)
            Dim SlNo As Integer = 0
            For Each Line As DataRow In Lines.Rows
                If CStr(Line("BrID")) <> OprBrID Then Continue For
                SlNo += 1
                Dim Prms() As Object = {"@obr", OprBrID, "@dt", BusnDt, "@grp", InsGrpID, "@sl", SlNo, "@amt", Line("TxnAmt"), "@br", Line("BrID"), "@prd", Line("PrdID"),
                    "@acct", Line("AcctID"), "@opr", Line("OprID"), "@gl", Line("GLHeadName"), "@set", Line("SetGLHeadID"), "@tbr", Line("TxnBrID"), "@tprd", Line("TxnPrdID"),
                    "@tacct", Line("TxnAcctNo"), "@vdt", ValueDt, "@nar", Line("Narration"), "@usr", UsrID}
                DAComCon.FnExecute(UnqID, "INSERT INTO DEP_tInstLdgr (OprBrID, BusnDt, InsGrpID, InsGrpSlNo, GLHeadName, OptnTypeID, TxnAmt, TxnID, BrID, PrdID, AcctID, " &
                    "CyID, OprID, SetGLHeadID, SetlmntName, GLHeadIdCD, GLHead, GLHeadGrp, VchType, AutoCr, TxnBrID, TxnPrdID, TxnAcctNo, ValueDt, Narration, Approve, Reject, " &
                    "SendToEdit, CrtdBy, CrtdDt, LstModBy, LstModDt) SELECT @obr, @dt, @grp, @sl, o.GLHeadName, o.OptnTypeID, @amt, @sl, a.BrID, a.PrdID, a.AcctID, " &
                    "a.AcctCyID, o.OprtnID, s.SetlmntID, s.SetlmntName, s.GLHeadIdCD, s.GLHead, s.GLHeadGrp, s.VchType, s.AutoCr, @tbr, @tprd, @tacct, @vdt, @nar, " &
                    "'N', 'N', 'N', @usr, NOW(), @usr, NOW() FROM DEP_tDepAcctMst a JOIN SAM_tOprtnOptn o ON o.OprtnID = @opr AND o.GLHeadName = @gl " &
                    "JOIN SAM_tSetlmnt s ON s.SetlmntID = @set WHERE a.BrID = @br AND a.PrdID = @prd AND a.AcctID = @acct", Prms)
                DAComCon.FnExecute(UnqID, "INSERT IGNORE INTO DEP_tInstLdgrHdr (OprBrID, BusnDt, InsGrpID, BrID, PrdID, AcctID, OprID, CyID, Approve, Reject, SendToEdit, " &
                    "CrtdBy, CrtdDt, LstModBy, LstModDt) SELECT @obr, @dt, @grp, BrID, PrdID, AcctID, @opr, AcctCyID, 'N', 'N', 'N', @usr, NOW(), @usr, NOW() " &
                    "FROM DEP_tDepAcctMst WHERE BrID = @br AND PrdID = @prd AND AcctID = @acct", Prms)
                Line("OprBrID") = OprBrID
                Line("InsGrpID") = InsGrpID
            Next
            clsInstLdgrPosting.FnPost(UnqID, OprBrID, BusnDt, InsGrpID, UsrID)
            Call New DEPOSITS_DAL.DAL_DepInstLdgr().Func_DEP_sINSInstLdgr_H(OprBrID, InsGrpID, BusnDt.ToString("dd-MM-yyyy"), UnqID)
        Next
    End Sub

    ''' <summary>
    ''' Sets strSet on the DEP_tIntCalc rows of each posted line (CalcIDs in Ref), with @obr, @dt and
    ''' @grp its group and Prms.
    ''' </summary>
    Friend Shared Sub FnMark(ByVal UnqID As String, ByVal Lines As DataTable, ByVal BusnDt As Date, ByVal strSet As String, ByVal ParamArray Prms() As Object)
        For Each Line As DataRow In Lines.Rows
            DAComCon.FnExecute(UnqID, "UPDATE DEP_tIntCalc SET " & strSet & ", LstModDt = NOW() WHERE FIND_IN_SET(CalcID, @ids)",
                New Object() {"@obr", Line("OprBrID"), "@dt", BusnDt, "@grp", Line("InsGrpID"), "@ids", CStr(Line("Ref"))}.Concat(Prms).ToArray())
        Next
    End Sub

    ''' <summary>
    ''' The posted lines as the ledger grid (attributes of ITEMDET rows): the routine's reply.
    ''' </summary>
    Friend Shared Function FnGrid(ByVal Lines As DataTable) As String
        Dim ds As New DataSet("NewDataSet")
        ds.Tables.Add(Lines)
        Return New TTDeveloper.StrManip().FnXMLInAttrFrmt(ds)
    End Function

End Class
End Namespace
