Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS.DEPOSITS_DAL
''' <summary>
''' Cancellations of issued receipts in DEP_tInstrCancDetl, keyed BrID, InvType (the DocType of the
''' receipt register) and ReceiptNo. The receipt is one that account opening's print wrote into
''' DEP_tRcptRegister; it is marked Cancelled when the cancellation is approved, and again not
''' cancelled when the cancellation is deleted. A change of the data first copies the row as it
''' stood into DEP_tInstrCancDetl_H. Message blocks in (1) start with the XML's own messages.
''' </summary>
Public Class DAL_CertCancel

    Public Property ScrXmlSchema() As String

    Private Const CancCols As String = "BrID, InvType, ReceiptNo, PrdID, AcctID, CancelChkNo, Reason, Remarks"
    Private Const StatCols As String = "Approve, Reject, SendToEdit, CrtdBy, CrtdDt, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt"
    Private Const CancKey As String = "BrID = @br AND InvType = @inv AND ReceiptNo = @no"

    Private objXMLMsg As New TTXMLMessage.clsXMLMessage
    Private objGen As New THEMEPROCBSGEN.clsTHEMEPROCBSGEN

    ''' <summary>
    ''' "-1" (the save is refused) when the receipt has a cancellation already or cheque ChqNo is
    ''' the cancel cheque of another cancellation of the branch; else "0".
    ''' </summary>
    Public Function FnChkcanchk(ByVal UnqID As String, ByVal XMLStr As String, ByVal BrID As String, ByVal PrdID As String, ByVal ReceiptNo As String, ByVal ChqNo As String) As String()
        Dim RetArr(2) As String
        Dim ColnEntVar() As Collection = Nothing
        Dim Row As DataRow = FnDS(XMLStr, ColnEntVar, RetArr(1)).Tables("DEP_tInstrCancDetl").Rows(0)
        RetArr(0) = If(DAComCon.FnScalar(UnqID, "SELECT COUNT(*) FROM DEP_tInstrCancDetl WHERE (" & CancKey & ") OR (BrID = @br AND @chq <> '' AND CancelChkNo = @chq)",
                                         "@br", BrID, "@inv", Row("InvType"), "@no", ReceiptNo, "@chq", If(ChqNo, "")) > 0, "-1", "0")
        Return RetArr
    End Function

    ''' <summary>
    ''' "-1" when receipt ReceiptNo of the XML's InvType was issued to account AcctID of branch BrID
    ''' and is not cancelled; else "0".
    ''' </summary>
    Public Function FnChkrcpvald(ByVal UnqID As String, ByVal XMLStr As String, ByVal BrID As String, ByVal AcctID As String, ByVal ReceiptNo As String, ByVal ChqNo As String) As String()
        Dim RetArr(2) As String
        Dim ColnEntVar() As Collection = Nothing
        Dim Row As DataRow = FnDS(XMLStr, ColnEntVar, RetArr(1)).Tables("DEP_tInstrCancDetl").Rows(0)
        RetArr(0) = If(DAComCon.FnScalar(UnqID, "SELECT 1 FROM DEP_tRcptRegister WHERE BrID = @br AND DocType = @inv AND RcptNo = @no AND AcctID = @acct AND Cancelled = 'N'",
                                         "@br", BrID, "@inv", Row("InvType"), "@no", ReceiptNo, "@acct", AcctID) Is Nothing, "0", "-1")
        Return RetArr
    End Function

    ''' <summary>
    ''' Inserts the cancellation of the XML for account BrID/PrdID/AcctID with cancel cheque
    ''' TBLCONTROL.ChqNo: approved ("Auto") when AppryN is "Y", else pending. An approved one cancels
    ''' the receipt.
    ''' </summary>
    Public Function FnsDEPINSCertCancel(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String, ByVal XMLStr As String,
                                        ByVal AppryN As String, ByVal AllowOverride As String) As String()
        Dim RetArr(2) As String
        Dim ColnEntVar() As Collection = Nothing
        Dim ds As DataSet = FnDS(XMLStr, ColnEntVar, RetArr(1))
        Dim Row As DataRow = ds.Tables("DEP_tInstrCancDetl").Rows(0)
        Dim blnAppr As Boolean = AppryN = "Y"
        FnSet(Row, "PrdID", PrdID)
        FnSet(Row, "AcctID", AcctID)
        FnSet(Row, "CancelChkNo", ds.Tables("TBLCONTROL").Rows(0)("ChqNo"))
        FnSet(Row, "Approve", If(blnAppr, "Y", "N"))
        FnSet(Row, "Reject", "N")
        FnSet(Row, "SendToEdit", If(blnAppr, "N", "Y"))
        If Not Row.Table.Columns.Contains("CrtdBy") OrElse Row("CrtdBy").ToString() = "" Then
            FnSet(Row, "CrtdBy", objGen.FnRtnEntColValue(ColnEntVar, "evUsrId"))
            FnSet(Row, "CrtdDt", objGen.FnRtnEntColValue(ColnEntVar, "evLogDt"))
        End If
        If blnAppr Then
            FnSet(Row, "LstApprvdBy", "Auto")
            FnSet(Row, "LstApprvdDt", objGen.FnRtnEntColValue(ColnEntVar, "evLogDt"))
        End If
        RetArr(0) = If(DAComCon.FnInsRow(UnqID, "DEP_tInstrCancDetl", Row) > 0, "-1", "0")
        If blnAppr AndAlso RetArr(0) = "-1" Then FnCancelRcpt(UnqID, Row)
        Return RetArr
    End Function

    ''' <summary>
    ''' Before a change: "-1" when account AcctID has the cancellation of receipt ReceiptNo and
    ''' cheque ChqNo is not the cancel cheque of another; else "0" with V017 or V340.
    ''' </summary>
    Public Function FuncupdateCancel(ByVal UnqID As String, ByVal BrID As String, ByVal AcctID As String, ByVal ReceiptNo As String, ByVal ChqNo As String) As String()
        Dim RetArr(2) As String
        RetArr(0) = "-1"
        RetArr(1) = TTXMLMessage.clsXMLMessage.EmptyMsg
        If DAComCon.FnScalar(UnqID, "SELECT 1 FROM DEP_tInstrCancDetl WHERE BrID = @br AND ReceiptNo = @no AND AcctID = @acct", "@br", BrID, "@no", ReceiptNo, "@acct", AcctID) Is Nothing Then
            RetArr(0) = "0"
            RetArr(1) = FnMsg(RetArr(1), "V017")
        ElseIf DAComCon.FnScalar(UnqID, "SELECT 1 FROM DEP_tInstrCancDetl WHERE BrID = @br AND ReceiptNo <> @no AND @chq <> '' AND CancelChkNo = @chq",
                                 "@br", BrID, "@no", ReceiptNo, "@chq", If(ChqNo, "")) IsNot Nothing Then
            RetArr(0) = "0"
            RetArr(1) = FnMsg(RetArr(1), "V340")
        End If
        Return RetArr
    End Function

    ''' <summary>
    ''' Changes the cancellation of the XML. AppryN (case matters): "y" a change approved at once,
    ''' "Y" a change waiting for a checker (the row is only marked: SendToEdit, LstModBy/Dt), "N" the
    ''' approval (the queued Reason, Remarks and TBLCONTROL.ChqNo, LstApprvdBy/Dt; an approved row
    ''' goes to history first), "R" the reject. An approved row cancels the receipt. RejYN carries
    ''' nothing.
    ''' </summary>
    Public Function FuncupdCertCancel(ByVal UnqID As String, ByVal XMLStr As String, ByVal AllowOverride As String, ByVal AppryN As String, ByVal RejYN As String) As String()
        Dim RetArr(2) As String
        Dim ColnEntVar() As Collection = Nothing
        Dim ds As DataSet = FnDS(XMLStr, ColnEntVar, RetArr(1))
        Dim Row As DataRow = ds.Tables("DEP_tInstrCancDetl").Rows(0)
        Dim Cnt As Integer
        Select Case AppryN
            Case "R"
                Cnt = DAComCon.FnExecute(UnqID, "UPDATE DEP_tInstrCancDetl SET Reject = 'Y', SendToEdit = 'N' WHERE " & CancKey, FnKeyPrms(Row))
            Case "Y"
                Cnt = DAComCon.FnUpdRow(UnqID, "DEP_tInstrCancDetl", DAL_ChgAcctStat.FnRow(New Dictionary(Of String, Object) From {{"BrID", Row("BrID")}, {"InvType", Row("InvType")},
                    {"ReceiptNo", Row("ReceiptNo")}, {"SendToEdit", "Y"}, {"LstModBy", objGen.FnRtnEntColValue(ColnEntVar, "evUsrId")},
                    {"LstModDt", objGen.FnRtnEntColValue(ColnEntVar, "evLogDt")}}), "BrID", "InvType", "ReceiptNo")
            Case Else
                If ds.Tables.Contains("TBLCONTROL") Then FnSet(Row, "CancelChkNo", ds.Tables("TBLCONTROL").Rows(0)("ChqNo"))
                FnSet(Row, "Approve", "Y")
                FnSet(Row, "Reject", "N")
                FnSet(Row, "SendToEdit", "N")
                If AppryN <> "N" Then
                    FnSet(Row, "LstModBy", objGen.FnRtnEntColValue(ColnEntVar, "evUsrId"))
                    FnSet(Row, "LstModDt", objGen.FnRtnEntColValue(ColnEntVar, "evLogDt"))
                ElseIf Not Row.Table.Columns.Contains("LstApprvdBy") Then
                    FnSet(Row, "LstApprvdBy", objGen.FnRtnEntColValue(ColnEntVar, "evUsrId"))
                    FnSet(Row, "LstApprvdDt", objGen.FnRtnEntColValue(ColnEntVar, "evLogDt"))
                End If
                DAComCon.FnExecute(UnqID, "INSERT INTO DEP_tInstrCancDetl_H (" & CancCols & ", " & StatCols & ") SELECT " & CancCols & ", " & StatCols &
                                   " FROM DEP_tInstrCancDetl WHERE Approve = 'Y' AND " & CancKey, FnKeyPrms(Row))
                Cnt = DAComCon.FnUpdRow(UnqID, "DEP_tInstrCancDetl", Row, "BrID", "InvType", "ReceiptNo")
        End Select
        RetArr(0) = If(Cnt > 0, "-1", "0")
        If RetArr(0) = "-1" AndAlso (AppryN = "N" OrElse AppryN = "y") Then FnCancelRcpt(UnqID, Row)
        Return RetArr
    End Function

    ''' <summary>
    ''' "-1" with SendToEdit, LstModBy and LstModDt of the cancellation; "0" when there is none.
    ''' </summary>
    Public Function FnFetchRecStatus(ByVal UnqID As String, ByVal BrID As String, ByVal InvType As String, ByVal ReceiptNo As String) As String()
        Return DAComCon.FnRtnArr(DAComCon.FnGetDS(UnqID, "SELECT SendToEdit, LstModBy, LstModDt FROM DEP_tInstrCancDetl WHERE " & CancKey,
                                                  "@br", BrID, "@inv", InvType, "@no", ReceiptNo))
    End Function

    ''' <summary>
    ''' The cancellation as history row PKID held it; "0" when there is no such row.
    ''' </summary>
    Public Function FuncSelCerCancel_H(ByVal UnqID As String, ByVal PKID As String) As String()
        Return DAComCon.FnRtnArr(DAComCon.FnGetDS(UnqID, "SELECT " & CancCols & " FROM DEP_tInstrCancDetl_H WHERE HistID = @pk", "@pk", If(IsNumeric(PKID), PKID, Nothing)))
    End Function

    ''' <summary>
    ''' Deletes the cancellation, makes its receipt valid again and drops the menu's queue entry and
    ''' drafts of key ScrMVal; "0" with V017 when there is no such cancellation.
    ''' </summary>
    Public Function FnDelCertCancel(ByVal UnqID As String, ByVal BrID As String, ByVal InvType As String, ByVal ReceiptNo As String, ByVal ScrMVal As String,
                                    ByVal DelXML As String, ByVal Mode As String, ByVal ScrID As String) As String()
        Dim RetArr(2) As String
        Dim Prms() As Object = {"@br", BrID, "@inv", InvType, "@no", ReceiptNo}
        If DAComCon.FnExecute(UnqID, "DELETE FROM DEP_tInstrCancDetl WHERE " & CancKey, Prms) = 0 Then
            RetArr(0) = "0"
            RetArr(1) = FnMsg(TTXMLMessage.clsXMLMessage.EmptyMsg, "V017")
            Return RetArr
        End If
        DAComCon.FnExecute(UnqID, "UPDATE DEP_tRcptRegister SET Cancelled = 'N' WHERE BrID = @br AND DocType = @inv AND RcptNo = @no", Prms)
        For Each strTbl As String In {"FRW_tUnAuth", "FRW_tDraft"}
            DAComCon.FnExecute(UnqID, "DELETE FROM " & strTbl & " WHERE MnuID = @mnu AND ScrMVal = @key", "@mnu", ScrID, "@key", ScrMVal)
        Next
        RetArr(0) = "-1"
        RetArr(1) = TTXMLMessage.clsXMLMessage.EmptyMsg
        Return RetArr
    End Function

    Private Function FnDS(ByVal XMLStr As String, ByRef ColnEntVar() As Collection, ByRef ErrMsg As String) As DataSet
        Dim ds As DataSet = Nothing
        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, ErrMsg, ScrXmlSchema)
        Return ds
    End Function

    Private Sub FnCancelRcpt(ByVal UnqID As String, ByVal Row As DataRow)
        DAComCon.FnExecute(UnqID, "UPDATE DEP_tRcptRegister SET Cancelled = 'Y' WHERE BrID = @br AND DocType = @inv AND RcptNo = @no", FnKeyPrms(Row))
    End Sub

    Private Function FnKeyPrms(ByVal Row As DataRow) As Object()
        Return {"@br", Row("BrID"), "@inv", Row("InvType"), "@no", Row("ReceiptNo")}
    End Function

    ''' <summary>
    ''' Sets the column, adding it as text when the row's table lacks it.
    ''' </summary>
    Private Sub FnSet(ByVal Row As DataRow, ByVal strCol As String, ByVal Val As Object)
        If Not Row.Table.Columns.Contains(strCol) Then Row.Table.Columns.Add(strCol, GetType(String))
        Row(strCol) = If(Val, DBNull.Value)
    End Sub

    Private Function FnMsg(ByVal ErrMsg As String, ByVal MsgID As String) As String
        Return objXMLMsg.FuncAppendMessage(ErrMsg, MsgID, "VALIDATION", New TTDeveloper.StrManip().FNReadResource(MsgID, "en-US", "MSG"), "")
    End Function

End Class
End Namespace
