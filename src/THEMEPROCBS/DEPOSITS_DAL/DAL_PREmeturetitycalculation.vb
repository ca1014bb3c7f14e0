Namespace THEMEPROCBS.DEPOSITS_DAL
''' <summary>
''' The certificates of the premature screen: DAL_CertStatus's members on the screen's own table
''' DEP_tPreMatCertDetl (and DEP_tPreMatCertDetl_H).
''' </summary>
Public Class DAL_PREmeturetitycalculation
    Inherits DAL_CertStatus

    Protected Overrides ReadOnly Property TblName() As String
        Get
            Return "DEP_tPreMatCertDetl"
        End Get
    End Property

    ''' <summary>
    ''' "-1" with the account's certificates; "0" when it has none.
    ''' </summary>
    Public Function viewdata(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As String()
        Return DAComCon.FnRtnArr(DAComCon.FnGetDS(UnqID, "SELECT BrID, PrdID, AcctID, ReceiptID, ReceiptNo, CertType, CertIssDt FROM " & TblName &
                                                  " WHERE BrID = @br AND PrdID = @prd AND AcctID = @acct", "@br", BrID, "@prd", PrdID, "@acct", AcctID))
    End Function

End Class
End Namespace
