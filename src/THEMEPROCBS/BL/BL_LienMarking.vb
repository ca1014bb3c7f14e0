Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS.DEP_BL
''' <summary>
''' Rules of the lien screen. (1) always holds the request's message block with any new message.
''' </summary>
Public Class BL_LienMarking

    Public Property ScrXmlSchema() As String
    Public Property ScrXmlCaption() As String

    Private objXMLMsg As New TTXMLMessage.clsXMLMessage
    Private strLang As String

    ''' <summary>
    ''' The account of the header: "0" when its key is not given (V711) or the group's account is not
    ''' found (V002); else "-1" when it has no liens yet, "1" when it has.
    ''' </summary>
    Public Function FnRecValdtn(ByVal UnqID As String, ByVal XMLStr As String, ByVal GroupID As String) As String()
        Dim RetArr(2) As String
        Dim Hdr As DataRow = FnParse(XMLStr, RetArr(1)).Tables("SAM_tLienRefDet").Rows(0)
        For Each strField As String In {"BrID", "PrdID", "AcctID"}
            If Hdr(strField).ToString().Trim() = "" Then RetArr(1) = FnMsg(RetArr(1), "V711", strField, "")
        Next
        If RetArr(1).Contains("<MSGID>V711<") Then
            RetArr(0) = "0"
        ElseIf New DEP_DAL.DAL_LienMarking().FnFetchDepAmt(UnqID, Hdr("BrID"), Hdr("PrdID"), Hdr("AcctID"), GroupID)(0) = "-1" Then
            RetArr(0) = "0"
            RetArr(1) = FnMsg(RetArr(1), "V002", "AcctID", "")
        Else
            RetArr(0) = If(DAComCon.FnScalar(UnqID, "SELECT 1 FROM SAM_tLienRefDet WHERE BrID = @br AND PrdID = @prd AND AcctID = @acct LIMIT 1",
                                             "@br", Hdr("BrID"), "@prd", Hdr("PrdID"), "@acct", Hdr("AcctID")) Is Nothing, "-1", "1")
        End If
        Return RetArr
    End Function

    ''' <summary>
    ''' The grid's new liens: each amount a number above 0 (V002); on a deposit (group DEP) the liens
    ''' not released (no LienCancDt) may come to no more than the deposit amount (V821). "0" refused.
    ''' </summary>
    Public Function FnRecordValidation(ByVal UnqID As String, ByVal XMLStr As String, ByVal GroupID As String) As String()
        Dim RetArr(2) As String
        Dim ds As DataSet = FnParse(XMLStr, RetArr(1))
        Dim Hdr As DataRow = ds.Tables("SAM_tLienRefDet").Rows(0)
        Dim dsGrd As DataSet = New TTDeveloper.StrManip().FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)("GrdLienDetails_GrdXml").ToString())
        Dim Total As Decimal = 0
        RetArr(0) = "-1"
        If dsGrd.Tables.Count > 0 Then
            For Each Row As DataRow In dsGrd.Tables(0).Rows
                If Not IsNumeric(Row("LienAmt")) OrElse CDec(Row("LienAmt")) <= 0 Then
                    RetArr(0) = "0"
                    RetArr(1) = FnMsg(RetArr(1), "V002", "LienAmt", "")
                ElseIf Not dsGrd.Tables(0).Columns.Contains("LienCancDt") OrElse Row("LienCancDt").ToString() = "" Then
                    Total += CDec(Row("LienAmt"))
                End If
            Next
        End If
        If RetArr(0) = "-1" AndAlso GroupID = "DEP" Then
            Dim DepAmt As Object = DAComCon.FnScalar(UnqID, "SELECT DepAmt FROM DEP_tDepAcctMst WHERE BrID = @br AND PrdID = @prd AND AcctID = @acct",
                                                     "@br", Hdr("BrID"), "@prd", Hdr("PrdID"), "@acct", Hdr("AcctID"))
            If DepAmt IsNot Nothing AndAlso Total > CDec(DepAmt) Then
                RetArr(0) = "0"
                RetArr(1) = FnMsg(RetArr(1), "V821", "", CDec(DepAmt).ToString("0.00", Globalization.CultureInfo.InvariantCulture))
            End If
        End If
        Return RetArr
    End Function

    Private Function FnParse(ByVal XMLStr As String, ByRef ErrMsg As String) As DataSet
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing
        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, ErrMsg, ScrXmlSchema)
        strLang = New THEMEPROCBSGEN.clsTHEMEPROCBSGEN().FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
        Return ds
    End Function

    ''' <summary>
    ''' Appends MsgID with the caption of the field (or Param) in its placeholder.
    ''' </summary>
    Private Function FnMsg(ByVal ErrMsg As String, ByVal MsgID As String, ByVal strField As String, ByVal Param As String) As String
        Dim strText As String = If(strField = "", TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(Param, New TTDeveloper.StrManip().FNReadResource(MsgID, strLang, "MSG")),
                                   objXMLMsg.FnGetMsg(MsgID, strLang, strField, "SAM_tLienRefDet", ScrXmlCaption))
        Return objXMLMsg.FuncAppendMessage(ErrMsg, MsgID, "VALIDATION", strText)
    End Function

End Class
End Namespace
