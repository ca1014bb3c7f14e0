Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS
''' <summary>
''' Rules of deposit renewal. The key check returns "-1" with the request unchanged, or "0" with the
''' whole reply and its messages.
''' </summary>
Public Class BL_RenewalDetails

    Public Property ScrXmlSchema() As String
    Public Property ScrXmlCaption() As String

    Private objXMLMsg As New TTXMLMessage.clsXMLMessage
    Private strLang As String

    ''' <summary>
    ''' New renewal (evOprtnTag N): the old account TBLCONTROL.OldAcctID of the form's branch and
    ''' product exists (V002), is approved (V901), open (V903), matured by the business date (V950)
    ''' and not renewed yet (V951), and the renewal product RPrdID is an approved product (V002).
    ''' Other tags: the old account has a renewal (V952).
    ''' </summary>
    Public Function FnKeyvaldtn(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, strIn As String = "", strMsg As String = ""
        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, strIn, ScrXmlSchema)
        Dim Gen As New THEMEPROCBSGEN.clsTHEMEPROCBSGEN()
        strLang = Gen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
        Dim Mst As DataRow = ds.Tables("DEP_tDepAcctMst").Rows(0), Ctl As DataRow = ds.Tables("TBLCONTROL").Rows(0)
        Dim Prms() As Object = {"@br", Mst("BrID"), "@prd", Mst("PrdID"), "@old", Ctl("OldAcctID")}
        Dim blnRenewed As Boolean = DAComCon.FnScalar(UnqID, "SELECT 1 FROM DEP_tDepAcctMst WHERE BrID = @br AND OldPrdID = @prd AND OldAcctID = @old", Prms) IsNot Nothing
        If Gen.FnRtnEntColValue(ColnEntVar, "evOprtnTag") = "N" Then
            Dim dtOld As DataTable = DAComCon.FnGetDS(UnqID, "SELECT Approve, AcctStatus, MatDt FROM DEP_tDepAcctMst WHERE BrID = @br AND PrdID = @prd AND AcctID = @old", Prms).Tables(0)
            If dtOld.Rows.Count = 0 Then
                strMsg = FnMsg(strMsg, "V002", "OldAcctID")
            ElseIf dtOld.Rows(0)("Approve").ToString() <> "Y" Then
                strMsg = FnMsg(strMsg, "V901", "OldAcctID")
            ElseIf dtOld.Rows(0)("AcctStatus").ToString() = "C" Then
                strMsg = FnMsg(strMsg, "V903", "OldAcctID")
            ElseIf IsDBNull(dtOld.Rows(0)("MatDt")) OrElse CDate(dtOld.Rows(0)("MatDt")) > CDate(Gen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")) Then
                strMsg = FnMsg(strMsg, "V950", "OldAcctID")
            ElseIf blnRenewed Then
                strMsg = FnMsg(strMsg, "V951", "OldAcctID")
            ElseIf DAComCon.FnScalar(UnqID, "SELECT 1 FROM SAM_tProductMst WHERE PrdID = @prd AND Approve = 'Y'", "@prd", Ctl("RPrdID")) Is Nothing Then
                strMsg = FnMsg(strMsg, "V002", "RPrdID")
            End If
        ElseIf Not blnRenewed Then
            strMsg = FnMsg(strMsg, "V952", "OldAcctID")
        End If
        Dim RetArr(2) As String
        Dim blnOK As Boolean = strMsg = ""
        RetArr(0) = If(blnOK, "-1", "0")
        RetArr(1) = If(blnOK, XMLStr, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strMsg))
        Return RetArr
    End Function

    Private Function FnMsg(ByVal strMsg As String, ByVal MsgID As String, ByVal strCol As String) As String
        Return objXMLMsg.FuncAppendMessage(strMsg, MsgID, "VALIDATION", objXMLMsg.FnGetMsg(MsgID, strLang, strCol, "TBLCONTROL", ScrXmlCaption))
    End Function

End Class
End Namespace
