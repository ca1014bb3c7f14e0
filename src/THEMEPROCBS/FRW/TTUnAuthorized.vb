Namespace THEMEPROCBSFRW.FRW.TTUnAuthorized
''' <summary>
''' The maker-checker queue. Screen entries live in FRW_tUnAuth, one a menu and record key
''' (Status P pending, R rejected); ledger transactions live in FRW_tUnAuthTxn, keyed by the
''' HeaderDetail row of the screen (ScrID, BrID, BusnDt, InsGrpID). Every member runs on the
''' connection and transaction registered under the unique id it is given. Entries are looked up
''' by menu and key alone, whatever branch the caller passes.
''' </summary>
Public Class TTUnAuthorized

    Private Const SelUnAuth As String = "SELECT ScrXML, UnAuthID, MnuID, ScrMVal, BrID, DispVal, Status, CrtdBy, CrtdDt, LstModBy, LstModDt FROM FRW_tUnAuth "

    ''' <summary>
    ''' "0" when the menu needs no checker, "-1" when it does. The row of the menu decides, else the
    ''' row '*'; with neither a checker is needed.
    ''' </summary>
    Public Function FnChkApprv(ByVal UnqID As String, ByVal MnuID As String) As String()
        Dim RetArr(2) As String
        Dim AuthReq As Object = DAComCon.FnScalar(UnqID, "SELECT AuthReq FROM FRW_tMenuAuth WHERE MnuID IN (@mnu, '*') ORDER BY MnuID = '*' LIMIT 1", "@mnu", MnuID)
        RetArr(0) = If(AuthReq IsNot Nothing AndAlso CStr(AuthReq) = "N", "0", "-1")
        RetArr(1) = TTXMLMessage.clsXMLMessage.EmptyMsg
        Return RetArr
    End Function

    ''' <summary>
    ''' Queues the record; "0" when the menu already holds an entry for the key.
    ''' </summary>
    Public Function FnInsertUnAuth(ByVal UnqID As String, ByVal MnuID As String, ByVal ScrMVal As String, ByVal BrID As String, ByVal DispVal As String, ByVal UsrID As String, ByVal DtTime As String, ByVal XMLStr As String) As String()
        Dim Cnt As Integer = DAComCon.FnExecute(UnqID, "INSERT INTO FRW_tUnAuth (MnuID, ScrMVal, BrID, DispVal, ScrXML, Status, CrtdBy, CrtdDt) " &
            "SELECT @mnu, @key, @br, @disp, @xml, 'P', @usr, @dt FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM FRW_tUnAuth WHERE MnuID = @mnu AND ScrMVal = @key)",
            "@mnu", MnuID, "@key", ScrMVal, "@br", BrID, "@disp", DispVal, "@xml", XMLStr, "@usr", UsrID, "@dt", DtTime)
        Return FnResult(Cnt > 0)
    End Function

    ''' <summary>
    ''' Rewrites the pending entry and makes it pending again after a reject; queues the record when
    ''' there is no entry (a change on a menu without a checker, which is approved at once).
    ''' </summary>
    Public Function FnUpdateUnAuth(ByVal UnqID As String, ByVal MnuID As String, ByVal ScrMVal As String, ByVal BrID As String, ByVal DispVal As String, ByVal XMLStr As String, ByVal UsrID As String, ByVal DtTime As String) As String()
        Dim Cnt As Integer = DAComCon.FnExecute(UnqID, "UPDATE FRW_tUnAuth SET DispVal = @disp, ScrXML = @xml, Status = 'P', LstModBy = @usr, LstModDt = @dt WHERE MnuID = @mnu AND ScrMVal = @key",
            "@mnu", MnuID, "@key", ScrMVal, "@disp", DispVal, "@xml", XMLStr, "@usr", UsrID, "@dt", DtTime)
        If Cnt = 0 Then Return FnInsertUnAuth(UnqID, MnuID, ScrMVal, BrID, DispVal, UsrID, DtTime, XMLStr)
        Return FnResult(Cnt > 0)
    End Function

    ''' <summary>
    ''' "-1" with the entry (its first cell the stored XML), "0" when there is none, and "6" while
    ''' another request holds it locked for approval or change.
    ''' </summary>
    Public Function FnFetchFrmUnAuth(ByVal UnqID As String, ByVal MnuID As String, ByVal ScrMVal As String, ByVal BrID As String) As String()
        Try
            Return DAComCon.FnRtnArr(DAComCon.FnGetDS(UnqID, SelUnAuth & "WHERE MnuID = @mnu AND ScrMVal = @key LOCK IN SHARE MODE NOWAIT", "@mnu", MnuID, "@key", ScrMVal))
        Catch ex As MySqlException When ex.ErrorCode = MySqlErrorCode.LockWaitTimeout OrElse ex.Number = 3572
            Dim RetArr(2) As String
            RetArr(0) = "6"
            RetArr(1) = TTXMLMessage.clsXMLMessage.EmptyMsg
            Return RetArr
        End Try
    End Function

    ''' <summary>
    ''' The entry whose id the UI selected; "0" when none is selected ("-1") or found.
    ''' </summary>
    Public Function FnGETUnAuth(ByVal UnqID As String, ByVal PKID As String) As String()
        Return DAComCon.FnRtnArr(DAComCon.FnGetDS(UnqID, SelUnAuth & "WHERE UnAuthID = @id", "@id", FnID(PKID)))
    End Function

    ''' <summary>
    ''' Locks the entry for the caller's transaction. "1" with ScrXML, LstApprvdBy and LstApprvdDt
    ''' when it may be applied; "2" no entry, "3" the approver made it, "4" it was rejected. The
    ''' entry stays until FnDeleteUnAuth.
    ''' </summary>
    Public Function FnApprove(ByVal UnqID As String, ByVal MnuID As String, ByVal ScrMVal As String, ByVal BrID As String, ByVal ApprvBy As String, ByVal DtTime As String) As String()
        Dim ds As DataSet = DAComCon.FnGetDS(UnqID, "SELECT ScrXML, @by AS LstApprvdBy, @dt AS LstApprvdDt, Status, COALESCE(LstModBy, CrtdBy) AS Maker FROM FRW_tUnAuth " &
            "WHERE MnuID = @mnu AND ScrMVal = @key FOR UPDATE", "@mnu", MnuID, "@key", ScrMVal, "@by", ApprvBy, "@dt", DtTime)
        Return FnApprCode(ds, ApprvBy)
    End Function

    Public Function FnReject(ByVal UnqID As String, ByVal MnuID As String, ByVal ScrMVal As String, ByVal BrID As String) As String()
        Return FnResult(DAComCon.FnExecute(UnqID, "UPDATE FRW_tUnAuth SET Status = 'R' WHERE MnuID = @mnu AND ScrMVal = @key AND Status <> 'R'", "@mnu", MnuID, "@key", ScrMVal) > 0)
    End Function

    Public Function FnDeleteUnAuth(ByVal UnqID As String, ByVal MnuID As String, ByVal ScrMVal As String, ByVal BrID As String) As String()
        Return FnResult(DAComCon.FnExecute(UnqID, "DELETE FROM FRW_tUnAuth WHERE MnuID = @mnu AND ScrMVal = @key", "@mnu", MnuID, "@key", ScrMVal) > 0)
    End Function

    ''' <summary>
    ''' Removes every entry of the menu and key; "-1" also when there was none.
    ''' </summary>
    Public Function FnDelUnAuthRecs(ByVal UnqID As String, ByVal MnuID As String, ByVal ScrMVal As String, ByVal Lang As String) As String()
        DAComCon.FnExecute(UnqID, "DELETE FROM FRW_tUnAuth WHERE MnuID = @mnu AND ScrMVal = @key", "@mnu", MnuID, "@key", ScrMVal)
        Return FnResult(True)
    End Function

    Public Sub FuncInitComp()
    End Sub

    ''' <summary>
    ''' FnChkApprv for the screen named by the header's ScrID.
    ''' </summary>
    Public Function FnChkApprvTXN(ByVal UnqID As String, ByVal HdrXML As String) As String()
        Return FnChkApprv(UnqID, CStr(FnHdr(HdrXML)("ScrID")))
    End Function

    Public Function FnInsertUnauthTxn(ByVal UnqID As String, ByVal HdrXML As String) As String()
        Dim Hdr As DataRow = FnHdr(HdrXML)
        Dim Cnt As Integer = DAComCon.FnExecute(UnqID, "INSERT INTO FRW_tUnAuthTxn (ScrID, OprtnID, SetlmntID, BrID, UIMapID, InsGrpID, BusnDt, TxnSrc, CrtdBy, CrtdDt, Status) " &
            "VALUES (@scr, @opr, @set, @br, @ui, @grp, @dt, @src, @by, @crdt, 'P')", "@scr", Hdr("ScrID"), "@opr", Hdr("OprtnID"), "@set", Hdr("SetlmntID"),
            "@br", Hdr("BrID"), "@ui", Hdr("UIMapID"), "@grp", Hdr("InsGrpID"), "@dt", CDate(Hdr("BusnDt")), "@src", Hdr("TxnSrc"), "@by", Hdr("CrtdBy"), "@crdt", Hdr("CrtdDt"))
        Return FnResult(Cnt > 0)
    End Function

    ''' <summary>
    ''' FnApprove for a queued transaction; the approver is the header's CrtdBy.
    ''' </summary>
    Public Function FnApproveTXN(ByVal UnqID As String, ByVal HdrXML As String) As String()
        Dim Hdr As DataRow = FnHdr(HdrXML)
        Dim ds As DataSet = DAComCon.FnGetDS(UnqID, "SELECT UnAuthTxnID, OprtnID, InsGrpID, Status, CrtdBy AS Maker FROM FRW_tUnAuthTxn WHERE " & TxnKey & " FOR UPDATE", FnTxnPrms(Hdr))
        Return FnApprCode(ds, CStr(Hdr("CrtdBy")))
    End Function

    Public Function FnDeleteUnAuthTXN(ByVal UnqID As String, ByVal HdrXML As String) As String()
        Return FnResult(DAComCon.FnExecute(UnqID, "DELETE FROM FRW_tUnAuthTxn WHERE " & TxnKey, FnTxnPrms(FnHdr(HdrXML))) > 0)
    End Function

    Public Function FnRejectTXN(ByVal UnqID As String, ByVal HdrXML As String) As String()
        Return FnResult(DAComCon.FnExecute(UnqID, "UPDATE FRW_tUnAuthTxn SET Status = 'R' WHERE Status <> 'R' AND " & TxnKey, FnTxnPrms(FnHdr(HdrXML))) > 0)
    End Function

    Public Function FnGETUnAuthTXN(ByVal UnqID As String, ByVal PKID As String) As String()
        Return DAComCon.FnRtnArr(DAComCon.FnGetDS(UnqID, "SELECT * FROM FRW_tUnAuthTxn WHERE UnAuthTxnID = @id", "@id", FnID(PKID)))
    End Function

    Private Const TxnKey As String = "ScrID = @scr AND BrID = @br AND BusnDt = @dt AND InsGrpID = @grp"

    Private Function FnTxnPrms(ByVal Hdr As DataRow) As Object()
        Return New Object() {"@scr", Hdr("ScrID"), "@br", Hdr("BrID"), "@dt", CDate(Hdr("BusnDt")), "@grp", Hdr("InsGrpID")}
    End Function

    Private Function FnHdr(ByVal HdrXML As String) As DataRow
        Return New TTDeveloper.StrManip().FnXMLToDS(HdrXML).Tables(0).Rows(0)
    End Function

    Private Function FnID(ByVal PKID As String) As Object
        Return If(IsNumeric(PKID) AndAlso Val(PKID) > 0, PKID, Nothing)
    End Function

    ''' <summary>
    ''' The approval code of a locked queue row: "2" none, "4" rejected, "3" approver is the maker,
    ''' else "1" with the row less its Status and Maker.
    ''' </summary>
    Private Function FnApprCode(ByVal ds As DataSet, ByVal ApprvBy As String) As String()
        Dim dt As DataTable = ds.Tables(0)
        Dim strCode As String = "1"
        If dt.Rows.Count = 0 Then
            strCode = "2"
        ElseIf dt.Rows(0)("Status").ToString() = "R" Then
            strCode = "4"
        ElseIf String.Equals(dt.Rows(0)("Maker").ToString(), ApprvBy, StringComparison.OrdinalIgnoreCase) Then
            strCode = "3"
        End If
        dt.Columns.Remove("Status")
        dt.Columns.Remove("Maker")
        Dim RetArr() As String = DAComCon.FnRtnArr(ds)
        RetArr(0) = strCode
        Return RetArr
    End Function

    Private Function FnResult(ByVal Done As Boolean) As String()
        Dim RetArr(2) As String
        RetArr(0) = If(Done, "-1", "0")
        RetArr(1) = TTXMLMessage.clsXMLMessage.EmptyMsg
        Return RetArr
    End Function

End Class
End Namespace
