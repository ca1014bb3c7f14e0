Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS.DEPOSITS_DAL
''' <summary>
''' What the joint-holder and authorised-person links of a deposit account have in common: rows of
''' LnkTbl keyed by the account (BrID, PrdID, AcctID) and the party's IDCol, written from the grid
''' TBLCONTROL.GrdCol of the screen XML (the account key in row 0 of its first table). Rows of
''' GrdRecStatus D and the rows of the grid's _DelRows twin lose their link; the others are written
''' with the columns they carry. Before a change the account's links are copied into LnkTbl_H
''' under the next HistID. A change that waits for a checker, or its reject, only marks the links.
''' </summary>
Friend Class clsAcctLnk

    Friend Const AcctKey As String = "BrID = @br AND PrdID = @prd AND AcctID = @acct"
    Friend ReadOnly LnkTbl, IDCol, GrdCol As String

    Friend Sub New(ByVal LnkTbl As String, ByVal IDCol As String, ByVal GrdCol As String)
        Me.LnkTbl = LnkTbl : Me.IDCol = IDCol : Me.GrdCol = GrdCol
    End Sub

    Friend Shared Function FnKeyPrms(ByVal ParamArray Key() As Object) As Object()
        Return {"@br", Key(0), "@prd", Key(1), "@acct", Key(2)}
    End Function

    ''' <summary>
    ''' BrName, PrdDesc and the account holder's ApplntLName; "0" when there is no such account.
    ''' </summary>
    Friend Shared Function FnDesc(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As String()
        Return DAL_DepAcctCreation.FnRtn(DAComCon.FnGetDS(UnqID, "SELECT b.BrName, p.PrdDesc, a.ApplntLName FROM DEP_tDepAcctMst a " &
            "LEFT JOIN SAM_tBranchMst b ON b.BrID = a.BrID LEFT JOIN SAM_tProductMst p ON p.PrdID = a.PrdID " &
            "WHERE a.BrID = @br AND a.PrdID = @prd AND a.AcctID = @acct", FnKeyPrms(BrID, PrdID, AcctID)))
    End Function

    ''' <summary>
    ''' SendToEdit, LstModBy and LstModDt of the account's latest link; "0" when it has none.
    ''' </summary>
    Friend Function FnRecStat(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As String()
        Return DAL_DepAcctCreation.FnRtn(DAComCon.FnGetDS(UnqID, "SELECT SendToEdit, LstModBy, LstModDt FROM " & LnkTbl & " WHERE " & AcctKey &
            " ORDER BY COALESCE(LstModDt, CrtdDt) DESC LIMIT 1", FnKeyPrms(BrID, PrdID, AcctID)))
    End Function

    ''' <summary>
    ''' "-1" when a link of the account meets strCond, else "0".
    ''' </summary>
    Friend Function FnChk(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String, ByVal strCond As String) As String
        Return If(DAComCon.FnScalar(UnqID, "SELECT COUNT(*) FROM " & LnkTbl & " WHERE " & AcctKey & " AND " & strCond, FnKeyPrms(BrID, PrdID, AcctID)) > 0, "-1", "0")
    End Function

    ''' <summary>
    ''' "-1" when a change of the account's links waits for a checker; else "0" with V099.
    ''' </summary>
    Friend Function FnEditChk(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As String()
        Dim RetArr(2) As String
        RetArr(0) = FnChk(UnqID, BrID, PrdID, AcctID, "SendToEdit = 'Y'")
        RetArr(1) = TTXMLMessage.clsXMLMessage.EmptyMsg
        If RetArr(0) = "0" Then RetArr(1) = FnMsg(RetArr(1), "V099")
        Return RetArr
    End Function

    ''' <summary>
    ''' Writes the grid of the screen XML (see the class); PartyWriter, when given, first writes what
    ''' a row holds beyond the link. With blnHist the links are first copied into history.
    ''' </summary>
    Friend Function FnApply(ByVal UnqID As String, ByVal XMLStr As String, ByVal blnHist As Boolean, Optional ByVal PartyWriter As Action(Of DataRow) = Nothing) As String()
        Dim RetArr(2) As String
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing
        Call New TTXMLMessage.clsXMLMessage().FuncGetXMLString(XMLStr, ColnEntVar, ds, RetArr(1))
        Dim Key() As Object = FnKey(ds)
        Dim Ctl As DataRow = ds.Tables("TBLCONTROL").Rows(0)
        If blnHist Then FnHist(UnqID, Key)
        For Each Row As DataRow In FnGrid(Ctl, GrdCol.Replace("_GrdXml", "_DelRows"), Key)
            FnDelLnk(UnqID, Key, Row(IDCol))
        Next
        For Each Row As DataRow In FnGrid(Ctl, GrdCol, Key)
            If Row.Table.Columns.Contains("GrdRecStatus") AndAlso Row("GrdRecStatus").ToString() = "D" Then
                FnDelLnk(UnqID, Key, Row(IDCol))
                Continue For
            End If
            If PartyWriter IsNot Nothing Then PartyWriter(Row)
            FnUpsert(UnqID, LnkTbl, Row, "BrID", "PrdID", "AcctID", IDCol)
        Next
        RetArr(0) = "-1"
        Return RetArr
    End Function

    ''' <summary>
    ''' Marks the account's links rejected: the change no longer waits (SendToEdit N) and the links
    ''' stay as they were; "0" when it has none.
    ''' </summary>
    Friend Function FnReject(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Return FnMark(UnqID, XMLStr, "Reject = 'Y', SendToEdit = 'N'")
    End Function

    ''' <summary>
    ''' Marks the account's links changed, the change waiting for a checker (SendToEdit Y, LstModBy
    ''' and LstModDt from evUsrId and evDateTime); the links stay as they are. "0" when it has none.
    ''' </summary>
    Friend Function FnPend(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Return FnMark(UnqID, XMLStr, "SendToEdit = 'Y', LstModBy = @by, LstModDt = @dt")
    End Function

    Private Function FnMark(ByVal UnqID As String, ByVal XMLStr As String, ByVal strSet As String) As String()
        Dim RetArr(2) As String
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing
        Call New TTXMLMessage.clsXMLMessage().FuncGetXMLString(XMLStr, ColnEntVar, ds, RetArr(1))
        Dim objGen As New THEMEPROCBSGEN.clsTHEMEPROCBSGEN
        Dim Prms() As Object = FnKeyPrms(FnKey(ds)).Concat({"@by", objGen.FnRtnEntColValue(ColnEntVar, "evUsrId"), "@dt", CDate(objGen.FnRtnEntColValue(ColnEntVar, "evDateTime"))}).ToArray()
        RetArr(0) = If(DAComCon.FnExecute(UnqID, "UPDATE " & LnkTbl & " SET " & strSet & " WHERE " & AcctKey, Prms) > 0, "-1", "0")
        Return RetArr
    End Function

    ''' <summary>
    ''' Deletes the account's links; "0" with V017 when it had none.
    ''' </summary>
    Friend Function FnDelete(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As String()
        Dim RetArr(2) As String
        RetArr(0) = If(DAComCon.FnExecute(UnqID, "DELETE FROM " & LnkTbl & " WHERE " & AcctKey, FnKeyPrms(BrID, PrdID, AcctID)) > 0, "-1", "0")
        RetArr(1) = TTXMLMessage.clsXMLMessage.EmptyMsg
        If RetArr(0) = "0" Then RetArr(1) = FnMsg(RetArr(1), "V017")
        Return RetArr
    End Function

    ''' <summary>
    ''' The rows of the history version HistID, or of the account's links, with Cols (l. the link).
    ''' </summary>
    Friend Function FnSelect(ByVal UnqID As String, ByVal strCols As String, ByVal strJoin As String, ByVal IsHist As String, ByVal BrID As String,
                             ByVal PrdID As String, ByVal AcctID As String, ByVal PKID As String) As String()
        If IsHist = "Y" Then Return DAL_DepAcctCreation.FnRtn(DAComCon.FnGetDS(UnqID, "SELECT " & strCols & " FROM " & LnkTbl & "_H l " & strJoin &
            " WHERE l.HistID = @h ORDER BY l." & IDCol, "@h", If(IsNumeric(PKID), PKID, Nothing)))
        Return DAL_DepAcctCreation.FnRtn(DAComCon.FnGetDS(UnqID, "SELECT " & strCols & " FROM " & LnkTbl & " l " & strJoin &
            " WHERE l.BrID = @br AND l.PrdID = @prd AND l.AcctID = @acct ORDER BY l." & IDCol, FnKeyPrms(BrID, PrdID, AcctID)))
    End Function

    ''' <summary>
    ''' Updates the row of strTable that matches Row on KeyCols, or inserts it when there is none.
    ''' </summary>
    Friend Shared Sub FnUpsert(ByVal UnqID As String, ByVal strTable As String, ByVal Row As DataRow, ByVal ParamArray KeyCols() As String)
        Dim Prms() As Object = KeyCols.SelectMany(Function(k, i) New Object() {"@k" & i, Row(k)}).ToArray()
        If DAComCon.FnScalar(UnqID, "SELECT COUNT(*) FROM " & strTable & " WHERE " & String.Join(" AND ", KeyCols.Select(Function(k, i) k & " = @k" & i)), Prms) > 0 Then
            DAComCon.FnUpdRow(UnqID, strTable, Row, KeyCols)
        Else
            DAComCon.FnInsRow(UnqID, strTable, Row)
        End If
    End Sub

    Private Function FnKey(ByVal ds As DataSet) As Object()
        Dim Row As DataRow = ds.Tables(0).Rows(0)
        Return {Row("BrID"), Row("PrdID"), Row("AcctID")}
    End Function

    Private Sub FnHist(ByVal UnqID As String, ByVal Key() As Object)
        Dim HistID As Object = DAComCon.FnScalar(UnqID, "SELECT COALESCE(MAX(HistID), 0) + 1 FROM " & LnkTbl & "_H")
        DAComCon.FnExecute(UnqID, "INSERT INTO " & LnkTbl & "_H SELECT @h, t.* FROM " & LnkTbl & " t WHERE " & AcctKey, FnKeyPrms(Key).Concat({"@h", HistID}).ToArray())
    End Sub

    Private Sub FnDelLnk(ByVal UnqID As String, ByVal Key() As Object, ByVal ID As Object)
        DAComCon.FnExecute(UnqID, "DELETE FROM " & LnkTbl & " WHERE " & AcctKey & " AND " & IDCol & " = @id", FnKeyPrms(Key).Concat({"@id", ID}).ToArray())
    End Sub

    ''' <summary>
    ''' The rows of the grid XML in TBLCONTROL column strCol (none when it is empty), each with the
    ''' account key.
    ''' </summary>
    Private Function FnGrid(ByVal Ctl As DataRow, ByVal strCol As String, ByVal Key() As Object) As DataRow()
        If Not Ctl.Table.Columns.Contains(strCol) OrElse Ctl(strCol).ToString() = "" Then Return {}
        Dim ds As DataSet = New TTDeveloper.StrManip().FnXMLToDS(CStr(Ctl(strCol)))
        If ds.Tables.Count = 0 Then Return {}
        Dim dt As DataTable = ds.Tables(0)
        For Indx As Integer = 0 To 2
            Dim strKey As String = {"BrID", "PrdID", "AcctID"}(Indx)
            If Not dt.Columns.Contains(strKey) Then dt.Columns.Add(strKey)
            For Each Row As DataRow In dt.Rows
                Row(strKey) = Key(Indx)
            Next
        Next
        Return dt.Select()
    End Function

    Private Function FnMsg(ByVal ErrMsg As String, ByVal MsgID As String) As String
        Return New TTXMLMessage.clsXMLMessage().FuncAppendMessage(ErrMsg, MsgID, "VALIDATION", New TTDeveloper.StrManip().FNReadResource(MsgID, "", "MSG"))
    End Function

End Class
End Namespace
