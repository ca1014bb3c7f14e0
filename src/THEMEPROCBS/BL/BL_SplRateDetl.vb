Namespace THEMEPROCBS.BL_DEPOSITS
''' <summary>
''' Rules of the special-rate screen (see clsRateRules): the product and the special rate must exist.
''' </summary>
Public Class BL_SplRateDetl

    Public Property ScrXmlSchema() As String
    Public Property ScrXmlCaption() As String

    Private Shared ReadOnly Rules As New clsRateRules(DAL_DEPOSITS.DAL_SplRateDetl.Tbl, Nothing, Nothing,
        {"SELECT COUNT(*) FROM SAM_tProductMst WHERE PrdID = @p0", "PrdID"}, {"SELECT COUNT(*) FROM SAM_tSplRateMst WHERE SplRateID = @p0", "SplRateID"})

    Public Function FnRecValdtn(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Return Rules.FnRecValdtn(UnqID, XMLStr, ScrXmlSchema, ScrXmlCaption)
    End Function

End Class
End Namespace
