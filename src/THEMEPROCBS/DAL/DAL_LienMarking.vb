Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS.DEP_DAL
''' <summary>
''' Liens on an account (SAM_tLienRefDet, key BrID, PrdID, AcctID, one row a LienID): each marks an
''' amount of the account against a lien account and is released by its cancel date. The screen's
''' group (SAM_tScrGroup) names the module of the account: DEP a deposit (DEP_tDepAcctMst) or SHR a
''' share account (CUS_tShrAcctMst), each pledged for a loan (LON_tInstEnt); LON and INT a loan
''' secured by a deposit. A change first copies the account's rows as they stood into
''' SAM_tLienRefDet_H under one new HistID. Rows read back carry the lien fields, GrdRecStatus "U"
''' and, in tables Table1 and Table2 row for row, the deposit side (DepAmt, MatDt) and the loan
''' side (LnAmt, ExpiryDt).
''' </summary>
Public Class DAL_LienMarking

    Public Property ScrXmlSchema() As String

    Private Const LienKey As String = "BrID = @br AND PrdID = @prd AND AcctID = @acct"

    ''' <summary>
    ''' The module of the screen: DEP, SHR, LON or INT ("" for a screen without one).
    ''' </summary>
    Public Function FnFetchGroupID(ByVal UnqID As String, ByVal ScrID As String) As String
        Return CStr(If(DAComCon.FnScalar(UnqID, "SELECT GroupID FROM SAM_tScrGroup WHERE ScrID = @scr", "@scr", ScrID), ""))
    End Function

    ''' <summary>
    ''' BrName, Prddesc and AccountName (the holder) of the group's account; "" for what is unknown.
    ''' </summary>
    Public Function FnGetDesc(ByVal UnqID As String, ByVal GroupID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As String()
        Return FnDesc(UnqID, FnNameSql(FnAcctTbl(GroupID)), BrID, PrdID, AcctID)
    End Function

    ''' <summary>
    ''' The same for a lien account, found among deposits, loans and share accounts.
    ''' </summary>
    Public Function FnGetLienDesc(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As String()
        Return FnDesc(UnqID, "COALESCE(" & FnNameSql("DEP_tDepAcctMst") & ", " & FnNameSql("LON_tInstEnt") & ", " & FnNameSql("CUS_tShrAcctMst") & ")", BrID, PrdID, AcctID)
    End Function

    ''' <summary>
    ''' The group's account: "-1" when it is not found (a deposit must be approved), else "1" with
    ''' DepAmt and MatDt (a share account its ShrAmt; a loan its LnAmt and ExpiryDt).
    ''' </summary>
    Public Function FnFetchDepAmt(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String, ByVal GroupID As String) As String()
        Return FnAmt(UnqID, FnAcctTbl(GroupID), BrID, PrdID, AcctID)
    End Function

    ''' <summary>
    ''' The lien account as a loan: "-1" when there is none, else "1" with LnAmt and ExpiryDt.
    ''' </summary>
    Public Function FnFetchLonAmt(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String, ByVal GroupID As String) As String()
        Return FnAmt(UnqID, "LON_tInstEnt", BrID, PrdID, AcctID)
    End Function

    ''' <summary>
    ''' The lien account as an approved deposit: "-1" when there is none, else "1" with DepAmt, MatDt.
    ''' </summary>
    Public Function FnFetchLienDepAmt(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String, ByVal GroupID As String) As String()
        Return FnAmt(UnqID, "DEP_tDepAcctMst", BrID, PrdID, AcctID)
    End Function

    ''' <summary>
    ''' The account's liens (Table) with their deposit (Table1) and loan (Table2) sides; "0" when
    ''' there are none.
    ''' </summary>
    Public Function FnDEP_sLienDet_Sel(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String, ByVal GroupID As String) As String()
        Return FnSel(UnqID, "SAM_tLienRefDet", "l.BrID = @br AND l.PrdID = @prd AND l.AcctID = @acct", GroupID, "@br", BrID, "@prd", PrdID, "@acct", AcctID)
    End Function

    ''' <summary>
    ''' The liens of history version HduKey, in the same three tables.
    ''' </summary>
    Public Function FnDEP_sLienDet_Sel_H(ByVal UnqID As String, ByVal HduKey As String, ByVal GroupID As String) As String()
        Return FnSel(UnqID, "SAM_tLienRefDet_H", "l.HistID = @pk", GroupID, "@pk", If(IsNumeric(HduKey), HduKey, Nothing))
    End Function

    ''' <summary>
    ''' SendToEdit, LstModBy and LstModDt of the account's liens (a pending row first, else the last
    ''' changed); "1" found, else "0".
    ''' </summary>
    Public Function FnFetchRecStat(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String, ByVal GroupID As String) As String()
        Dim RetArr() As String = DEPOSITS_DAL.DAL_DepAcctCreation.FnRtn(DAComCon.FnGetDS(UnqID, "SELECT SendToEdit, LstModBy, LstModDt FROM SAM_tLienRefDet WHERE " & LienKey &
            " ORDER BY SendToEdit = 'Y' DESC, COALESCE(LstModDt, CrtdDt) DESC LIMIT 1", FnKeyPrms(BrID, PrdID, AcctID)))
        If RetArr(0) = "-1" Then RetArr(0) = "1"
        Return RetArr
    End Function

    ''' <summary>
    ''' "-1" with the id of the menu's queue entry for the key, as plain text; else "0".
    ''' </summary>
    Public Function FnGetUnAuthorizedId(ByVal UnqID As String, ByVal MnuID As String, ByVal ScrMVal As String) As String()
        Dim RetArr(2) As String
        Dim ID As Object = DAComCon.FnScalar(UnqID, "SELECT UnAuthID FROM FRW_tUnAuth WHERE MnuID = @mnu AND ScrMVal = @key", "@mnu", MnuID, "@key", ScrMVal)
        RetArr(0) = If(ID Is Nothing, "0", "-1")
        RetArr(1) = If(ID Is Nothing, "", CStr(ID))
        Return RetArr
    End Function

    ''' <summary>
    ''' "-1" when none of the account's liens was ever approved.
    ''' </summary>
    Public Function FnLienAppChk(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String, ByVal GroupID As String) As String
        Return If(DAComCon.FnScalar(UnqID, "SELECT 1 FROM SAM_tLienRefDet WHERE " & LienKey & " AND Approve = 'Y' LIMIT 1", FnKeyPrms(BrID, PrdID, AcctID)) Is Nothing, "-1", "0")
    End Function

    ''' <summary>
    ''' "-1" when a change of the account's liens waits for a checker (SendToEdit Y).
    ''' </summary>
    Public Function FnLienseditChk(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String, ByVal GroupID As String) As String
        Return If(DAComCon.FnScalar(UnqID, "SELECT 1 FROM SAM_tLienRefDet WHERE " & LienKey & " AND SendToEdit = 'Y' LIMIT 1", FnKeyPrms(BrID, PrdID, AcctID)) Is Nothing, "0", "-1")
    End Function

    ''' <summary>
    ''' Deletes the account's liens; "0" with V017 when there were none.
    ''' </summary>
    Public Function FnDelLien(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String, ByVal GroupID As String, ByVal Lang As String) As String()
        Return FnResult(DAComCon.FnExecute(UnqID, "DELETE FROM SAM_tLienRefDet WHERE " & LienKey, FnKeyPrms(BrID, PrdID, AcctID)), TTXMLMessage.clsXMLMessage.EmptyMsg, Lang)
    End Function

    ''' <summary>
    ''' Writes the grid of XMLStr (TBLCONTROL.GrdLienDetails_GrdXml, rows with the account key,
    ''' LienID and approval columns): a new lien is inserted as it comes while none of the account's
    ''' liens is approved (else it waits in the queued change); a stored one gets only the mark that
    ''' a change of it waits (SendToEdit, LstModBy/Dt from CrtdBy/Dt), its fields and Approve
    ''' staying until the change is approved. (1) is the XML's message block.
    ''' </summary>
    Public Function FnDEP_sLienDet_Ins(ByVal UnqID As String, ByVal XMLStr As String, ByVal AllowOverride As Boolean, ByVal GroupID As String) As String()
        Dim strMsg As String = "", strLang As String = ""
        Dim Cnt As Integer = 0
        Dim dt As DataTable = FnGrid(XMLStr, strMsg, "", strLang)
        Dim blnApproved As Boolean = dt.Rows.Count > 0 AndAlso FnLienAppChk(UnqID, dt.Rows(0)("BrID"), dt.Rows(0)("PrdID"), dt.Rows(0)("AcctID"), GroupID) <> "-1"
        For Each Row As DataRow In dt.Rows
            If FnExists(UnqID, Row) Then
                Cnt += DAComCon.FnUpdRow(UnqID, "SAM_tLienRefDet", DEPOSITS_DAL.DAL_ChgAcctStat.FnRow(New Dictionary(Of String, Object) From {{"BrID", Row("BrID")},
                    {"PrdID", Row("PrdID")}, {"AcctID", Row("AcctID")}, {"LienID", Row("LienID")}, {"SendToEdit", Row("SendToEdit")},
                    {"LstModBy", Row("CrtdBy")}, {"LstModDt", Row("CrtdDt")}}), "BrID", "PrdID", "AcctID", "LienID")
            ElseIf Not blnApproved Then
                Cnt += DAComCon.FnInsRow(UnqID, "SAM_tLienRefDet", Row)
            End If
        Next
        Return FnResult(Cnt, strMsg, strLang)
    End Function

    ''' <summary>
    ''' Updates the grid's liens by LienID, by the XML's evOprtnTag. R: the change is rejected (Reject,
    ''' SendToEdit as given; Approve stays, so a lien never approved stays N). MC (no checker) and A:
    ''' the rows as they stood go to history, then each stored lien gets the grid's fields (its CrtdBy/Dt kept)
    ''' and a new one (GrdRecStatus NI) is inserted; A approves them (Approve Y, Reject N, SendToEdit N with the
    ''' queue's LstApprvdBy/Dt). (1) is the XML's message block.
    ''' </summary>
    Public Function FnDEP_sLienDet_Upd(ByVal UnqID As String, ByVal XMLStr As String, ByVal AllowOverride As Boolean, ByVal GroupID As String) As String()
        Dim strMsg As String = "", strLang As String = "", strOprtn As String = ""
        Dim dt As DataTable = FnGrid(XMLStr, strMsg, strOprtn, strLang)
        Dim Cnt As Integer = 0
        If strOprtn = "R" Then
            For Each Row As DataRow In dt.Rows
                Cnt += DAComCon.FnUpdRow(UnqID, "SAM_tLienRefDet", DEPOSITS_DAL.DAL_ChgAcctStat.FnRow(New Dictionary(Of String, Object) From {{"BrID", Row("BrID")},
                    {"PrdID", Row("PrdID")}, {"AcctID", Row("AcctID")}, {"LienID", Row("LienID")}, {"Reject", Row("Reject")}, {"SendToEdit", Row("SendToEdit")}}),
                    "BrID", "PrdID", "AcctID", "LienID")
            Next
            Return FnResult(Cnt, strMsg, strLang)
        End If
        If strOprtn = "A" Then
            For Each strCol As String In {"Approve", "Reject", "SendToEdit"}
                If Not dt.Columns.Contains(strCol) Then dt.Columns.Add(strCol)
            Next
            For Each Row As DataRow In dt.Rows
                Row("Approve") = "Y" : Row("Reject") = "N" : Row("SendToEdit") = "N"
            Next
        End If
        If dt.Rows.Count > 0 Then
            Dim HistID As Object = DAComCon.FnScalar(UnqID, "SELECT COALESCE(MAX(HistID), 0) + 1 FROM SAM_tLienRefDet_H")
            DAComCon.FnExecute(UnqID, "INSERT INTO SAM_tLienRefDet_H SELECT @h, t.* FROM SAM_tLienRefDet t WHERE " & LienKey,
                               FnKeyPrms(dt.Rows(0)("BrID"), dt.Rows(0)("PrdID"), dt.Rows(0)("AcctID")).Concat({"@h", HistID}).ToArray())
        End If
        Dim dtUpd As DataTable = dt.Copy()
        For Each strCol As String In {"CrtdBy", "CrtdDt"}
            If dtUpd.Columns.Contains(strCol) Then dtUpd.Columns.Remove(strCol)
        Next
        For Indx As Integer = 0 To dt.Rows.Count - 1
            If dt.Rows(Indx)("GrdRecStatus").ToString() <> "NI" AndAlso FnExists(UnqID, dt.Rows(Indx)) Then
                Cnt += DAComCon.FnUpdRow(UnqID, "SAM_tLienRefDet", dtUpd.Rows(Indx), "BrID", "PrdID", "AcctID", "LienID")
            Else
                Cnt += DAComCon.FnInsRow(UnqID, "SAM_tLienRefDet", dt.Rows(Indx))
            End If
        Next
        Return FnResult(Cnt, strMsg, strLang)
    End Function

    ' ---- helpers ----

    ''' <summary>
    ''' The account table of the group: loans for LON and INT, share accounts for SHR, else deposits.
    ''' </summary>
    Private Function FnAcctTbl(ByVal GroupID As String) As String
        Select Case GroupID
            Case "LON", "INT" : Return "LON_tInstEnt"
            Case "SHR" : Return "CUS_tShrAcctMst"
            Case Else : Return "DEP_tDepAcctMst"
        End Select
    End Function

    ''' <summary>
    ''' The holder's name of the account @br, @prd, @acct of the table, as a subquery.
    ''' </summary>
    Private Function FnNameSql(ByVal strTable As String) As String
        If strTable = "DEP_tDepAcctMst" Then Return "(SELECT ApplntLName FROM DEP_tDepAcctMst WHERE " & LienKey & ")"
        Return "(SELECT c.ApplntLName FROM " & strTable & " s JOIN CUS_tCusMst c ON c.CusID = s.CusID WHERE s.BrID = @br AND s.PrdID = @prd AND s.AcctID = @acct)"
    End Function

    Private Function FnDesc(ByVal UnqID As String, ByVal strNameSql As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As String()
        Return DEPOSITS_DAL.DAL_DepAcctCreation.FnRtn(DAComCon.FnGetDS(UnqID, "SELECT (SELECT BrName FROM SAM_tBranchMst WHERE BrID = @br) AS BrName, " &
            "(SELECT PrdDesc FROM SAM_tProductMst WHERE PrdID = @prd) AS Prddesc, " & strNameSql & " AS AccountName", FnKeyPrms(BrID, PrdID, AcctID)))
    End Function

    ''' <summary>
    ''' The amount and date of an account of the table as columns strAmt and strDt: deposits DepAmt
    ''' and MatDt, loans LnAmt and ExpiryDt, share accounts ShrAmt (no date).
    ''' </summary>
    Private Function FnAmtCols(ByVal strTable As String, ByVal strAlias As String, ByVal strAmt As String, ByVal strDt As String) As String
        Select Case strTable
            Case "LON_tInstEnt" : Return strAlias & ".LnAmt AS " & strAmt & ", " & strAlias & ".ExpiryDt AS " & strDt
            Case "CUS_tShrAcctMst" : Return strAlias & ".ShrAmt AS " & strAmt & ", NULL AS " & strDt
            Case Else : Return strAlias & ".DepAmt AS " & strAmt & ", " & strAlias & ".MatDt AS " & strDt
        End Select
    End Function

    Private Function FnAmt(ByVal UnqID As String, ByVal strTable As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As String()
        Dim blnLoan As Boolean = strTable = "LON_tInstEnt"
        Dim RetArr() As String = DEPOSITS_DAL.DAL_DepAcctCreation.FnRtn(DAComCon.FnGetDS(UnqID, "SELECT " & FnAmtCols(strTable, "a", If(blnLoan, "LnAmt", "DepAmt"),
            If(blnLoan, "ExpiryDt", "MatDt")) & " FROM " & strTable & " a WHERE a.BrID = @br AND a.PrdID = @prd AND a.AcctID = @acct" &
            If(strTable = "DEP_tDepAcctMst", " AND a.Approve = 'Y'", ""), FnKeyPrms(BrID, PrdID, AcctID)))
        RetArr(0) = If(RetArr(0) = "-1", "1", "-1")
        Return RetArr
    End Function

    ''' <summary>
    ''' Table, Table1 and Table2 of the liens of strTable WHERE strWhere, row for row in LienID order:
    ''' for a deposit or share account its own amounts and the lien (loan) account's; for a loan the
    ''' lien (deposit) account's and its own.
    ''' </summary>
    Private Function FnSel(ByVal UnqID As String, ByVal strTable As String, ByVal strWhere As String, ByVal GroupID As String, ByVal ParamArray Prms() As Object) As String()
        Dim strMain As String = FnAcctTbl(GroupID)
        Dim blnLoan As Boolean = strMain = "LON_tInstEnt"
        Dim strOn As String = " m ON m.BrID = l.BrID AND m.PrdID = l.PrdID AND m.AcctID = l.AcctID"
        Dim strLienOn As String = " n ON n.BrID = l.LienBrID AND n.PrdID = l.LienPrdID AND n.AcctID = l.LienAcctID"
        Dim strFrom As String = " FROM " & strTable & " l LEFT JOIN "
        Dim strOrder As String = " WHERE " & strWhere & " ORDER BY CAST(l.LienID AS UNSIGNED), l.LienID"
        Dim strDep As String = If(blnLoan, FnAmtCols("DEP_tDepAcctMst", "n", "DepAmt", "MatDt") & strFrom & "DEP_tDepAcctMst" & strLienOn,
                                  FnAmtCols(strMain, "m", "DepAmt", "MatDt") & strFrom & strMain & strOn)
        Dim strLon As String = If(blnLoan, FnAmtCols(strMain, "m", "LnAmt", "ExpiryDt") & strFrom & strMain & strOn,
                                  FnAmtCols("LON_tInstEnt", "n", "LnAmt", "ExpiryDt") & strFrom & "LON_tInstEnt" & strLienOn)
        Dim ds As DataSet = DAComCon.FnGetDS(UnqID, "SELECT l.LienID, l.LienBrID, l.LienPrdID, l.LienAcctID, l.LienAmt, l.LienMrkDt, l.LienCancDt, 'U' AS GrdRecStatus FROM " &
            strTable & " l" & strOrder & "; SELECT " & strDep & strOrder & "; SELECT " & strLon & strOrder, Prms)
        Return DEPOSITS_DAL.DAL_DepAcctCreation.FnRtn(ds)
    End Function

    ''' <summary>
    ''' The grid of the screen XML, with the XML's message block, evOprtnTag and language.
    ''' </summary>
    Private Function FnGrid(ByVal XMLStr As String, ByRef strMsg As String, ByRef strOprtn As String, ByRef strLang As String) As DataTable
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing
        Call New TTXMLMessage.clsXMLMessage().FuncGetXMLString(XMLStr, ColnEntVar, ds, strMsg, ScrXmlSchema)
        Dim objGen As New THEMEPROCBSGEN.clsTHEMEPROCBSGEN
        strOprtn = objGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
        strLang = objGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
        Dim dsGrd As DataSet = New TTDeveloper.StrManip().FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)("GrdLienDetails_GrdXml").ToString())
        Return If(dsGrd.Tables.Count > 0, dsGrd.Tables(0), New DataTable())
    End Function

    Private Function FnExists(ByVal UnqID As String, ByVal Row As DataRow) As Boolean
        Return DAComCon.FnScalar(UnqID, "SELECT 1 FROM SAM_tLienRefDet WHERE " & LienKey & " AND LienID = @id",
                                 FnKeyPrms(Row("BrID"), Row("PrdID"), Row("AcctID")).Concat({"@id", Row("LienID")}).ToArray()) IsNot Nothing
    End Function

    Private Function FnKeyPrms(ByVal BrID As Object, ByVal PrdID As Object, ByVal AcctID As Object) As Object()
        Return {"@br", BrID, "@prd", PrdID, "@acct", AcctID}
    End Function

    Private Function FnResult(ByVal Cnt As Integer, ByVal strMsg As String, ByVal Lang As String) As String()
        Dim RetArr(2) As String
        RetArr(0) = If(Cnt > 0, "-1", "0")
        RetArr(1) = If(strMsg = "", TTXMLMessage.clsXMLMessage.EmptyMsg, strMsg)
        If Cnt = 0 Then RetArr(1) = New TTXMLMessage.clsXMLMessage().FuncAppendMessage(RetArr(1), "V017", "VALIDATION", New TTDeveloper.StrManip().FNReadResource("V017", Lang, "MSG"))
        Return RetArr
    End Function

End Class
End Namespace
