Namespace THEMEPROCBS.BL_DEPOSITS
''' <summary>
''' Rules of the product interest-rate screen (see clsRateRules): the product must exist, each slab
''' row needs a number as ROI.
''' </summary>
Public Class BL_IntRateDetail

    Public Property ScrXmlSchema() As String
    Public Property ScrXmlCaption() As String

    Private Shared ReadOnly Rules As New clsRateRules(DAL_DEPOSITS.DAL_IntRateDetl.Tbl, "ROI", "PerSlabType",
        {"SELECT COUNT(*) FROM SAM_tProductMst WHERE PrdID = @p0", "PrdID"})

    Public Function FnRecValdtn(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Return Rules.FnRecValdtn(UnqID, XMLStr, ScrXmlSchema, ScrXmlCaption)
    End Function

End Class
End Namespace
