Imports THEMEPROCBSFRW.FRW
Imports THEMEPROCBS.DALAppropriation

Namespace THEMEPROCBS.DEPOSITS_DAL
''' <summary>
''' Deposit renewals. A renewal is the new account in DEP_tDepAcctMst (product the renewal product
''' TBLCONTROL.RPrdID, id from the form) whose OldPrdID and OldAcctID name the matured account it
''' renews; the screen shows it under the old product (PrdID read from OldPrdID) beside
''' TBLCONTROL.RPrdID and OldAcctID. The account is written as account opening writes one
''' (DAL_DepAcctCreation). Once it is approved, the old account is closed into it by one ledger group
''' that clsInstLdgrPosting posts: the old account's principal and interest due paid out by transfer
''' under its product's CLOSURE operation (which closes it), the new DepAmt paid in by transfer under
''' the renewal product's OPENING operation. Rows read back with NULL as "" and dates day first.
''' </summary>
Public Class DAL_RenewalDetails

    Private Const RnwCols As String = "BrID, OldPrdID AS PrdID, AcctID, AcctBrID, AcctCyID, CusID, ApplntLName, AccType, DepDt, DepEffDt, DepAmt, " &
        "PerdMnth, PerdDays, MatDt, MatAmt, IntDev, IntDevPerc, PrdSplRateID, IsODReq, ODInterest, RenwlPenalAmt, OldAcctID"
    Private Const RnwKey As String = "BrID = @br AND OldPrdID = @prd AND OldAcctID = @old"
    Private Const NewKey As String = "BrID = @br AND OldPrdID = @prd AND AcctID = @acct"
    Private Const AcctKey As String = "BrID = @br AND PrdID = @prd AND AcctID = @acct"

    Private objXMLMsg As New TTXMLMessage.clsXMLMessage
    Private objAcct As New DAL_DepAcctCreation
    Private objParam As New clsintparam

    ''' <summary>
    ''' The product's overdue grace period in days (ODIntAllowPerd); "0" when it has none.
    ''' </summary>
    Public Function FnSelODIntPeriod(ByVal UnqID As String, ByVal PrdID As String) As String()
        Return DAL_DepAcctCreation.FnRtn(DAComCon.FnGetDS(UnqID, "SELECT ODIntAllowPerd FROM SAM_tProductMst WHERE PrdID = @prd AND ODIntAllowPerd IS NOT NULL", "@prd", PrdID))
    End Function

    ''' <summary>
    ''' The account as it stands, in table DEP_tDepAcctMst; the screen's URN, UIN and MICR fields,
    ''' which no account keeps, blank.
    ''' </summary>
    Public Function FnsDEPSelAcctMst(ByVal UnqID As String, ByVal Mode As String, ByVal MnuID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As String()
        Return FnTbl(DAComCon.FnGetDS(UnqID, "SELECT DepAmt, MatDt, PerdMnth, PerdDays, AccType, ApplntLName, AcctCyID, '' AS TXTURNNO, '' AS TXTUINO, '' AS TXTMICR, " &
            "AcctID, DepEffDt FROM DEP_tDepAcctMst WHERE " & AcctKey, "@br", BrID, "@prd", PrdID, "@acct", AcctID))
    End Function

    ''' <summary>
    ''' The rate of the product for the deposit (clsintparam.FnGetROI).
    ''' </summary>
    Public Function FnGetROI_Renewal(ByVal UnqID As String, ByVal PrdID As String, ByVal DepEffDt As String, ByVal Opt As String, ByVal PerdMnth As String, ByVal PerdDays As String,
                                     ByVal DepAmt As String, ByVal IntDev As String, ByVal IntDevPerc As String, ByVal PrdSplRateID As String, ByVal ScrXML As String) As String()
        Return objParam.FnGetROI(UnqID, PrdID, DepEffDt, Opt, PerdMnth, PerdDays, DepAmt, IntDev, IntDevPerc, PrdSplRateID)
    End Function

    Public Function FnGetDescFld(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As String()
        Return objAcct.FnGetDescFld(UnqID, BrID, PrdID, AcctID)
    End Function

    ''' <summary>
    ''' The product's CLOSURE operation (oprtnID), whose options the dues of a renewal take.
    ''' </summary>
    Public Function FnSeloprtnID(ByVal UnqID As String, ByVal PrdID As String) As String()
        Return DAL_DepAcctCreation.FnRtn(DAComCon.FnGetDS(UnqID, "SELECT OprtnID AS oprtnID FROM SAM_tOprtnMst WHERE PrdID = @prd AND OprtnType = 'CLOSURE' ORDER BY OprtnID LIMIT 1", "@prd", PrdID))
    End Function

    ''' <summary>
    ''' The interest demanded on the account and not paid out (IntBaln, which the DEMAND routine raises).
    ''' </summary>
    Public Function FnSelDemandAmt(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String, ByVal BusnDt As String) As String()
        Return DAL_DepAcctCreation.FnRtn(DAComCon.FnGetDS(UnqID, "SELECT IntBaln AS DemAmt FROM DEP_tDepAcctMst WHERE " & AcctKey, "@br", BrID, "@prd", PrdID, "@acct", AcctID))
    End Function

    Public Function FnCalcMatAmt(ByVal UnqID As String, ByVal XMLStr As String, ByVal MatDt As String, ByVal FromDt As String, ByVal ToDt As String, ByVal UsrID As String, ByVal Mode As String) As DataSet
        Return New clsIRC_IntRoutine().FnCalcMatAmt(UnqID, XMLStr, MatDt, FromDt, ToDt, UsrID, Mode)
    End Function

    ''' <summary>
    ''' Inserts the renewal (the new account, see FnAcctRow) with the stamps of the XML; approved, its
    ''' rate is frozen (FnFreezeRate) and the old account closed into it. (1) the XML's messages.
    ''' </summary>
    Public Function FnAutoRenewal(ByVal UnqID As String, ByVal XMLStr As String, ByVal Approve As String, ByVal InTxn As Boolean) As String()
        Dim RetArr(2) As String
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing
        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, RetArr(1))
        Dim Mst As DataRow = FnAcctRow(UnqID, ds, True)
        RetArr(0) = objAcct.FnsDEPInsAcctMst(UnqID, objXMLMsg.FuncSetXMLString(Nothing, ds, ""), "")(0)
        If RetArr(0) = "-1" AndAlso UCase(Mst("APPROVE").ToString()) = "Y" Then RetArr(0) = FnFreezeRate(UnqID, Mst)
        If RetArr(0) = "-1" Then FnRollover(UnqID, ColnEntVar, Mst)
        Return RetArr
    End Function

    ''' <summary>
    ''' Writes the renewal from the XML (its earlier version into history first, as account opening
    ''' does); approved, an old account still open is closed into it. Approve "N" (a change waiting
    ''' for the checker) only marks the stored renewal SendToEdit 'Y' with the XML's LSTMODBY and
    ''' LSTMODDT. "0" when there is no renewal.
    ''' </summary>
    Public Function FnAutoRenewalApp(ByVal UnqID As String, ByVal XMLStr As String, ByVal Approve As String, ByVal InTxn As Boolean) As String()
        Dim RetArr(2) As String
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing
        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, RetArr(1))
        Dim Mst As DataRow = FnAcctRow(UnqID, ds, False)
        If Approve = "N" Then
            RetArr(0) = If(DAComCon.FnExecute(UnqID, "UPDATE DEP_tDepAcctMst SET SendToEdit = 'Y', LstModBy = @by, LstModDt = @dt WHERE " & AcctKey, "@br", Mst("BrID"),
                "@prd", Mst("PrdID"), "@acct", Mst("AcctID"), "@by", Mst("LSTMODBY"), "@dt", CDate(Mst("LSTMODDT"))) > 0, "-1", "0")
            Return RetArr
        End If
        RetArr(0) = objAcct.FnsDEPUpdAcctMst(UnqID, objXMLMsg.FuncSetXMLString(Nothing, ds, ""), "")(0)
        If RetArr(0) = "-1" Then FnRollover(UnqID, ColnEntVar, Mst)
        Return RetArr
    End Function

    ''' <summary>
    ''' The renewal product's rate structure on the date (clsintparam.FnFetchIntDetl): "1" found.
    ''' </summary>
    Public Function FnGetROI_REW(ByVal UnqID As String, ByVal PrdID As String, ByVal CyID As String, ByVal IRType As String, ByVal DepDt As String) As String()
        Return objParam.FnFetchIntDetl(UnqID, PrdID, CyID, IRType, DepDt)
    End Function

    ''' <summary>
    ''' Freezes the rate on the new account (clsintparam.FnINSRateDetl).
    ''' </summary>
    Public Function FnINSRateDetl_REW(ByVal UnqID As String, ByVal XMLStr As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String, ByVal CyID As String,
                                      ByVal IntDev As String, ByVal IntDevPerc As String, ByVal PrdSplRateID As String, ByVal IntRateType As String, ByVal DepDt As String,
                                      ByVal Opt As String, ByVal PerdMnth As String, ByVal PerdDays As String, ByVal DepAmt As String, ByVal ApprvDt As String, ByVal ApprvBy As String) As String()
        Return objParam.FnINSRateDetl(UnqID, XMLStr, BrID, PrdID, AcctID, CyID, IntDev, IntDevPerc, PrdSplRateID, IntRateType, DepDt, CInt(Val(Opt)), PerdMnth, PerdDays, DepAmt, ApprvDt, ApprvBy)
    End Function

    ''' <summary>
    ''' Freezes the renewal product's rate on the approved new account Mst, as the checker's approval
    ''' does (FnGetROI_REW, FnINSRateDetl_REW); "-1" also when the product has no rate structure.
    ''' </summary>
    Private Function FnFreezeRate(ByVal UnqID As String, ByVal Mst As DataRow) As String
        Dim RateArr() As String = FnGetROI_REW(UnqID, CStr(Mst("PrdID")), CStr(Mst("AcctCyID")), "CRDT", CStr(Mst("DepEffDt")))
        If RateArr(0) <> "1" Then Return "-1"
        Dim IntRateType As String = CStr(New TTDeveloper.StrManip().FnXMLToDS(objParam.FnGetPrdIntParam(UnqID, CStr(Mst("PrdID")), "", "")(1)).Tables(0).Rows(0)("IntRateType"))
        Return FnINSRateDetl_REW(UnqID, RateArr(1), CStr(Mst("BrID")), CStr(Mst("PrdID")), CStr(Mst("AcctID")), CStr(Mst("AcctCyID")), Mst("IntDev").ToString(), Mst("IntDevPerc").ToString(),
            Mst("PrdSplRateID").ToString(), IntRateType, CStr(Mst("DepEffDt")), "0", Mst("PerdMnth").ToString(), Mst("PerdDays").ToString(), Mst("DepAmt").ToString(),
            Mst("LSTAPPRVDDT").ToString(), Mst("LSTAPPRVDBY").ToString())(0)
    End Function

    ''' <summary>
    ''' Marks the renewal of the XML rejected and sent back, unless it is approved already (a
    ''' rejected change of an approved renewal leaves its values as they are, no longer sent to
    ''' edit). "0" when there is no renewal.
    ''' </summary>
    Public Function FnsDEPUpdAcctMstReject(ByVal UnqID As String, ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim RetArr(2) As String
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing
        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, RetArr(1))
        Dim Mst As DataRow = ds.Tables("DEP_tDepAcctMst").Rows(0)
        Dim Prms() As Object = {"@br", Mst("BrID"), "@prd", ds.Tables("TBLCONTROL").Rows(0)("RPrdID"), "@acct", Mst("AcctID")}
        RetArr(0) = If(CInt(DAComCon.FnScalar(UnqID, "SELECT COUNT(*) FROM DEP_tDepAcctMst WHERE OldAcctID IS NOT NULL AND " & AcctKey, Prms)) > 0, "-1", "0")
        DAComCon.FnExecute(UnqID, "UPDATE DEP_tDepAcctMst SET Reject = 'Y', SendToEdit = 'Y' WHERE COALESCE(Approve, 'N') <> 'Y' AND " & AcctKey, Prms)
        DAComCon.FnExecute(UnqID, "UPDATE DEP_tDepAcctMst SET SendToEdit = 'N' WHERE Approve = 'Y' AND " & AcctKey, Prms)
        Return RetArr
    End Function

    ''' <summary>
    ''' The renewal of the old account (BrID, old PrdID, OldAcctID), in table DEP_tDepAcctMst.
    ''' </summary>
    Public Function FnsDEPSelAcctRenwal(ByVal UnqID As String, ByVal Mode As String, ByVal MnuID As String, ByVal BrID As String, ByVal PrdID As String, ByVal OldAcctID As String) As String()
        Return FnTbl(DAComCon.FnGetDS(UnqID, "SELECT " & RnwCols & " FROM DEP_tDepAcctMst WHERE " & RnwKey, "@br", BrID, "@prd", PrdID, "@old", OldAcctID))
    End Function

    ''' <summary>
    ''' The renewal's record status, found by its new AcctID.
    ''' </summary>
    Public Function FnFetchRecStatus(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As String()
        Return DAL_DepAcctCreation.FnRtn(DAComCon.FnGetDS(UnqID, "SELECT SendToEdit, LstModBy, LstModDt FROM DEP_tDepAcctMst WHERE " & NewKey, "@br", BrID, "@prd", PrdID, "@acct", AcctID))
    End Function

    ''' <summary>
    ''' The renewal's record status and approval, found by the old account.
    ''' </summary>
    Public Function FnFetchViewRecStatus(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal OldAcctID As String) As String()
        Return DAL_DepAcctCreation.FnRtn(DAComCon.FnGetDS(UnqID, "SELECT SendToEdit, LstModBy, LstModDt, Approve FROM DEP_tDepAcctMst WHERE " & RnwKey,
            "@br", BrID, "@prd", PrdID, "@old", OldAcctID))
    End Function

    ''' <summary>
    ''' The version of a renewal that history row HduKey holds.
    ''' </summary>
    Public Function FnsDEPSelRenewalHist(ByVal UnqID As String, ByVal HduKey As String) As String()
        Return FnTbl(DAComCon.FnGetDS(UnqID, "SELECT " & RnwCols & " FROM DEP_tDepAcctMst_H WHERE OldAcctID IS NOT NULL AND HistID = @pk", "@pk", If(IsNumeric(HduKey), HduKey, Nothing)))
    End Function

    Public Function FnselLnkID(ByVal UnqID As String, ByVal HduKey As String) As DataSet
        Return objAcct.FnselLnkID(UnqID, HduKey)
    End Function

    ''' <summary>
    ''' "-1" while the renewal (by its new AcctID) is not approved: it may be deleted.
    ''' </summary>
    Public Function FnsRenewalApproveChk(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As String()
        Return FnChk(UnqID, "COALESCE(Approve, 'N') <> 'Y'", BrID, PrdID, AcctID)
    End Function

    ''' <summary>
    ''' "-1" while the renewal is sent back for edit and not approved: it may be deleted.
    ''' </summary>
    Public Function FnsRenewalSendtoEditChk(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As String()
        Return FnChk(UnqID, "SendToEdit = 'Y' AND COALESCE(Approve, 'N') <> 'Y'", BrID, PrdID, AcctID)
    End Function

    ''' <summary>
    ''' Deletes the renewal not approved (by its new AcctID) as account opening deletes an account:
    ''' with its interest parameters and frozen rate. "0" with V573 when there is none.
    ''' </summary>
    Public Function FnsDEPRenewalDel(ByVal UnqID As String, ByVal XMLStr As String, ByVal MnuID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String,
                                     ByVal OldAcctID As String, ByVal ScrMVal As String, ByVal Mode As String, ByVal Lang As String) As String()
        Dim RPrdID As Object = DAComCon.FnScalar(UnqID, "SELECT PrdID FROM DEP_tDepAcctMst WHERE COALESCE(Approve, 'N') <> 'Y' AND " & NewKey, "@br", BrID, "@prd", PrdID, "@acct", AcctID)
        If RPrdID Is Nothing Then
            Return {"0", objXMLMsg.FuncAppendMessage("", "V573", "ERROR", New TTDeveloper.StrManip().FNReadResource("V573", Lang, "MSG")), ""}
        End If
        Return objAcct.FnDelDepAcctMst(UnqID, MnuID, XMLStr, Mode, BrID, CStr(RPrdID), AcctID, BrID & "|" & CStr(RPrdID) & "|" & AcctID, Lang)
    End Function

    ' ---- helpers ----

    Private Function FnChk(ByVal UnqID As String, ByVal strCond As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As String()
        Dim Cnt As Object = DAComCon.FnScalar(UnqID, "SELECT COUNT(*) FROM DEP_tDepAcctMst WHERE " & strCond & " AND " & NewKey, "@br", BrID, "@prd", PrdID, "@acct", AcctID)
        Return {If(CInt(Cnt) > 0, "-1", "0"), TTXMLMessage.clsXMLMessage.EmptyMsg, ""}
    End Function

    Private Function FnTbl(ByVal ds As DataSet) As String()
        ds.Tables(0).TableName = "DEP_tDepAcctMst"
        Return DAL_DepAcctCreation.FnRtn(ds)
    End Function

    ''' <summary>
    ''' The form's master row made the new account's: product TBLCONTROL.RPrdID, OldPrdID the form's
    ''' product, OldAcctID and IsODReq from TBLCONTROL; a new one also takes the old account's
    ''' customer, account branch, holding type, name and currency.
    ''' </summary>
    Private Function FnAcctRow(ByVal UnqID As String, ByVal ds As DataSet, ByVal blnNew As Boolean) As DataRow
        Dim Mst As DataRow = ds.Tables("DEP_tDepAcctMst").Rows(0)
        Dim Ctl As DataRow = ds.Tables("TBLCONTROL").Rows(0)
        FnSet(Mst, "OldPrdID", Mst("PrdID"))
        FnSet(Mst, "PrdID", Ctl("RPrdID"))
        FnSet(Mst, "OldAcctID", Ctl("OldAcctID"))
        FnSet(Mst, "IsODReq", Ctl("IsODReq"))
        If blnNew Then
            Dim dtOld As DataTable = DAComCon.FnGetDS(UnqID, "SELECT CusID, AcctBrID, AccType, ApplntLName, AcctCyID FROM DEP_tDepAcctMst WHERE " & AcctKey,
                "@br", Mst("BrID"), "@prd", Mst("OldPrdID"), "@acct", Mst("OldAcctID")).Tables(0)
            If dtOld.Rows.Count > 0 Then
                For Each Col As DataColumn In dtOld.Columns
                    FnSet(Mst, Col.ColumnName, dtOld.Rows(0)(Col))
                Next
            End If
        End If
        Return Mst
    End Function

    Private Sub FnSet(ByVal Row As DataRow, ByVal strCol As String, ByVal Val As Object)
        If Not Row.Table.Columns.Contains(strCol) Then Row.Table.Columns.Add(strCol, GetType(String))
        Row(strCol) = Val
    End Sub

    ''' <summary>
    ''' When the renewal Mst is approved and its old account still open: one ledger group of the
    ''' operating branch and business date, posted at once (clsInstLdgrPosting.FnPost). The old
    ''' account's dues on closure as of the business date (FnGetODAmt: type 1 the principal held,
    ''' type 2 the interest due, with IsODReq Y and the overdue interest ODInterest) go out by transfer
    ''' (TTFR) under its product's CLOSURE operation, which closes it; the new account's DepAmt comes
    ''' in by transfer (BTFR) under the renewal product's OPENING operation.
    ''' </summary>
    Private Sub FnRollover(ByVal UnqID As String, ByVal ColnEntVar() As Collection, ByVal Mst As DataRow)
        If Not Mst.Table.Columns.Contains("APPROVE") OrElse UCase(Mst("APPROVE").ToString()) <> "Y" Then Exit Sub
        Dim BrID As String = CStr(Mst("BrID")), OldPrdID As String = CStr(Mst("OldPrdID")), OldAcctID As String = CStr(Mst("OldAcctID"))
        Dim dtOld As DataTable = clsDALAppropriation.FnAcct(UnqID, BrID, OldPrdID, OldAcctID)
        If dtOld.Rows.Count = 0 OrElse CStr(dtOld.Rows(0)("AcctStatus")) = "C" Then Exit Sub
        Dim Gen As New THEMEPROCBSGEN.clsTHEMEPROCBSGEN()
        Dim OprBrID As String = Gen.FnRtnEntColValue(ColnEntVar, "evBrId"), UsrID As String = Gen.FnRtnEntColValue(ColnEntVar, "evUsrId")
        Dim BusnDt As Date = CDate(Gen.FnRtnEntColValue(ColnEntVar, "evBusnsDt"))
        Dim ClsOpr As String = FnOprtn(UnqID, OldPrdID, "CLOSURE"), OpnOpr As String = FnOprtn(UnqID, CStr(Mst("PrdID")), "OPENING")
        Dim dtDues As DataTable = New TTDeveloper.StrManip().FnXMLToDS(New clsDALAppropriation().FnGetODAmt(UnqID, OldAcctID, OldPrdID, BrID, ClsOpr,
            BusnDt.ToString("dd-MM-yyyy"), BusnDt.ToString("dd-MM-yyyy"), "CLOSURE")).Tables(0)
        Dim InsGrpID As Integer = clsInstLdgrPosting.FnNextGrp(UnqID, OprBrID, BusnDt)
        Dim SlNo As Integer = 0
        For Each Line As Object() In {({OldPrdID, OldAcctID, ClsOpr, 1, FnDue(dtDues, 1), "TTFR"}), ({OldPrdID, OldAcctID, ClsOpr, 2, FnDue(dtDues, 2) + If(UCase(Mst("IsODReq").ToString()) = "Y", Val(Mst("ODInterest").ToString()), 0), "TTFR"}),
                                      ({CStr(Mst("PrdID")), CStr(Mst("AcctID")), OpnOpr, 1, Val(Mst("DepAmt").ToString()), "BTFR"})}
            Dim Prms() As Object = {"@obr", OprBrID, "@dt", BusnDt, "@grp", InsGrpID, "@br", BrID, "@prd", Line(0), "@acct", Line(1), "@opr", Line(2),
                                    "@typ", Line(3), "@amt", Line(4), "@set", Line(5), "@cy", Mst("AcctCyID"), "@usr", UsrID, "@sl", SlNo + 1}
            DAComCon.FnExecute(UnqID, "INSERT IGNORE INTO DEP_tInstLdgrHdr (OprBrID, BusnDt, InsGrpID, BrID, PrdID, AcctID, OprID, CyID, Approve, Reject, SendToEdit, " &
                "CrtdBy, CrtdDt, LstModBy, LstModDt) VALUES (@obr, @dt, @grp, @br, @prd, @acct, @opr, @cy, 'N', 'N', 'N', @usr, NOW(), @usr, NOW())", Prms)
            If CDbl(Line(4)) <= 0 Then Continue For
            SlNo += 1
            DAComCon.FnExecute(UnqID, "INSERT INTO DEP_tInstLdgr (OprBrID, BusnDt, InsGrpID, InsGrpSlNo, GLHeadName, OptnTypeID, TxnAmt, TxnID, BrID, PrdID, AcctID, CyID, " &
                "OprID, SetGLHeadID, ValueDt, Narration, Purpose, Approve, Reject, SendToEdit, CrtdBy, CrtdDt, LstModBy, LstModDt) VALUES (@obr, @dt, @grp, @sl, " &
                "COALESCE((SELECT GLHeadName FROM SAM_tOprtnOptn WHERE OprtnID = @opr AND OptnTypeID = @typ ORDER BY SeqNo LIMIT 1), IF(@typ = 1, 'PRIN', 'INT')), " &
                "@typ, @amt, 1, @br, @prd, @acct, @cy, @opr, @set, @dt, 'Renewal', 'Renewal', 'N', 'N', 'N', @usr, NOW(), @usr, NOW())", Prms)
        Next
        clsInstLdgrPosting.FnPost(UnqID, OprBrID, BusnDt, InsGrpID, UsrID)
    End Sub

    ''' <summary>
    ''' The product's operation of the type, "" when it has none.
    ''' </summary>
    Private Function FnOprtn(ByVal UnqID As String, ByVal PrdID As String, ByVal OprtnType As String) As String
        Dim OprID As Object = DAComCon.FnScalar(UnqID, "SELECT OprtnID FROM SAM_tOprtnMst WHERE PrdID = @prd AND OprtnType = @typ ORDER BY OprtnID LIMIT 1", "@prd", PrdID, "@typ", OprtnType)
        Return If(OprID Is Nothing, "", CStr(OprID))
    End Function

    ''' <summary>
    ''' OverDueAmt of the last row of the option type (at least 0).
    ''' </summary>
    Private Function FnDue(ByVal dtDues As DataTable, ByVal OptnTypeID As Integer) As Double
        Dim Rows() As DataRow = dtDues.Select("OptnTypeID = '" & OptnTypeID & "'")
        Return If(Rows.Length = 0, 0, Math.Max(Val(Rows(Rows.Length - 1)("OverDueAmt").ToString()), 0))
    End Function

End Class
End Namespace
