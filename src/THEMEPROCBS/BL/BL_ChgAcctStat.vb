Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS.DEPOSITS_BL
''' <summary>
''' Rules of the account status screen. "-1" passed, else "0" with the messages in (1).
''' </summary>
Public Class BL_ChgAcctStat

    Public Property ScrXmlSchema() As String
    Public Property ScrXmlCaption() As String

    ''' <summary>
    ''' The account key must be given (V711); a status saved (MC) takes a freeze date not after the
    ''' business date (V820). Every job role may change the status.
    ''' </summary>
    Public Function FnRecValdtn(ByVal UnqID As String, ByVal XMLStr As String, ByVal JobRole As String) As String()
        Dim RetArr(2) As String
        Dim objXMLMsg As New TTXMLMessage.clsXMLMessage
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing
        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, RetArr(1), ScrXmlSchema)
        Dim objGen As New THEMEPROCBSGEN.clsTHEMEPROCBSGEN
        Dim strLang As String = objGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
        Dim Mst As DataRow = ds.Tables("DEP_tDepAcctMst").Rows(0)
        RetArr(0) = "-1"
        For Each strField As String In {"BrID", "PrdID", "AcctID"}
            If Mst(strField).ToString().Trim() = "" Then
                RetArr(0) = "0"
                RetArr(1) = objXMLMsg.FuncAppendMessage(RetArr(1), "V711", "VALIDATION", objXMLMsg.FnGetMsg("V711", strLang, strField, "DEP_tDepAcctMst", ScrXmlCaption))
            End If
        Next
        Dim strBusnsDt As String = objGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
        If objGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag") = "MC" AndAlso Mst.Table.Columns.Contains("FreezedDt") AndAlso IsDate(Mst("FreezedDt")) AndAlso
           IsDate(strBusnsDt) AndAlso CDate(Mst("FreezedDt")) > CDate(strBusnsDt) Then
            RetArr(0) = "0"
            RetArr(1) = objXMLMsg.FuncAppendMessage(RetArr(1), "V820", "VALIDATION", objXMLMsg.FnGetMsg("V820", strLang, "FreezedDt", "DEP_tDepAcctMst", ScrXmlCaption))
        End If
        Return RetArr
    End Function

End Class
End Namespace
