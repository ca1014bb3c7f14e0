Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS.BRValidation
''' <summary>
''' Business rules of a menu, kept in FRW_tBRRule. Each active rule of the menu and operation
''' ('*' for all) is a query that returns a row with a first value other than NULL, 0 or '' when
''' the screen breaks the rule. Its parameters are the entity variables, the row-0 fields of
''' every data table, and @MnuID, @Oprtn, @UsrID, @BrID, @LogDt, @AddlInfo. A broken rule adds
''' its message as an ERROR; a rule of severity W is skipped when the user allows an override.
''' </summary>
Public Class ClsBRValidation

    Public Function FnBrValidation(ByVal MnuID As String, ByVal XMLStr As String, ByVal Oprtn As String, ByVal UnqID As String, ByVal Lang As String,
                                   ByVal AllowOverride As Boolean, Optional ByVal CaptionXML As String = "", Optional ByVal LogDt As String = "",
                                   Optional ByVal UsrID As String = "", Optional ByVal AddlInfo As String = "", Optional ByVal BrID As String = "") As String()
        Dim RetArr(2) As String
        Dim objXMLMsg As New TTXMLMessage.clsXMLMessage
        Dim strMsg As String = TTXMLMessage.clsXMLMessage.EmptyMsg
        RetArr(0) = "-1"

        Dim dtRules As DataTable = DAComCon.FnGetDS(UnqID, "SELECT SqlText, CtrlTable, CtrlField, MsgID FROM FRW_tBRRule WHERE MnuID = @mnu AND Oprtn IN (@op, '*') " &
            "AND Active = 'Y' AND NOT (Severity = 'W' AND @ovr) ORDER BY RuleNo", "@mnu", MnuID, "@op", Oprtn, "@ovr", AllowOverride).Tables(0)
        If dtRules.Rows.Count > 0 Then
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, "")
            Dim colnPrms As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
                {"@MnuID", MnuID}, {"@Oprtn", Oprtn}, {"@UsrID", UsrID}, {"@BrID", BrID}, {"@LogDt", LogDt}, {"@AddlInfo", AddlInfo}}
            For Each strName As String In ColnEntVar(1)
                colnPrms("@" & strName) = ColnEntVar(0)(strName)
            Next
            For Each dt As DataTable In ds.Tables
                If dt.Rows.Count > 0 Then
                    For Each Col As DataColumn In dt.Columns
                        If Not colnPrms.ContainsKey("@" & Col.ColumnName) Then colnPrms("@" & Col.ColumnName) = dt.Rows(0)(Col)
                    Next
                End If
            Next
            Dim Prms() As Object = colnPrms.SelectMany(Function(kv) New Object() {kv.Key, kv.Value}).ToArray()

            For Each Rule As DataRow In dtRules.Rows
                Dim Res As Object = DAComCon.FnScalar(UnqID, CStr(Rule("SqlText")), Prms)
                If Res IsNot Nothing AndAlso Res.ToString() <> "" AndAlso Res.ToString() <> "0" Then
                    Dim strText As String = New TTDeveloper.StrManip().FNReadResource(Rule("MsgID"), Lang, "MSG")
                    strText = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(TTXMLMessage.clsXMLMessage.FnReadCaption(CaptionXML, Rule("CtrlTable").ToString(), Rule("CtrlField").ToString()), strText)
                    strMsg = objXMLMsg.FuncAppendMessage(strMsg, CStr(Rule("MsgID")), "ERROR", strText, "")
                    RetArr(0) = "0"
                End If
            Next
        End If
        RetArr(1) = strMsg
        Return RetArr
    End Function

End Class
End Namespace
