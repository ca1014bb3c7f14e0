Namespace THEMEPROCBS.BL_DEPOSITS
''' <summary>
''' Rules of the interest-rate screen per reference, borrower and claim (see clsRateRules): the
''' claim of the borrower under the reference must exist, each slab row needs a number as ROI.
''' </summary>
Public Class BL_FRWIntRateDetail

    Public Property ScrXmlSchema() As String
    Public Property ScrXmlCaption() As String

    Private Shared ReadOnly Rules As New clsRateRules(DAL_DEPOSITS.DAL_FRWIntRateDetl.Tbl, "ROI", "PerSlabType",
        {"SELECT COUNT(*) FROM Ref_tFRWClaim WHERE RefID = @p0 AND BorrwID = @p1 AND ClaimNo = @p2", "RefID", "BorrwID", "ClaimNo"})

    Public Function FnRecValdtn(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Return Rules.FnRecValdtn(UnqID, XMLStr, ScrXmlSchema, ScrXmlCaption)
    End Function

End Class
End Namespace
