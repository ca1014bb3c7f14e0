Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS.DAL_Deposits
''' <summary>
''' Collection files taken back from collectors: Dep_tDDCUpLoad (key BrID, DDCID, BusnsDt, SLNo), every
''' approved version also in Dep_tDDCUpLoad_H (history row = HistID); the file's collections (one row
''' an account: PrdID, AcctID, CollAmt) in DEP_tDDCUpLoadData; failed loads in DEP_tDDCUpLoadLog.
''' </summary>
Public Class DAL_DDCUpLoad

    Public Property ScrXmlSchema() As String

    Private Const UpCols As String = "BrID, DDCID, BusnsDt, SLNo, FileName, DispFileName, Posted, Approve, Reject, SendToEdit, CrtdBy, CrtdDt, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt"
    Private Const UpKey As String = "BrID = @br AND DDCID = @ddc AND BusnsDt = @dt AND SLNo = @sl"

    ''' <summary>
    ''' "-1" with the highest SLNo of the collector's files of the date in (1), "0" when none.
    ''' </summary>
    Public Function Fn_DEP_sFetchDDCSlNo(ByVal UnqID As String, ByVal BrID As String, ByVal DDCID As String, ByVal BusnsDt As String) As String()
        Return {"-1", CStr(DAComCon.FnScalar(UnqID, "SELECT COALESCE(MAX(SLNo), 0) FROM Dep_tDDCUpLoad WHERE BrID = @br AND DDCID = @ddc AND BusnsDt = @dt",
                                             "@br", BrID, "@ddc", DDCID, "@dt", DALAppropriation.clsDALAppropriation.FnDt(BusnsDt))), ""}
    End Function

    ''' <summary>
    ''' The branch's name (BrName) and the collector's (DDCName); "0" when there is no such branch.
    ''' </summary>
    Public Function Fn_DEP_sUpLoadDesc(ByVal UnqID As String, ByVal BrID As String, ByVal DDCID As String) As String()
        Return DAComCon.FnRtnArr(DAComCon.FnGetDS(UnqID, "SELECT b.BrName, COALESCE(c.ApplntLName, '') AS DDCName FROM SAM_tBranchMst b " &
            "LEFT JOIN DEP_tDDCEntity d ON d.BrID = b.BrID AND d.DDCNo = @ddc LEFT JOIN CUS_tCusMst c ON c.CusID = d.CusID WHERE b.BrID = @br", "@br", BrID, "@ddc", DDCID))
    End Function

    ''' <summary>
    ''' SendToEdit, LstModBy and LstModDt of the file; "0" when there is none.
    ''' </summary>
    Public Function FnFetchRecStatus(ByVal UnqID As String, ByVal BrID As String, ByVal DDCID As String, ByVal SLNo As String, ByVal BusnsDt As String) As String()
        Return DAComCon.FnRtnArr(DAComCon.FnGetDS(UnqID, "SELECT SendToEdit, LstModBy, LstModDt FROM Dep_tDDCUpLoad WHERE " & UpKey, FnPrms(BrID, DDCID, BusnsDt, SLNo)))
    End Function

    ''' <summary>
    ''' The history row PKID as table Dep_tDDCUpLoad; a DataSet with no tables when there is none.
    ''' </summary>
    Public Function FN_DEP_sSelDDCUpLoad_H(ByVal UnqID As String, ByVal PKID As String) As DataSet
        Return FnTbl(DAComCon.FnGetDS(UnqID, "SELECT " & UpCols & " FROM Dep_tDDCUpLoad_H WHERE HistID = @id", "@id", If(IsNumeric(PKID), PKID, Nothing)))
    End Function

    ''' <summary>
    ''' The file as XML of table Dep_tDDCUpLoad; "" when there is none.
    ''' </summary>
    Public Function Fn_DEP_sSelDDCUpLoadDetl(ByVal UnqID As String, ByVal BrID As String, ByVal DDCID As String, ByVal SLNo As String, ByVal BusnsDt As String) As String
        Dim ds As DataSet = FnTbl(DAComCon.FnGetDS(UnqID, "SELECT " & UpCols & " FROM Dep_tDDCUpLoad WHERE " & UpKey, FnPrms(BrID, DDCID, BusnsDt, SLNo)))
        Return If(ds.Tables.Count = 0, "", DAComCon.FnRtnXML(ds))
    End Function

    ''' <summary>
    ''' Inserts the file of the XML's Dep_tDDCUpLoad row with the flags it carries; Hist "Y" (saved
    ''' approved) also keeps it in the history. Oprtn "MC" (a change queued for a checker) only marks
    ''' the stored file pending: SendToEdit 'Y', LstModBy and LstModDt.
    ''' </summary>
    Public Function Fn_DEP_sInsDDCUpLoad(ByVal UnqID As String, ByVal XMLStr As String, ByVal Hist As String, ByVal AllowOverride As Boolean, ByVal Oprtn As String) As String()
        Dim RetArr(2) As String
        Dim Row As DataRow = FnRow(XMLStr, RetArr(1))
        If Oprtn = "MC" Then
            RetArr(0) = If(DAComCon.FnExecute(UnqID, "UPDATE Dep_tDDCUpLoad SET SendToEdit = 'Y', LstModBy = @usr, LstModDt = @mod WHERE " & UpKey, FnPrms(Row("BrID"), Row("DDCID"), Row("BusnsDt"), Row("SLNo")).Concat(
                {"@usr", Row("LstModBy"), "@mod", DALAppropriation.clsDALAppropriation.FnDt(Row("LstModDt"))}).ToArray()) > 0, "-1", "0")
            Return RetArr
        End If
        RetArr(0) = If(DAComCon.FnInsRow(UnqID, "Dep_tDDCUpLoad", Row) > 0, "-1", "0")
        If RetArr(0) = "-1" AndAlso Hist = "Y" Then FnHist(UnqID, Row)
        Return RetArr
    End Function

    ''' <summary>
    ''' Writes the columns of the XML's Dep_tDDCUpLoad row: DBStatus "Y" a change saved without a
    ''' checker, Docum "Y" the approval of the queued version (Approve 'Y'); both keep the approved
    ''' version in the history. "0" with E014 when there is no such file.
    ''' </summary>
    Public Function FN_DEP_sUPDDDCUpLoad(ByVal UnqID As String, ByVal XMLStr As String, ByVal AllowOverride As Boolean, ByVal DBStatus As String, ByVal Docum As String,
                                        ByVal Oprtn As String, ByVal Caption As String) As String()
        Dim RetArr(2) As String
        Dim Row As DataRow = FnRow(XMLStr, RetArr(1))
        If Docum = "Y" Then
            If Not Row.Table.Columns.Contains("Approve") Then Row.Table.Columns.Add("Approve")
            Row("Approve") = "Y"
        End If
        RetArr(0) = If(DAComCon.FnUpdRow(UnqID, "Dep_tDDCUpLoad", Row, "BrID", "DDCID", "BusnsDt", "SLNo") > 0, "-1", "0")
        If RetArr(0) = "-1" AndAlso (DBStatus = "Y" OrElse Docum = "Y") Then FnHist(UnqID, Row)
        If RetArr(0) = "0" Then RetArr(1) = New TTXMLMessage.clsXMLMessage().FuncAppendMessage(RetArr(1), "E014", "ERROR", New TTDeveloper.StrManip().FNReadResource("E014", "", "MSG"))
        Return RetArr
    End Function

    ''' <summary>
    ''' Loads the collections of the file FilePath (the XML of a download file, DDCAcct rows with
    ''' CollAmt filled) in place of those loaded before for the key; rows with no amount are left out.
    ''' "-1" loaded; "0" the file is missing, unreadable or holds no collection; "1" a row names an
    ''' account that is not an open, approved account of the collector at the branch, names one twice,
    ''' or has an amount that is not a positive number. On MC of an approved file whose change waits for
    ''' a checker the file is only checked: its approved collections stay until the approval loads it.
    ''' </summary>
    Public Function Fn_DEP_sInsDDCDataPost(ByVal UnqID As String, ByVal FilePath As String, ByVal BusnsDt As String, ByVal SLNo As String, ByVal Oprtn As String,
                                           ByVal DDCID As String, ByVal BrID As String, ByVal UsrID As String) As String()
        Dim dsFile As New DataSet()
        Try
            dsFile.ReadXml(clsFTPConn.FnLocal(FilePath))
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is Xml.XmlException OrElse TypeOf ex Is UnauthorizedAccessException
            Return {"0", "", ""}
        End Try
        If dsFile.Tables.Count = 0 OrElse Not {"PrdID", "AcctID", "CollAmt"}.All(Function(c) dsFile.Tables(0).Columns.Contains(c)) Then Return {"0", "", ""}
        Dim Rows = dsFile.Tables(0).Rows.Cast(Of DataRow)().Where(Function(r) r("CollAmt").ToString().Trim() <> "").ToList()
        If Rows.Count = 0 Then Return {"0", "", ""}
        Dim Accts As New HashSet(Of String)
        For Each Row As DataRow In Rows
            If Not IsNumeric(Row("CollAmt")) OrElse Val(Row("CollAmt")) <= 0 OrElse Not Accts.Add(Row("PrdID") & "|" & Row("AcctID")) OrElse
               DAComCon.FnScalar(UnqID, "SELECT 1 FROM DEP_tDepAcctMst WHERE BrID = @br AND PrdID = @prd AND AcctID = @acct AND DDCNo = @ddc AND Approve = 'Y' AND AcctStatus = 'O'",
                                 "@br", BrID, "@prd", Row("PrdID"), "@acct", Row("AcctID"), "@ddc", DDCID) Is Nothing Then Return {"1", "", ""}
        Next
        Dim Prms() As Object = FnPrms(BrID, DDCID, BusnsDt, SLNo)
        If Oprtn = "MC" AndAlso DAComCon.FnScalar(UnqID, "SELECT 1 FROM Dep_tDDCUpLoad WHERE " & UpKey & " AND Approve = 'Y' AND SendToEdit = 'Y'", Prms) IsNot Nothing Then Return {"-1", "", ""}
        DAComCon.FnExecute(UnqID, "DELETE FROM DEP_tDDCUpLoadData WHERE " & UpKey, Prms)
        For Indx As Integer = 0 To Rows.Count - 1
            DAComCon.FnExecute(UnqID, "INSERT INTO DEP_tDDCUpLoadData (BrID, DDCID, BusnsDt, SLNo, RowNo, PrdID, AcctID, CollAmt) VALUES (@br, @ddc, @dt, @sl, @row, @prd, @acct, @amt)",
                Prms.Concat({"@row", Indx + 1, "@prd", Rows(Indx)("PrdID"), "@acct", Rows(Indx)("AcctID"), "@amt", CDec(Val(Rows(Indx)("CollAmt")))}).ToArray())
        Next
        Return {"-1", "", ""}
    End Function

    ''' <summary>
    ''' Logs a failed load of the file.
    ''' </summary>
    Public Function Fn_DEP_sInsLogFile(ByVal UnqID As String, ByVal FilePath As String, ByVal BusnsDt As String, ByVal SLNo As String, ByVal Oprtn As String,
                                       ByVal DDCID As String, ByVal BrID As String, ByVal UsrID As String) As String()
        DAComCon.FnExecute(UnqID, "INSERT INTO DEP_tDDCUpLoadLog (BrID, DDCID, BusnsDt, SLNo, FilePath, Oprtn, CrtdBy, CrtdDt) VALUES (@br, @ddc, @dt, @sl, @path, @op, @usr, NOW())",
            FnPrms(BrID, DDCID, BusnsDt, SLNo).Concat({"@path", FilePath, "@op", Oprtn, "@usr", UsrID}).ToArray())
        Return {"-1", "", ""}
    End Function

    ''' <summary>
    ''' "-1" when the file is waiting for a checker (SendToEdit 'Y'), else "0".
    ''' </summary>
    Public Function Fn_DEP_sDDCUpLoad_Sedit_chk(ByVal UnqID As String, ByVal BrID As String, ByVal DDCID As String, ByVal SLNo As String, ByVal BusnsDt As String, ByVal Lang As String) As String
        Return If(DAComCon.FnScalar(UnqID, "SELECT 1 FROM Dep_tDDCUpLoad WHERE " & UpKey & " AND SendToEdit = 'Y'", FnPrms(BrID, DDCID, BusnsDt, SLNo)) Is Nothing, "0", "-1")
    End Function

    ''' <summary>
    ''' Marks the file rejected (Reject 'Y', SendToEdit 'N'); its values and collections stay. "0" when there is no file.
    ''' </summary>
    Public Function Fn_DEP_sDDCUpLoad_REJ(ByVal UnqID As String, ByVal BrID As String, ByVal DDCID As String, ByVal SLNo As String, ByVal BusnsDt As String) As String()
        Return {If(DAComCon.FnExecute(UnqID, "UPDATE Dep_tDDCUpLoad SET Reject = 'Y', SendToEdit = 'N' WHERE " & UpKey, FnPrms(BrID, DDCID, BusnsDt, SLNo)) > 0, "-1", "0"), "", ""}
    End Function

    ''' <summary>
    ''' Deletes the file and its collections; "0" with V992 when they are posted or there is no file.
    ''' </summary>
    Public Function Fn_DEP_sDDCUpLoad_DEL(ByVal UnqID As String, ByVal BrID As String, ByVal DDCID As String, ByVal SLNo As String, ByVal BusnsDt As String, ByVal Lang As String) As String()
        Dim Prms() As Object = FnPrms(BrID, DDCID, BusnsDt, SLNo)
        If DAComCon.FnExecute(UnqID, "DELETE FROM Dep_tDDCUpLoad WHERE " & UpKey & " AND Posted = 'N'", Prms) = 0 Then
            Return {"0", New TTXMLMessage.clsXMLMessage().FuncAppendMessage("", "V992", "VALIDATION", New TTDeveloper.StrManip().FNReadResource("V992", Lang, "MSG")), ""}
        End If
        DAComCon.FnExecute(UnqID, "DELETE FROM DEP_tDDCUpLoadData WHERE " & UpKey, Prms)
        Return {"-1", TTXMLMessage.clsXMLMessage.EmptyMsg, ""}
    End Function

    Private Sub FnHist(ByVal UnqID As String, ByVal Row As DataRow)
        DAComCon.FnExecute(UnqID, "INSERT INTO Dep_tDDCUpLoad_H (" & UpCols & ") SELECT " & UpCols & " FROM Dep_tDDCUpLoad WHERE " & UpKey,
                           FnPrms(Row("BrID"), Row("DDCID"), Row("BusnsDt"), Row("SLNo")))
    End Sub

    Private Function FnRow(ByVal XMLStr As String, ByRef ErrMsg As String) As DataRow
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing
        Call New TTXMLMessage.clsXMLMessage().FuncGetXMLString(XMLStr, ColnEntVar, ds, ErrMsg)
        Return ds.Tables("Dep_tDDCUpLoad").Rows(0)
    End Function

    ''' <summary>
    ''' The first table as Dep_tDDCUpLoad with every column text (dates day first); no tables when it
    ''' has no row.
    ''' </summary>
    Private Function FnTbl(ByVal ds As DataSet) As DataSet
        If ds.Tables(0).Rows.Count = 0 Then Return New DataSet()
        ds.Tables(0).TableName = "Dep_tDDCUpLoad"
        Return New TTDeveloper.StrManip().FnXMLToDS(DAComCon.FnRtnXML(ds))
    End Function

    Friend Shared Function FnPrms(ByVal BrID As Object, ByVal DDCID As Object, ByVal BusnsDt As Object, ByVal SLNo As Object) As Object()
        Return {"@br", BrID, "@ddc", DDCID, "@dt", DALAppropriation.clsDALAppropriation.FnDt(BusnsDt), "@sl", If(IsNumeric(SLNo), SLNo, Nothing)}
    End Function

End Class
End Namespace
