Namespace THEMEPROCBS.DAL_DEPOSITS
''' <summary>
''' Special rates of a product in SAM_tPrdSPLRates, keyed by PrdID, SplRateID and EffDate, each with
''' an SRID from its sequence (shared handling in clsRateTbl).
''' </summary>
Public Class DAL_SplRateDetl

    Friend Shared ReadOnly Tbl As New clsRateTbl("SAM_tPrdSPLRates", {"PrdID", "SplRateID", "EffDate"})

    Public Property ScrXmlSchema() As String

    Public Function FnFetchRecStat(ByVal UnqID As String, ByVal PrdID As String, ByVal EffDate As String, ByVal SplRateID As String) As String()
        Return Tbl.FnRecStat(UnqID, {PrdID, SplRateID, EffDate}, "1")
    End Function

    ''' <summary>
    ''' "1" with the rate row, "-1" when there is none.
    ''' </summary>
    Public Function Fngetdata(ByVal UnqID As String, ByVal PrdID As String, ByVal EffDate As String, ByVal SplRateID As String) As String()
        Return FnFound(Tbl.FnFetch(UnqID, {PrdID, SplRateID, EffDate}, Nothing, "1"))
    End Function

    ''' <summary>
    ''' "1" with history row HistID, "-1" when there is none.
    ''' </summary>
    Public Function FnFetchHis(ByVal UnqID As String, ByVal HistID As String) As String()
        Return FnFound(Tbl.FnFetch(UnqID, Nothing, HistID, "1"))
    End Function

    ''' <summary>
    ''' "-1" with the product's Prddesc (table 0) and the special rate's SplRateName (table 1).
    ''' </summary>
    Public Function FnGetDescFld(ByVal UnqID As String, ByVal PrdID As String, ByVal SplRateID As String) As String()
        Dim ds As DataSet = DAComCon.FnGetDS(UnqID, "SELECT PrdDesc AS Prddesc FROM SAM_tProductMst WHERE PrdID = @p; SELECT SplRateName FROM SAM_tSplRateMst WHERE SplRateID = @s", "@p", PrdID, "@s", SplRateID)
        Dim RetArr() As String = DAComCon.FnRtnArr(ds)
        If ds.Tables(1).Rows.Count = 0 Then RetArr(0) = "0"
        Return RetArr
    End Function

    ''' <summary>
    ''' Inserts the rate row made by UsrID at DtTime, with the approval flags given; V730 when the
    ''' key is saved already. (1) is the XML's message block.
    ''' </summary>
    Public Function FnInsPrdDetail(ByVal UnqID As String, ByVal MnuID As String, ByVal XMLStr As String, ByVal DtTime As String, ByVal UsrID As String, ByVal Approve As String,
                                   ByVal SendToEdit As String, ByVal IsAuto As String, ByVal AllowOverride As String, ByVal Mode As String, ByVal Lang As String) As String()
        Return Tbl.FnInsert(UnqID, XMLStr, Mode, Lang, "Approve", Approve, "SendToEdit", SendToEdit, "Reject", "N", "CrtdBy", UsrID, "CrtdDt", DtTime)
    End Function

    ''' <summary>
    ''' State R marks the rate rejected; Approve "Y" applies the XML's row, approved; else the rate is
    ''' marked sent to edit by UsrID (the change waits in the queue).
    ''' </summary>
    Public Function FnUpdPrdRate(ByVal MnuID As String, ByVal UnqID As String, ByVal XMLStr As String, ByVal DtTime As String, ByVal UsrID As String, ByVal AllowOverride As String,
                                 ByVal State As String, ByVal Approve As String, ByVal Mode As String, ByVal Lang As String) As String()
        If State = "R" Then Return Tbl.FnMark(UnqID, XMLStr, "Reject = 'Y', SendToEdit = 'N'")
        If Approve = "Y" Then Return Tbl.FnApply(UnqID, XMLStr)
        Return Tbl.FnMark(UnqID, XMLStr, "SendToEdit = 'Y', LstModBy = @by, LstModDt = @dt", UsrID, DtTime)
    End Function

    Public Function FnSplRateAppChk(ByVal UnqID As String, ByVal PrdID As String, ByVal EffDate As String, ByVal SplRateID As String) As String
        Return Tbl.FnChk(UnqID, {PrdID, SplRateID, EffDate}, "h.Approve = 'N'")
    End Function

    ''' <summary>
    ''' "-1" when a rate of the product and date is sent to edit.
    ''' </summary>
    Public Function FnSplRateSeditChk(ByVal UnqID As String, ByVal PrdID As String, ByVal EffDate As String) As String
        Return If(DAComCon.FnScalar(UnqID, "SELECT COUNT(*) FROM SAM_tPrdSPLRates WHERE PrdID = @p AND EffDate = @d AND SendToEdit = 'Y'",
            "@p", PrdID, "@d", If(IsDate(EffDate), CObj(CDate(EffDate)), Nothing)) > 0, "-1", "0")
    End Function

    Public Function FnDelPrdRateDetl(ByVal UnqID As String, ByVal PrdID As String, ByVal EffDate As String, ByVal SplRateID As String) As String()
        Return Tbl.FnDelete(UnqID, {PrdID, SplRateID, EffDate}, "")
    End Function

    Private Function FnFound(ByVal RetArr() As String) As String()
        If RetArr(0) <> "1" Then RetArr(0) = "-1"
        Return RetArr
    End Function

End Class
End Namespace
