Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS.DEPOSITS_BL
''' <summary>
''' The checks that the joint-holder and authorised-person rules share, on one request: the deposit
''' account of row 0 of the request's link table LnkTbl must exist (V002 on AcctID); the grid rows
''' (TBLCONTROL.GrdCol, GrdRecStatus not D) are handed to the screen's own checks. The result is "0"
''' with the message block when a check failed, else "1" when the account has links, else "-1".
''' </summary>
Friend Class clsPartyRules

    Friend ReadOnly ds As DataSet
    Friend ReadOnly Key() As Object
    Friend ReadOnly blnAcct As Boolean
    Private ReadOnly LnkTbl, Caption, Lang As String
    Private strMsg As String = "", blnErr As Boolean

    ''' <summary>
    ''' Reads the request and, with blnAcctChk, checks the account.
    ''' </summary>
    Friend Sub New(ByVal UnqID As String, ByVal XMLStr As String, ByVal Schema As String, ByVal Caption As String, ByVal LnkTbl As String, Optional ByVal blnAcctChk As Boolean = True)
        Dim ColnEntVar() As Collection = Nothing
        Call New TTXMLMessage.clsXMLMessage().FuncGetXMLString(XMLStr, ColnEntVar, ds, strMsg, Schema)
        Lang = New THEMEPROCBSGEN.clsTHEMEPROCBSGEN().FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
        Me.LnkTbl = LnkTbl : Me.Caption = Caption
        Dim Row As DataRow = ds.Tables(LnkTbl).Rows(0)
        Key = {Row("BrID"), Row("PrdID"), Row("AcctID")}
        If Not blnAcctChk Then Exit Sub
        blnAcct = DAComCon.FnScalar(UnqID, "SELECT COUNT(*) FROM DEP_tDepAcctMst WHERE BrID = @br AND PrdID = @prd AND AcctID = @acct", FnPrms()) > 0
        If Not blnAcct Then FnMsg("V002", LnkTbl, "AcctID")
    End Sub

    Friend Function FnPrms(ByVal ParamArray More() As Object) As Object()
        Return New Object() {"@br", Key(0), "@prd", Key(1), "@acct", Key(2)}.Concat(More).ToArray()
    End Function

    ''' <summary>
    ''' The grid rows that are not deleted.
    ''' </summary>
    Friend Function FnRows(ByVal GrdCol As String) As DataRow()
        Dim Ctl As DataTable = ds.Tables("TBLCONTROL")
        If Ctl Is Nothing OrElse Not Ctl.Columns.Contains(GrdCol) OrElse Ctl.Rows(0)(GrdCol).ToString() = "" Then Return {}
        Dim dsGrd As DataSet = New TTDeveloper.StrManip().FnXMLToDS(CStr(Ctl.Rows(0)(GrdCol)))
        If dsGrd.Tables.Count = 0 Then Return {}
        Return dsGrd.Tables(0).Select().Where(Function(r) Not r.Table.Columns.Contains("GrdRecStatus") OrElse r("GrdRecStatus").ToString() <> "D").ToArray()
    End Function

    ''' <summary>
    ''' Adds message MsgID with the caption of Table.Field.
    ''' </summary>
    Friend Sub FnMsg(ByVal MsgID As String, ByVal strTable As String, ByVal strField As String)
        Dim strText As String = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(TTXMLMessage.clsXMLMessage.FnReadCaption(Caption, strTable, strField),
                                                                          New TTDeveloper.StrManip().FNReadResource(MsgID, Lang, "MSG"))
        strMsg = New TTXMLMessage.clsXMLMessage().FuncAppendMessage(strMsg, MsgID, "VALIDATION", strText)
        blnErr = True
    End Sub

    ''' <summary>
    ''' The result (see the class); with blnLinkChk False "-1" when no check failed.
    ''' </summary>
    Friend Function FnResult(ByVal UnqID As String, ByVal XMLStr As String, Optional ByVal blnLinkChk As Boolean = True) As String()
        Dim RetArr(2) As String
        If blnErr Then
            RetArr(0) = "0"
            RetArr(1) = strMsg
        Else
            RetArr(0) = If(blnLinkChk AndAlso DAComCon.FnScalar(UnqID, "SELECT COUNT(*) FROM " & LnkTbl & " WHERE BrID = @br AND PrdID = @prd AND AcctID = @acct", FnPrms()) > 0, "1", "-1")
            RetArr(1) = XMLStr
        End If
        Return RetArr
    End Function

End Class
End Namespace
