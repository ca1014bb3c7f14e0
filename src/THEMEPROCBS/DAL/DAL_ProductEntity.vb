Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS
''' <summary>
''' Deposit products in SAM_tProductMst and their parameters in SAM_tPrdParams (one row a product
''' each). A change that applies data first copies both rows as they stood into the _H tables under
''' the product's next LnkID (1, 2, … a product), which clsintparam gives its interest-parameter
''' history as well.
''' </summary>
Public Class DAL_ProductEntity

    Public Property ScrXmlSchema() As String

    Private Const StatCols As String = "Approve,Reject,SendToEdit,CrtdBy,CrtdDt,LstModBy,LstModDt,LstApprvdBy,LstApprvdDt,HistID,LnkID"

    Private objGen As New THEMEPROCBSGEN.clsTHEMEPROCBSGEN
    Private objSeq As New TTSeqCreator.DAComCon_SeqCreator

    ''' <summary>
    ''' The next internal product id of sequence Purpose, shown but not taken; "" when none.
    ''' </summary>
    Public Function FnGenID(ByVal UnqID As String, ByVal Purpose As String, ByVal BrID As String) As String
        Return FnSeqVal(objSeq.GetNextValue(UnqID, Purpose, BrID))
    End Function

    ''' <summary>
    ''' Takes the next id of sequence Purpose: CurID when that is still the next, else the id taken.
    ''' </summary>
    Public Function FnSetID(ByVal UnqID As String, ByVal CurID As String, ByVal Purpose As String, ByVal BrID As String) As String
        Return FnSeqVal(objSeq.SetNextValue(UnqID, CurID, Purpose, "", BrID))
    End Function

    Private Function FnSeqVal(ByVal strXML As String) As String
        If strXML = "" Then Return ""
        Return CStr(New TTDeveloper.StrManip().FnXMLToDS(strXML).Tables(0).Rows(0)("Value"))
    End Function

    ''' <summary>
    ''' Inserts the SAM_tProductMst and SAM_tPrdParams rows of the screen XML, approved at once
    ''' (Approve "Y", LstApprvdBy AUTO) or pending ("N", SendToEdit Y), created by evUsrId at
    ''' evDateTime. (1) is the XML's message block.
    ''' </summary>
    Public Function FuncInsProductMst(ByVal UnqID As String, ByVal XMLStr As String, ByVal Approve As String, ByVal AllowOverride As String) As String()
        Dim RetArr(2) As String
        Dim ColnEntVar() As Collection = Nothing
        Dim ds As DataSet = FnParse(XMLStr, ColnEntVar, RetArr(1))
        Dim strDt As String = objGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
        Dim blnAuto As Boolean = UCase(Approve) = "Y"
        Dim strPrdID As String = CStr(ds.Tables("SAM_tProductMst").Rows(0)("PrdID"))
        Dim Cnt As Integer = 0
        For Each strTable As String In {"SAM_tProductMst", "SAM_tPrdParams"}
            Dim Row As DataRow = ds.Tables(strTable).Rows(0)
            FnSet(Row, "PrdID", strPrdID)
            FnSet(Row, "Approve", If(blnAuto, "Y", "N"))
            FnSet(Row, "Reject", "N")
            FnSet(Row, "SendToEdit", If(blnAuto, "N", "Y"))
            FnSet(Row, "CrtdBy", objGen.FnRtnEntColValue(ColnEntVar, "evUsrId"))
            FnSet(Row, "CrtdDt", strDt)
            If blnAuto Then
                FnSet(Row, "LstApprvdBy", "AUTO")
                FnSet(Row, "LstApprvdDt", strDt)
            End If
            Cnt += DAComCon.FnInsRow(UnqID, strTable, Row)
        Next
        RetArr(0) = If(Cnt = 2, "-1", "0")
        Return RetArr
    End Function

    ''' <summary>
    ''' Changes the product of the screen XML. State "R": rejected (a change of an approved product
    ''' waits no more: SendToEdit N). State "Y": a change waits for
    ''' approval (SendToEdit Y, LstModBy/LstModDt from evUsrId/evDateTime); the data stays. State
    ''' "N" with Approve "Y" (any case): both rows go to history, then take the XML's columns and
    ''' become approved. "0" when there is no such product.
    ''' </summary>
    Public Function FuncupdProductMst(ByVal UnqID As String, ByVal XMLStr As String, ByVal AllowOverride As String, ByVal State As String, ByVal Approve As String) As String()
        Dim RetArr(2) As String
        Dim ColnEntVar() As Collection = Nothing
        Dim ds As DataSet = FnParse(XMLStr, ColnEntVar, RetArr(1))
        Dim strPrdID As String = CStr(ds.Tables("SAM_tProductMst").Rows(0)("PrdID"))
        Dim Cnt As Integer

        If State = "R" Then
            Cnt = DAComCon.FnExecute(UnqID, "UPDATE SAM_tProductMst SET Reject = 'Y', SendToEdit = IF(Approve = 'Y', 'N', SendToEdit) WHERE PrdID = @id", "@id", strPrdID)
        ElseIf State = "Y" Then
            Cnt = DAComCon.FnExecute(UnqID, "UPDATE SAM_tProductMst SET SendToEdit = 'Y', LstModBy = @by, LstModDt = @dt WHERE PrdID = @id", "@id", strPrdID,
                "@by", objGen.FnRtnEntColValue(ColnEntVar, "evUsrId"), "@dt", CDate(objGen.FnRtnEntColValue(ColnEntVar, "evDateTime")))
        ElseIf UCase(Approve) = "Y" Then
            Dim LnkID As Object = DAComCon.FnScalar(UnqID, "SELECT COALESCE(MAX(LnkID), 0) + 1 FROM SAM_tProductMst_H WHERE PrdID = @id", "@id", strPrdID)
            For Each strTable As String In {"SAM_tProductMst", "SAM_tPrdParams"}
                DAComCon.FnExecute(UnqID, "INSERT INTO " & strTable & "_H SELECT NULL, @lnk, t.* FROM " & strTable & " t WHERE PrdID = @id", "@id", strPrdID, "@lnk", LnkID)
                Dim TblRow As DataRow = ds.Tables(strTable).Rows(0)
                FnSet(TblRow, "PrdID", strPrdID)
                FnSet(TblRow, "Approve", "Y")
                FnSet(TblRow, "Reject", "N")
                FnSet(TblRow, "SendToEdit", "N")
                Cnt += DAComCon.FnUpdRow(UnqID, strTable, TblRow, "PrdID")
            Next
        End If
        RetArr(0) = If(Cnt > 0, "-1", "0")
        Return RetArr
    End Function

    ''' <summary>
    ''' The product (Colparam(1) = PrdID): tables SAM_tProductMst and SAM_tPrdParams with the
    ''' screen's columns only. "0" when there is no such product.
    ''' </summary>
    Public Function FuncSelProductMst(ByVal UnqID As String, ByVal Colparam As Collection) As String()
        Dim ds As DataSet = FnTables(UnqID, "", "PrdID = @id", "@id", CStr(Colparam(1)))
        Return DAComCon.FnRtnArr(ds)
    End Function

    ''' <summary>
    ''' The earlier version in history row Colparam(1): SAM_tProductMst and SAM_tPrdParams as they
    ''' stood, with the screen's columns only.
    ''' </summary>
    Public Function FuncGetHisProductMst(ByVal UnqID As String, ByVal Colparam As Collection) As DataSet
        Dim PKID As Object = If(IsNumeric(Colparam(1)), Colparam(1), Nothing)
        Dim ds As DataSet = FnTables(UnqID, "_H", "(PrdID, LnkID) = (SELECT PrdID, LnkID FROM SAM_tProductMst_H WHERE HistID = @pk)", "@pk", PKID)
        Return New TTDeveloper.StrManip().FnXMLToDS(DAComCon.FnRtnXML(ds))
    End Function

    ''' <summary>
    ''' LnkID of history row PKID, which names the same version's interest-parameter history.
    ''' </summary>
    Public Function FuncGetLnkID(ByVal UnqID As String, ByVal PKID As String) As String()
        Return DAComCon.FnRtnArr(DAComCon.FnGetDS(UnqID, "SELECT LnkID, PrdID FROM SAM_tProductMst_H WHERE HistID = @pk", "@pk", If(IsNumeric(PKID), PKID, Nothing)))
    End Function

    ''' <summary>
    ''' PrdDesc of the product PrdID (the parent product on the screen); "0" when none.
    ''' </summary>
    Public Function FnGetDescFld(ByVal UnqID As String, ByVal PrdID As String) As String()
        Return DAComCon.FnRtnArr(DAComCon.FnGetDS(UnqID, "SELECT PrdDesc FROM SAM_tProductMst WHERE PrdID = @id", "@id", PrdID))
    End Function

    ''' <summary>
    ''' SendToEdit, LstModBy and LstModDt of the product; "0" when none.
    ''' </summary>
    Public Function FnFetchRecStatus(ByVal UnqID As String, ByVal PrdID As String) As String()
        Return DAComCon.FnRtnArr(DAComCon.FnGetDS(UnqID, "SELECT SendToEdit, LstModBy, LstModDt FROM SAM_tProductMst WHERE PrdID = @id", "@id", PrdID))
    End Function

    ''' <summary>
    ''' Both tables (or their _H tables) WHERE strWhere, less the status columns.
    ''' </summary>
    Private Function FnTables(ByVal UnqID As String, ByVal strSuffix As String, ByVal strWhere As String, ByVal ParamArray Prms() As Object) As DataSet
        Dim ds As New DataSet()
        For Each strTable As String In {"SAM_tProductMst", "SAM_tPrdParams"}
            Dim dt As DataTable = DAComCon.FnGetDS(UnqID, "SELECT * FROM " & strTable & strSuffix & " WHERE " & strWhere, Prms).Tables(0).Copy()
            dt.TableName = strTable
            For Each strCol As String In StatCols.Split(","c)
                If dt.Columns.Contains(strCol) Then dt.Columns.Remove(strCol)
            Next
            ds.Tables.Add(dt)
        Next
        Return ds
    End Function

    Private Function FnParse(ByVal XMLStr As String, ByRef ColnEntVar() As Collection, ByRef ErrMsg As String) As DataSet
        Dim ds As DataSet = Nothing
        Call New TTXMLMessage.clsXMLMessage().FuncGetXMLString(XMLStr, ColnEntVar, ds, ErrMsg, ScrXmlSchema)
        Return ds
    End Function

    Private Sub FnSet(ByVal Row As DataRow, ByVal strCol As String, ByVal Val As String)
        If Not Row.Table.Columns.Contains(strCol) Then Row.Table.Columns.Add(strCol, GetType(String))
        Row(strCol) = Val
    End Sub

End Class
End Namespace
