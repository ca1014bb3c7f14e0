Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS.DEPOSITS_DAL
''' <summary>
''' Daily deposit collectors in DEP_tDDCEntity, keyed BrID and DDCNo (sequence DDC), each a customer of
''' CUS_tCusMst. A change first copies the row as it stood into DEP_tDDCEntity_H (history row = HistID);
''' a deleted collector is kept with Deleted 'Y'. Rows read back carry the customer's name as DDCLName.
''' </summary>
Public Class DAL_DDCEnty

    Public Property ScrXmlSchema() As String

    Private Const DDCCols As String = "BrID, DDCNo, CusID, Deleted, Approve, Reject, SendToEdit, CrtdBy, CrtdDt, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt"
    Private Const DDCKey As String = "BrID = @br AND DDCNo = @ddc"

    ''' <summary>
    ''' "-1" when the customer is an active customer of the branch, else "0".
    ''' </summary>
    Public Function FnChkCusID(ByVal UnqID As String, ByVal BrID As String, ByVal CusID As String) As String
        Return If(DAComCon.FnScalar(UnqID, "SELECT 1 FROM CUS_tCusMst WHERE CusID = @cus AND BrID = @br AND Status = 'A'", "@cus", CusID, "@br", BrID) Is Nothing, "0", "-1")
    End Function

    ''' <summary>
    ''' "1" when the customer is the collector of a DDC of the branch (other than DDCNo) that is not
    ''' deleted, else "-1".
    ''' </summary>
    Public Function FnchkCustomer(ByVal UnqID As String, ByVal BrID As String, ByVal CusID As String, ByVal DDCNo As String) As String()
        Dim RetArr(2) As String
        RetArr(0) = If(DAComCon.FnScalar(UnqID, "SELECT 1 FROM DEP_tDDCEntity WHERE BrID = @br AND CusID = @cus AND Deleted = 'N' AND DDCNo <> @ddc LIMIT 1",
                                         "@br", BrID, "@cus", CusID, "@ddc", If(DDCNo, "")) Is Nothing, "-1", "1")
        RetArr(1) = TTXMLMessage.clsXMLMessage.EmptyMsg
        Return RetArr
    End Function

    ''' <summary>
    ''' The customer's name as DDCLName; "0" when there is no such customer in the branch.
    ''' </summary>
    Public Function FnSelFrmCustmr(ByVal UnqID As String, ByVal BrID As String, ByVal CusID As String) As String()
        Return DAComCon.FnRtnArr(DAComCon.FnGetDS(UnqID, "SELECT ApplntLName AS DDCLName FROM CUS_tCusMst WHERE CusID = @cus AND BrID = @br", "@cus", CusID, "@br", BrID))
    End Function

    ''' <summary>
    ''' Inserts the DEP_tDDCEntity row of the XML with the flags it carries; (1) is its message block.
    ''' </summary>
    Public Function FnsDEPInsDDCEnty(ByVal UnqID As String, ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim RetArr(2) As String
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing
        Call New TTXMLMessage.clsXMLMessage().FuncGetXMLString(XMLStr, ColnEntVar, ds, RetArr(1))
        RetArr(0) = If(DAComCon.FnInsRow(UnqID, "DEP_tDDCEntity", ds.Tables("DEP_tDDCEntity").Rows(0)) > 0, "-1", "0")
        Return RetArr
    End Function

    ''' <summary>
    ''' Changes the collector of the XML by its evOprtnTag: D marks it deleted, R rejected (sent back
    ''' to the maker), A writes the queued version approved, MC on a menu that needs a checker only
    ''' marks it pending (SendToEdit, LstModBy, LstModDt), any other writes the columns it carries.
    ''' Those that write first copy the row into the history. "0" when there is no such collector.
    ''' </summary>
    Public Function FnsDEPUpdDDCEnty(ByVal UnqID As String, ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim RetArr(2) As String
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing
        Call New TTXMLMessage.clsXMLMessage().FuncGetXMLString(XMLStr, ColnEntVar, ds, RetArr(1))
        Dim Gen As New THEMEPROCBSGEN.clsTHEMEPROCBSGEN()
        Dim Row As DataRow = ds.Tables("DEP_tDDCEntity").Rows(0)
        Dim Prms() As Object = {"@br", Row("BrID"), "@ddc", Row("DDCNo"), "@usr", Gen.FnRtnEntColValue(ColnEntVar, "evUsrId")}
        Dim strTag As String = Gen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
        If strTag = "MC" AndAlso New TTUnAuthorized.TTUnAuthorized().FnChkApprv(UnqID, Gen.FnRtnEntColValue(ColnEntVar, "evMnuId"))(0) <> "0" Then strTag = "P"
        If strTag <> "R" AndAlso strTag <> "P" Then
            DAComCon.FnExecute(UnqID, "INSERT INTO DEP_tDDCEntity_H (" & DDCCols & ") SELECT " & DDCCols & " FROM DEP_tDDCEntity WHERE " & DDCKey, Prms)
        End If
        Dim Cnt As Integer
        Select Case strTag
            Case "D"
                Cnt = DAComCon.FnExecute(UnqID, "UPDATE DEP_tDDCEntity SET Deleted = 'Y', LstModBy = @usr, LstModDt = NOW() WHERE " & DDCKey & " AND Deleted = 'N'", Prms)
            Case "R"
                Cnt = DAComCon.FnExecute(UnqID, "UPDATE DEP_tDDCEntity SET Reject = 'Y', SendToEdit = 'N' WHERE " & DDCKey, Prms)
            Case "P"
                Cnt = DAComCon.FnExecute(UnqID, "UPDATE DEP_tDDCEntity SET SendToEdit = 'Y', LstModBy = @usr, LstModDt = @dt WHERE " & DDCKey, Prms.Concat({"@dt", CDate(Row("LstModDt"))}).ToArray())
            Case Else
                If strTag = "A" Then
                    For Each Pair As String() In {({"Approve", "Y"}), ({"Reject", "N"}), ({"SendToEdit", "N"})}
                        If Not Row.Table.Columns.Contains(Pair(0)) Then Row.Table.Columns.Add(Pair(0))
                        Row(Pair(0)) = Pair(1)
                    Next
                End If
                Cnt = DAComCon.FnUpdRow(UnqID, "DEP_tDDCEntity", Row, "BrID", "DDCNo")
        End Select
        RetArr(0) = If(Cnt > 0, "-1", "0")
        Return RetArr
    End Function

    ''' <summary>
    ''' The collector (BrID, DDCNo, CusID, DDCLName): Oprtn "H" the history row HistID, else the
    ''' collector of the branch. "-1" found, "0" not.
    ''' </summary>
    Public Function FnsDEPSelDDCEnty(ByVal UnqID As String, ByVal Oprtn As String, ByVal DDCNo As String, ByVal BrID As String, Optional ByVal HistID As Integer = 0) As String()
        Dim strSel As String = "SELECT d.BrID, d.DDCNo, d.CusID, COALESCE(c.ApplntLName, '') AS DDCLName FROM "
        If Oprtn = "H" Then
            Return DAComCon.FnRtnArr(DAComCon.FnGetDS(UnqID, strSel & "DEP_tDDCEntity_H d LEFT JOIN CUS_tCusMst c ON c.CusID = d.CusID WHERE d.HistID = @id", "@id", HistID))
        End If
        Return DAComCon.FnRtnArr(DAComCon.FnGetDS(UnqID, strSel & "DEP_tDDCEntity d LEFT JOIN CUS_tCusMst c ON c.CusID = d.CusID WHERE d.BrID = @br AND d.DDCNo = @ddc",
                                                  "@br", BrID, "@ddc", DDCNo))
    End Function

    ''' <summary>
    ''' SendToEdit, LstModBy and LstModDt of the collector; "0" when there is none.
    ''' </summary>
    Public Function FnFetchRecStatus(ByVal UnqID As String, ByVal BrID As String, ByVal DDCNo As String) As String()
        Return DAComCon.FnRtnArr(DAComCon.FnGetDS(UnqID, "SELECT SendToEdit, LstModBy, LstModDt FROM DEP_tDDCEntity WHERE " & DDCKey, "@br", BrID, "@ddc", DDCNo))
    End Function

End Class
End Namespace
