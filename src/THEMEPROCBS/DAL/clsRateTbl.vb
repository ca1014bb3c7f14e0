Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS.DAL_DEPOSITS
''' <summary>
''' What the rate, FRW-rate, charge and special-rate tables have in common: a header keyed by the
''' screen's key columns (EffDate a date), with the record-status columns; for the grid screens slab
''' rows in DetTbl that belong to the header through IDCol and travel in TBLCONTROL.GrdCol. Before a
''' header is changed it is copied into HdrTbl_H under a new HistID, and its slab rows into DetTbl_H
''' under that HistID.
''' </summary>
Friend Class clsRateTbl

    Friend ReadOnly HdrTbl, DetTbl, IDCol, GrdCol As String
    Friend ReadOnly KeyCols() As String

    Friend Sub New(ByVal HdrTbl As String, ByVal KeyCols() As String, Optional ByVal DetTbl As String = Nothing, Optional ByVal IDCol As String = Nothing, Optional ByVal GrdCol As String = Nothing)
        Me.HdrTbl = HdrTbl : Me.KeyCols = KeyCols : Me.DetTbl = DetTbl : Me.IDCol = IDCol : Me.GrdCol = GrdCol
    End Sub

    ''' <summary>
    ''' "h.Key0 = @k0 AND …" for the key columns.
    ''' </summary>
    Friend Function FnWhere() As String
        Return String.Join(" AND ", KeyCols.Select(Function(c, i) "h.`" & c & "` = @k" & i))
    End Function

    ''' <summary>
    ''' The parameters of FnWhere; an EffDate that is no date matches nothing.
    ''' </summary>
    Friend Function FnPrms(ByVal Keys() As Object) As Object()
        Return KeyCols.SelectMany(Function(c, i) New Object() {"@k" & i, If(c = "EffDate", If(IsDate(Keys(i)), CObj(CDate(Keys(i))), Nothing), Keys(i))}).ToArray()
    End Function

    Friend Function FnRowKeys(ByVal Row As DataRow) As Object()
        Return KeyCols.Select(Function(c) Row(c)).ToArray()
    End Function

    Friend Function FnExists(ByVal UnqID As String, ByVal Keys() As Object, Optional ByVal strCond As String = "") As Boolean
        Return DAComCon.FnScalar(UnqID, "SELECT COUNT(*) FROM " & HdrTbl & " h WHERE " & FnWhere() & strCond, FnPrms(Keys)) > 0
    End Function

    ''' <summary>
    ''' "-1" when the record exists and meets strCond (never approved, or sent to edit), else "0".
    ''' </summary>
    Friend Function FnChk(ByVal UnqID As String, ByVal Keys() As Object, ByVal strCond As String) As String
        Return If(FnExists(UnqID, Keys, " AND " & strCond), "-1", "0")
    End Function

    ''' <summary>
    ''' SendToEdit, LstModBy and LstModDt; (0) FoundCode when found, else "0".
    ''' </summary>
    Friend Function FnRecStat(ByVal UnqID As String, ByVal Keys() As Object, ByVal FoundCode As String) As String()
        Return FnRtn(DAComCon.FnGetDS(UnqID, "SELECT SendToEdit, LstModBy, LstModDt FROM " & HdrTbl & " h WHERE " & FnWhere(), FnPrms(Keys)), FoundCode)
    End Function

    ''' <summary>
    ''' The header (all columns) and its slab rows in order, of the record or, HistID given, of an
    ''' earlier version; (0) FoundCode when found, else "0".
    ''' </summary>
    Friend Function FnFetch(ByVal UnqID As String, ByVal Keys() As Object, ByVal HistID As String, ByVal FoundCode As String) As String()
        If HistID IsNot Nothing Then
            Dim strHist As String = "SELECT * FROM " & HdrTbl & "_H WHERE HistID = @h"
            If DetTbl IsNot Nothing Then strHist &= "; SELECT * FROM " & DetTbl & "_H WHERE HistID = @h ORDER BY PKID"
            Return FnRtn(DAComCon.FnGetDS(UnqID, strHist, "@h", If(IsNumeric(HistID), HistID, Nothing)), FoundCode)
        End If
        Dim strSQL As String = "SELECT h.* FROM " & HdrTbl & " h WHERE " & FnWhere()
        If DetTbl IsNot Nothing Then strSQL &= "; SELECT d.* FROM " & DetTbl & " d " & FnJoin() & " WHERE " & FnWhere() & " ORDER BY d.PKID"
        Return FnRtn(DAComCon.FnGetDS(UnqID, strSQL, FnPrms(Keys)), FoundCode)
    End Function

    ''' <summary>
    ''' PK_ID of each slab row of the record, in grid order; "1" when there are any.
    ''' </summary>
    Friend Function FnPKID(ByVal UnqID As String, ByVal Keys() As Object) As String()
        Return FnRtn(DAComCon.FnGetDS(UnqID, "SELECT d.PKID AS PK_ID FROM " & DetTbl & " d " & FnJoin() & " WHERE " & FnWhere() & " ORDER BY d.PKID", FnPrms(Keys)), "1")
    End Function

    ''' <summary>
    ''' Saves the screen's header: NC and GC insert it, with the Stamps (name and value pairs) and
    ''' its slab rows; MC (a change that waits for a checker) only marks the stored record sent to
    ''' edit by the maker (CrtdBy, CrtdDt). A key already saved is refused with V730. (1) is the
    ''' XML's message block.
    ''' </summary>
    Friend Function FnInsert(ByVal UnqID As String, ByVal XMLStr As String, ByVal Mode As String, ByVal Lang As String, ByVal ParamArray Stamps() As Object) As String()
        Dim RetArr(2) As String
        Dim ds As DataSet = FnParse(XMLStr, RetArr(1))
        Dim Row As DataRow = ds.Tables(HdrTbl).Rows(0)
        If Mode = "MC" Then Return FnMark(UnqID, XMLStr, "SendToEdit = 'Y', LstModBy = @by, LstModDt = @dt", Row("CrtdBy"), Row("CrtdDt"))
        If FnExists(UnqID, FnRowKeys(Row)) Then
            RetArr(0) = "0"
            RetArr(1) = FnMsg(RetArr(1), "V730", Lang)
            Return RetArr
        End If
        For Indx As Integer = 0 To Stamps.Length - 2 Step 2
            FnSet(Row, CStr(Stamps(Indx)), Stamps(Indx + 1))
        Next
        DAComCon.FnInsRow(UnqID, HdrTbl, Row)
        If DetTbl IsNot Nothing Then FnSetDet(UnqID, ds, Row(IDCol))
        RetArr(0) = "-1"
        Return RetArr
    End Function

    ''' <summary>
    ''' Applies a record (the screen's on a change without checker, the queued copy on approval):
    ''' keeps the version as it stood in history, writes the header's columns but the creator and
    ''' the ids, marks it approved and replaces its slab rows by the grid's. "0" when there is none.
    ''' </summary>
    Friend Function FnApply(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Dim RetArr(2) As String
        Dim ds As DataSet = FnParse(XMLStr, RetArr(1))
        Dim dt As DataTable = ds.Tables(HdrTbl).Copy()
        Dim Keys() As Object = FnRowKeys(dt.Rows(0))
        Dim ID As Object = If(IDCol Is Nothing, Nothing, DAComCon.FnScalar(UnqID, "SELECT h.`" & IDCol & "` FROM " & HdrTbl & " h WHERE " & FnWhere(), FnPrms(Keys)))
        For Each strCol As String In {"CrtdBy", "CrtdDt", "SRID", IDCol}
            If strCol IsNot Nothing AndAlso dt.Columns.Contains(strCol) Then dt.Columns.Remove(strCol)
        Next
        FnSet(dt.Rows(0), "Approve", "Y") : FnSet(dt.Rows(0), "SendToEdit", "N") : FnSet(dt.Rows(0), "Reject", "N")

        FnHist(UnqID, Keys)
        RetArr(0) = If(DAComCon.FnUpdRow(UnqID, HdrTbl, dt.Rows(0), KeyCols) > 0, "-1", "0")
        If RetArr(0) = "-1" AndAlso DetTbl IsNot Nothing Then FnSetDet(UnqID, ds, ID)
        Return RetArr
    End Function

    ''' <summary>
    ''' Sets strSet on the stored record (@by = UsrID, @dt = DtTime): rejected, or sent to edit.
    ''' </summary>
    Friend Function FnMark(ByVal UnqID As String, ByVal XMLStr As String, ByVal strSet As String, Optional ByVal UsrID As Object = Nothing, Optional ByVal DtTime As Object = Nothing) As String()
        Dim RetArr(2) As String
        Dim Row As DataRow = FnParse(XMLStr, RetArr(1)).Tables(HdrTbl).Rows(0)
        RetArr(0) = If(DAComCon.FnExecute(UnqID, "UPDATE " & HdrTbl & " h SET " & strSet & " WHERE " & FnWhere(),
            FnPrms(FnRowKeys(Row)).Concat({"@by", UsrID, "@dt", If(IsDate(DtTime), CObj(CDate(DtTime)), Nothing)}).ToArray()) > 0, "-1", "0")
        Return RetArr
    End Function

    ''' <summary>
    ''' Deletes the record and its slab rows; V017 when there is none.
    ''' </summary>
    Friend Function FnDelete(ByVal UnqID As String, ByVal Keys() As Object, ByVal Lang As String) As String()
        Dim RetArr(2) As String
        RetArr(1) = TTXMLMessage.clsXMLMessage.EmptyMsg
        If DetTbl IsNot Nothing Then DAComCon.FnExecute(UnqID, "DELETE d FROM " & DetTbl & " d " & FnJoin() & " WHERE " & FnWhere(), FnPrms(Keys))
        RetArr(0) = If(DAComCon.FnExecute(UnqID, "DELETE h FROM " & HdrTbl & " h WHERE " & FnWhere(), FnPrms(Keys)) > 0, "-1", "0")
        If RetArr(0) = "0" Then RetArr(1) = FnMsg(RetArr(1), "V017", Lang)
        Return RetArr
    End Function

    Private Function FnJoin() As String
        Return "JOIN " & HdrTbl & " h ON d.`" & IDCol & "` = h.`" & IDCol & "`"
    End Function

    ''' <summary>
    ''' Copies the record as it stands into the history tables.
    ''' </summary>
    Private Sub FnHist(ByVal UnqID As String, ByVal Keys() As Object)
        Dim strSQL As String = "INSERT INTO " & HdrTbl & "_H SELECT NULL, h.* FROM " & HdrTbl & " h WHERE " & FnWhere()
        If DetTbl IsNot Nothing Then strSQL &= "; INSERT INTO " & DetTbl & "_H SELECT LAST_INSERT_ID(), d.* FROM " & DetTbl & " d " & FnJoin() & " WHERE " & FnWhere()
        DAComCon.FnExecute(UnqID, strSQL, FnPrms(Keys))
    End Sub

    ''' <summary>
    ''' Replaces the slab rows of header id ID by the grid's rows that are not marked deleted (D),
    ''' keeping the PKID of rows that have one.
    ''' </summary>
    Private Sub FnSetDet(ByVal UnqID As String, ByVal ds As DataSet, ByVal ID As Object)
        DAComCon.FnExecute(UnqID, "DELETE FROM " & DetTbl & " WHERE `" & IDCol & "` = @id", "@id", ID)
        Dim dsGrd As DataSet = New TTDeveloper.StrManip().FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)(GrdCol).ToString())
        If dsGrd.Tables.Count = 0 Then Exit Sub
        For Each Row As DataRow In dsGrd.Tables(0).Rows
            If Not Row.Table.Columns.Contains("GrdRecStatus") OrElse Row("GrdRecStatus").ToString() <> "D" Then
                FnSet(Row, IDCol, ID)
                DAComCon.FnInsRow(UnqID, DetTbl, Row)
            End If
        Next
    End Sub

    Friend Shared Sub FnSet(ByVal Row As DataRow, ByVal strCol As String, ByVal Val As Object)
        If Not Row.Table.Columns.Contains(strCol) Then Row.Table.Columns.Add(strCol, GetType(String))
        Row(strCol) = If(Val, DBNull.Value)
    End Sub

    Friend Shared Function FnParse(ByVal XMLStr As String, ByRef ErrMsg As String, Optional ByVal XMLSchema As String = "") As DataSet
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing
        Call New TTXMLMessage.clsXMLMessage().FuncGetXMLString(XMLStr, ColnEntVar, ds, ErrMsg, XMLSchema)
        Return ds
    End Function

    Friend Shared Function FnMsg(ByVal ErrMsg As String, ByVal MsgID As String, ByVal Lang As String, Optional ByVal Param As String = Nothing) As String
        Dim strText As String = New TTDeveloper.StrManip().FNReadResource(MsgID, Lang, "MSG")
        If Param IsNot Nothing Then strText = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(Param, strText)
        Return New TTXMLMessage.clsXMLMessage().FuncAppendMessage(ErrMsg, MsgID, "VALIDATION", strText, "")
    End Function

    ''' <summary>
    ''' The reply of a read: (0) FoundCode when Tables(0) has rows, else "0"; (1) the XML.
    ''' </summary>
    Friend Shared Function FnRtn(ByVal ds As DataSet, ByVal FoundCode As String) As String()
        Dim RetArr() As String = DAComCon.FnRtnArr(ds)
        If RetArr(0) = "-1" Then RetArr(0) = FoundCode
        Return RetArr
    End Function

End Class
End Namespace
