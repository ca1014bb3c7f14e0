Namespace THEMEPROCBS.DAL_DEPOSITS
''' <summary>
''' Interest-rate tables per reference, borrower and claim: header Ref_tFRWPrdIRHdr keyed by RefID,
''' BorrwID, ClaimNo, CyID, IRType and EffDate, its slab rows in Ref_tFRWPrdIRDetl under the
''' header's IRID (shared handling in clsRateTbl; members as DAL_IntRateDetl). FnUpdate revises no
''' account (IsRevActLvl): the accounts of a reference, borrower and claim are the loans module's,
''' whose rates are outside this project.
''' </summary>
Public Class DAL_FRWIntRateDetl

    ''' <summary>
    ''' The key columns are bound by position, so every method below passes its six key values in
    ''' exactly this order: RefID, BorrwID, ClaimNo, CyID, IRType, EffDate. Slab rows arrive in the
    ''' screen XML's GrdIRDET_GrdXml grid and join their header through IRID.
    ''' </summary>
    Friend Shared ReadOnly Tbl As New clsRateTbl("Ref_tFRWPrdIRHdr", {"RefID", "BorrwID", "ClaimNo", "CyID", "IRType", "EffDate"}, "Ref_tFRWPrdIRDetl", "IRID", "GrdIRDET_GrdXml")

    Public Function FnFetchRecStat(ByVal UnqID As String, ByVal RefID As String, ByVal BorrwID As String, ByVal ClaimNo As String, ByVal CyID As String, ByVal IRType As String, ByVal EffDate As String) As String()
        ' "1" is the code passed for a found record, the same as the product table's
        ' FnFetchRecStat passes.
        Return Tbl.FnRecStat(UnqID, {RefID, BorrwID, ClaimNo, CyID, IRType, EffDate}, "1")
    End Function

    Public Function FnFetchIntDetl(ByVal UnqID As String, ByVal RefID As String, ByVal BorrwID As String, ByVal ClaimNo As String, ByVal CyID As String, ByVal IRType As String, ByVal EffDate As String) As String()
        ' A key with no HistID reads the live header and its slabs; FnFetchIntDetl_H does the
        ' reverse.
        Return Tbl.FnFetch(UnqID, {RefID, BorrwID, ClaimNo, CyID, IRType, EffDate}, Nothing, "1")
    End Function

    Public Function FnFetchIntDetl_H(ByVal UnqID As String, ByVal HistID As String) As String()
        ' No key and a HistID select the history copy, and "-1" rather than "1" is passed as its
        ' found code, so callers must test each method's own code.
        Return Tbl.FnFetch(UnqID, Nothing, HistID, "-1")
    End Function

    ''' <summary>
    ''' "-1" with the reference's RefDesc.
    ''' </summary>
    Public Function FnGetDescFld(ByVal UnqID As String, ByVal RefID As String) As String()
        ' LIMIT 1 keeps a single description when several claim rows share the RefID; which one
        ' comes back is left to the database.
        Return DAComCon.FnRtnArr(DAComCon.FnGetDS(UnqID, "SELECT RefDesc FROM Ref_tFRWClaim WHERE RefID = @r LIMIT 1", "@r", RefID))
    End Function

    Public Function FnInsert(ByVal UnqID As String, ByVal MnuID As String, ByVal XMLStr As String, ByVal IsSameDB As String, ByVal Mode As String, ByVal Lang As String) As String()
        ' Mode chooses the action inside clsRateTbl: NC or GC inserts the header and slab rows,
        ' and MC marks the stored record sent to edit.
        Return Tbl.FnInsert(UnqID, XMLStr, Mode, Lang)
    End Function

    Public Function FngetPrdIRDetlPKID(ByVal UnqID As String, ByVal RefID As String, ByVal BorrwID As String, ByVal ClaimNo As String, ByVal CyID As String, ByVal IRType As String, ByVal EffDate As String) As String()
        Return Tbl.FnPKID(UnqID, {RefID, BorrwID, ClaimNo, CyID, IRType, EffDate})
    End Function

    Public Function FnUpdate(ByVal UnqID As String, ByVal MnuID As String, ByVal XMLStr As String, ByVal Mode As String, ByVal Approve As String, ByVal Lang As String, ByVal IsRevActLvl As String) As String()
        ' A rejection only sets these two flags on the stored header. Approve is left alone, so a
        ' record that was never approved stays unapproved.
        If Mode = "R" Then Return Tbl.FnMark(UnqID, XMLStr, "Reject = 'Y', SendToEdit = 'N'")
        ' Any other mode applies the XML's record as approved and returns clsRateTbl's result
        ' unchanged.
        Return Tbl.FnApply(UnqID, XMLStr)
    End Function

    Public Function FnPrdIRDetAppChk(ByVal UnqID As String, ByVal RefID As String, ByVal BorrwID As String, ByVal ClaimNo As String, ByVal CyID As String, ByVal IRType As String, ByVal EffDate As String) As String
        ' h is the header alias; the result is "-1" while the header has never been approved.
        Return Tbl.FnChk(UnqID, {RefID, BorrwID, ClaimNo, CyID, IRType, EffDate}, "h.Approve = 'N'")
    End Function

    Public Function FnPrdIRseditChk(ByVal UnqID As String, ByVal RefID As String, ByVal BorrwID As String, ByVal ClaimNo As String, ByVal CyID As String, ByVal IRType As String, ByVal EffDate As String) As String
        ' "-1" while a change of the header waits for a checker.
        Return Tbl.FnChk(UnqID, {RefID, BorrwID, ClaimNo, CyID, IRType, EffDate}, "h.SendToEdit = 'Y'")
    End Function

    Public Function FnDelPrdIR(ByVal UnqID As String, ByVal RefID As String, ByVal BorrwID As String, ByVal ClaimNo As String, ByVal CyID As String, ByVal IRType As String, ByVal EffDate As String, ByVal Lang As String) As String()
        ' Lang selects the language of the message returned with the result.
        Return Tbl.FnDelete(UnqID, {RefID, BorrwID, ClaimNo, CyID, IRType, EffDate}, Lang)
    End Function

End Class
End Namespace
