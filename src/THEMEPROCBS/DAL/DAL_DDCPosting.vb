Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS.DAL_Deposits
''' <summary>
''' Posts the collections of approved collection files (Dep_tDDCUpLoad, rows DEP_tDDCUpLoadData) to the
''' accounts as the instalment ledger posts a receipt (THEMEPROCBS.clsInstLdgrPosting): one group per
''' file and receipt operation (the RECEIPTS operation of the account's product), a line per row
''' paid by cash (settlement BCSH) into the operation's principal option, the collector's DDCID on
''' header and lines. The rows get the group and voucher; a file with every row posted gets Posted 'Y'.
''' </summary>
Public Class DAL_DDCPosting

    ''' <summary>
    ''' Posts the files of Dep_tDDCUpLoad's BrID and BusnsDt (only DDCID's when given) in a transaction of
    ''' its own on the request's connection. "-1" all posted; "0" nothing to post; "2" some rows left,
    ''' their product having no receipt operation.
    ''' </summary>
    Public Function FuncDep_DDCIns(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, strMsg As String = ""
        Call New TTXMLMessage.clsXMLMessage().FuncGetXMLString(XMLStr, ColnEntVar, ds, strMsg)
        Dim Gen As New THEMEPROCBSGEN.clsTHEMEPROCBSGEN()
        Dim Row As DataRow = ds.Tables("Dep_tDDCUpLoad").Rows(0)
        Dim BrID As String = Row("BrID").ToString(), BusnDt As Date = CDate(Row("BusnsDt")), UsrID As String = Gen.FnRtnEntColValue(ColnEntVar, "evUsrId")
        Dim Txn As New DAComCon()
        Txn.FuncBeginTransaction(UnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
        Try
            Dim Files As DataTable = DAComCon.FnGetDS(UnqID, "SELECT DDCID, SLNo FROM Dep_tDDCUpLoad WHERE BrID = @br AND BusnsDt = @dt AND Approve = 'Y' AND Posted = 'N' " &
                "AND (@ddc = '' OR DDCID = @ddc) ORDER BY DDCID, SLNo FOR UPDATE", "@br", BrID, "@dt", BusnDt, "@ddc", FnDDC(Row)).Tables(0)
            Dim Posted As Integer = 0, Left As Integer = 0
            For Each UpFile As DataRow In Files.Rows
                Dim Prms() As Object = DAL_DDCUpLoad.FnPrms(BrID, UpFile("DDCID"), BusnDt, UpFile("SLNo"))
                Dim Lines As DataTable = DAComCon.FnGetDS(UnqID, "SELECT d.RowNo, d.PrdID, d.AcctID, d.CollAmt, a.AcctCyID, " &
                    "(SELECT MIN(o.OprtnID) FROM SAM_tOprtnMst o WHERE o.PrdID = d.PrdID AND o.OprtnType = 'RECEIPTS') AS OprID FROM DEP_tDDCUpLoadData d " &
                    "JOIN DEP_tDepAcctMst a ON a.BrID = d.BrID AND a.PrdID = d.PrdID AND a.AcctID = d.AcctID " &
                    "WHERE d.BrID = @br AND d.DDCID = @ddc AND d.BusnsDt = @dt AND d.SLNo = @sl AND d.InsGrpID IS NULL ORDER BY d.RowNo", Prms).Tables(0)
                For Each OprID As String In Lines.Rows.Cast(Of DataRow)().Where(Function(r) Not IsDBNull(r("OprID"))).Select(Function(r) CStr(r("OprID"))).Distinct().ToList()
                    Dim Grp As List(Of DataRow) = Lines.Rows.Cast(Of DataRow)().Where(Function(r) r("OprID").ToString() = OprID).ToList()
                    Dim Res() As String = New clsInstLdgrPosting().FnInsertInstLdgrEntry(UnqID, FnGrpXml(UnqID, ColnEntVar, BrID, BusnDt, CStr(UpFile("DDCID")), OprID, Grp), "DEP", "", False, 0)
                    If Res(0) <> "-1" Then Continue For
                    Dim JVNo As String = If(Res(2) = "0", clsInstLdgrPosting.FnPost(UnqID, BrID, BusnDt, CInt(Res(1)), UsrID), Res(2))
                    For Each Line As DataRow In Grp
                        DAComCon.FnExecute(UnqID, "UPDATE DEP_tDDCUpLoadData SET InsGrpID = @grp, JVNo = @jv WHERE " & "BrID = @br AND DDCID = @ddc AND BusnsDt = @dt AND SLNo = @sl AND RowNo = @row",
                                           Prms.Concat({"@grp", CInt(Res(1)), "@jv", JVNo, "@row", Line("RowNo")}).ToArray())
                    Next
                    Posted += Grp.Count
                Next
                Dim Rest As Integer = CInt(DAComCon.FnScalar(UnqID, "SELECT COUNT(*) FROM DEP_tDDCUpLoadData WHERE BrID = @br AND DDCID = @ddc AND BusnsDt = @dt AND SLNo = @sl AND InsGrpID IS NULL", Prms))
                If Rest = 0 Then DAComCon.FnExecute(UnqID, "UPDATE Dep_tDDCUpLoad SET Posted = 'Y' WHERE BrID = @br AND DDCID = @ddc AND BusnsDt = @dt AND SLNo = @sl", Prms)
                Left += Rest
            Next
            Txn.FuncCommitTransaction(UnqID)
            Return {If(Posted = 0, "0", If(Left > 0, "2", "-1")), strMsg, ""}
        Catch
            Txn.FuncRollbackTransaction(UnqID)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The instalment-ledger request of one group: the collector's receipts of operation OprID by
    ''' cash, one grid row (and transaction) per collection.
    ''' </summary>
    Private Function FnGrpXml(ByVal UnqID As String, ByVal ColnEntVar() As Collection, ByVal BrID As String, ByVal BusnDt As Date, ByVal DDCID As String, ByVal OprID As String,
                              ByVal Lines As List(Of DataRow)) As String
        Dim strHead As String = CStr(DAComCon.FnScalar(UnqID, "SELECT GLHeadName FROM SAM_tOprtnOptn WHERE OprtnID = @opr AND OptnTypeID = 1 ORDER BY SeqNo LIMIT 1", "@opr", OprID))
        Dim Grid As New XElement("NewDataSet", Lines.Select(Function(l, i) New XElement("ITEMDET", New XAttribute("BrID", BrID), New XAttribute("PrdID", l("PrdID")),
            New XAttribute("AcctID", l("AcctID")), New XAttribute("OprID", OprID), New XAttribute(strHead, l("CollAmt")), New XAttribute("TxnAmount", l("CollAmt")),
            New XAttribute("Option", "BCSH"), New XAttribute("HdrUnqID", i + 1), New XAttribute("GrdRecStatus", "I"), New XAttribute("DDCID", DDCID),
            New XAttribute("CyID", l("AcctCyID").ToString()), New XAttribute("Narration", "Collection of DDC " & DDCID))))
        Dim ds As New DataSet("DETAIL")
        ds.Tables.Add(FnTbl("DEP_tInstLdgrHdr", "BusnDt", BusnDt.ToString("dd-MM-yyyy"), "InsGrpID", "0", "OprID", OprID, "CyID", Lines(0)("AcctCyID").ToString(), "DDCID", DDCID))
        ds.Tables.Add(FnTbl("TBLCONTROL", "OprBrID", BrID, "BOXML", Grid.ToString(SaveOptions.DisableFormatting)))
        Dim Ent() As Collection = Nothing
        Dim Gen As New THEMEPROCBSGEN.clsTHEMEPROCBSGEN()
        For Each strName As String In {"evUsrId", "evMnuId", "evScrId", "evUsrBrwLang"}
            Gen.FnChngEntColValues(Ent, strName, Gen.FnRtnEntColValue(ColnEntVar, strName))
        Next
        Gen.FnChngEntColValues(Ent, "evBrId", BrID)
        Return New TTXMLMessage.clsXMLMessage().FuncSetXMLString(Ent, ds, "")
    End Function

    Private Function FnTbl(ByVal strName As String, ByVal ParamArray NameVals() As String) As DataTable
        Dim dt As New DataTable(strName)
        For Indx As Integer = 0 To NameVals.Length - 1 Step 2
            dt.Columns.Add(NameVals(Indx), GetType(String))
        Next
        dt.Rows.Add(Enumerable.Range(0, dt.Columns.Count).Select(Function(i) CObj(NameVals(2 * i + 1))).ToArray())
        Return dt
    End Function

    ''' <summary>
    ''' The request's DDCID, "" when it names none.
    ''' </summary>
    Friend Shared Function FnDDC(ByVal Row As DataRow) As String
        Return If(Row.Table.Columns.Contains("DDCID"), Row("DDCID").ToString().Trim(), "")
    End Function

End Class
End Namespace
