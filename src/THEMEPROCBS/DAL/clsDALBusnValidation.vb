Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS
''' <summary>
''' Checks of the instalment ledger: the operation offered on the menu, the account fit for the
''' operation, and the settlement lines. A refusal is "0" with rows ERRORNO (message id), CTRL (the
''' field) and VALUE (the value refused).
''' </summary>
Public Class clsDALBusnValidation

    Private Shared ReadOnly ClsTypes() As String = {"CLOSURE", "PRECLOSURE", "PRECLOSUREWD"}

    ''' <summary>
    ''' "-1" when the menu offers the operation at the branch (SAM_tOprtnMnu), else "0".
    ''' </summary>
    Public Function Fn_SAM_sCHKOperation(ByVal UnqID As String, ByVal MnuID As String, ByVal OprBrID As String, ByVal OprID As String) As String()
        Dim RetArr(2) As String
        RetArr(0) = If(CInt(DAComCon.FnScalar(UnqID, "SELECT COUNT(*) FROM SAM_tOprtnMnu WHERE MnuID = @mnu AND BrID IN (@br, '*') AND OprtnID = @opr",
            "@mnu", MnuID, "@br", OprBrID, "@opr", OprID)) > 0, "-1", "0")
        RetArr(1) = TTXMLMessage.clsXMLMessage.EmptyMsg
        Return RetArr
    End Function

    ''' <summary>
    ''' The account checks of FnValdAcct for a closure as of BusnDt: "-1" with "" in (1) when the
    ''' account may be closed.
    ''' </summary>
    Public Function Fn_SAM_sValdnAcctStatus_Clsr(ByVal UnqID As String, ByVal OprID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String,
                                                 ByVal BusnDt As String, ByVal MnuID As String, ByVal OprBrID As String) As String()
        Return FnValdAcct(UnqID, OprID, BrID, PrdID, AcctID, BusnDt)
    End Function

    ''' <summary>
    ''' Each settlement line of the grid (rows marked deleted aside): its account fits the line's
    ''' operation (FnValdAcct); a line the user entered has an amount above 0 (V909) and a known
    ''' settlement (V910); a cheque or draft settlement (group CLG) an instrument number (V911); a
    ''' transfer (group TRF) the account transferred to (V912).
    ''' </summary>
    Public Function Fn_SAM_sBusnsValdn(ByVal UnqID As String, ByVal BOXML As String, ByVal MnuID As String, ByVal OprBrID As String) As String()
        Dim dtErr As DataTable = FnErrTable()
        Dim ds As DataSet = New TTDeveloper.StrManip().FnXMLToDS(BOXML)
        If ds.Tables.Count > 0 Then
            For Each Row As DataRow In ds.Tables(0).Rows
                If FnTxt(Row, "GrdRecStatus") = "D" Then Continue For
                Dim Acct() As String = FnValdAcct(UnqID, FnTxt(Row, "OprID"), FnTxt(Row, "BrID"), FnTxt(Row, "PrdID"), FnTxt(Row, "AcctID"), Nothing)
                If Acct(0) <> "-1" Then
                    dtErr.Merge(New TTDeveloper.StrManip().FnXMLToDS(Acct(1)).Tables(0))
                    Continue For
                End If
                If FnTxt(Row, "Purpose") = "Auto" Then Continue For
                If Val(FnTxt(Row, "TxnAmount")) <= 0 Then dtErr.Rows.Add("V909", "TxnAmount", FnTxt(Row, "TxnAmount"))
                Dim Grp As Object = DAComCon.FnScalar(UnqID, "SELECT COALESCE(GLHeadGrp, '') FROM SAM_tSetlmnt WHERE SetlmntID = @set", "@set", FnTxt(Row, "Option"))
                If Grp Is Nothing Then
                    dtErr.Rows.Add("V910", "Option", FnTxt(Row, "Option"))
                ElseIf CStr(Grp) = "CLG" AndAlso FnTxt(Row, "TxnChqNo") = "" Then
                    dtErr.Rows.Add("V911", "TxnChqNo", FnTxt(Row, "Option"))
                ElseIf CStr(Grp) = "TRF" AndAlso FnTxt(Row, "TxnACNo") = "" Then
                    dtErr.Rows.Add("V912", "TxnACNo", FnTxt(Row, "Option"))
                End If
            Next
        End If
        Return FnResult(dtErr, "")
    End Function

    ''' <summary>
    ''' The account fits operation OprID: it exists (V002), is open (V903), is of the operation's
    ''' product (V904), is authorised unless the operation is its opening deposit (V901), and has no
    ''' opening deposit yet for an opening (V905). With BusnDt, for a closure: CLOSURE needs the
    ''' deposit matured by then (V906), PRECLOSURE and PRECLOSUREWD not yet (V907), and no lien
    ''' (V908). "-1" with the deposit to pay in (1) (InstallAmt, else DepAmt) for OPENING and
    ''' RECEIPTS, "" for others; "0" with the first refusal.
    ''' </summary>
    Friend Shared Function FnValdAcct(ByVal UnqID As String, ByVal OprID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String,
                                      ByVal BusnDt As String) As String()
        Dim dtErr As DataTable = FnErrTable()
        Dim Oprtn As DataTable = DAComCon.FnGetDS(UnqID, "SELECT OprtnType, COALESCE(PrdID, '') AS PrdID FROM SAM_tOprtnMst WHERE OprtnID = @opr", "@opr", OprID).Tables(0)
        Dim strType As String = If(Oprtn.Rows.Count > 0, UCase(CStr(Oprtn.Rows(0)("OprtnType"))), "")
        Dim Acct As DataTable = DAComCon.FnGetDS(UnqID, "SELECT Approve, AcctStatus, PrinBaln, MatDt, COALESCE(InstallAmt, 0) AS InstallAmt, COALESCE(DepAmt, 0) AS DepAmt " &
            "FROM DEP_tDepAcctMst WHERE BrID = @br AND PrdID = @prd AND AcctID = @acct", "@br", BrID, "@prd", PrdID, "@acct", AcctID).Tables(0)
        Dim strAmt As String = ""
        If Acct.Rows.Count = 0 Then
            dtErr.Rows.Add("V002", "AcctID", AcctID)
        ElseIf CStr(Acct.Rows(0)("AcctStatus")) = "C" Then
            dtErr.Rows.Add("V903", "AcctID", AcctID)
        ElseIf Oprtn.Rows.Count = 0 OrElse (CStr(Oprtn.Rows(0)("PrdID")) <> "" AndAlso CStr(Oprtn.Rows(0)("PrdID")) <> PrdID) Then
            dtErr.Rows.Add("V904", "OprID", OprID)
        ElseIf strType <> "OPENING" AndAlso Acct.Rows(0)("Approve").ToString() <> "Y" Then
            dtErr.Rows.Add("V901", "AcctID", AcctID)
        ElseIf strType = "OPENING" AndAlso CDbl(Acct.Rows(0)("PrinBaln")) > 0 Then
            dtErr.Rows.Add("V905", "AcctID", AcctID)
        ElseIf BusnDt IsNot Nothing AndAlso ClsTypes.Contains(strType) Then
            Dim blnMatured As Boolean = Not IsDBNull(Acct.Rows(0)("MatDt")) AndAlso CDate(BusnDt) >= CDate(Acct.Rows(0)("MatDt"))
            If strType = "CLOSURE" AndAlso Not blnMatured Then
                dtErr.Rows.Add("V906", "AcctID", AcctID)
            ElseIf strType <> "CLOSURE" AndAlso blnMatured Then
                dtErr.Rows.Add("V907", "AcctID", AcctID)
            ElseIf FnHasLien(UnqID, BrID, PrdID, AcctID) = "Y" Then
                dtErr.Rows.Add("V908", "AcctID", AcctID)
            End If
        End If
        If dtErr.Rows.Count = 0 AndAlso (strType = "OPENING" OrElse strType = "RECEIPTS") Then
            Dim Amt As Double = If(CDbl(Acct.Rows(0)("InstallAmt")) > 0, CDbl(Acct.Rows(0)("InstallAmt")), CDbl(Acct.Rows(0)("DepAmt")))
            strAmt = If(Amt > 0, DALAppropriation.clsDALAppropriation.FnAmt(Amt), "")
        End If
        Return FnResult(dtErr, strAmt)
    End Function

    ''' <summary>
    ''' "Y" when the account is marked as lien for another (an open row of SAM_tLienRefDet, the
    ''' table of the lien-marking screen), else "N".
    ''' </summary>
    Friend Shared Function FnHasLien(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As String
        Return If(CInt(DAComCon.FnScalar(UnqID, "SELECT COUNT(*) FROM SAM_tLienRefDet WHERE BrID = @br AND PrdID = @prd AND AcctID = @acct AND LienCancDt IS NULL",
            "@br", BrID, "@prd", PrdID, "@acct", AcctID)) > 0, "Y", "N")
    End Function

    Private Shared Function FnErrTable() As DataTable
        Dim dt As New DataTable("Table")
        For Each strCol As String In {"ERRORNO", "CTRL", "VALUE"}
            dt.Columns.Add(strCol)
        Next
        Return dt
    End Function

    Private Shared Function FnResult(ByVal dtErr As DataTable, ByVal strOK As String) As String()
        Dim RetArr(2) As String
        If dtErr.Rows.Count = 0 Then
            RetArr(0) = "-1"
            RetArr(1) = strOK
        Else
            Dim ds As New DataSet()
            ds.Tables.Add(dtErr)
            RetArr(0) = "0"
            RetArr(1) = DAComCon.FnRtnXML(ds)
        End If
        Return RetArr
    End Function

    Private Shared Function FnTxt(ByVal Row As DataRow, ByVal strCol As String) As String
        If Not Row.Table.Columns.Contains(strCol) OrElse IsDBNull(Row(strCol)) Then Return ""
        Return CStr(Row(strCol)).Trim()
    End Function

End Class
End Namespace
