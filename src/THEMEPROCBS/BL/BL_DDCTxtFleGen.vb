Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS.BL_Deposits
''' <summary>
''' Rules of the collectors' file screens. Results: "-1" passed, "0" refused; (1) is the screen XML
''' with the messages.
''' </summary>
Public Class BL_DDCTxtFleGen

    Public Property ScrXmlSchema() As String
    Public Property ScrXmlCaption() As String

    ''' <summary>
    ''' DDCNo of table DEP_tDDCEntity is required (V711) and must be an approved collector of BrID that
    ''' is not deleted (V002).
    ''' </summary>
    Public Function FnKeyvaldtn(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Return FnChkDDC(UnqID, XMLStr, "DEP_tDDCEntity", "DDCNo", ScrXmlSchema, ScrXmlCaption)
    End Function

    ''' <summary>
    ''' The collector check of FnKeyvaldtn on Table.Field, with more fields required (V711), each
    ''' before the collector.
    ''' </summary>
    Friend Shared Function FnChkDDC(ByVal UnqID As String, ByVal XMLStr As String, ByVal Table As String, ByVal Field As String, ByVal Schema As String,
                                    ByVal Caption As String, ByVal ParamArray Required() As String) As String()
        Dim objXMLMsg As New TTXMLMessage.clsXMLMessage
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, strMsg As String = ""
        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, strMsg, Schema)
        Dim Row As DataRow = ds.Tables(Table).Rows(0)
        Dim strMsgID As String = ""
        For Each strField As String In Required.Concat({Field})
            If Not Row.Table.Columns.Contains(strField) OrElse Row(strField).ToString().Trim() = "" Then
                strMsgID = "V711" : Field = strField : Exit For
            End If
        Next
        If strMsgID = "" AndAlso DAComCon.FnScalar(UnqID, "SELECT 1 FROM DEP_tDDCEntity WHERE BrID = @br AND DDCNo = @ddc AND Approve = 'Y' AND Deleted = 'N'",
                                                   "@br", Row("BrID"), "@ddc", Row(Field)) Is Nothing Then strMsgID = "V002"
        Return FnResult(ColnEntVar, ds, strMsg, strMsgID, Table, Field, Caption)
    End Function

    ''' <summary>
    ''' "-1", or "0" with message MsgID (the caption of Table.Field in its placeholder, if it has one);
    ''' (1) the screen XML.
    ''' </summary>
    Friend Shared Function FnResult(ByVal ColnEntVar() As Collection, ByVal ds As DataSet, ByVal strMsg As String, ByVal MsgID As String, ByVal Table As String,
                                    ByVal Field As String, ByVal Caption As String) As String()
        Dim objXMLMsg As New TTXMLMessage.clsXMLMessage
        Dim RetArr(2) As String
        RetArr(0) = If(MsgID = "", "-1", "0")
        If MsgID <> "" Then
            Dim strText As String = New TTDeveloper.StrManip().FNReadResource(MsgID, New THEMEPROCBSGEN.clsTHEMEPROCBSGEN().FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"), "MSG")
            If strText.Contains("|") Then strText = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(TTXMLMessage.clsXMLMessage.FnReadCaption(Caption, Table, Field), strText)
            strMsg = objXMLMsg.FuncAppendMessage(strMsg, MsgID, "VALIDATION", strText)
        End If
        RetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strMsg)
        Return RetArr
    End Function

End Class
End Namespace
