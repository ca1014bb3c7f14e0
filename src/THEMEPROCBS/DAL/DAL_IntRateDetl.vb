Namespace THEMEPROCBS.DAL_DEPOSITS
''' <summary>
''' Product interest-rate tables: header SAM_tPrdIRHdr keyed by PrdID, CyID, IRType and EffDate, its
''' slab rows in SAM_tPrdIRDetl under the header's IRID (shared handling in clsRateTbl).
''' </summary>
Public Class DAL_IntRateDetl

    Friend Shared ReadOnly Tbl As New clsRateTbl("SAM_tPrdIRHdr", {"PrdID", "CyID", "IRType", "EffDate"}, "SAM_tPrdIRDetl", "IRID", "GrdIRDET_GrdXml")

    ''' <summary>
    ''' "1" with SendToEdit, LstModBy and LstModDt.
    ''' </summary>
    Public Function FnFetchRecStat(ByVal UnqID As String, ByVal PrdID As String, ByVal CyID As String, ByVal IRType As String, ByVal EffDate As String) As String()
        Return Tbl.FnRecStat(UnqID, {PrdID, CyID, IRType, EffDate}, "1")
    End Function

    ''' <summary>
    ''' "1" with the header and its slab rows.
    ''' </summary>
    Public Function FnFetchIntDetl(ByVal UnqID As String, ByVal PrdID As String, ByVal CyID As String, ByVal IRType As String, ByVal EffDate As String) As String()
        Return Tbl.FnFetch(UnqID, {PrdID, CyID, IRType, EffDate}, Nothing, "1")
    End Function

    ''' <summary>
    ''' "-1" with the header and slab rows of history version HistID.
    ''' </summary>
    Public Function FnFetchIntDetl_H(ByVal UnqID As String, ByVal HistID As String) As String()
        Return Tbl.FnFetch(UnqID, Nothing, HistID, "-1")
    End Function

    ''' <summary>
    ''' "-1" with the product's Prddesc.
    ''' </summary>
    Public Function FnGetDescFld(ByVal UnqID As String, ByVal PrdID As String) As String()
        Return DAComCon.FnRtnArr(DAComCon.FnGetDS(UnqID, "SELECT PrdDesc AS Prddesc FROM SAM_tProductMst WHERE PrdID = @p", "@p", PrdID))
    End Function

    ''' <summary>
    ''' NC/GC insert the header and slab rows; MC marks the record sent to edit (see clsRateTbl).
    ''' </summary>
    Public Function FnInsert(ByVal UnqID As String, ByVal MnuID As String, ByVal XMLStr As String, ByVal IsAuto As String, ByVal Mode As String, ByVal Lang As String) As String()
        Return Tbl.FnInsert(UnqID, XMLStr, Mode, Lang)
    End Function

    Public Function FngetPrdIRDetlPKID(ByVal UnqID As String, ByVal PrdID As String, ByVal CyID As String, ByVal IRType As String, ByVal EffDate As String) As String()
        Return Tbl.FnPKID(UnqID, {PrdID, CyID, IRType, EffDate})
    End Function

    ''' <summary>
    ''' Mode R marks the record rejected; any other applies the XML's record, approved. IsRevActLvl
    ''' (revise the rates of existing accounts) waits for the accounts' rate tables.
    ''' </summary>
    Public Function FnUpdate(ByVal UnqID As String, ByVal MnuID As String, ByVal XMLStr As String, ByVal Mode As String, ByVal Approve As String, ByVal Lang As String, ByVal IsRevActLvl As String) As String()
        If Mode = "R" Then Return Tbl.FnMark(UnqID, XMLStr, "Reject = 'Y', SendToEdit = 'N'")
        Return Tbl.FnApply(UnqID, XMLStr)
    End Function

    ''' <summary>
    ''' "-1" when the record was never approved.
    ''' </summary>
    Public Function FnPrdIRDetAppChk(ByVal UnqID As String, ByVal PrdID As String, ByVal CyID As String, ByVal IRType As String, ByVal EffDate As String) As String
        Return Tbl.FnChk(UnqID, {PrdID, CyID, IRType, EffDate}, "h.Approve = 'N'")
    End Function

    ''' <summary>
    ''' "-1" when the record is sent to edit (a change waits for a checker).
    ''' </summary>
    Public Function FnPrdIRseditChk(ByVal UnqID As String, ByVal PrdID As String, ByVal CyID As String, ByVal IRType As String, ByVal EffDate As String) As String
        Return Tbl.FnChk(UnqID, {PrdID, CyID, IRType, EffDate}, "h.SendToEdit = 'Y'")
    End Function

    Public Function FnDelPrdIR(ByVal UnqID As String, ByVal PrdID As String, ByVal CyID As String, ByVal IRType As String, ByVal EffDate As String, ByVal Lang As String) As String()
        Return Tbl.FnDelete(UnqID, {PrdID, CyID, IRType, EffDate}, Lang)
    End Function

End Class
End Namespace
