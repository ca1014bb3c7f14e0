Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS.BL_Deposits
''' <summary>
''' Rules of the screen that posts the day's collections (table Dep_tDDCUpLoad: BrID, BusnsDt, and
''' DDCID when only one collector's). Results: "-1" passed, "0" refused; (1) is the screen XML with
''' the messages.
''' </summary>
Public Class BL_DDCPosting

    Public Property ScrXmlSchema() As String
    Public Property ScrXmlCaption() As String

    ''' <summary>
    ''' BrID and BusnsDt are required (V711); BusnsDt cannot be after the business date (V820).
    ''' </summary>
    Public Function FnKeyvaldtn(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, strMsg As String = ""
        Call New TTXMLMessage.clsXMLMessage().FuncGetXMLString(XMLStr, ColnEntVar, ds, strMsg, ScrXmlSchema)
        Dim Row As DataRow = ds.Tables("Dep_tDDCUpLoad").Rows(0)
        Dim strMsgID As String = "", strField As String = "BrID"
        Dim BusnsDt As Object = DALAppropriation.clsDALAppropriation.FnDt(New THEMEPROCBSGEN.clsTHEMEPROCBSGEN().FnRtnEntColValue(ColnEntVar, "evBusnsDt"))
        If Row("BrID").ToString().Trim() = "" Then
            strMsgID = "V711"
        ElseIf Not IsDate(Row("BusnsDt")) Then
            strMsgID = "V711" : strField = "BusnsDt"
        ElseIf BusnsDt IsNot Nothing AndAlso CDate(Row("BusnsDt")) > CDate(BusnsDt) Then
            strMsgID = "V820" : strField = "BusnsDt"
        End If
        Return BL_DDCTxtFleGen.FnResult(ColnEntVar, ds, strMsg, strMsgID, "Dep_tDDCUpLoad", strField, ScrXmlCaption)
    End Function

    ''' <summary>
    ''' There must be approved collection files of the branch and date not posted yet (V199).
    ''' </summary>
    Public Function FnChkExists(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, strMsg As String = ""
        Call New TTXMLMessage.clsXMLMessage().FuncGetXMLString(XMLStr, ColnEntVar, ds, strMsg, ScrXmlSchema)
        Dim Row As DataRow = ds.Tables("Dep_tDDCUpLoad").Rows(0)
        Dim blnFound As Boolean = DAComCon.FnScalar(UnqID, "SELECT 1 FROM Dep_tDDCUpLoad WHERE BrID = @br AND BusnsDt = @dt AND Approve = 'Y' AND Posted = 'N' AND (@ddc = '' OR DDCID = @ddc) LIMIT 1",
                                                    "@br", Row("BrID"), "@dt", CDate(Row("BusnsDt")), "@ddc", DAL_Deposits.DAL_DDCPosting.FnDDC(Row)) IsNot Nothing
        Return BL_DDCTxtFleGen.FnResult(ColnEntVar, ds, strMsg, If(blnFound, "", "V199"), "Dep_tDDCUpLoad", "BusnsDt", ScrXmlCaption)
    End Function

End Class
End Namespace
