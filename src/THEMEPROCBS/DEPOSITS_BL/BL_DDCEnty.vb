Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS.DEPOSITS_BL
''' <summary>
''' Rules of the collector screen (table DEP_tDDCEntity). Results: "-1" passed, "0" refused; (1) is
''' the screen XML with the messages.
''' </summary>
Public Class BL_DDCEnty

    Public Property ScrXmlSchema() As String
    Public Property ScrXmlCaption() As String

    Private objXMLMsg As New TTXMLMessage.clsXMLMessage

    ''' <summary>
    ''' BrID is required (V711); on any job but N also DDCNo (V711), which must name a collector of
    ''' the branch that is not deleted (V002).
    ''' </summary>
    Public Function FnKeyFiledValdtion(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, strMsg As String = ""
        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, strMsg, ScrXmlSchema)
        Dim Row As DataRow = ds.Tables("DEP_tDDCEntity").Rows(0)
        Dim strMsgID As String = "", strField As String = "BrID"
        If FnTxt(Row, "BrID") = "" Then
            strMsgID = "V711"
        ElseIf New THEMEPROCBSGEN.clsTHEMEPROCBSGEN().FnRtnEntColValue(ColnEntVar, "evOprtnTag") <> "N" Then
            strField = "DDCNo"
            If FnTxt(Row, "DDCNo") = "" Then
                strMsgID = "V711"
            ElseIf DAComCon.FnScalar(UnqID, "SELECT 1 FROM DEP_tDDCEntity WHERE BrID = @br AND DDCNo = @ddc AND Deleted = 'N'", "@br", Row("BrID"), "@ddc", Row("DDCNo")) Is Nothing Then
                strMsgID = "V002"
            End If
        End If
        Return FnResult(ColnEntVar, ds, strMsg, strMsgID, strField)
    End Function

    ''' <summary>
    ''' On a save (NC, GC, MC): CusID is required (V711), an active customer of the branch (V002) and
    ''' not the collector of another DDC of the branch (V023). Approve and reject pass.
    ''' </summary>
    Public Function FnRecordValdtion(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, strMsg As String = ""
        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, strMsg, ScrXmlSchema)
        Dim Row As DataRow = ds.Tables("DEP_tDDCEntity").Rows(0)
        Dim strMsgID As String = ""
        If {"NC", "GC", "MC"}.Contains(New THEMEPROCBSGEN.clsTHEMEPROCBSGEN().FnRtnEntColValue(ColnEntVar, "evOprtnTag")) Then
            Dim objDAL As New DEPOSITS_DAL.DAL_DDCEnty()
            If FnTxt(Row, "CusID") = "" Then
                strMsgID = "V711"
            ElseIf objDAL.FnChkCusID(UnqID, FnTxt(Row, "BrID"), FnTxt(Row, "CusID")) = "0" Then
                strMsgID = "V002"
            ElseIf objDAL.FnchkCustomer(UnqID, FnTxt(Row, "BrID"), FnTxt(Row, "CusID"), FnTxt(Row, "DDCNo"))(0) = "1" Then
                strMsgID = "V023"
            End If
        End If
        Return FnResult(ColnEntVar, ds, strMsg, strMsgID, "CusID")
    End Function

    Private Function FnTxt(ByVal Row As DataRow, ByVal strCol As String) As String
        If Not Row.Table.Columns.Contains(strCol) OrElse IsDBNull(Row(strCol)) Then Return ""
        Return CStr(Row(strCol)).Trim()
    End Function

    ''' <summary>
    ''' "-1", or "0" with message MsgID (the caption of DEP_tDDCEntity.Field in its placeholder); (1)
    ''' the screen XML.
    ''' </summary>
    Private Function FnResult(ByVal ColnEntVar() As Collection, ByVal ds As DataSet, ByVal strMsg As String, ByVal MsgID As String, ByVal strField As String) As String()
        Dim RetArr(2) As String
        RetArr(0) = If(MsgID = "", "-1", "0")
        If MsgID <> "" Then
            strMsg = objXMLMsg.FuncAppendMessage(strMsg, MsgID, "VALIDATION", objXMLMsg.FnGetMsg(MsgID, New THEMEPROCBSGEN.clsTHEMEPROCBSGEN().FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"),
                                                                                                strField, "DEP_tDDCEntity", ScrXmlCaption))
        End If
        RetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strMsg)
        Return RetArr
    End Function

End Class
End Namespace
