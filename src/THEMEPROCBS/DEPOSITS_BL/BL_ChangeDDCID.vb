Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS.DEPOSITS_BL
''' <summary>
''' Rules of the screen that changes the collector on an instalment-ledger header (table
''' DEP_tInstLdgrHdr). Results: "-1" passed, "0" refused; (1) is the screen XML with the messages.
''' </summary>
Public Class BL_ChangeDDCID

    Public Property ScrXmlSchema() As String
    Public Property ScrXmlCaption() As String

    Private objXMLMsg As New TTXMLMessage.clsXMLMessage

    ''' <summary>
    ''' The header of BrID, PrdID, AcctID, BusnDt and InsGrpID must exist (V017).
    ''' </summary>
    Public Function FnKeyFiledValdtion(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, strMsg As String = ""
        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, strMsg, ScrXmlSchema)
        Dim Row As DataRow = ds.Tables("DEP_tInstLdgrHdr").Rows(0)
        Dim strMsgID As String = If(New DEPOSITS_DAL.DAL_ChangeDDCID().FnFetchDDCDetls(UnqID, Row("BrID"), Row("PrdID"), Row("AcctID"), Row("BusnDt"), Row("InsGrpID"))(0) = "-1", "", "V017")
        Return FnResult(ColnEntVar, ds, strMsg, strMsgID)
    End Function

    ''' <summary>
    ''' On a change (MC): DDCID must be an approved collector of the branch that is not deleted
    ''' (V002) and not the one the header names already (V991). Other jobs pass.
    ''' </summary>
    Public Function FnRecordValdtion(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, strMsg As String = ""
        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, strMsg, ScrXmlSchema)
        Dim Row As DataRow = ds.Tables("DEP_tInstLdgrHdr").Rows(0)
        Dim strMsgID As String = ""
        If New THEMEPROCBSGEN.clsTHEMEPROCBSGEN().FnRtnEntColValue(ColnEntVar, "evOprtnTag") = "MC" Then
            Dim Cur() As String = New DEPOSITS_DAL.DAL_ChangeDDCID().FnFetchDDCDetls(UnqID, Row("BrID"), Row("PrdID"), Row("AcctID"), Row("BusnDt"), Row("InsGrpID"))
            If DAComCon.FnScalar(UnqID, "SELECT 1 FROM DEP_tDDCEntity WHERE BrID = @br AND DDCNo = @ddc AND Approve = 'Y' AND Deleted = 'N'", "@br", Row("BrID"), "@ddc", Row("DDCID")) Is Nothing Then
                strMsgID = "V002"
            ElseIf Cur(0) = "-1" AndAlso New TTDeveloper.StrManip().FnXMLToDS(Cur(1)).Tables(0).Rows(0)("DDCID").ToString() = Row("DDCID").ToString() Then
                strMsgID = "V991"
            End If
        End If
        Return FnResult(ColnEntVar, ds, strMsg, strMsgID)
    End Function

    ''' <summary>
    ''' "-1", or "0" with message MsgID (the caption of DEP_tInstLdgrHdr.DDCID in its placeholder, if it has one); (1)
    ''' the screen XML.
    ''' </summary>
    Private Function FnResult(ByVal ColnEntVar() As Collection, ByVal ds As DataSet, ByVal strMsg As String, ByVal MsgID As String) As String()
        Dim RetArr(2) As String
        RetArr(0) = If(MsgID = "", "-1", "0")
        If MsgID <> "" Then
            Dim strText As String = New TTDeveloper.StrManip().FNReadResource(MsgID, New THEMEPROCBSGEN.clsTHEMEPROCBSGEN().FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"), "MSG")
            If strText.Contains("|") Then strText = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "DEP_tInstLdgrHdr", "DDCID"), strText)
            strMsg = objXMLMsg.FuncAppendMessage(strMsg, MsgID, "VALIDATION", strText)
        End If
        RetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strMsg)
        Return RetArr
    End Function

End Class
End Namespace
