Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS.DAL_Deposits
''' <summary>
''' The download file of a collector: the open, approved accounts of the branch that name the
''' collector (DEP_tDepAcctMst.DDCNo) on products that take collectors (IsDDCReq 'Y'). Each file made
''' is registered in DEP_tDDCDownload.
''' </summary>
Public Class DAL_DDCTxtFleGen

    ''' <summary>
    ''' Registers the file of the XML's collector (DEP_tDDCEntity BrID, DDCNo) and returns its
    ''' accounts as DataSet DDCDownload, table DDCAcct (BrID, PrdID, AcctID, ApplntLName, InstallAmt,
    ''' PrinBaln, CollAmt empty for the collector to fill); "0" when the collector has no account.
    ''' </summary>
    Public Function FuncIns_DDC(ByVal UnqID As String, ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, strMsg As String = ""
        Call New TTXMLMessage.clsXMLMessage().FuncGetXMLString(XMLStr, ColnEntVar, ds, strMsg)
        Dim Gen As New THEMEPROCBSGEN.clsTHEMEPROCBSGEN()
        Dim Row As DataRow = ds.Tables("DEP_tDDCEntity").Rows(0)
        Dim dsAcct As DataSet = DAComCon.FnGetDS(UnqID, "SELECT a.BrID, a.PrdID, a.AcctID, a.ApplntLName, a.InstallAmt, a.PrinBaln, '' AS CollAmt FROM DEP_tDepAcctMst a " &
            "JOIN SAM_tProductMst p ON p.PrdID = a.PrdID AND p.IsDDCReq = 'Y' WHERE a.BrID = @br AND a.DDCNo = @ddc AND a.Approve = 'Y' AND a.AcctStatus = 'O' " &
            "ORDER BY a.PrdID, a.AcctID", "@br", Row("BrID"), "@ddc", Row("DDCNo"))
        dsAcct.DataSetName = "DDCDownload"
        dsAcct.Tables(0).TableName = "DDCAcct"
        If dsAcct.Tables(0).Rows.Count > 0 Then
            DAComCon.FnExecute(UnqID, "INSERT INTO DEP_tDDCDownload (BrID, DDCNo, BusnsDt, AcctCnt, CrtdBy, CrtdDt) VALUES (@br, @ddc, @dt, @cnt, @usr, NOW())",
                "@br", Row("BrID"), "@ddc", Row("DDCNo"), "@dt", DALAppropriation.clsDALAppropriation.FnDt(Gen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")),
                "@cnt", dsAcct.Tables(0).Rows.Count, "@usr", Gen.FnRtnEntColValue(ColnEntVar, "evUsrId"))
        End If
        Return DAComCon.FnRtnArr(dsAcct)
    End Function

End Class
End Namespace
