Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS.BRS_BL
''' <summary>
''' Rules of the issue-cheque screen. Results: "-1" passed, "0" refused; (1) the screen XML with
''' the messages.
''' </summary>
Public Class BL_IssuePaymentChqDetls

    Public Property ScrXmlSchema() As String
    Public Property ScrXmlCaption() As String

    ''' <summary>
    ''' The key check is shared through ChqKeyCheck and receives this screen's schema and captions.
    ''' </summary>
    Public Function FnKeyFiledValdtion(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Return ChqKeyCheck.FnKeyValdtn(UnqID, XMLStr, ScrXmlSchema, ScrXmlCaption)
    End Function

End Class

''' <summary>
''' The key check of the cheque-instruction screens: the account BrId/PrId/AcctId must be open
''' (V801) and ChqType one of the list CHQTYPE (V002).
''' </summary>
Friend Module ChqKeyCheck

    Friend Function FnKeyValdtn(ByVal UnqID As String, ByVal XMLStr As String, ByVal ScrXmlSchema As String, ByVal ScrXmlCaption As String) As String()
        Dim RetArr(2) As String
        Dim objXMLMsg As New TTXMLMessage.clsXMLMessage
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, ErrMsg As String = Nothing
        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, ErrMsg, ScrXmlSchema)
        Dim Row As DataRow = ds.Tables("SAM_tIssueChqDetls").Rows(0)
        Dim strLang As String = New THEMEPROCBSGEN.clsTHEMEPROCBSGEN().FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
        ' The allowed cheque types come from list CHQTYPE and are loaded before either check runs.
        Dim dtTypes As DataTable = New DAL_THEMEPROCBS.clsTHEMEPROCBS().FnRtnListItem(UnqID, "CHQTYPE", Nothing, Nothing).Tables(0)
        RetArr(0) = "-1"
        ' FnRefuse marks the result refused and appends a message to the shared ErrMsg. Both
        ' checks below always run, so one reply can carry V801 and V002 together.
        Dim FnRefuse = Sub(strField As String, strMsgID As String)
                           RetArr(0) = "0"
                           ErrMsg = objXMLMsg.FuncAppendMessage(ErrMsg, strMsgID, "VALIDATION", objXMLMsg.FnGetMsg(strMsgID, strLang, strField, "SAM_tIssueChqDetls", ScrXmlCaption), "")
                       End Sub
        If Not FnAcctOpen(UnqID, Row("BrId").ToString(), Row("PrId").ToString(), Row("AcctId").ToString()) Then FnRefuse("AcctId", "V801")
        ' Single quotes are doubled for the DataTable.Select filter, so a type O'X is matched as
        ' 'O''X'.
        If dtTypes.Select("Value = '" & Row("ChqType").ToString().Replace("'", "''") & "'").Length = 0 Then FnRefuse("ChqType", "V002")
        ' The screen XML is rebuilt with ErrMsg whether the checks passed or not.
        RetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, ErrMsg)
        Return RetArr
    End Function

End Module
End Namespace
