Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS
''' <summary>
''' Rules of the duplicate certificate screen (first table DEP_tDupCertDetl, key BrID, PrdID, AcctID,
''' ReceiptID). Results: "-1" passed, "0" refused with the message block in (1).
''' </summary>
Public Class BL_CertStatus

    Public Property ScrXmlSchema() As String
    Public Property ScrXmlCaption() As String

    Private objXMLMsg As New TTXMLMessage.clsXMLMessage

    ''' <summary>
    ''' The account must exist (V002); a new duplicate (evOprtnTag N) needs a certificate issued
    ''' for it and not cancelled (V850).
    ''' </summary>
    Public Function FnKeyvaldtn(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, strMsg As String = ""
        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, strMsg, ScrXmlSchema)
        Dim Row As DataRow = ds.Tables(0).Rows(0)
        Dim strMsgID As String = FnAcctMsg(UnqID, Row)
        If strMsgID = "" AndAlso New THEMEPROCBSGEN.clsTHEMEPROCBSGEN().FnRtnEntColValue(ColnEntVar, "evOprtnTag") = "N" AndAlso
           DAComCon.FnScalar(UnqID, "SELECT 1 FROM DEP_tRcptRegister WHERE BrID = @br AND PrdID = @prd AND AcctID = @acct AND Cancelled = 'N' LIMIT 1", FnPrms(Row)) Is Nothing Then
            strMsgID = "V850"
        End If
        Return FnResult(ColnEntVar, strMsg, strMsgID, "AcctID")
    End Function

    ''' <summary>
    ''' The account must exist (V002), ReceiptNo be a receipt issued for it and not cancelled (V407),
    ''' and the reason be given (V711).
    ''' </summary>
    Public Function FnRecordValidation(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, strMsg As String = ""
        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, strMsg, ScrXmlSchema)
        Dim Row As DataRow = ds.Tables(0).Rows(0)
        Dim strMsgID As String = FnAcctMsg(UnqID, Row), strField As String = "AcctID"
        If strMsgID = "" AndAlso DAComCon.FnScalar(UnqID, "SELECT 1 FROM DEP_tRcptRegister WHERE BrID = @br AND PrdID = @prd AND AcctID = @acct AND RcptNo = @no AND Cancelled = 'N'",
                                 FnPrms(Row).Concat({"@no", Row("ReceiptNo")}).ToArray()) Is Nothing Then
            strMsgID = "V407"
        ElseIf strMsgID = "" AndAlso Row("TXTReson").ToString().Trim() = "" Then
            strMsgID = "V711" : strField = "TXTReson"
        End If
        Return FnResult(ColnEntVar, strMsg, strMsgID, strField)
    End Function

    Private Function FnAcctMsg(ByVal UnqID As String, ByVal Row As DataRow) As String
        Return If(DAComCon.FnScalar(UnqID, "SELECT 1 FROM DEP_tDepAcctMst WHERE BrID = @br AND PrdID = @prd AND AcctID = @acct", FnPrms(Row)) Is Nothing, "V002", "")
    End Function

    Private Function FnPrms(ByVal Row As DataRow) As Object()
        Return {"@br", Row("BrID"), "@prd", Row("PrdID"), "@acct", Row("AcctID")}
    End Function

    ''' <summary>
    ''' "-1", or "0" with message MsgID (the caption of DEP_tDupCertDetl.Field in its placeholder).
    ''' </summary>
    Private Function FnResult(ByVal ColnEntVar() As Collection, ByVal strMsg As String, ByVal MsgID As String, ByVal strField As String) As String()
        Dim RetArr(2) As String
        RetArr(0) = If(MsgID = "", "-1", "0")
        RetArr(1) = strMsg
        If MsgID <> "" Then
            Dim strText As String = New TTDeveloper.StrManip().FNReadResource(MsgID, New THEMEPROCBSGEN.clsTHEMEPROCBSGEN().FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"), "MSG")
            If strText.Contains("|") Then strText = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "DEP_tDupCertDetl", strField), strText)
            RetArr(1) = objXMLMsg.FuncAppendMessage(strMsg, MsgID, "VALIDATION", strText, "")
        End If
        Return RetArr
    End Function

End Class

''' <summary>
''' The premature screen's rules: those of the duplicate certificate screen.
''' </summary>
Public Class BL_PREmeturetitycalculation
    Inherits BL_CertStatus
End Class
End Namespace
