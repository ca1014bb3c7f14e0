Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS
''' <summary>
''' Cheque instructions of an account: issued cheques (InstrKind "I") and stop-payment requests
''' ("S") share SAM_tIssueChqDetls, as both screens send them in that table under the same
''' numbering (DEPIPC); each screen's DAL works on its own kind. The cheque numbers (leaves) come
''' from the grid TBLCONTROL.GrdIssueChqDetl_GrdXml (rows ITEMDET, attribute ChqNo) and are kept in
''' SAM_tIssueChqLeafDetl. A cheque is stopped while an approved stop-payment request lists it.
''' </summary>
Friend Class ChqInstr

    Private Const Hdr As String = "SAM_tIssueChqDetls"
    Private Const KeyWhere As String = "BrId = @br AND PrId = @prd AND AcctId = @acct AND InstruId = @id AND InstrKind = @kind"
    Private Const KeyCols As String = "BrId, PrId, AcctId, InstruId, InstrKind"
    ''' <summary>
    ''' Condition "leaf l is listed by stop request sh (leaf s) of the same account".
    ''' </summary>
    Private Const StopOf As String = "SELECT 1 FROM SAM_tIssueChqLeafDetl s JOIN SAM_tIssueChqDetls sh USING (" & KeyCols & ") " &
        "WHERE s.BrId = l.BrId AND s.PrId = l.PrId AND s.AcctId = l.AcctId AND s.ChqNo = l.ChqNo AND s.InstrKind = 'S'"

    Private ReadOnly Kind As String
    Private objXMLMsg As New TTXMLMessage.clsXMLMessage

    Friend Sub New(ByVal InstrKind As String)
        Kind = InstrKind
    End Sub

    ''' <summary>
    ''' Inserts the instruction of the screen XML and its leaves; (1) is the XML's message block.
    ''' A stop-payment request whose cheques are not issued to the account or already stopped is
    ''' refused (V800).
    ''' </summary>
    Friend Function FnIns(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Dim RetArr(2) As String
        Dim ColnEntVar() As Collection = Nothing
        Dim Row As DataRow = Nothing, Leaves As List(Of String) = Nothing
        FnParse(XMLStr, ColnEntVar, Row, Leaves, RetArr(1))
        RetArr(0) = "0"
        If FnStoppable(UnqID, Row, Leaves, ColnEntVar, RetArr(1)) Then
            DAComCon.FnInsRow(UnqID, Hdr, Row)
            FnSetLeaves(UnqID, Row, Leaves)
            RetArr(0) = "-1"
        End If
        Return RetArr
    End Function

    ''' <summary>
    ''' By the XML's evOprtnTag: D deletes the instruction; R marks it rejected, or, when it is
    ''' approved, only ends its pending change; an MC waiting for the checker (SendToEdit Y) only
    ''' marks it (SendToEdit, LstModBy, LstModDt); MC and A write the columns it carries (never
    ''' CrtdBy, CrtdDt) and replace the leaves when the grid has rows.
    ''' "0" when there is no such instruction, or a stop is refused as on insert.
    ''' </summary>
    Friend Function FnUpd(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Dim RetArr(2) As String
        Dim ColnEntVar() As Collection = Nothing
        Dim Row As DataRow = Nothing, Leaves As List(Of String) = Nothing
        FnParse(XMLStr, ColnEntVar, Row, Leaves, RetArr(1))
        Dim Prms() As Object = FnKeyPrms(Row("BrId"), Row("PrId"), Row("AcctId"), Row("InstruId"))
        Dim Cnt As Integer
        Select Case New THEMEPROCBSGEN.clsTHEMEPROCBSGEN().FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            Case "D"
                DAComCon.FnExecute(UnqID, "DELETE FROM SAM_tIssueChqLeafDetl WHERE " & KeyWhere, Prms)
                Cnt = DAComCon.FnExecute(UnqID, "DELETE FROM " & Hdr & " WHERE " & KeyWhere, Prms)
            Case "R"
                Cnt = DAComCon.FnExecute(UnqID, "UPDATE " & Hdr & " SET Reject = IF(Approve = 'Y', Reject, 'Y'), SendToEdit = IF(Approve = 'Y', 'N', SendToEdit), LstModBy = @by, LstModDt = @dt WHERE " & KeyWhere,
                    Prms.Concat({"@by", Row("LstModBy"), "@dt", CDate(Row("LstModDt"))}).ToArray())
            Case Else
                If Not FnStoppable(UnqID, Row, Leaves, ColnEntVar, RetArr(1)) Then Return {"0", RetArr(1), Nothing}
                If Row.Table.Columns.Contains("SendToEdit") AndAlso Row("SendToEdit").ToString() = "Y" Then
                    Cnt = DAComCon.FnExecute(UnqID, "UPDATE " & Hdr & " SET SendToEdit = 'Y', LstModBy = @by, LstModDt = @dt WHERE " & KeyWhere,
                        Prms.Concat({"@by", Row("LstModBy"), "@dt", CDate(Row("LstModDt"))}).ToArray())
                    Exit Select
                End If
                For Each strCol As String In {"CrtdBy", "CrtdDt"}
                    If Row.Table.Columns.Contains(strCol) Then Row.Table.Columns.Remove(strCol)
                Next
                Cnt = DAComCon.FnUpdRow(UnqID, Hdr, Row, KeyCols.Split({", "}, StringSplitOptions.None))
                If Cnt > 0 Then FnSetLeaves(UnqID, Row, Leaves)
        End Select
        RetArr(0) = If(Cnt > 0, "-1", "0")
        Return RetArr
    End Function

    ''' <summary>
    ''' Table "Table": the instruction's screen fields; then its leaves with Stopped (Y/N). "0"
    ''' when there is no such instruction.
    ''' </summary>
    Friend Function FnSel(ByVal UnqID As String, ByVal BrId As String, ByVal PrId As String, ByVal AcctId As String, ByVal InstruId As String) As String()
        Return DAComCon.FnRtnArr(DAComCon.FnGetDS(UnqID, "SELECT BrId, PrId, AcctId, ChqType, InstruId, InstrcDt FROM " & Hdr & " WHERE " & KeyWhere & "; " &
            "SELECT l.ChqNo, IF(EXISTS (" & StopOf & " AND sh.Approve = 'Y'), 'Y', 'N') AS Stopped FROM SAM_tIssueChqLeafDetl l WHERE " & KeyWhere &
            " ORDER BY l.ChqNo", FnKeyPrms(BrId, PrId, AcctId, InstruId)))
    End Function

    ''' <summary>
    ''' SendToEdit, LstModBy and LstModDt (the creator and creation time while never modified).
    ''' </summary>
    Friend Function FnRecdStatus(ByVal UnqID As String, ByVal BrId As String, ByVal PrId As String, ByVal AcctId As String, ByVal InstruId As String) As String()
        Return DAComCon.FnRtnArr(DAComCon.FnGetDS(UnqID, "SELECT COALESCE(SendToEdit, '') AS SendToEdit, COALESCE(LstModBy, CrtdBy, '') AS LstModBy, " &
            "COALESCE(LstModDt, CrtdDt) AS LstModDt FROM " & Hdr & " WHERE " & KeyWhere, FnKeyPrms(BrId, PrId, AcctId, InstruId)))
    End Function

    ''' <summary>
    ''' "-1" when the instruction exists with Col = 'Y' (Approve: approved; SendToEdit: pending), else "0".
    ''' </summary>
    Friend Function FnFlagChk(ByVal UnqID As String, ByVal Col As String, ByVal BrId As String, ByVal PrId As String, ByVal AcctId As String, ByVal InstruId As String) As String
        Return If(CLng(DAComCon.FnScalar(UnqID, "SELECT COUNT(*) FROM " & Hdr & " WHERE " & Col & " = 'Y' AND " & KeyWhere, FnKeyPrms(BrId, PrId, AcctId, InstruId))) > 0, "-1", "0")
    End Function

    Private Function FnKeyPrms(ByVal BrId As Object, ByVal PrId As Object, ByVal AcctId As Object, ByVal InstruId As Object) As Object()
        Return {"@br", BrId, "@prd", PrId, "@acct", AcctId, "@id", InstruId, "@kind", Kind}
    End Function

    ''' <summary>
    ''' The instruction row of the XML with InstrKind set, and the grid's cheque numbers (Nothing
    ''' when the grid is empty or absent).
    ''' </summary>
    Private Sub FnParse(ByVal XMLStr As String, ByRef ColnEntVar() As Collection, ByRef Row As DataRow, ByRef Leaves As List(Of String), ByRef ErrMsg As String)
        Dim ds As DataSet = Nothing
        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, ErrMsg)
        Row = ds.Tables(Hdr).Rows(0)
        If Not Row.Table.Columns.Contains("InstrKind") Then Row.Table.Columns.Add("InstrKind", GetType(String))
        Row("InstrKind") = Kind
        Dim dtCtrl As DataTable = ds.Tables("TBLCONTROL")
        If dtCtrl Is Nothing OrElse dtCtrl.Rows.Count = 0 OrElse Not dtCtrl.Columns.Contains("GrdIssueChqDetl_GrdXml") Then Exit Sub
        Dim dsGrid As DataSet = New TTDeveloper.StrManip().FnXMLToDS(dtCtrl.Rows(0)("GrdIssueChqDetl_GrdXml").ToString())
        If dsGrid.Tables.Count > 0 AndAlso dsGrid.Tables(0).Columns.Contains("ChqNo") Then
            Leaves = dsGrid.Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) r("ChqNo").ToString()).Where(Function(c) c <> "").Distinct().ToList()
            If Leaves.Count = 0 Then Leaves = Nothing
        End If
    End Sub

    Private Sub FnSetLeaves(ByVal UnqID As String, ByVal Row As DataRow, ByVal Leaves As List(Of String))
        If Leaves Is Nothing Then Exit Sub
        Dim Prms() As Object = FnKeyPrms(Row("BrId"), Row("PrId"), Row("AcctId"), Row("InstruId"))
        DAComCon.FnExecute(UnqID, "DELETE FROM SAM_tIssueChqLeafDetl WHERE " & KeyWhere, Prms)
        For Each strChqNo As String In Leaves
            DAComCon.FnExecute(UnqID, "INSERT INTO SAM_tIssueChqLeafDetl (" & KeyCols & ", ChqNo) VALUES (@br, @prd, @acct, @id, @kind, @chq)", Prms.Concat({"@chq", strChqNo}).ToArray())
        Next
    End Sub

    ''' <summary>
    ''' For a stop-payment request: every cheque must be a leaf of an approved issue of the account
    ''' that no other stop request (not rejected) lists; else V800 for each one that is not.
    ''' </summary>
    Private Function FnStoppable(ByVal UnqID As String, ByVal Row As DataRow, ByVal Leaves As List(Of String), ByVal ColnEntVar() As Collection, ByRef ErrMsg As String) As Boolean
        If Kind <> "S" OrElse Leaves Is Nothing Then Return True
        Dim strLang As String = New THEMEPROCBSGEN.clsTHEMEPROCBSGEN().FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
        Dim Ok As Boolean = True
        For Each strChqNo As String In Leaves
            Dim Cnt As Object = DAComCon.FnScalar(UnqID, "SELECT COUNT(*) FROM SAM_tIssueChqLeafDetl l JOIN SAM_tIssueChqDetls h USING (" & KeyCols & ") " &
                "WHERE l.BrId = @br AND l.PrId = @prd AND l.AcctId = @acct AND l.ChqNo = @chq AND l.InstrKind = 'I' AND h.Approve = 'Y' " &
                "AND NOT EXISTS (" & StopOf & " AND s.InstruId <> @id AND COALESCE(sh.Reject, 'N') <> 'Y')",
                "@br", Row("BrId"), "@prd", Row("PrId"), "@acct", Row("AcctId"), "@id", Row("InstruId"), "@chq", strChqNo)
            If CLng(Cnt) = 0 Then
                Ok = False
                ErrMsg = objXMLMsg.FuncAppendMessage(ErrMsg, "V800", "VALIDATION", TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strChqNo, New TTDeveloper.StrManip().FNReadResource("V800", strLang, "MSG")), "")
            End If
        Next
        Return Ok
    End Function

End Class
End Namespace
