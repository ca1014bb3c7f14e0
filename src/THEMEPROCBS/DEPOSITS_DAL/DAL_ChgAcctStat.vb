Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS.DEPOSITS_DAL
''' <summary>
''' The status of a deposit account: its freeze flag and date (DEP_tDepAcctMst.Freezed, FreezedDt).
''' A change that waits for a checker only marks the account (SendToEdit Y); the flag and date are
''' written when the change is applied, after the account as it stood is copied into
''' DEP_tDepAcctMst_H (next LnkID of the key).
''' </summary>
Public Class DAL_ChgAcctStat

    Private Const ScrCols As String = "BrID, PrdID, AcctID, ApplntLName, Freezed, FreezedDt"
    Private Const AcctKey As String = "BrID = @br AND PrdID = @prd AND AcctID = @acct"

    ''' <summary>
    ''' The account's screen columns; "1" found, else "0".
    ''' </summary>
    Public Function FnGetData(ByVal UnqID As String, ByVal BrID As String, ByVal AcctID As String, ByVal PrdID As String) As String()
        Dim RetArr() As String = DAL_DepAcctCreation.FnRtn(DAComCon.FnGetDS(UnqID, "SELECT " & ScrCols & " FROM DEP_tDepAcctMst WHERE " & AcctKey, FnKeyPrms(BrID, PrdID, AcctID)))
        If RetArr(0) = "-1" Then RetArr(0) = "1"
        Return RetArr
    End Function

    Public Function FnFetchRecStat(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As String()
        Return DAL_DepAcctCreation.FnRtn(DAComCon.FnGetDS(UnqID, "SELECT SendToEdit, LstModBy, LstModDt FROM DEP_tDepAcctMst WHERE " & AcctKey, FnKeyPrms(BrID, PrdID, AcctID)))
    End Function

    ''' <summary>
    ''' BrName of the branch and Prddesc of the product, "" for an unknown one.
    ''' </summary>
    Public Function FnGetDesc(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As String()
        Return DAL_DepAcctCreation.FnRtn(DAComCon.FnGetDS(UnqID, "SELECT (SELECT BrName FROM SAM_tBranchMst WHERE BrID = @br) AS BrName, " &
            "(SELECT PrdDesc FROM SAM_tProductMst WHERE PrdID = @prd) AS Prddesc", FnKeyPrms(BrID, PrdID, AcctID)))
    End Function

    ''' <summary>
    ''' The account's screen columns as history row HduKey holds them, in a table DEP_tDepAcctMst.
    ''' </summary>
    Public Function FnGetHist(ByVal UnqID As String, ByVal HduKey As String) As String()
        Dim ds As DataSet = DAComCon.FnGetDS(UnqID, "SELECT " & ScrCols & " FROM DEP_tDepAcctMst_H WHERE HistID = @pk", "@pk", If(IsNumeric(HduKey), HduKey, Nothing))
        ds.Tables(0).TableName = "DEP_tDepAcctMst"
        Return DAL_DepAcctCreation.FnRtn(ds)
    End Function

    ''' <summary>
    ''' Saves the status of XMLStr's DEP_tDepAcctMst row. Oprtn "R": the pending change is rejected
    ''' (Reject Y, SendToEdit N). "MC" on a menu that needs a checker: the account is marked pending
    ''' (SendToEdit Y, LstModBy/Dt); the change waits in the queue. "MC" on a menu without one, and
    ''' "A" (the queued screen with the approver's LstApprvdBy/Dt): the flag and date are written and
    ''' approved. "0" with V017 when there is no such account.
    ''' </summary>
    Public Function FnUpdchgAcctStat(ByVal MnuID As String, ByVal UnqID As String, ByVal XMLStr As String, ByVal DtTime As String, ByVal UsrID As String,
                                     ByVal Remade As String, ByVal IntID As Integer, ByVal Oprtn As String, ByVal Lang As String) As String()
        Dim Mst As DataRow = New TTDeveloper.StrManip().FnXMLToDS(XMLStr).Tables("DEP_tDepAcctMst").Rows(0)
        Dim Prms() As Object = FnKeyPrms(Mst("BrID"), Mst("PrdID"), Mst("AcctID"))
        Dim Upd As New Dictionary(Of String, Object) From {{"BrID", Mst("BrID")}, {"PrdID", Mst("PrdID")}, {"AcctID", Mst("AcctID")}}
        If Oprtn = "R" Then
            Upd("Reject") = "Y" : Upd("SendToEdit") = "N"
        ElseIf Oprtn = "MC" AndAlso New TTUnAuthorized.TTUnAuthorized().FnChkApprv(UnqID, MnuID)(0) <> "0" Then
            Upd("SendToEdit") = "Y" : Upd("LstModBy") = UsrID : Upd("LstModDt") = DtTime
        Else
            Upd("Freezed") = Mst("Freezed") : Upd("FreezedDt") = Mst("FreezedDt")
            Upd("Approve") = "Y" : Upd("Reject") = "N" : Upd("SendToEdit") = "N"
            If Oprtn = "A" AndAlso Mst.Table.Columns.Contains("LstApprvdBy") Then
                Upd("LstApprvdBy") = Mst("LstApprvdBy") : Upd("LstApprvdDt") = Mst("LstApprvdDt")
            Else
                Upd("LstModBy") = UsrID : Upd("LstModDt") = DtTime : Upd("LstApprvdBy") = "Auto" : Upd("LstApprvdDt") = DtTime
            End If
            Dim LnkID As Object = DAComCon.FnScalar(UnqID, "SELECT COALESCE(MAX(LnkID), 0) + 1 FROM DEP_tDepAcctMst_H WHERE " & AcctKey, Prms)
            DAComCon.FnExecute(UnqID, "INSERT INTO DEP_tDepAcctMst_H SELECT NULL, @lnk, t.* FROM DEP_tDepAcctMst t WHERE " & AcctKey, Prms.Concat({"@lnk", LnkID}).ToArray())
        End If
        Return FnResult(DAComCon.FnUpdRow(UnqID, "DEP_tDepAcctMst", FnRow(Upd), "BrID", "PrdID", "AcctID"), Lang)
    End Function

    ''' <summary>
    ''' Deleting a status change discards the pending change; the account itself stays.
    ''' </summary>
    Public Function FnDelchgAccStat(ByVal UnqID As String, ByVal MnuID As String, ByVal XMLStr As String, ByVal Oprtn As String, ByVal BrID As String,
                                    ByVal PrdID As String, ByVal AcctID As String, ByVal Lang As String) As String()
        Return FnResult(DAComCon.FnExecute(UnqID, "UPDATE DEP_tDepAcctMst SET SendToEdit = 'N' WHERE " & AcctKey, FnKeyPrms(BrID, PrdID, AcctID)), Lang)
    End Function

    Private Function FnKeyPrms(ByVal BrID As Object, ByVal PrdID As Object, ByVal AcctID As Object) As Object()
        Return {"@br", BrID, "@prd", PrdID, "@acct", AcctID}
    End Function

    ''' <summary>
    ''' A row of the given columns and values.
    ''' </summary>
    Friend Shared Function FnRow(ByVal Vals As Dictionary(Of String, Object)) As DataRow
        Dim dt As New DataTable()
        For Each strCol As String In Vals.Keys
            dt.Columns.Add(strCol, GetType(Object))
        Next
        Return dt.Rows.Add(Vals.Values.ToArray())
    End Function

    Private Function FnResult(ByVal Cnt As Integer, ByVal Lang As String) As String()
        Dim RetArr(2) As String
        RetArr(0) = If(Cnt > 0, "-1", "0")
        RetArr(1) = TTXMLMessage.clsXMLMessage.EmptyMsg
        If Cnt = 0 Then RetArr(1) = New TTXMLMessage.clsXMLMessage().FuncAppendMessage(RetArr(1), "V017", "VALIDATION", New TTDeveloper.StrManip().FNReadResource("V017", Lang, "MSG"))
        Return RetArr
    End Function

End Class
End Namespace
