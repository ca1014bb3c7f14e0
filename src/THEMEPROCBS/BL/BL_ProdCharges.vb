Namespace THEMEPROCBS.BL_DEPOSITS
''' <summary>
''' Rules of the product charge screen (see clsRateRules): the product and the charge must exist,
''' each slab row needs a number as ChrgAmt.
''' </summary>
Public Class BL_ProdCharges

    Public Property ScrXmlSchema() As String
    Public Property ScrXmlCaption() As String

    Private Shared ReadOnly Rules As New clsRateRules(DAL_DEPOSITS.DAL_ProdCharges.Tbl, "ChrgAmt", "PercSlabType",
        {"SELECT COUNT(*) FROM SAM_tProductMst WHERE PrdID = @p0", "PrdID"}, {"SELECT COUNT(*) FROM SAM_tChargeMst WHERE ChrgID = @p0", "ChrgID"})

    Public Function FnRecValdtn(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Return Rules.FnRecValdtn(UnqID, XMLStr, ScrXmlSchema, ScrXmlCaption)
    End Function

End Class
End Namespace
