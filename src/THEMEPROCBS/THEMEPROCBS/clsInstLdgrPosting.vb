Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS
''' <summary>
''' The instalment ledger's posting engine. Insert and update write the screen's group (header
''' DEP_tInstLdgrHdr, grid TBLCONTROL.BOXML) as pending ledger lines; approve posts them (FnPost):
''' voucher and transaction numbers, the day book, the account's balance, and closes the account
''' on a closure. When the menu needs no checker, insert and update post at once. Results:
''' (0) "-1", (1) InsGrpID, (2) the voucher number or "0", (4) the request's messages; "0", "0"
''' when nothing was written. See db/schema.sql, instalment ledger.
''' </summary>
Public Class clsInstLdgrPosting

    Public Property ScrXmlCaption() As String

    Private Shared ReadOnly ClsTypes() As String = {"CLOSURE", "PRECLOSURE", "PRECLOSUREWD"}

    ''' <summary>
    ''' Grid column of each ledger column that is copied as it is.
    ''' </summary>
    Private Shared ReadOnly LineCols(,) As String = {{"SetlmntName", "HeadName"}, {"BrID", "BrID"}, {"PrdID", "PrdID"}, {"AcctID", "AcctID"},
        {"AOprtnID", "AOprtnID"}, {"DTXTAOprtnID", "DTXTAOprtnID"}, {"TxnBrID", "TxnBranch"}, {"TxnPrdID", "TxnProduct"}, {"TxnAcctNo", "TxnACNo"},
        {"DLTXTTrnProduct", "DLTXTTrnProduct"}, {"DLTXTTrnACNo", "DLTXTTrnACNo"}, {"DLTXTTrnBranchName", "DLTXTTrnBranchName"}, {"InstrNo", "TxnChqNo"},
        {"InstrDt", "TxnChqDt"}, {"Chequetype", "CBOChequeType"}, {"MICRno", "TXTMICRNO"}, {"DrawnBnk", "TxnDraweeBnk"}, {"DrawnBr", "TxnDraweeBrn"},
        {"InFavourof", "TxnInFavour"}, {"GLHeadIdCD", "GLType"}, {"GLHead", "GLHead"}, {"GLHeadGrp", "GLHeadGrp"}, {"VchType", "VchType"},
        {"ValueDt", "ValueDt"}, {"AvailDt", "AvailDt"}, {"Narration", "Narration"}, {"SetGLHeadID", "Option"}, {"IDHID", "IDHID"}, {"IsIDH", "IsIDH"},
        {"AutoCr", "AutoCr"}, {"BRDID", "BRSID"}, {"TokenNo", "TokenNo"}, {"Purpose", "Purpose"}, {"ChargeID", "ChargeID"}, {"CyID", "CyID"},
        {"TmpVch", "TmpVch"}, {"DDCID", "DDCID"}, {"TxnID", "HdrUnqID"}, {"GrdRecStatus", "GrdRecStatus"}}

    ''' <summary>
    ''' A new group (InsGrpID 0 takes the next of sequence InsGrpID for the branch and date), or the
    ''' group given, written anew.
    ''' </summary>
    Public Function FnInsertInstLdgrEntry(ByVal UnqID As String, ByVal XMLStr As String, ByVal ModuleID As String, ByVal Opt As String, ByVal AllowOverride As Boolean, ByVal Opt2 As Integer) As String()
        Return FnWrite(UnqID, XMLStr, False)
    End Function

    ''' <summary>
    ''' The pending group given, written anew from the grid (rows GrdRecStatus D left out).
    ''' </summary>
    Public Function FnUpdateInstLdgrEntry(ByVal UnqID As String, ByVal XMLStr As String, ByVal ModuleID As String, ByVal Opt As String, ByVal AllowOverride As Boolean, ByVal Opt2 As Integer) As String()
        Return FnWrite(UnqID, XMLStr, True)
    End Function

    ''' <summary>
    ''' Posts the pending lines of the screen's group.
    ''' </summary>
    Public Function FnApproveInstLdgrEntry(ByVal UnqID As String, ByVal XMLStr As String, ByVal ModuleID As String, ByVal Opt As String, ByVal AllowOverride As Boolean, ByVal Opt2 As Integer) As String()
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, ErrMsg As String = ""
        Call New TTXMLMessage.clsXMLMessage().FuncGetXMLString(XMLStr, ColnEntVar, ds, ErrMsg)
        Dim Gen As New THEMEPROCBSGEN.clsTHEMEPROCBSGEN()
        Dim Hdr As DataRow = ds.Tables("DEP_tInstLdgrHdr").Rows(0)
        Dim OprBrID As String = FnOprBr(Gen, ColnEntVar, ds)
        Dim JVNo As String = FnPost(UnqID, OprBrID, CDate(Hdr("BusnDt")), CInt(Hdr("InsGrpID")), Gen.FnRtnEntColValue(ColnEntVar, "evUsrId"))
        If JVNo Is Nothing Then Return {"0", "0", "0", "", ErrMsg}
        Return {"-1", CStr(Hdr("InsGrpID")), JVNo, "", ErrMsg}
    End Function

    ''' <summary>
    ''' UserDel "Y": deletes the pending group with its queue entry ("0" with V900 when it has no
    ''' pending lines); "N": deletes its pending lines before they are written anew.
    ''' </summary>
    Public Function FnDeleteInstLdgrEntry(ByVal UnqID As String, ByVal OprBrID As String, ByVal BusnDt As String, ByVal InsGrpID As Object, ByVal ModuleID As String, ByVal UserDel As String) As String()
        Dim Prms() As Object = {"@obr", OprBrID, "@dt", CDate(BusnDt), "@grp", InsGrpID}
        Dim Cnt As Integer = DAComCon.FnExecute(UnqID, "DELETE FROM DEP_tInstLdgr WHERE " & GrpKey & " AND Approve = 'N'", Prms)
        If UserDel = "Y" Then
            If Cnt = 0 Then Return {"0", "V900", "", "", ""}
            DAComCon.FnExecute(UnqID, "DELETE FROM DEP_tInstLdgrHdr WHERE " & GrpKey & " AND Approve = 'N'", Prms)
            DAComCon.FnExecute(UnqID, "DELETE FROM FRW_tUnAuthTxn WHERE BrID = @obr AND BusnDt = @dt AND InsGrpID = @grp", Prms)
        End If
        Return {"-1", "", "", "", ""}
    End Function

    Private Const GrpKey As String = "OprBrID = @obr AND BusnDt = @dt AND InsGrpID = @grp"

    ''' <summary>
    ''' Writes the group's pending header rows (one per account) and lines (one per grid row, in
    ''' order numbered InsGrpSlNo, and option column with an amount), in place of its earlier pending
    ''' ones; posts them when the menu needs no checker.
    ''' </summary>
    Private Function FnWrite(ByVal UnqID As String, ByVal XMLStr As String, ByVal blnUpd As Boolean) As String()
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, ErrMsg As String = ""
        Call New TTXMLMessage.clsXMLMessage().FuncGetXMLString(XMLStr, ColnEntVar, ds, ErrMsg)
        Dim Gen As New THEMEPROCBSGEN.clsTHEMEPROCBSGEN()
        Dim Hdr As DataRow = ds.Tables("DEP_tInstLdgrHdr").Rows(0)
        Dim OprBrID As String = FnOprBr(Gen, ColnEntVar, ds)
        Dim UsrID As String = Gen.FnRtnEntColValue(ColnEntVar, "evUsrId")
        Dim BusnDt As Date = CDate(Hdr("BusnDt"))
        Dim InsGrpID As Integer = CInt(Val(Hdr("InsGrpID").ToString()))
        Dim OprID As String = Hdr("OprID").ToString()
        Dim Prms() As Object = {"@obr", OprBrID, "@dt", BusnDt, "@grp", InsGrpID}
        If blnUpd AndAlso CInt(DAComCon.FnScalar(UnqID, "SELECT COUNT(*) FROM DEP_tInstLdgrHdr WHERE " & GrpKey & " AND Approve = 'N'", Prms)) = 0 Then Return {"0", "0", "0", "", ErrMsg}
        If InsGrpID = 0 Then
            InsGrpID = FnNextGrp(UnqID, OprBrID, BusnDt)
            Prms(5) = InsGrpID
        End If
        DAComCon.FnExecute(UnqID, "DELETE FROM DEP_tInstLdgr WHERE " & GrpKey & " AND Approve = 'N'", Prms)
        DAComCon.FnExecute(UnqID, "DELETE FROM DEP_tInstLdgrHdr WHERE " & GrpKey & " AND Approve = 'N'", Prms)

        Dim Optns As DataTable = DAComCon.FnGetDS(UnqID, "SELECT GLHeadName, OptnTypeID FROM SAM_tOprtnOptn WHERE OprtnID = @opr ORDER BY SeqNo", "@opr", OprID).Tables(0)
        Dim dsGrid As DataSet = New TTDeveloper.StrManip().FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)("BOXML").ToString())
        Dim dtLine As DataTable = FnLineTable()
        Dim Accts As New List(Of String)
        Dim SlNo As Integer = 0
        If dsGrid.Tables.Count > 0 Then
            For Each Row As DataRow In dsGrid.Tables(0).Rows
                If FnTxt(Row, "GrdRecStatus") = "D" Then Continue For
                SlNo += 1
                For Each Optn As DataRow In Optns.Rows
                    Dim Amt As Double = Val(FnTxt(Row, CStr(Optn("GLHeadName"))))
                    If Amt = 0 Then Continue For
                    Dim Line As DataRow = dtLine.NewRow()
                    For Indx As Integer = 0 To LineCols.GetLength(0) - 1
                        If FnTxt(Row, LineCols(Indx, 1)) <> "" Then Line(LineCols(Indx, 0)) = FnTxt(Row, LineCols(Indx, 1))
                    Next
                    For Each Pair As Object() In {({"OprBrID", OprBrID}), ({"BusnDt", BusnDt}), ({"InsGrpID", InsGrpID}), ({"InsGrpSlNo", SlNo}), ({"GLHeadName", Optn("GLHeadName")}),
                                                  ({"OptnTypeID", Optn("OptnTypeID")}), ({"TxnAmt", Amt}), ({"OprID", OprID}), ({"Approve", "N"}), ({"Reject", "N"}),
                                                  ({"SendToEdit", "N"}), ({"CrtdBy", UsrID}), ({"CrtdDt", Now}), ({"LstModBy", UsrID}), ({"LstModDt", Now})}
                        Line(CStr(Pair(0))) = Pair(1)
                    Next
                    If IsDBNull(Line("CyID")) Then Line("CyID") = Hdr("CyID")
                    If IsDBNull(Line("ValueDt")) Then Line("ValueDt") = BusnDt
                    If IsDBNull(Line("TxnID")) Then Line("TxnID") = 1
                    FnSetlmnt(UnqID, Line)
                    DAComCon.FnInsRow(UnqID, "DEP_tInstLdgr", Line)
                    Dim strAcct As String = Line("BrID") & "|" & Line("PrdID") & "|" & Line("AcctID")
                    If Not Accts.Contains(strAcct) Then Accts.Add(strAcct)
                Next
            Next
        End If
        If Accts.Count = 0 Then Return {"0", "0", "0", "", ErrMsg}
        Dim DDCID As Object = If(ds.Tables("DEP_tInstLdgrHdr").Columns.Contains("DDCID"), Hdr("DDCID"), DBNull.Value)
        For Each strAcct As String In Accts
            Dim Key() As String = strAcct.Split("|"c)
            DAComCon.FnExecute(UnqID, "INSERT INTO DEP_tInstLdgrHdr (OprBrID, BusnDt, InsGrpID, BrID, PrdID, AcctID, OprID, CyID, DDCID, Approve, Reject, SendToEdit, CrtdBy, CrtdDt, LstModBy, LstModDt) " &
                "VALUES (@obr, @dt, @grp, @br, @prd, @acct, @opr, @cy, @ddc, 'N', 'N', 'N', @usr, NOW(), @usr, NOW())",
                Prms.Concat({"@br", Key(0), "@prd", Key(1), "@acct", Key(2), "@opr", OprID, "@cy", Hdr("CyID"), "@ddc", If(DDCID.ToString() = "", Nothing, DDCID), "@usr", UsrID}).ToArray())
        Next
        Dim JVNo As String = "0"
        If New TTUnAuthorized.TTUnAuthorized().FnChkApprv(UnqID, Gen.FnRtnEntColValue(ColnEntVar, "evMnuId"))(0) = "0" Then
            JVNo = FnPost(UnqID, OprBrID, BusnDt, InsGrpID, UsrID)
        End If
        Return {"-1", CStr(InsGrpID), JVNo, "", ErrMsg}
    End Function

    ''' <summary>
    ''' Posts the pending lines of the group: a voucher number (sequence DEPJV of the branch) for
    ''' the group, a FAS transaction id (sequence FASTXN) per TxnID, both legs of each line in the
    ''' day book, the line's amount into the account's balance by its option type and its
    ''' settlement's TxnType (see db/schema.sql), the lines and header rows approved, and for a
    ''' closure the accounts closed. Returns the voucher number, Nothing when there was nothing.
    ''' </summary>
    Friend Shared Function FnPost(ByVal UnqID As String, ByVal OprBrID As String, ByVal BusnDt As Date, ByVal InsGrpID As Integer, ByVal UsrID As String) As String
        Dim Prms() As Object = {"@obr", OprBrID, "@dt", BusnDt, "@grp", InsGrpID}
        Dim Lines As DataTable = DAComCon.FnGetDS(UnqID, "SELECT l.PK_ID, l.TxnID, l.BrID, l.PrdID, l.AcctID, l.OprID, l.OptnTypeID, l.TxnAmt, l.Narration, l.SetGLHeadID, " &
            "COALESCE(NULLIF(l.GLHead, ''), s.GLHead, '') AS SetGL, COALESCE(s.TxnType, IF(l.SetGLHeadID LIKE 'T%', 'D', 'C')) AS TxnType, COALESCE(o.GLHeadID, l.GLHeadName) AS DepGL " &
            "FROM DEP_tInstLdgr l LEFT JOIN SAM_tSetlmnt s ON s.SetlmntID = l.SetGLHeadID LEFT JOIN SAM_tOprtnOptn o ON o.OprtnID = l.OprID AND o.GLHeadName = l.GLHeadName " &
            "WHERE l.OprBrID = @obr AND l.BusnDt = @dt AND l.InsGrpID = @grp AND l.Approve = 'N' ORDER BY l.InsGrpSlNo, l.PK_ID", Prms).Tables(0)
        If Lines.Rows.Count = 0 Then Return Nothing
        Dim Seq As New TTSeqCreator.DAComCon_SeqCreator()
        Dim JVNo As String = FnSeqVal(Seq.SetNextValue(UnqID, "", "DEPJV", "", OprBrID))
        Dim FASTxn As New Dictionary(Of String, String)
        Dim strRef As String = OprBrID & "|" & BusnDt.ToString("yyyy-MM-dd") & "|" & InsGrpID
        For Each Line As DataRow In Lines.Rows
            Dim strTxn As String = Line("TxnID").ToString()
            If Not FASTxn.ContainsKey(strTxn) Then FASTxn(strTxn) = FnSeqVal(Seq.SetNextValue(UnqID, "", "FASTXN", "", OprBrID))
            Dim Amt As Decimal = CDec(Line("TxnAmt"))
            Dim Sign As Decimal = If(CStr(Line("TxnType")) = "D", -1, 1)
            Dim strSet As String = FnBalnSet(CInt(Line("OptnTypeID")))
            Dim AcctPrms() As Object = {"@br", Line("BrID"), "@prd", Line("PrdID"), "@acct", Line("AcctID"), "@amt", Amt * Sign, "@dt", BusnDt}
            DAComCon.FnExecute(UnqID, "UPDATE DEP_tDepAcctMst SET " & strSet & "LstTxnDt = @dt WHERE BrID = @br AND PrdID = @prd AND AcctID = @acct", AcctPrms)
            Dim strDC As String = If(Sign < 0, "D", "C")
            FAS.clsDAL_VoucherEntry.FnDayBook(UnqID, OprBrID, BusnDt, JVNo, FASTxn(strTxn), CStr(Line("DepGL")), strDC, Amt, Line, strRef, UsrID)
            FAS.clsDAL_VoucherEntry.FnDayBook(UnqID, OprBrID, BusnDt, JVNo, FASTxn(strTxn), CStr(Line("SetGL")), If(strDC = "D", "C", "D"), Amt, Line, strRef, UsrID)
            DAComCon.FnExecute(UnqID, "UPDATE DEP_tInstLdgr SET Approve = 'Y', SendToEdit = 'N', TxnJVNo = @jv, FASTxnID = @fas, LstApprvdBy = @usr, LstApprvdDt = NOW() WHERE PK_ID = @pk",
                "@jv", JVNo, "@fas", FASTxn(strTxn), "@usr", UsrID, "@pk", Line("PK_ID"))
        Next
        DAComCon.FnExecute(UnqID, "UPDATE DEP_tInstLdgrHdr SET Approve = 'Y', Reject = 'N', SendToEdit = 'N', LstApprvdBy = @usr, LstApprvdDt = NOW() WHERE " & GrpKey,
            Prms.Concat({"@usr", UsrID}).ToArray())
        DAComCon.FnExecute(UnqID, "UPDATE DEP_tDepAcctMst a JOIN DEP_tInstLdgrHdr h ON h.BrID = a.BrID AND h.PrdID = a.PrdID AND h.AcctID = a.AcctID " &
            "JOIN SAM_tOprtnMst o ON o.OprtnID = h.OprID SET a.AcctStatus = 'C', a.ClsDt = @dt " &
            "WHERE h.OprBrID = @obr AND h.BusnDt = @dt AND h.InsGrpID = @grp AND o.OprtnType IN ('CLOSURE', 'PRECLOSURE', 'PRECLOSUREWD')", Prms)
        Return JVNo
    End Function

    ''' <summary>
    ''' The balance columns that a line of the option type changes by @amt (signed: + money in);
    ''' type 3 is interest credited to the account by the interest routine, type 9 changes none.
    ''' </summary>
    Private Shared Function FnBalnSet(ByVal OptnTypeID As Integer) As String
        Select Case OptnTypeID
            Case 1 : Return "PrinBaln = PrinBaln + @amt, "
            Case 2 : Return "IntPaid = IntPaid - @amt, IntBaln = GREATEST(IntBaln + @amt, 0), "
            Case 8 : Return "PnlColl = PnlColl + @amt, "
            Case 3 : Return "IntBaln = IntBaln + @amt, "
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' The next group id of the branch and date: sequence InsGrpID under 'OprBrID|yyyy-mm-dd',
    ''' defined from the sequence's shared row on the first group of the day.
    ''' </summary>
    Friend Shared Function FnNextGrp(ByVal UnqID As String, ByVal OprBrID As String, ByVal BusnDt As Date) As Integer
        Dim strKey As String = OprBrID & "|" & BusnDt.ToString("yyyy-MM-dd")
        Dim Seq As New TTSeqCreator.DAComCon_SeqCreator()
        If CInt(DAComCon.FnScalar(UnqID, "SELECT COUNT(*) FROM FRW_tSequence WHERE Purpose = 'InsGrpID' AND BrID = @br", "@br", strKey)) = 0 Then
            Seq.InitializeSeqProperties(UnqID, "InsGrpID", 1, 1, 999999, "", "", "", "", strKey, 0, 0)
        End If
        Return CInt(FnSeqVal(Seq.SetNextValue(UnqID, "", "InsGrpID", "", strKey)))
    End Function

    Private Shared Function FnSeqVal(ByVal SeqXML As String) As String
        Return New TTDeveloper.StrManip().FnXMLToDS(SeqXML).Tables(0).Rows(0)("Value").ToString()
    End Function

    ''' <summary>
    ''' The settlement's name, GL heads, voucher type and auto-credit flag where the line has none.
    ''' </summary>
    Private Sub FnSetlmnt(ByVal UnqID As String, ByVal Line As DataRow)
        Dim dt As DataTable = DAComCon.FnGetDS(UnqID, "SELECT SetlmntName, GLHeadIdCD, GLHead, GLHeadGrp, VchType, AutoCr FROM SAM_tSetlmnt WHERE SetlmntID = @set",
            "@set", Line("SetGLHeadID")).Tables(0)
        If dt.Rows.Count = 0 Then Return
        For Each Col As DataColumn In dt.Columns
            If IsDBNull(Line(Col.ColumnName)) Then Line(Col.ColumnName) = dt.Rows(0)(Col)
        Next
    End Sub

    Private Function FnLineTable() As DataTable
        Dim dt As New DataTable("DEP_tInstLdgr")
        For Indx As Integer = 0 To LineCols.GetLength(0) - 1
            dt.Columns.Add(LineCols(Indx, 0), GetType(Object))
        Next
        For Each strCol As String In {"OprBrID", "BusnDt", "InsGrpID", "InsGrpSlNo", "GLHeadName", "OptnTypeID", "TxnAmt", "OprID", "Approve", "Reject", "SendToEdit",
                                      "CrtdBy", "CrtdDt", "LstModBy", "LstModDt"}
            dt.Columns.Add(strCol, GetType(Object))
        Next
        Return dt
    End Function

    Private Function FnOprBr(ByVal Gen As THEMEPROCBSGEN.clsTHEMEPROCBSGEN, ByVal ColnEntVar() As Collection, ByVal ds As DataSet) As String
        Dim strBr As String = Gen.FnRtnEntColValue(ColnEntVar, "evBrId")
        Return If(strBr <> "", strBr, ds.Tables("TBLCONTROL").Rows(0)("OprBrID").ToString())
    End Function

    Private Function FnTxt(ByVal Row As DataRow, ByVal strCol As String) As String
        If Not Row.Table.Columns.Contains(strCol) OrElse IsDBNull(Row(strCol)) Then Return ""
        Return CStr(Row(strCol)).Trim()
    End Function

End Class
End Namespace
