Namespace THEMEPROCBS.FAS
''' <summary>
''' Vouchers of the accounting module: the day book FAS_tDayBook, one row a leg (GL head, debit
''' or credit, amount) of a posted transaction.
''' </summary>
Public Class clsDAL_VoucherEntry

    ''' <summary>
    ''' Writes one leg of voucher JVNo of branch BrID on VchDt for the deposit account of Line
    ''' (BrID, PrdID, AcctID, Narration); SrcRef names the posting that made it.
    ''' </summary>
    Friend Shared Sub FnDayBook(ByVal UnqID As String, ByVal BrID As String, ByVal VchDt As Date, ByVal JVNo As String, ByVal FASTxnID As String, ByVal GLHead As String,
                                ByVal DrCr As String, ByVal Amt As Decimal, ByVal Line As DataRow, ByVal SrcRef As String, ByVal UsrID As String)
        DAComCon.FnExecute(UnqID, "INSERT INTO FAS_tDayBook (BrID, VchDt, JVNo, FASTxnID, GLHead, DrCr, Amt, AcctBrID, PrdID, AcctID, Narration, SrcRef, CrtdBy, CrtdDt) " &
            "VALUES (@br, @dt, @jv, @fas, @gl, @dc, @amt, @abr, @prd, @acct, @nar, @ref, @usr, NOW())", "@br", BrID, "@dt", VchDt, "@jv", JVNo, "@fas", FASTxnID,
            "@gl", GLHead, "@dc", DrCr, "@amt", Amt, "@abr", Line("BrID"), "@prd", Line("PrdID"), "@acct", Line("AcctID"), "@nar", Line("Narration"), "@ref", SrcRef, "@usr", UsrID)
    End Sub

End Class
End Namespace
