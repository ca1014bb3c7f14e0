Namespace THEMEPROCBS.DAL_DEPOSITS
''' <summary>
''' Product charge tables: header SAM_tPrdChrgHdr keyed by PrdID, CyID and ChrgID, its slab rows in
''' SAM_tPrdChrgDETL under the header's PrdChrgID (shared handling in clsRateTbl).
''' </summary>
Public Class DAL_ProdCharges

    ''' <summary>
    ''' Shared by every instance; the key columns PrdID, CyID, ChrgID are listed in the order in
    ''' which each method below passes its key values.
    ''' </summary>
    Friend Shared ReadOnly Tbl As New clsRateTbl("SAM_tPrdChrgHdr", {"PrdID", "CyID", "ChrgID"}, "SAM_tPrdChrgDETL", "PrdChrgID", "ChargeDetails_GrdXml")

    Public Function FnFetchRecStat(ByVal UnqID As String, ByVal PrdID As String, ByVal CyID As String, ByVal ChrgID As String) As String()
        Return Tbl.FnRecStat(UnqID, {PrdID, CyID, ChrgID}, "1")
    End Function

    Public Function FngetPrdChrgDetl(ByVal UnqID As String, ByVal PrdID As String, ByVal CyID As String, ByVal ChrgID As String) As String()
        ' Looks up by key, with no history ID.
        Return Tbl.FnFetch(UnqID, {PrdID, CyID, ChrgID}, Nothing, "1")
    End Function

    Public Function FngetPrdChrgDetl_H(ByVal UnqID As String, ByVal HistID As String) As String()
        ' Looks up a history row by HistID alone, so no key is passed.
        Return Tbl.FnFetch(UnqID, Nothing, HistID, "1")
    End Function

    ''' <summary>
    ''' "-1" with the product's Prddesc (table 0) and the charge's ChargeName (table 1).
    ''' </summary>
    Public Function FnGetDescFld(ByVal UnqID As String, ByVal PrdID As String, ByVal ChrgID As String) As String()
        ' One batch of two queries, so table 0 holds the product description and table 1 the
        ' charge name.
        Dim ds As DataSet = DAComCon.FnGetDS(UnqID, "SELECT PrdDesc AS Prddesc FROM SAM_tProductMst WHERE PrdID = @p; SELECT ChargeName FROM SAM_tChargeMst WHERE ChrgID = @c", "@p", PrdID, "@c", ChrgID)
        Dim RetArr() As String = DAComCon.FnRtnArr(ds)
        ' Only a missing charge forces the status to "0"; an unknown product with a known charge
        ' keeps the status FnRtnArr gives.
        If ds.Tables(1).Rows.Count = 0 Then RetArr(0) = "0"
        Return RetArr
    End Function

    Public Function FnInsert(ByVal UnqID As String, ByVal MnuID As String, ByVal XMLStr As String, ByVal IsAuto As String, ByVal Mode As String, ByVal Lang As String) As String()
        Return Tbl.FnInsert(UnqID, XMLStr, Mode, Lang)
    End Function

    Public Function FngetPrdChrgPKID(ByVal UnqID As String, ByVal PrdID As String, ByVal CyID As String, ByVal ChrgID As String) As String()
        Return Tbl.FnPKID(UnqID, {PrdID, CyID, ChrgID})
    End Function

    Public Function FnUpdate(ByVal UnqID As String, ByVal MnuID As String, ByVal XMLStr As String, ByVal Mode As String, ByVal Approve As String, ByVal Lang As String) As String()
        ' A reject only sets the flags Reject = 'Y' and SendToEdit = 'N'; every other Mode,
        ' approval included, goes to FnApply.
        If Mode = "R" Then Return Tbl.FnMark(UnqID, XMLStr, "Reject = 'Y', SendToEdit = 'N'")
        Return Tbl.FnApply(UnqID, XMLStr)
    End Function

    Public Function FnPrdChrgAppChk(ByVal UnqID As String, ByVal PrdID As String, ByVal CyID As String, ByVal ChrgID As String) As String
        ' The condition names the header through the alias h, so it relies on the query in
        ' clsRateTbl using that alias.
        Return Tbl.FnChk(UnqID, {PrdID, CyID, ChrgID}, "h.Approve = 'N'")
    End Function

    Public Function FnPrdChrgseditChk(ByVal UnqID As String, ByVal PrdID As String, ByVal CyID As String, ByVal ChrgID As String) As String
        ' Same check as FnPrdChrgAppChk, but it asks whether the header was sent back for editing.
        Return Tbl.FnChk(UnqID, {PrdID, CyID, ChrgID}, "h.SendToEdit = 'Y'")
    End Function

    Public Function FnDelProdChrg(ByVal UnqID As String, ByVal PrdID As String, ByVal CyID As String, ByVal ChrgID As String, ByVal Lang As String) As String()
        ' Key values go in the same PrdID, CyID, ChrgID order as the Tbl definition.
        Return Tbl.FnDelete(UnqID, {PrdID, CyID, ChrgID}, Lang)
    End Function

End Class
End Namespace
