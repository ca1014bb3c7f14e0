Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS.DEPOSITS_DAL
''' <summary>
''' The collector (DDCID) recorded on an instalment-ledger header DEP_tInstLdgrHdr, found by the
''' account (BrID, PrdID, AcctID), the business date and the group (InsGrpID). Rows come back in a
''' table named DEP_tInstLdgrHdr, as the screen names it.
''' </summary>
Public Class DAL_ChangeDDCID

    Public Property ScrXmlSchema() As String

    Private Const HdrKey As String = "BrID = @br AND PrdID = @prd AND AcctID = @acct AND BusnDt = @dt AND InsGrpID = @grp"

    ''' <summary>
    ''' The product of the menu (SAM_tMenuPrd); "0" when it names none.
    ''' </summary>
    Public Function FnGetPrdID(ByVal UnqID As String, ByVal MnuID As String) As String()
        Return DAComCon.FnRtnArr(DAComCon.FnGetDS(UnqID, "SELECT PrdID FROM SAM_tMenuPrd WHERE MnuID = @mnu", "@mnu", MnuID))
    End Function

    ''' <summary>
    ''' The header's DDCID; "0" when there is no such header.
    ''' </summary>
    Public Function FnFetchDDCDetls(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String, ByVal BusnDt As String, ByVal InsGrpID As String) As String()
        Return FnSel(UnqID, "DDCID", BrID, PrdID, AcctID, BusnDt, InsGrpID)
    End Function

    ''' <summary>
    ''' The header row; "0" when there is none.
    ''' </summary>
    Public Function FnViewDDCDetls(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String, ByVal BusnDt As String, ByVal InsGrpID As String) As String()
        Return FnSel(UnqID, "BrID, PrdID, AcctID, BusnDt, InsGrpID, COALESCE(DDCID, '') AS DDCID, OprBrID, OprID, CyID", BrID, PrdID, AcctID, BusnDt, InsGrpID)
    End Function

    ''' <summary>
    ''' SendToEdit, LstModBy and LstModDt of the header; "0" when there is none.
    ''' </summary>
    Public Function FnFetchRecStatus(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String, ByVal BusnDt As String, ByVal InsGrpID As String) As String()
        Return FnSel(UnqID, "SendToEdit, LstModBy, LstModDt", BrID, PrdID, AcctID, BusnDt, InsGrpID)
    End Function

    ''' <summary>
    ''' Changes the header of the XML by SEdit: "N" writes its DDCID (approved or made without a
    ''' checker), "Y" marks the header as waiting for a checker, "R" as rejected. "0" when there is no
    ''' such header, and with E014 when there is no XML.
    ''' </summary>
    Public Function FnUpdDDCID(ByVal UnqID As String, ByVal XMLStr As String, ByVal LogDt As String, ByVal UsrID As String, ByVal SEdit As String, ByVal AllowOverride As Boolean) As String()
        Dim RetArr(2) As String
        RetArr(0) = "0"
        RetArr(1) = TTXMLMessage.clsXMLMessage.EmptyMsg
        If XMLStr Is Nothing OrElse XMLStr.Trim() = "" Then
            RetArr(1) = New TTXMLMessage.clsXMLMessage().FuncAppendMessage(RetArr(1), "E014", "ERROR", New TTDeveloper.StrManip().FNReadResource("E014", "", "MSG"))
            Return RetArr
        End If
        Dim Row As DataRow = New TTDeveloper.StrManip().FnXMLToDS(XMLStr).Tables("DEP_tInstLdgrHdr").Rows(0)
        Dim Prms() As Object = FnPrms(Row("BrID"), Row("PrdID"), Row("AcctID"), Row("BusnDt"), Row("InsGrpID")).Concat(
            {"@ddc", Row("DDCID"), "@usr", UsrID, "@now", DALAppropriation.clsDALAppropriation.FnDt(LogDt)}).ToArray()
        Dim strSet As String
        Select Case SEdit
            Case "N" : strSet = "DDCID = @ddc, SendToEdit = 'N', Reject = 'N', LstModBy = @usr, LstModDt = @now, LstApprvdBy = @usr, LstApprvdDt = @now"
            Case "Y" : strSet = "SendToEdit = 'Y', Reject = 'N', LstModBy = @usr, LstModDt = @now"
            Case "R" : strSet = "Reject = 'Y', SendToEdit = 'N'"
            Case Else : Return RetArr
        End Select
        If DAComCon.FnExecute(UnqID, "UPDATE DEP_tInstLdgrHdr SET " & strSet & " WHERE " & HdrKey, Prms) > 0 Then RetArr(0) = "-1"
        Return RetArr
    End Function

    Private Function FnSel(ByVal UnqID As String, ByVal strCols As String, ByVal BrID As Object, ByVal PrdID As Object, ByVal AcctID As Object, ByVal BusnDt As Object, ByVal InsGrpID As Object) As String()
        Dim ds As DataSet = DAComCon.FnGetDS(UnqID, "SELECT " & strCols & " FROM DEP_tInstLdgrHdr WHERE " & HdrKey & " LIMIT 1", FnPrms(BrID, PrdID, AcctID, BusnDt, InsGrpID))
        ds.Tables(0).TableName = "DEP_tInstLdgrHdr"
        Return DAComCon.FnRtnArr(ds)
    End Function

    Private Function FnPrms(ByVal BrID As Object, ByVal PrdID As Object, ByVal AcctID As Object, ByVal BusnDt As Object, ByVal InsGrpID As Object) As Object()
        Return {"@br", BrID, "@prd", PrdID, "@acct", AcctID, "@dt", DALAppropriation.clsDALAppropriation.FnDt(BusnDt), "@grp", If(IsNumeric(InsGrpID), InsGrpID, Nothing)}
    End Function

End Class
End Namespace
