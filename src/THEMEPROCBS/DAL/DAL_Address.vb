Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS
''' <summary>
''' Addresses of customers, accounts and nominees in SAM_tAddDetl, one row a PURPOSE (Cus, NOM,
''' DepCus, … compared without case), ID, SUBID and AddType. A change first copies the rows as they
''' stood into SAM_tAddDetl_H. Rows read back carry PURPOSE, ID, the address fields and STATUS "U"
''' (stored), without SUBID and the approval columns, which the screens add themselves.
''' </summary>
Public Class DAL_Address

    Private Const AddCols As String = "PURPOSE, ID, AddType, Address1, Address2, City, PinCode, Phone, 'U' AS STATUS"

    ''' <summary>
    ''' The addresses of the id for the purpose (of a nominee only the active ones); "0" when there
    ''' are none, but "-1" with no rows when no SubID is given (the collector screen's call).
    ''' </summary>
    Public Function FuncFetchAddDetail(ByVal UnqID As String, ByVal ID As String, ByVal Purpose As String, Optional ByVal SubID As String = Nothing) As String()
        Return FnAnyRtn(DEPOSITS_DAL.DAL_DepAcctCreation.FnRtn(DAComCon.FnGetDS(UnqID, "SELECT " & AddCols & " FROM SAM_tAddDetl WHERE PURPOSE = @pur AND ID = @id" &
            If(UCase(Purpose) = "NOM", " AND Active = 'Y'", "") & " ORDER BY SUBID, AddType", "@pur", Purpose, "@id", ID)), SubID)
    End Function

    ''' <summary>
    ''' The addresses of the id for the purpose as they stood before their last change (SubID as in
    ''' FuncFetchAddDetail); addresses that never changed have no history copy and are read as they
    ''' stand.
    ''' </summary>
    Public Function FuncFetchAddDetail_H(ByVal UnqID As String, ByVal ID As String, ByVal Purpose As String, Optional ByVal SubID As String = Nothing) As String()
        Dim ds As DataSet = DAComCon.FnGetDS(UnqID, "SELECT " & AddCols & " FROM SAM_tAddDetl_H h WHERE PURPOSE = @pur AND ID = @id " &
            "AND HistID = (SELECT MAX(HistID) FROM SAM_tAddDetl_H x WHERE x.PURPOSE = h.PURPOSE AND x.ID = h.ID AND x.SUBID = h.SUBID AND x.AddType = h.AddType) " &
            "ORDER BY SUBID, AddType", "@pur", Purpose, "@id", ID)
        If ds.Tables(0).Rows.Count = 0 Then Return FuncFetchAddDetail(UnqID, ID, Purpose, SubID)
        Return FnAnyRtn(DEPOSITS_DAL.DAL_DepAcctCreation.FnRtn(ds), SubID)
    End Function

    Private Function FnAnyRtn(ByVal RetArr() As String, ByVal SubID As String) As String()
        If SubID Is Nothing Then RetArr(0) = "-1"
        Return RetArr
    End Function

    ''' <summary>
    ''' The addresses of the id, purpose and SUBID.
    ''' </summary>
    Public Function FuncViewAddDetail(ByVal UnqID As String, ByVal ID As String, ByVal Purpose As String, ByVal SubID As String) As String()
        Return DEPOSITS_DAL.DAL_DepAcctCreation.FnRtn(DAComCon.FnGetDS(UnqID, "SELECT " & AddCols & " FROM SAM_tAddDetl WHERE PURPOSE = @pur AND ID = @id AND SUBID = @sub ORDER BY AddType",
            "@pur", Purpose, "@id", ID, "@sub", If(IsNumeric(SubID), SubID, "1")))
    End Function

    ''' <summary>
    ''' Writes the ITEMDET rows of XMLStr (PURPOSE, ID, SUBID, AddType, address fields, STATUS and
    ''' the approval columns): a stored row is updated (after copying it to history), any other is
    ''' inserted. Mode "A" (an approval) writes the rows approved. Flag ("N" new, "Y" update) is the
    ''' callers'. "-1", or "0" when nothing was written.
    ''' </summary>
    Public Function FuncSetToDB(ByVal UnqID As String, ByVal XMLStr As String, ByVal Flag As String, ByVal Mode As String) As String()
        Dim RetArr(2) As String
        Dim ds As DataSet = New TTDeveloper.StrManip().FnXMLToDS(XMLStr)
        Dim Cnt As Integer = 0
        If ds.Tables.Count > 0 Then
            Dim dt As DataTable = ds.Tables(0)
            If Not dt.Columns.Contains("SUBID") Then dt.Columns.Add("SUBID").DefaultValue = "1"
            If Not dt.Columns.Contains("AddType") Then dt.Columns.Add("AddType").DefaultValue = "PER"
            If Mode = "A" Then
                For Each strCol As String In {"Approve", "Reject", "SendToEdit"}
                    If Not dt.Columns.Contains(strCol) Then dt.Columns.Add(strCol)
                    For Each Row As DataRow In dt.Rows
                        Row(strCol) = If(strCol = "Approve", "Y", "N")
                    Next
                Next
            End If
            For Each Row As DataRow In dt.Rows
                If IsDBNull(Row("SUBID")) OrElse Row("SUBID").ToString() = "" Then Row("SUBID") = "1"
                If IsDBNull(Row("AddType")) OrElse Row("AddType").ToString() = "" Then Row("AddType") = "PER"
                Dim Prms() As Object = {"@pur", Row("PURPOSE"), "@id", Row("ID"), "@sub", Row("SUBID"), "@typ", Row("AddType")}
                Dim Exists As Boolean = CInt(DAComCon.FnScalar(UnqID, "SELECT COUNT(*) FROM SAM_tAddDetl WHERE PURPOSE = @pur AND ID = @id AND SUBID = @sub AND AddType = @typ", Prms)) > 0
                If Exists Then
                    DAComCon.FnExecute(UnqID, "INSERT INTO SAM_tAddDetl_H SELECT NULL, t.* FROM SAM_tAddDetl t WHERE PURPOSE = @pur AND ID = @id AND SUBID = @sub AND AddType = @typ", Prms)
                    Cnt += DAComCon.FnUpdRow(UnqID, "SAM_tAddDetl", Row, "PURPOSE", "ID", "SUBID", "AddType")
                Else
                    Cnt += DAComCon.FnInsRow(UnqID, "SAM_tAddDetl", Row)
                End If
            Next
        End If
        RetArr(0) = If(Cnt > 0, "-1", "0")
        RetArr(1) = TTXMLMessage.clsXMLMessage.EmptyMsg
        Return RetArr
    End Function

End Class
End Namespace
