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
    ''' Mode R marks the record rejected; any other applies the XML's record, approved, and with
    ''' IsRevActLvl "Y" works out again the rates of the product's accounts (FnReviseAccts).
    ''' </summary>
    Public Function FnUpdate(ByVal UnqID As String, ByVal MnuID As String, ByVal XMLStr As String, ByVal Mode As String, ByVal Approve As String, ByVal Lang As String, ByVal IsRevActLvl As String) As String()
        If Mode = "R" Then Return Tbl.FnMark(UnqID, XMLStr, "Reject = 'Y', SendToEdit = 'N'")
        Dim RetArr() As String = Tbl.FnApply(UnqID, XMLStr)
        If RetArr(0) = "-1" AndAlso UCase(IsRevActLvl) = "Y" Then FnReviseAccts(UnqID, XMLStr)
        Return RetArr
    End Function

    ''' <summary>
    ''' As the rate change screen's save does for one account, works out again for each approved,
    ''' open account of the header's product and currency its rate (clsintparam.FnGetROI on its
    ''' deposit date) and, for FD and RD, its maturity amount (clsIRC_IntRoutine.FnCalcMatAmt with the
    ''' account's interest parameters, else the product's; an FD earns it only when IntRepayFreq is
    ''' ONE, an RD's DepAmt is its instalments), and writes them (DAL_ChangeROI.FnSetRate). An account
    ''' that no rate applies to, and every account's approval columns, are left as they are.
    ''' </summary>
    Private Sub FnReviseAccts(ByVal UnqID As String, ByVal XMLStr As String)
        Dim Hdr As DataRow = clsRateTbl.FnParse(XMLStr, "").Tables(Tbl.HdrTbl).Rows(0)
        Dim strGrp As String = New DAL_ChangeROI().FnGetPrdType(UnqID, Hdr("PrdID").ToString())
        Dim blnFD As Boolean = strGrp = "FD", blnMat As Boolean = blnFD OrElse strGrp = "RD"
        Dim objStr As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip, objParam As New clsintparam
        For Each Acct As DataRow In DAComCon.FnGetDS(UnqID, "SELECT * FROM DEP_tDepAcctMst WHERE PrdID = @prd AND AcctCyID = @cy AND Approve = 'Y' AND AcctStatus = 'O'",
                                                     "@prd", Hdr("PrdID"), "@cy", Hdr("CyID")).Tables(0).Rows
            Dim Roi() As String = objParam.FnGetROI(UnqID, Acct("PrdID"), Acct("DepDt").ToString(), "0", If(blnMat, Acct("PerdMnth").ToString(), "0"),
                If(blnFD, Acct("PerdDays").ToString(), "0"), If(blnFD, Acct("DepAmt").ToString(), "0"), Acct("IntDev").ToString(), Acct("IntDevPerc").ToString(), Acct("PrdSplRateID").ToString())
            If Roi(0) <> "-1" Then Continue For
            Dim DepAmt As Double = If(strGrp = "RD", Val(Acct("InstallAmt").ToString()) * Val(Acct("PerdMnth").ToString()), Val(Acct("DepAmt").ToString()))
            Dim MatAmt As Object = If(blnMat, DepAmt, Acct("MatAmt"))
            Dim Prm() As String = objParam.FnGetActIntParam(UnqID, Acct("BrID"), Acct("PrdID"), Acct("AcctID"))
            If Prm(0) <> "-1" Then Prm = objParam.FnGetPrdIntParam(UnqID, Acct("PrdID"), "", "")
            Dim Prms As DataRow = objStr.FnXMLToDS(Prm(1)).Tables(0).Rows.Cast(Of DataRow)().FirstOrDefault()
            If strGrp = "RD" OrElse (blnFD AndAlso Prms IsNot Nothing AndAlso Prms("IntRepayFreq").ToString() = "ONE") Then
                Dim Calc As DataTable = New clsIRC_IntRoutine().FnCalcMatAmt(UnqID, New XElement("IRC", New XElement("ACCTINST", New XElement("PrdID", Acct("PrdID")),
                    New XElement("DepAmt", If(blnFD, Acct("DepAmt"), Acct("InstallAmt"))), New XElement("InstallAmt", Acct("InstallAmt")), New XElement("PerdMnth", Acct("PerdMnth")),
                    New XElement("PerdDays", Acct("PerdDays"))), New XElement("INTPARAMS", New XElement("NETROI", objStr.FnXMLToDS(Roi(1)).Tables(0).Rows(0)("NETROI")),
                    New XElement("IntCalcType", If(Prms Is Nothing, "", Prms("IntCalcType"))))).ToString(), Acct("MatDt").ToString(), "", "", "", "ONSCR").Tables(0)
                If Not Calc.Columns.Contains("INTEREST") Then Continue For
                MatAmt = DepAmt + Val(Calc.Rows(0)("INTEREST").ToString())
            End If
            DAComCon.FnExecute(UnqID, "UPDATE DEP_tDepAcctMst SET DepAmt = @dep, MatAmt = @mat WHERE BrID = @br AND PrdID = @prd AND AcctID = @acct",
                "@dep", DepAmt, "@mat", MatAmt, "@br", Acct("BrID"), "@prd", Acct("PrdID"), "@acct", Acct("AcctID"))
            DAL_ChangeROI.FnSetRate(UnqID, New Dictionary(Of String, Object) From {{"BrID", Acct("BrID")}, {"PrdID", Acct("PrdID")}, {"AcctID", Acct("AcctID")}, {"DepAmt", DepAmt}}, Roi(1))
        Next
    End Sub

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
