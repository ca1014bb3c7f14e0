Namespace THEMEPROCBS
''' <summary>
''' The cheque screens' only reads of deposit accounts (DEP_tDepAcctMst, written by account
''' opening). An account is open when it is approved and not closed.
''' </summary>
Friend Module ChqAccount

    Private Const OpenAcct As String = "a.Approve = 'Y' AND a.AcctStatus <> 'C'"

    ''' <summary>
    ''' True when the account BrID/PrdID/AcctID exists and is open.
    ''' </summary>
    Friend Function FnAcctOpen(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As Boolean
        Return CLng(DAComCon.FnScalar(UnqID, "SELECT COUNT(*) FROM DEP_tDepAcctMst a WHERE a.BrID = @br AND a.PrdID = @prd AND a.AcctID = @acct AND " & OpenAcct,
            "@br", BrID, "@prd", PrdID, "@acct", AcctID)) > 0
    End Function

    ''' <summary>
    ''' True when an open account AcctID exists whose product takes post-dated cheques.
    ''' </summary>
    Friend Function FnAcctTakesPDC(ByVal UnqID As String, ByVal AcctID As String) As Boolean
        Return CLng(DAComCon.FnScalar(UnqID, "SELECT COUNT(*) FROM DEP_tDepAcctMst a JOIN SAM_tProductMst p ON p.PrdID = a.PrdID " &
            "WHERE a.AcctID = @acct AND p.PDCAllowed = 'Y' AND " & OpenAcct, "@acct", AcctID)) > 0
    End Function

End Module
End Namespace
