Namespace THEMEPROCBS
''' <summary>
''' Lookups that several deposit screens share.
''' </summary>
Public Class DAL_SAMCommon

    ''' <summary>
    ''' True when the deposit account is stored approved.
    ''' </summary>
    Public Function FnIsApprovedAcct(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As Boolean
        Return CStr(DAComCon.FnScalar(UnqID, "SELECT Approve FROM DEP_tDepAcctMst WHERE BrID = @br AND PrdID = @prd AND AcctID = @acct",
                                      "@br", BrID, "@prd", PrdID, "@acct", AcctID)) = "Y"
    End Function

End Class
End Namespace
