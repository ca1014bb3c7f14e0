Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS
''' <summary>
''' Rules of the certificate cancellation screen (key BrID, InvType, ReceiptNo of DEP_tInstrCancDetl).
''' </summary>
Public Class BL_CertCancel

    Public Property ScrXmlSchema() As String
    Public Property ScrXmlCaption() As String

    Private objXMLMsg As New TTXMLMessage.clsXMLMessage

    ''' <summary>
    ''' By evOprtnTag. N, a new cancellation: "0" with V340 when the receipt has a cancellation
    ''' already, or V407 when the register holds no such receipt not cancelled; else "-1". Other
    ''' modes: "-1" with the stored CancelChkNo, Reason and Remarks, or "0" with the reply and V017.
    ''' </summary>
    Public Function FnKeyvaldtn(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Dim RetArr(2) As String
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, strMsg As String = ""
        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, strMsg, ScrXmlSchema)
        Dim Row As DataRow = ds.Tables("DEP_tInstrCancDetl").Rows(0)
        Dim Prms() As Object = {"@br", Row("BrID"), "@inv", Row("InvType"), "@no", Row("ReceiptNo")}
        Dim strMsgID As String = ""
        RetArr(0) = "-1"
        If New THEMEPROCBSGEN.clsTHEMEPROCBSGEN().FnRtnEntColValue(ColnEntVar, "evOprtnTag") = "N" Then
            If DAComCon.FnScalar(UnqID, "SELECT 1 FROM DEP_tInstrCancDetl WHERE BrID = @br AND InvType = @inv AND ReceiptNo = @no", Prms) IsNot Nothing Then
                strMsgID = "V340"
            ElseIf DAComCon.FnScalar(UnqID, "SELECT 1 FROM DEP_tRcptRegister WHERE BrID = @br AND DocType = @inv AND RcptNo = @no AND Cancelled = 'N'", Prms) Is Nothing Then
                strMsgID = "V407"
            End If
            RetArr(1) = strMsg
        Else
            Dim dsCanc As DataSet = DAComCon.FnGetDS(UnqID, "SELECT CancelChkNo, Reason, Remarks FROM DEP_tInstrCancDetl WHERE BrID = @br AND InvType = @inv AND ReceiptNo = @no", Prms)
            If dsCanc.Tables(0).Rows.Count = 0 Then strMsgID = "V017" Else RetArr(1) = DAComCon.FnRtnXML(dsCanc)
        End If
        If strMsgID <> "" Then
            RetArr(0) = "0"
            Dim strLang As String = New THEMEPROCBSGEN.clsTHEMEPROCBSGEN().FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strMsg = objXMLMsg.FuncAppendMessage(strMsg, strMsgID, "VALIDATION", New TTDeveloper.StrManip().FNReadResource(strMsgID, strLang, "MSG"), "")
            RetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strMsg)
        End If
        Return RetArr
    End Function

End Class
End Namespace
