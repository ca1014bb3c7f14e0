Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS.DEPOSITS_DAL
''' <summary>
''' The instalment ledger's reads and writes: operations (SAM_tOprtn*), accounts, groups
''' (DEP_tInstLdgrHdr, lines DEP_tInstLdgr, copies DEP_IDH) and their queue entries
''' (FRW_tUnAuthTxn); see db/schema.sql. A group is keyed by the operating branch, the business
''' date and InsGrpID. Rows read back as text, NULL as "", dates day first.
''' </summary>
Public Class DAL_DepInstLdgr

    Private Const GrpKey As String = "OprBrID = @obr AND BusnDt = @dt AND InsGrpID = @grp"
    Private Const AcctKey As String = "BrID = @br AND PrdID = @prd AND AcctID = @acct"

    Public Function Fn_SAM_sSelOprtnPrdID(ByVal UnqID As String, ByVal OprID As String, ByVal MnuID As String) As String()
        Return FnRtn(DAComCon.FnGetDS(UnqID, "SELECT o.PrdID, o.ShowApprop FROM SAM_tOprtnMst o WHERE o.OprtnID = @opr " &
            "AND EXISTS (SELECT 1 FROM SAM_tOprtnMnu m WHERE m.MnuID = @mnu AND m.OprtnID = o.OprtnID)", "@opr", OprID, "@mnu", MnuID))
    End Function

    Public Function Fn_SAM_sSelOprtnType(ByVal UnqID As String, ByVal OprID As String) As String
        Return CStr(If(DAComCon.FnScalar(UnqID, "SELECT OprtnType FROM SAM_tOprtnMst WHERE OprtnID = @opr", "@opr", OprID), ""))
    End Function

    Public Function Fn_SAM_sSelIsDDCReq(ByVal UnqID As String, ByVal PrdID As String) As String()
        Return FnRtn(DAComCon.FnGetDS(UnqID, "SELECT IsDDCReq FROM SAM_tProductMst WHERE PrdID = @prd", "@prd", PrdID))
    End Function

    ''' <summary>
    ''' clsDALBusnValidation.FnValdAcct without the closure checks.
    ''' </summary>
    Public Function Fn_Dep_sValdAcctStat(ByVal UnqID As String, ByVal OprID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String,
                                         ByVal MnuID As String, ByVal OprBrID As String) As String()
        Return clsDALBusnValidation.FnValdAcct(UnqID, OprID, BrID, PrdID, AcctID, Nothing)
    End Function

    Public Function FnGetCusID(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As String()
        Return FnRtn(DAComCon.FnGetDS(UnqID, "SELECT CusID FROM DEP_tDepAcctMst WHERE " & AcctKey, FnAcctPrms(BrID, PrdID, AcctID)))
    End Function

    ''' <summary>
    ''' The branch's name, the account holder's name and whether the account is under lien.
    ''' </summary>
    Public Function FnGetDescFld(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As String()
        Dim ds As DataSet = DAComCon.FnGetDS(UnqID, "SELECT COALESCE(b.BrName, '') AS BrName, a.ApplntLName AS AccountName, 'N' AS HasLien FROM DEP_tDepAcctMst a " &
            "LEFT JOIN SAM_tBranchMst b ON b.BrID = a.BrID WHERE a.BrID = @br AND a.PrdID = @prd AND a.AcctID = @acct", FnAcctPrms(BrID, PrdID, AcctID))
        If ds.Tables(0).Rows.Count > 0 Then ds.Tables(0).Rows(0)("HasLien") = clsDALBusnValidation.FnHasLien(UnqID, BrID, PrdID, AcctID)
        Return FnRtn(ds)
    End Function

    ''' <summary>
    ''' The RD penalty of the account as of BusnDt (clsDALAppropriation.FnPenalty) in the shape of
    ''' an ApprRec row of option type 8, all of it an earlier due; "0" when there is none.
    ''' </summary>
    Public Function FnDEP_sGetPenalAmt(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String, ByVal BusnDt As String) As String()
        Dim dtAcct As DataTable = DALAppropriation.clsDALAppropriation.FnAcct(UnqID, BrID, PrdID, AcctID)
        Dim Pnl As Double = If(dtAcct.Rows.Count = 0 OrElse CStr(dtAcct.Rows(0)("AcctStatus")) = "C", 0, DALAppropriation.clsDALAppropriation.FnPenalty(UnqID, dtAcct.Rows(0), CDate(BusnDt)))
        Dim ds As New DataSet()
        Dim dt As DataTable = ds.Tables.Add("ODA_PenalAmt")
        For Each strCol As String In {"OptnTypeID", "BrID", "PrdID", "AcctID", "OverDueAmt", "PendAmt", "CurrDueAmt", "CurrPendingAmt", "PrevDueAmt", "PrevPendingAmt"}
            dt.Columns.Add(strCol)
        Next
        Dim strPnl As String = DALAppropriation.clsDALAppropriation.FnAmt(Pnl)
        If Pnl > 0 Then dt.Rows.Add("8", BrID, PrdID, AcctID, strPnl, strPnl, "0.00", "0.00", strPnl, strPnl)
        Return DAComCon.FnRtnArr(ds)
    End Function

    ''' <summary>
    ''' "Y" when the operation carries the RD penalty (RDPnlRate above 0), else "N".
    ''' </summary>
    Public Function Fn_DEP_sChkRDOprtn(ByVal UnqID As String, ByVal OprID As String) As String
        Return If(CDbl(If(DAComCon.FnScalar(UnqID, "SELECT RDPnlRate FROM SAM_tOprtnMst WHERE OprtnID = @opr", "@opr", OprID), 0)) > 0, "Y", "N")
    End Function

    ''' <summary>
    ''' Msg: the customer's other open deposit accounts (product/account), or that there are none.
    ''' </summary>
    Public Function FnDEP_sLinkedAccts(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As String()
        Return FnRtn(DAComCon.FnGetDS(UnqID, "SELECT COALESCE(CONCAT('Linked accounts: ', GROUP_CONCAT(CONCAT(o.PrdID, '/', o.AcctID) ORDER BY o.PrdID, o.AcctID SEPARATOR ', ')), " &
            "'No linked accounts') AS Msg FROM DEP_tDepAcctMst a JOIN DEP_tDepAcctMst o ON o.CusID = a.CusID AND o.AcctStatus = 'O' " &
            "AND NOT (o.BrID = a.BrID AND o.PrdID = a.PrdID AND o.AcctID = a.AcctID) WHERE a.BrID = @br AND a.PrdID = @prd AND a.AcctID = @acct", FnAcctPrms(BrID, PrdID, AcctID)))
    End Function

    Public Function Func_SAM_sSelOprsOptions(ByVal UnqID As String, ByVal OprID As String) As String()
        Return FnRtn(DAComCon.FnGetDS(UnqID, "SELECT GLHeadName, OptnTypeID FROM SAM_tOprtnOptn WHERE OprtnID = @opr ORDER BY SeqNo", "@opr", OprID))
    End Function

    ''' <summary>
    ''' "-1" when the collector DDCID is registered and approved at the branch (DEP_tDDCEntity, the
    ''' table of the collector screen), else "0".
    ''' </summary>
    Public Function FunDDCNoChk(ByVal UnqID As String, ByVal BrID As String, ByVal DDCID As String) As String()
        Dim RetArr(2) As String
        RetArr(0) = "0"
        If CInt(DAComCon.FnScalar(UnqID, "SELECT COUNT(*) FROM DEP_tDDCEntity WHERE BrID = @br AND DDCNo = @ddc AND Approve = 'Y'", "@br", BrID, "@ddc", DDCID)) > 0 Then RetArr(0) = "-1"
        Return RetArr
    End Function

    ''' <summary>
    ''' SendToEdit, LstModBy and LstModDt of the group; "0" when there is no group.
    ''' </summary>
    Public Function Func_DEP_sFetchRecdStat(ByVal UnqID As String, ByVal OprBrID As String, ByVal InsGrpID As Object, ByVal BusnDt As String, ByVal CHKForIDH As String) As String()
        Return FnRtn(DAComCon.FnGetDS(UnqID, "SELECT COALESCE(SendToEdit, 'N') AS SendToEdit, COALESCE(LstModBy, CrtdBy) AS LstModBy, COALESCE(LstModDt, CrtdDt) AS LstModDt " &
            "FROM DEP_tInstLdgrHdr WHERE " & GrpKey & " LIMIT 1", FnGrpPrms(OprBrID, BusnDt, InsGrpID)))
    End Function

    ''' <summary>
    ''' The lines of the group of operation OprID (T0, with the account's name and its IFSC, bank and
    ''' branch) and its distinct InsGrpSlNo (T1, column insgrpSlno), in order: RecdStatus "N" the
    ''' pending lines, "V" all, "Y" the last copy in DEP_IDH; JVNo, when given, that voucher only;
    ''' CHKForIDH "Y" or "V" only lines handed over (IsIDH Y). No tables when there are no lines.
    ''' </summary>
    Public Function Func_DEP_sInstLdgr_SEL(ByVal UnqID As String, ByVal MnuID As String, ByVal OprBrID As String, ByVal OprID As String, ByVal BusnDt As String,
                                           ByVal InsGrpID As Object, ByVal RecdStatus As String, ByVal JVNo As String, ByVal CHKForIDH As String) As String()
        Dim strFrom As String = If(RecdStatus = "Y", "DEP_IDH l", "DEP_tInstLdgr l")
        Dim strWhere As String = "l.OprBrID = @obr AND l.BusnDt = @dt AND l.InsGrpID = @grp AND l.OprID = @opr" &
            If(RecdStatus = "N", " AND l.Approve = 'N'", "") & If(JVNo <> "", " AND l.TxnJVNo = @jv", "") & If(CHKForIDH = "Y" OrElse CHKForIDH = "V", " AND l.IsIDH = 'Y'", "") &
            If(RecdStatus = "Y", " AND l.CopyNo = (SELECT MAX(CopyNo) FROM DEP_IDH WHERE OprBrID = @obr AND BusnDt = @dt AND InsGrpID = @grp)", "")
        Dim Prms() As Object = FnGrpPrms(OprBrID, BusnDt, InsGrpID).Concat({"@opr", OprID, "@jv", JVNo}).ToArray()
        Dim ds As DataSet = DAComCon.FnGetDS(UnqID, "SELECT l.InsGrpSlNo, l.TxnID, l.FASTxnID, l.TxnJVNo, l.BrID, l.PrdID, l.AcctID, l.CyID, a.ApplntLName AS AcctName, l.OprID, " &
            "l.AOprtnID, l.DTXTAOprtnID, l.SetGLHeadID, l.SetlmntName, l.GLHeadName, l.GLHeadIdCD, l.GLHead, l.GLHeadGrp, l.VchType, l.TxnAmt, l.TxnBrID, l.TxnPrdID, " &
            "l.TxnAcctNo, l.DLTXTTrnProduct, l.DLTXTTrnACNo, l.DLTXTTrnBranchName, l.InstrNo, l.InstrDt, l.Chequetype, l.MICRno, l.DrawnBnk, l.DrawnBr, l.InFavourof, " &
            "l.ValueDt, l.AvailDt, l.Narration, l.PK_ID, l.IDHID, l.IsIDH, l.AutoCr, l.BRDID, l.GrdRecStatus, l.TokenNo, l.Purpose, l.ChargeID, l.DDCID, l.TmpVch, " &
            "l.Approve, l.Reject, a.IFSC, a.BankName, a.BranchName, l.OptnTypeID FROM " & strFrom & " LEFT JOIN DEP_tDepAcctMst a ON a.BrID = l.BrID AND a.PrdID = l.PrdID " &
            "AND a.AcctID = l.AcctID WHERE " & strWhere & " ORDER BY l.InsGrpSlNo, l.PK_ID; " &
            "SELECT DISTINCT l.InsGrpSlNo AS insgrpSlno FROM " & strFrom & " WHERE " & strWhere & " ORDER BY l.InsGrpSlNo", Prms)
        If ds.Tables(0).Rows.Count = 0 Then Return {"0", "", ""}
        Return FnRtn(ds)
    End Function

    ''' <summary>
    ''' The number of transactions (TxnID) of the group, as plain text.
    ''' </summary>
    Public Function Func_DEP_sSelHdrCntForInsGrpID(ByVal UnqID As String, ByVal OprBrID As String, ByVal InsGrpID As Object, ByVal BusnDt As String) As String()
        Return {"-1", CStr(DAComCon.FnScalar(UnqID, "SELECT COUNT(DISTINCT TxnID) FROM DEP_tInstLdgr WHERE " & GrpKey, FnGrpPrms(OprBrID, BusnDt, InsGrpID))), ""}
    End Function

    ''' <summary>
    ''' InsGrpID and OprID of queue entry PKID.
    ''' </summary>
    Public Function Func_DEP_sSelUNAuthorisedRec(ByVal UnqID As String, ByVal PKID As String) As String()
        Return FnRtn(DAComCon.FnGetDS(UnqID, "SELECT InsGrpID, OprtnID AS OprID FROM FRW_tUnAuthTxn WHERE UnAuthTxnID = @id", "@id", If(IsNumeric(PKID), PKID, Nothing)))
    End Function

    ''' <summary>
    ''' The (first) account of the group.
    ''' </summary>
    Public Function FnGetKeyRecs(ByVal UnqID As String, ByVal OprID As String, ByVal OprBrID As String, ByVal InsGrpID As Object, ByVal BusnDt As String) As String()
        Return FnRtn(DAComCon.FnGetDS(UnqID, "SELECT BrID AS BrId, PrdID, AcctID FROM DEP_tInstLdgrHdr WHERE " & GrpKey & " AND OprID = @opr ORDER BY BrID, PrdID, AcctID LIMIT 1",
            FnGrpPrms(OprBrID, BusnDt, InsGrpID).Concat({"@opr", OprID}).ToArray()))
    End Function

    ''' <summary>
    ''' Makes the modified group's queue entry pending again under its modifier (HeaderDetail's
    ''' CrtdBy and CrtdDt); "-1" also when the group has no entry (no checker).
    ''' </summary>
    Public Function FnUpdateUnauthTxn(ByVal UnqID As String, ByVal HdrXML As String) As String()
        Dim Hdr As DataRow = New TTDeveloper.StrManip().FnXMLToDS(HdrXML).Tables(0).Rows(0)
        DAComCon.FnExecute(UnqID, "UPDATE FRW_tUnAuthTxn SET CrtdBy = @by, CrtdDt = @crdt, Status = 'P' WHERE ScrID = @scr AND BrID = @br AND BusnDt = @dt AND InsGrpID = @grp",
            "@by", Hdr("CrtdBy"), "@crdt", Hdr("CrtdDt"), "@scr", Hdr("ScrID"), "@br", Hdr("BrID"), "@dt", CDate(Hdr("BusnDt")), "@grp", Hdr("InsGrpID"))
        Return {"-1", TTXMLMessage.clsXMLMessage.EmptyMsg, ""}
    End Function

    ''' <summary>
    ''' Copies the group's lines as they stand into DEP_IDH under the next CopyNo; "0" when it has none.
    ''' </summary>
    Public Function Func_DEP_sINSInstLdgr_H(ByVal OprBrID As String, ByVal InsGrpID As Object, ByVal BusnDt As String, ByVal UnqID As String) As String()
        Dim Prms() As Object = FnGrpPrms(OprBrID, BusnDt, InsGrpID)
        Dim CopyNo As Object = DAComCon.FnScalar(UnqID, "SELECT COALESCE(MAX(CopyNo), 0) + 1 FROM DEP_IDH WHERE " & GrpKey, Prms)
        Return FnDone(DAComCon.FnExecute(UnqID, "INSERT INTO DEP_IDH SELECT NULL, @copy, t.* FROM DEP_tInstLdgr t WHERE " & GrpKey, Prms.Concat({"@copy", CopyNo}).ToArray()))
    End Function

    ''' <summary>
    ''' Marks the group's pending lines and accounts rejected and sent back to the maker.
    ''' </summary>
    Public Function Func_DEP_sInstLdgr_RJT(ByVal UnqID As String, ByVal OprBrID As String, ByVal InsGrpID As Object, ByVal BusnDt As String, ByVal AllowOverride As Boolean) As String()
        Dim Prms() As Object = FnGrpPrms(OprBrID, BusnDt, InsGrpID)
        DAComCon.FnExecute(UnqID, "UPDATE DEP_tInstLdgrHdr SET Reject = 'Y', SendToEdit = 'Y' WHERE " & GrpKey & " AND Approve = 'N'", Prms)
        Return FnDone(DAComCon.FnExecute(UnqID, "UPDATE DEP_tInstLdgr SET Reject = 'Y', SendToEdit = 'Y' WHERE " & GrpKey & " AND Approve = 'N'", Prms))
    End Function

    ''' <summary>
    ''' The beneficiary bank details of the account (every account of that id).
    ''' </summary>
    Public Function FunUpdIfsc(ByVal UnqID As String, ByVal IFSC As String, ByVal AcctID As String, ByVal BankName As String, ByVal BranchName As String) As String()
        Return FnDone(DAComCon.FnExecute(UnqID, "UPDATE DEP_tDepAcctMst SET IFSC = @ifsc, BankName = @bank, BranchName = @brn WHERE AcctID = @acct",
            "@ifsc", IFSC, "@bank", BankName, "@brn", BranchName, "@acct", AcctID))
    End Function

    ''' <summary>
    ''' The pay-in challan: a row per grid line (element format) paid in cash (BCSH) with its
    ''' account, holder, operation and amount; "0" when there is none.
    ''' </summary>
    Public Function Fn_Dep_sGrtRecForChalln(ByVal UnqID As String, ByVal OprID As String, ByVal BOXML As String) As String()
        Dim ds As New DataSet()
        Dim dt As DataTable = ds.Tables.Add("Challan")
        For Each strCol As String In {"BrID", "PrdID", "AcctID", "AcctName", "OprtnName", "Amount", "Narration"}
            dt.Columns.Add(strCol)
        Next
        Dim dsBO As DataSet = New TTDeveloper.StrManip().FnXMLToDS(BOXML)
        Dim OprName As Object = DAComCon.FnScalar(UnqID, "SELECT OprtnName FROM SAM_tOprtnMst WHERE OprtnID = @opr", "@opr", OprID)
        If dsBO.Tables.Count > 0 Then
            For Each Row As DataRow In dsBO.Tables(0).Rows
                If Row.Table.Columns.Contains("Option") AndAlso Row("Option").ToString() = "BCSH" Then
                    Dim Name As Object = DAComCon.FnScalar(UnqID, "SELECT ApplntLName FROM DEP_tDepAcctMst WHERE " & AcctKey, FnAcctPrms(Row("BrID"), Row("PrdID"), Row("AcctID")))
                    dt.Rows.Add(Row("BrID"), Row("PrdID"), Row("AcctID"), If(Name, ""), If(OprName, ""), Row("TxnAmount"), If(Row.Table.Columns.Contains("Narration"), Row("Narration"), ""))
                End If
            Next
        End If
        Return DAComCon.FnRtnArr(ds)
    End Function

    ''' <summary>
    ''' The product's opening operation (table Table: OprtnID, OprtnName) and the group of it
    ''' posted on BusnDt for the account (InsGrpID, 0 for none).
    ''' </summary>
    Public Function Fn_Dep_sSelOprtnIDFrmPrnt(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String, ByVal BusnDt As String) As String()
        Return FnRtn(DAComCon.FnGetDS(UnqID, "SELECT o.OprtnID, o.OprtnName, COALESCE((SELECT MAX(h.InsGrpID) FROM DEP_tInstLdgrHdr h WHERE h.BrID = @br AND h.PrdID = @prd " &
            "AND h.AcctID = @acct AND h.BusnDt = @dt AND h.OprID = o.OprtnID), 0) AS InsGrpID FROM SAM_tOprtnMst o WHERE o.PrdID = @prd AND o.OprtnType = 'OPENING' " &
            "ORDER BY o.OprtnID LIMIT 1", FnAcctPrms(BrID, PrdID, AcctID).Concat({"@dt", DALAppropriation.clsDALAppropriation.FnDt(BusnDt)}).ToArray()))
    End Function

    ''' <summary>
    ''' (1) "Y" when the menu posts the deposit of an account being opened (SAM_tChildMnu), else "N".
    ''' </summary>
    Public Function Fn_Lon_sChkChild(ByVal UnqID As String, ByVal MnuID As String) As String()
        Return {"-1", If(CInt(DAComCon.FnScalar(UnqID, "SELECT COUNT(*) FROM SAM_tChildMnu WHERE MnuID = @mnu", "@mnu", MnuID)) > 0, "Y", "N"), ""}
    End Function

    ''' <summary>
    ''' (1) the account-opening menu of the product (SAM_tMenuPrd), one with a checker first; "0"
    ''' when the product has none.
    ''' </summary>
    Public Function Fn_SAM_sGetParentMnuID(ByVal UnqID As String, ByVal PrdID As String) As String()
        Dim MnuID As Object = DAComCon.FnScalar(UnqID, "SELECT m.MnuID FROM SAM_tMenuPrd m LEFT JOIN FRW_tMenuAuth a ON a.MnuID = m.MnuID WHERE m.PrdID = @prd " &
            "ORDER BY COALESCE(a.AuthReq, 'Y') = 'Y' DESC, m.MnuID LIMIT 1", "@prd", PrdID)
        Return {If(MnuID Is Nothing, "0", "-1"), CStr(If(MnuID, "")), ""}
    End Function

    ''' <summary>
    ''' Marks the account ScrMVal ("BrID|PrdID|AcctID") approved.
    ''' </summary>
    Public Function Fn_SAM_sParentAppr1(ByVal UnqID As String, ByVal ParentMnuID As String, ByVal ScrMVal As String, ByVal BrID As String) As String()
        Dim Key() As String = (ScrMVal & "||").Split("|"c)
        Return FnDone(DAComCon.FnExecute(UnqID, "UPDATE DEP_tDepAcctMst SET Approve = 'Y', Reject = 'N', SendToEdit = 'N', LstApprvdDt = NOW() WHERE " & AcctKey,
            FnAcctPrms(Key(0), Key(1), Key(2))))
    End Function

    Private Function FnAcctPrms(ByVal BrID As Object, ByVal PrdID As Object, ByVal AcctID As Object) As Object()
        Return {"@br", BrID, "@prd", PrdID, "@acct", AcctID}
    End Function

    Private Function FnGrpPrms(ByVal OprBrID As String, ByVal BusnDt As String, ByVal InsGrpID As Object) As Object()
        Return {"@obr", OprBrID, "@dt", DALAppropriation.clsDALAppropriation.FnDt(BusnDt), "@grp", InsGrpID}
    End Function

    Private Function FnRtn(ByVal ds As DataSet) As String()
        Return DAL_DepAcctCreation.FnRtn(ds)
    End Function

    Private Function FnDone(ByVal Cnt As Integer) As String()
        Return {If(Cnt > 0, "-1", "0"), TTXMLMessage.clsXMLMessage.EmptyMsg, ""}
    End Function

End Class
End Namespace
