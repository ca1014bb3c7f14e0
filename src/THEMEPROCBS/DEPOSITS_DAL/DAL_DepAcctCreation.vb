Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS.DEPOSITS_DAL
''' <summary>
''' Deposit accounts (DEP_tDepAcctMst, key BrID, PrdID, AcctID) with their minor's guardian
''' (DEP_tAcctGuardLnk), nominees (DEP_tApplntNomneeDetl, linked by DEP_tAcctNominLnk, a minor
''' nominee's guardian in DEP_tNominGuardnLnk) and charges (Dep_tAcctCharges), the product flags
''' that the opening screen reads, and the FD receipt register. Screen columns named
''' Field_Table (Title_DEP_tApplntNomneeDetl, GuardID_DEP_tAcctGuardLnk, …) are Field of Table.
''' Account rows read back with every NULL as "" and dates day first.
''' </summary>
Public Class DAL_DepAcctCreation

    Public Property ScrXmlCaption() As String

    Private Const MstCols As String = "BrID, PrdID, AcctID, AltID, AcctBrID, AcctCyID, CusID, ApplntLName, AccType, AcctLvlAddr, SplAcctType, " &
        "CBOINTTYPE, IntrodNo, DepDt, DepEffDt, DepAmt, InstallAmt, PerdMnth, PerdDays, MatDt, MatAmt, IntDev, IntDevPerc, PrdSplRateID, " &
        "PayModeID, AutoRenwl, onMaturity, DDCNo, AreaCd, NoofAllowPersn, SettlemntPur, DeliveryMode, Remarks"
    Private Const AcctKey As String = "BrID = @br AND PrdID = @prd AND AcctID = @acct"

    Public Function FnGetGroupID(ByVal UnqID As String, ByVal ScrID As String) As String()
        Return DAComCon.FnRtnArr(DAComCon.FnGetDS(UnqID, "SELECT GroupID FROM SAM_tScrGroup WHERE ScrID = @scr", "@scr", ScrID))
    End Function

    Public Function FnGetPrdID(ByVal UnqID As String, ByVal MnuID As String) As String()
        Return DAComCon.FnRtnArr(DAComCon.FnGetDS(UnqID, "SELECT PrdID FROM SAM_tMenuPrd WHERE MnuID = @mnu", "@mnu", MnuID))
    End Function

    ''' <summary>
    ''' The product's flag Col as a row; "-1" when it is Y, else "0" (also when there is no product).
    ''' </summary>
    Private Function FnPrdFlag(ByVal UnqID As String, ByVal PrdID As String, ByVal strCol As String) As String()
        Dim RetArr() As String = FnRtn(DAComCon.FnGetDS(UnqID, "SELECT " & strCol & " FROM SAM_tProductMst WHERE PrdID = @prd", "@prd", PrdID))
        If RetArr(0) = "-1" AndAlso Not RetArr(1).Contains("<" & strCol & ">Y<") Then RetArr(0) = "0"
        Return RetArr
    End Function

    Public Function FnChkDecimalReq(ByVal UnqID As String, ByVal PrdID As String) As String()
        Return FnPrdFlag(UnqID, PrdID, "IsDecimalReq")
    End Function

    Public Function FnChkMaturityReq(ByVal UnqID As String, ByVal PrdID As String) As String()
        Return FnPrdFlag(UnqID, PrdID, "IsMaturityReq")
    End Function

    Public Function FnGetDDCNo(ByVal UnqID As String, ByVal PrdID As String) As String()
        Return FnPrdFlag(UnqID, PrdID, "IsDDCReq")
    End Function

    Public Function FnGetIntdev(ByVal UnqID As String, ByVal PrdID As String) As String()
        Return FnPrdFlag(UnqID, PrdID, "IsIntDevAllowed")
    End Function

    Public Function Fn_sSelOdAllowed(ByVal UnqID As String, ByVal PrdID As String) As String()
        Return FnRtn(DAComCon.FnGetDS(UnqID, "SELECT IsODAllowed FROM SAM_tProductMst WHERE PrdID = @prd", "@prd", PrdID))
    End Function

    ''' <summary>
    ''' Whether the deposit period may be changed (PerdAllowOverride Y/N) and the product's period.
    ''' </summary>
    Public Function FnCheckoverride(ByVal UnqID As String, ByVal PrdID As String) As String()
        Return FnRtn(DAComCon.FnGetDS(UnqID, "SELECT PerdAllowOverride, LnPeriodMns, LnPeriodDays FROM SAM_tProductMst WHERE PrdID = @prd", "@prd", PrdID))
    End Function

    ''' <summary>
    ''' The charge ids that the product's approved charges define (first column ChrgID).
    ''' </summary>
    Public Function FnSelcharges(ByVal UnqID As String, ByVal PrdID As String) As String()
        Return FnRtn(DAComCon.FnGetDS(UnqID, "SELECT DISTINCT ChrgID FROM SAM_tPrdChrgHdr WHERE PrdID = @prd AND Approve = 'Y' ORDER BY ChrgID", "@prd", PrdID))
    End Function

    Public Function FnGetDescFld(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, Optional ByVal AcctID As String = Nothing) As String()
        Return FnRtn(DAComCon.FnGetDS(UnqID, "SELECT BrName FROM SAM_tBranchMst WHERE BrID = @br", "@br", BrID))
    End Function

    ''' <summary>
    ''' The account branch's name, in a column named AcctBrID.
    ''' </summary>
    Public Function FnGetAcctbrDescFld(ByVal UnqID As String, ByVal AcctBrID As String, Optional ByVal NomBrID As String = Nothing) As String()
        Return FnRtn(DAComCon.FnGetDS(UnqID, "SELECT BrName AS AcctBrID FROM SAM_tBranchMst WHERE BrID = @br", "@br", AcctBrID))
    End Function

    ''' <summary>
    ''' "-1" when the customer must be refused for the product: the product takes only customers of
    ''' its CusType and the customer is of another.
    ''' </summary>
    Public Function FnchkCustomer(ByVal UnqID As String, ByVal AcctBrID As String, ByVal PrdID As String, ByVal CusID As String) As String()
        Dim RetArr() As String = FnRtn(DAComCon.FnGetDS(UnqID, "SELECT c.CusID FROM SAM_tProductMst p JOIN CUS_tCusMst c ON c.CusID = @cus " &
            "WHERE p.PrdID = @prd AND p.CusType IS NOT NULL AND p.CusType <> '' AND COALESCE(c.CusType, '') <> p.CusType", "@prd", PrdID, "@cus", CusID))
        Return RetArr
    End Function

    ''' <summary>
    ''' The customer's name, DOB and PAN at the branch; "0" with no messages when there is none.
    ''' </summary>
    Public Function FnSelFrmCustmr(ByVal UnqID As String, ByVal BrID As String, ByVal CusID As String) As String()
        Dim RetArr() As String = FnRtn(DAComCon.FnGetDS(UnqID, "SELECT ApplntLName, DOB, PANNo FROM CUS_tCusMst WHERE CusID = @cus AND BrID = @br", "@br", BrID, "@cus", CusID))
        If RetArr(0) <> "-1" Then RetArr(1) = TTXMLMessage.clsXMLMessage.EmptyMsg
        Return RetArr
    End Function

    Public Function FnSelFrmNominee(ByVal UnqID As String, ByVal NominID As String) As String()
        Return FnRtn(DAComCon.FnGetDS(UnqID, "SELECT Title, Initial AS initial, ApplnLName FROM DEP_tApplntNomneeDetl WHERE NominID = @nom", "@nom", NominID))
    End Function

    ''' <summary>
    ''' The account (Oprtn "H": the history row HduKey) with its customer, guardian, nominees (the
    ''' nominee and link tables only when there are nominees, in the same order) and charges. "0"
    ''' when there is no such account.
    ''' </summary>
    Public Function FnsDEPSelAcctMst(ByVal UnqID As String, ByVal Oprtn As String, ByVal MnuID As String, ByVal BrID As String, ByVal PrdID As String,
                                     ByVal AcctID As String, ByVal HduKey As String) As String()
        Dim ds As New DataSet()
        Dim dtMst As DataTable
        If Oprtn = "H" Then
            dtMst = DAComCon.FnGetDS(UnqID, "SELECT " & MstCols & " FROM DEP_tDepAcctMst_H WHERE HistID = @pk", "@pk", If(IsNumeric(HduKey), HduKey, Nothing)).Tables(0)
        Else
            dtMst = DAComCon.FnGetDS(UnqID, "SELECT " & MstCols & " FROM DEP_tDepAcctMst WHERE " & AcctKey, FnKeyPrms(BrID, PrdID, AcctID)).Tables(0)
        End If
        FnAddTbl(ds, dtMst, "DEP_tDepAcctMst")
        If dtMst.Rows.Count = 0 Then Return FnRtn(ds)
        Dim Mst As DataRow = dtMst.Rows(0)
        Dim Prms() As Object = FnKeyPrms(Mst("BrID"), Mst("PrdID"), Mst("AcctID")).Concat({"@cus", Mst("CusID")}).ToArray()
        FnAddTbl(ds, DAComCon.FnGetDS(UnqID, "SELECT c.DOB AS DOB_CUS_tCusMst, c.PANNo, g.ApplntLName AS MemLName FROM (SELECT 1 AS One) d " &
            "LEFT JOIN CUS_tCusMst c ON c.CusID = @cus LEFT JOIN DEP_tAcctGuardLnk l ON l.BrID = @br AND l.PrdID = @prd AND l.AcctID = @acct " &
            "LEFT JOIN CUS_tCusMst g ON g.CusID = l.GuardID", Prms).Tables(0), "CUS_tCusMst")
        FnAddTbl(ds, DAComCon.FnGetDS(UnqID, "SELECT GuardBrID, GuardID AS GuardID_DEP_tAcctGuardLnk, GuardnReln FROM DEP_tAcctGuardLnk WHERE " & AcctKey, Prms).Tables(0), "DEP_tAcctGuardLnk")
        Dim dtNom As DataTable = DAComCon.FnGetDS(UnqID, "SELECT n.NominID, n.Nomin_BrID, n.Title AS Title_DEP_tApplntNomneeDetl, n.Initial AS Initial_DEP_tApplntNomneeDetl, " &
            "n.ApplnLName, n.DOB AS DOB_DEP_tApplntNomneeDetl, n.IsMinor, g.GuardBr_ID, g.GuardID AS GuardID_DEP_tNominGuardnLnk, g.RelnID " &
            "FROM DEP_tAcctNominLnk l JOIN DEP_tApplntNomneeDetl n ON n.NominID = l.NominID LEFT JOIN DEP_tNominGuardnLnk g ON g.BrID = l.BrID " &
            "AND g.PrdID = l.PrdID AND g.AcctID = l.AcctID AND g.NominID = l.NominID WHERE l.BrID = @br AND l.PrdID = @prd AND l.AcctID = @acct ORDER BY l.NominID", Prms).Tables(0)
        If dtNom.Rows.Count > 0 Then
            FnAddTbl(ds, dtNom, "DEP_tApplntNomneeDetl")
            FnAddTbl(ds, DAComCon.FnGetDS(UnqID, "SELECT NominID, NominReln, IfExists FROM DEP_tAcctNominLnk WHERE " & AcctKey & " ORDER BY NominID", Prms).Tables(0), "DEP_tAcctNominLnk")
        End If
        FnAddTbl(ds, DAComCon.FnGetDS(UnqID, "SELECT ChargeID FROM Dep_tAcctCharges WHERE " & AcctKey & " ORDER BY ChargeID", Prms).Tables(0), "Dep_tAcctCharges")
        Return FnRtn(ds)
    End Function

    ''' <summary>
    ''' Inserts the account of the screen XML; (1) the XML's message block, (2) "N" (the address
    ''' flag of a new account).
    ''' </summary>
    Public Function FnsDEPInsAcctMst(ByVal UnqID As String, ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        Dim RetArr(2) As String
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing
        Call New TTXMLMessage.clsXMLMessage().FuncGetXMLString(XMLStr, ColnEntVar, ds, RetArr(1))
        Dim Mst As DataRow = ds.Tables("DEP_tDepAcctMst").Rows(0)
        Dim Key() As Object = {Mst("BrID"), Mst("PrdID"), Mst("AcctID")}
        Dim Cnt As Integer = DAComCon.FnInsRow(UnqID, "DEP_tDepAcctMst", Mst)
        FnGuard(UnqID, ds, Key, False)
        FnNominees(UnqID, ds, Key)
        FnCharges(UnqID, ds, Key, False)
        RetArr(0) = If(Cnt > 0, "-1", "0")
        RetArr(2) = "N"
        Return RetArr
    End Function

    ''' <summary>
    ''' Copies the account as it stood into DEP_tDepAcctMst_H (next LnkID of the key), then writes
    ''' the columns the XML carries, the guardian, the nominees by GrdRecStatus and the charges.
    ''' Without approval columns (a change waiting for the checker, or its reject, evOprtnTag R) the
    ''' data stays: the change only sets SendToEdit Y, LstModBy and LstModDt (evUsrId, evDateTime),
    ''' the reject Reject Y and SendToEdit N. "0" when there is no such account; (2) "Y".
    ''' </summary>
    Public Function FnsDEPUpdAcctMst(ByVal UnqID As String, ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        Dim RetArr(2) As String
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing
        Call New TTXMLMessage.clsXMLMessage().FuncGetXMLString(XMLStr, ColnEntVar, ds, RetArr(1))
        Dim Mst As DataRow = ds.Tables("DEP_tDepAcctMst").Rows(0)
        Dim Key() As Object = {Mst("BrID"), Mst("PrdID"), Mst("AcctID")}
        RetArr(0) = "0"
        RetArr(2) = "Y"
        If Not Mst.Table.Columns.Contains("APPROVE") Then
            Dim objGen As New THEMEPROCBSGEN.clsTHEMEPROCBSGEN
            Dim strSet As String = If(objGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag") = "R", "Reject = 'Y', SendToEdit = 'N'", "SendToEdit = 'Y', LstModBy = @by, LstModDt = @dt")
            If DAComCon.FnExecute(UnqID, "UPDATE DEP_tDepAcctMst SET " & strSet & " WHERE " & AcctKey, FnKeyPrms(Key).Concat({"@by", objGen.FnRtnEntColValue(ColnEntVar, "evUsrId"),
                                  "@dt", CDate(objGen.FnRtnEntColValue(ColnEntVar, "evDateTime"))}).ToArray()) > 0 Then RetArr(0) = "-1"
            Return RetArr
        End If
        Dim LnkID As Object = DAComCon.FnScalar(UnqID, "SELECT COALESCE(MAX(LnkID), 0) + 1 FROM DEP_tDepAcctMst_H WHERE " & AcctKey, FnKeyPrms(Key))
        If DAComCon.FnExecute(UnqID, "INSERT INTO DEP_tDepAcctMst_H SELECT NULL, @lnk, t.* FROM DEP_tDepAcctMst t WHERE " & AcctKey,
                              FnKeyPrms(Key).Concat({"@lnk", LnkID}).ToArray()) = 0 Then Return RetArr
        DAComCon.FnUpdRow(UnqID, "DEP_tDepAcctMst", Mst, "BrID", "PrdID", "AcctID")
        FnGuard(UnqID, ds, Key, True)
        FnNominees(UnqID, ds, Key)
        FnCharges(UnqID, ds, Key, True)
        RetArr(0) = "-1"
        Return RetArr
    End Function

    ''' <summary>
    ''' "-1" when the account is approved, else "0".
    ''' </summary>
    Public Function FnDepAcctMstAppChk(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As String
        Dim Approve As Object = DAComCon.FnScalar(UnqID, "SELECT Approve FROM DEP_tDepAcctMst WHERE " & AcctKey, FnKeyPrms(BrID, PrdID, AcctID))
        Return If(Approve IsNot Nothing AndAlso CStr(Approve) = "Y", "-1", "0")
    End Function

    ''' <summary>
    ''' Records that keep the account from being deleted (a receipt issued for it, V761), as rows
    ''' ERRORNO and VALUE; "-1" when there are none.
    ''' </summary>
    Public Function FnDEPChkChildexist(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As String()
        Dim RetArr() As String = FnRtn(DAComCon.FnGetDS(UnqID, "SELECT 'V761' AS ERRORNO, RcptNo AS VALUE FROM DEP_tRcptRegister WHERE " & AcctKey, FnKeyPrms(BrID, PrdID, AcctID)))
        RetArr(0) = If(RetArr(0) = "-1", "0", "-1")
        Return RetArr
    End Function

    ''' <summary>
    ''' Deletes the account with its guardian, nominee links, charges, account addresses, interest
    ''' parameters, frozen rate and queue entry; "0" when there was no such account.
    ''' </summary>
    Public Function FnDelDepAcctMst(ByVal UnqID As String, ByVal MnuID As String, ByVal XMLStr As String, ByVal Oprtn As String, ByVal BrID As String,
                                    ByVal PrdID As String, ByVal AcctID As String, ByVal ScrMVal As String, ByVal Lang As String) As String()
        Dim RetArr(2) As String
        Dim Prms() As Object = FnKeyPrms(BrID, PrdID, AcctID)
        For Each strTable As String In {"DEP_tAcctGuardLnk", "DEP_tAcctNominLnk", "DEP_tNominGuardnLnk", "Dep_tAcctCharges", "DEP_tPrdIntRateDetl"}
            DAComCon.FnExecute(UnqID, "DELETE FROM " & strTable & " WHERE " & AcctKey, Prms)
        Next
        DAComCon.FnExecute(UnqID, "DELETE FROM SAM_tAddDetl WHERE PURPOSE = 'DepCus' AND ID = @id", "@id", ScrMVal)
        DAComCon.FnExecute(UnqID, "DELETE FROM SAM_tIntParam WHERE IntLvl = 'A' AND LvlID = @id", "@id", ScrMVal)
        Call New TTUnAuthorized.TTUnAuthorized().FnDelUnAuthRecs(UnqID, MnuID, ScrMVal, Lang)
        RetArr(0) = If(DAComCon.FnExecute(UnqID, "DELETE FROM DEP_tDepAcctMst WHERE " & AcctKey, Prms) > 0, "-1", "0")
        RetArr(1) = TTXMLMessage.clsXMLMessage.EmptyMsg
        Return RetArr
    End Function

    ''' <summary>
    ''' What keeps the account from being approved (its customer no longer active, V762), as rows
    ''' ERRORNO and VALUE with "0"; else "-1".
    ''' </summary>
    Public Function FnsDEPChkChildApprove(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As String()
        Dim RetArr() As String = FnRtn(DAComCon.FnGetDS(UnqID, "SELECT 'V762' AS ERRORNO, c.CusID AS VALUE FROM DEP_tDepAcctMst a JOIN CUS_tCusMst c ON c.CusID = a.CusID " &
            "WHERE a.BrID = @br AND a.PrdID = @prd AND a.AcctID = @acct AND c.Status <> 'A'", FnKeyPrms(BrID, PrdID, AcctID)))
        RetArr(0) = If(RetArr(0) = "-1", "0", "-1")
        Return RetArr
    End Function

    ''' <summary>
    ''' Entries of other screens on this account still waiting for approval; none are kept yet, so
    ''' always "-1" with no rows.
    ''' </summary>
    Public Function FnDepChkBOChildApproval(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String, ByVal BusnsDt As String) As String()
        Dim RetArr() As String = FnRtn(DAComCon.FnGetDS(UnqID, "SELECT '' AS ERRORNO, '' AS VALUE FROM DUAL WHERE 1 = 0"))
        RetArr(0) = "-1"
        Return RetArr
    End Function

    ''' <summary>
    ''' Approval of the entry just queued when the menu needs no checker: "1" with ScrXML,
    ''' LSTAPPRVDBY "Auto" and LSTAPPRVDDT, and the entry removed; "2" when there is none.
    ''' </summary>
    Public Function FnApproveAuto(ByVal UnqID As String, ByVal MnuID As String, ByVal ScrMVal As String, ByVal OprBrID As String, ByVal UsrID As String, ByVal DtTime As String) As String()
        Dim ds As DataSet = DAComCon.FnGetDS(UnqID, "SELECT ScrXML, 'Auto' AS LSTAPPRVDBY, @dt AS LSTAPPRVDDT FROM FRW_tUnAuth WHERE MnuID = @mnu AND ScrMVal = @key FOR UPDATE",
            "@mnu", MnuID, "@key", ScrMVal, "@dt", DtTime)
        Dim RetArr() As String = DAComCon.FnRtnArr(ds)
        RetArr(0) = If(ds.Tables(0).Rows.Count > 0, "1", "2")
        DAComCon.FnExecute(UnqID, "DELETE FROM FRW_tUnAuth WHERE MnuID = @mnu AND ScrMVal = @key", "@mnu", MnuID, "@key", ScrMVal)
        Return RetArr
    End Function

    Public Function FnFetchRecStatus(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As String()
        Return FnRtn(DAComCon.FnGetDS(UnqID, "SELECT SendToEdit, LstModBy, LstModDt FROM DEP_tDepAcctMst WHERE " & AcctKey, FnKeyPrms(BrID, PrdID, AcctID)))
    End Function

    ''' <summary>
    ''' The version number (LnkID) of the history row HduKey.
    ''' </summary>
    Public Function FnselLnkID(ByVal UnqID As String, ByVal HduKey As String) As DataSet
        Return DAComCon.FnGetDS(UnqID, "SELECT LnkID FROM DEP_tDepAcctMst_H WHERE HistID = @pk", "@pk", If(IsNumeric(HduKey), HduKey, Nothing))
    End Function

    ''' <summary>
    ''' The next receipt number of the branch and document type, in table Table, column Column1.
    ''' </summary>
    Public Function FnGetReceiptNo(ByVal UnqID As String, ByVal BrID As String, ByVal DocType As String) As String()
        Return DAComCon.FnRtnArr(DAComCon.FnGetDS(UnqID, "SELECT COALESCE((SELECT LastNo FROM DEP_tRcptCounter WHERE BrID = @br AND DocType = @doc), 0) + 1 AS Column1",
            "@br", BrID, "@doc", DocType))
    End Function

    Public Function FnSetReceiptNo(ByVal UnqID As String, ByVal BrID As String, ByVal DocType As String, ByVal RcptNo As String) As String()
        Return FnDone(DAComCon.FnExecute(UnqID, "INSERT INTO DEP_tRcptCounter (BrID, DocType, LastNo) VALUES (@br, @doc, @no) ON DUPLICATE KEY UPDATE LastNo = @no",
            "@br", BrID, "@doc", DocType, "@no", RcptNo))
    End Function

    Public Function FnInsertReceiptDet(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String, ByVal RcptNo As String,
                                       ByVal UsrID As String, ByVal LogDt As String) As String()
        Return FnDone(DAComCon.FnExecute(UnqID, "INSERT INTO DEP_tRcptRegister (BrID, DocType, RcptNo, PrdID, AcctID, IssuedBy, IssuedDt) VALUES (@br, 'certificate', @no, @prd, @acct, @usr, @dt)",
            "@br", BrID, "@no", RcptNo, "@prd", PrdID, "@acct", AcctID, "@usr", UsrID, "@dt", If(IsDate(LogDt), CDate(LogDt), Nothing)))
    End Function

    ''' <summary>
    ''' Marks receipt RcptNo as printed as the original.
    ''' </summary>
    Public Function FnUpdateParamOrg(ByVal UnqID As String, ByVal BrID As String, ByVal DocType As String, ByVal RcptNo As String) As String()
        Return FnDone(DAComCon.FnExecute(UnqID, "UPDATE DEP_tRcptRegister SET OrgPrinted = 'Y' WHERE BrID = @br AND DocType = @doc AND RcptNo = @no",
            "@br", BrID, "@doc", DocType, "@no", RcptNo))
    End Function

    ''' <summary>
    ''' Counts a print that the business rules refused as a duplicate of the branch's document type.
    ''' </summary>
    Public Function FnUpdateParamDup(ByVal UnqID As String, ByVal BrID As String, ByVal DocType As String, ByVal RcptNo As String) As String()
        Return FnDone(DAComCon.FnExecute(UnqID, "UPDATE DEP_tRcptCounter SET DupPrints = DupPrints + 1 WHERE BrID = @br AND DocType = @doc", "@br", BrID, "@doc", DocType))
    End Function

    ''' <summary>
    ''' The account address is written by DAL_Address at the save; nothing more to do here.
    ''' </summary>
    Public Function FuncSetToDBDEP(ByVal UnqID As String, ByVal AddrXML As String, ByVal Flag As String, ByVal ScrMVal As String, ByVal Mode As String) As String()
        Return FnDone(1)
    End Function

    ' ---- helpers ----

    Private Function FnKeyPrms(ByVal ParamArray Key() As Object) As Object()
        Return {"@br", Key(0), "@prd", Key(1), "@acct", Key(2)}
    End Function

    Private Sub FnAddTbl(ByVal ds As DataSet, ByVal dt As DataTable, ByVal strName As String)
        Dim dtCopy As DataTable = dt.Copy()
        dtCopy.TableName = strName
        ds.Tables.Add(dtCopy)
    End Sub

    ''' <summary>
    ''' FnRtnArr of a copy in which every column is text, NULL is "" and dates read day first.
    ''' </summary>
    Friend Shared Function FnRtn(ByVal ds As DataSet) As String()
        Return DAComCon.FnRtnArr(ds, True)
    End Function

    Private Function FnDone(ByVal Cnt As Integer) As String()
        Dim RetArr(2) As String
        RetArr(0) = If(Cnt > 0, "-1", "0")
        RetArr(1) = TTXMLMessage.clsXMLMessage.EmptyMsg
        Return RetArr
    End Function

    ''' <summary>
    ''' Row as a row of strTable: a column Field_strTable becomes Field, and the account key is set.
    ''' </summary>
    Private Function FnMapRow(ByVal Row As DataRow, ByVal strTable As String, ByVal Key() As Object) As DataRow
        Dim dt As New DataTable(strTable)
        Dim strSuffix As String = "_" & strTable
        For Each Col As DataColumn In Row.Table.Columns
            Dim strName As String = Col.ColumnName
            If strName.EndsWith(strSuffix, StringComparison.OrdinalIgnoreCase) Then strName = strName.Substring(0, strName.Length - strSuffix.Length)
            If Not dt.Columns.Contains(strName) Then dt.Columns.Add(strName, GetType(Object))
        Next
        Dim NewRow As DataRow = dt.NewRow()
        For Each Col As DataColumn In Row.Table.Columns
            Dim strName As String = Col.ColumnName
            If strName.EndsWith(strSuffix, StringComparison.OrdinalIgnoreCase) Then
                NewRow(strName.Substring(0, strName.Length - strSuffix.Length)) = Row(Col)
            ElseIf IsDBNull(NewRow(strName)) Then
                NewRow(strName) = Row(Col)
            End If
        Next
        For Each strKey As String In {"BrID", "PrdID", "AcctID"}
            If Not dt.Columns.Contains(strKey) Then dt.Columns.Add(strKey, GetType(Object))
        Next
        NewRow("BrID") = Key(0) : NewRow("PrdID") = Key(1) : NewRow("AcctID") = Key(2)
        dt.Rows.Add(NewRow)
        Return NewRow
    End Function

    ''' <summary>
    ''' Updates the row of strTable that matches Row on KeyCols, or inserts it when there is none.
    ''' </summary>
    Private Sub FnUpsert(ByVal UnqID As String, ByVal strTable As String, ByVal Row As DataRow, ByVal ParamArray KeyCols() As String)
        Dim Prms As New List(Of Object)
        For Each strKey As String In KeyCols
            Prms.Add("@" & strKey) : Prms.Add(Row(strKey))
        Next
        Dim Cnt As Object = DAComCon.FnScalar(UnqID, "SELECT COUNT(*) FROM " & strTable & " WHERE " & String.Join(" AND ", KeyCols.Select(Function(k) k & " = @" & k)), Prms.ToArray())
        If CInt(Cnt) > 0 Then DAComCon.FnUpdRow(UnqID, strTable, Row, KeyCols) Else DAComCon.FnInsRow(UnqID, strTable, Row)
    End Sub

    ''' <summary>
    ''' The guardian of a minor's account (AccType MINACCT); on update any other type drops it.
    ''' </summary>
    Private Sub FnGuard(ByVal UnqID As String, ByVal ds As DataSet, ByVal Key() As Object, ByVal blnUpd As Boolean)
        Dim blnMinor As Boolean = UCase(ds.Tables("DEP_tDepAcctMst").Rows(0)("AccType").ToString()) = "MINACCT"
        If blnMinor AndAlso ds.Tables.Contains("DEP_tAcctGuardLnk") AndAlso ds.Tables("DEP_tAcctGuardLnk").Rows.Count > 0 Then
            FnUpsert(UnqID, "DEP_tAcctGuardLnk", FnMapRow(ds.Tables("DEP_tAcctGuardLnk").Rows(0), "DEP_tAcctGuardLnk", Key), "BrID", "PrdID", "AcctID")
        ElseIf blnUpd AndAlso Not blnMinor Then
            DAComCon.FnExecute(UnqID, "DELETE FROM DEP_tAcctGuardLnk WHERE " & AcctKey, FnKeyPrms(Key))
        End If
    End Sub

    ''' <summary>
    ''' The nominee grid of TBLCONTROL.NominDtls_GrdXml: rows of GrdRecStatus D and the rows of
    ''' NominDtls_DelRows lose their link to the account; the others are written (nominee, link, and
    ''' the guardian of a minor nominee).
    ''' </summary>
    Private Sub FnNominees(ByVal UnqID As String, ByVal ds As DataSet, ByVal Key() As Object)
        Dim Ctl As DataTable = ds.Tables("TBLCONTROL")
        If Ctl Is Nothing OrElse Ctl.Rows.Count = 0 Then Exit Sub
        Dim objStr As New TTDeveloper.StrManip
        If Ctl.Columns.Contains("NominDtls_DelRows") AndAlso Ctl.Rows(0)("NominDtls_DelRows").ToString() <> "" Then
            Dim dsDel As DataSet = objStr.FnXMLToDS(CStr(Ctl.Rows(0)("NominDtls_DelRows")))
            If dsDel.Tables.Count > 0 Then
                For Each Row As DataRow In dsDel.Tables(0).Rows
                    FnDelNominee(UnqID, Key, Row("NominID"))
                Next
            End If
        End If
        If Not Ctl.Columns.Contains("NominDtls_GrdXml") OrElse Ctl.Rows(0)("NominDtls_GrdXml").ToString() = "" Then Exit Sub
        Dim dsGrd As DataSet = objStr.FnXMLToDS(CStr(Ctl.Rows(0)("NominDtls_GrdXml")))
        If dsGrd.Tables.Count = 0 Then Exit Sub
        For Each Row As DataRow In dsGrd.Tables(0).Rows
            If Row.Table.Columns.Contains("GrdRecStatus") AndAlso Row("GrdRecStatus").ToString() = "D" Then
                FnDelNominee(UnqID, Key, Row("NominID"))
                Continue For
            End If
            FnUpsert(UnqID, "DEP_tApplntNomneeDetl", FnMapRow(Row, "DEP_tApplntNomneeDetl", Key), "NominID")
            FnUpsert(UnqID, "DEP_tAcctNominLnk", FnMapRow(Row, "DEP_tAcctNominLnk", Key), "BrID", "PrdID", "AcctID", "NominID")
            If Row.Table.Columns.Contains("IsMinor") AndAlso Row("IsMinor").ToString() = "Y" Then
                FnUpsert(UnqID, "DEP_tNominGuardnLnk", FnMapRow(Row, "DEP_tNominGuardnLnk", Key), "BrID", "PrdID", "AcctID", "NominID")
            Else
                DAComCon.FnExecute(UnqID, "DELETE FROM DEP_tNominGuardnLnk WHERE " & AcctKey & " AND NominID = @nom", FnKeyPrms(Key).Concat({"@nom", Row("NominID")}).ToArray())
            End If
        Next
    End Sub

    Private Sub FnDelNominee(ByVal UnqID As String, ByVal Key() As Object, ByVal NominID As Object)
        For Each strTable As String In {"DEP_tAcctNominLnk", "DEP_tNominGuardnLnk"}
            DAComCon.FnExecute(UnqID, "DELETE FROM " & strTable & " WHERE " & AcctKey & " AND NominID = @nom", FnKeyPrms(Key).Concat({"@nom", NominID}).ToArray())
        Next
    End Sub

    ''' <summary>
    ''' One row a charge id (the screen joins them with "|"); on update the account's charges are
    ''' replaced.
    ''' </summary>
    Private Sub FnCharges(ByVal UnqID As String, ByVal ds As DataSet, ByVal Key() As Object, ByVal blnUpd As Boolean)
        If Not ds.Tables.Contains("Dep_tAcctCharges") Then Exit Sub
        If blnUpd Then DAComCon.FnExecute(UnqID, "DELETE FROM Dep_tAcctCharges WHERE " & AcctKey, FnKeyPrms(Key))
        For Each Row As DataRow In ds.Tables("Dep_tAcctCharges").Rows
            For Each strID As String In Row("ChargeID").ToString().Split("|"c).Where(Function(s) s.Trim() <> "").Distinct()
                Dim NewRow As DataRow = FnMapRow(Row, "Dep_tAcctCharges", Key)
                NewRow("ChargeID") = strID.Trim()
                FnUpsert(UnqID, "Dep_tAcctCharges", NewRow, "BrID", "PrdID", "AcctID", "ChargeID")
            Next
        Next
    End Sub

End Class
End Namespace
