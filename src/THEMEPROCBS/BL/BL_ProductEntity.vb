Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS
''' <summary>
''' Rules of the product screen. Results: "-1" passed, "0" refused with the messages in (1).
''' </summary>
Public Class BL_ProductEntity

    Public Property ScrXmlSchema() As String
    Public Property ScrXmlCaption() As String

    Private objXMLMsg As New TTXMLMessage.clsXMLMessage
    Private objTTDepr As New TTDeveloper.StrManip
    Private objGen As New THEMEPROCBSGEN.clsTHEMEPROCBSGEN
    Private _Lang As String

    ''' <summary>
    ''' The PrdID of a new product (evOprtnTag N) must not exist yet (V710); for any other tag it
    ''' must name a product (V002).
    ''' </summary>
    Public Function FnKeyvaldtn(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Dim RetArr(2) As String
        ' FnParse must run first, because it fills _ColnEntVar and _Lang, which the evOprtnTag
        ' lookup and every FnMsg call read; any parse messages land in RetArr(1), and later
        ' messages are appended after them.
        Dim ds As DataSet = FnParse(XMLStr, RetArr(1))
        ' Only tag "N" counts as new here, so a product that is absent with any other tag, such as
        ' NC, is refused with V002.
        Dim blnNew As Boolean = objGen.FnRtnEntColValue(_ColnEntVar, "evOprtnTag") = "N"
        Dim blnExists As Boolean = FnExists(UnqID, ds.Tables("SAM_tProductMst").Rows(0)("PrdID").ToString())
        RetArr(0) = "-1"
        If blnNew AndAlso blnExists Then
            RetArr(0) = "0"
            RetArr(1) = FnMsg(RetArr(1), "V710", "SAM_tProductMst", "PrdID")
        ElseIf Not blnNew AndAlso Not blnExists Then
            RetArr(0) = "0"
            RetArr(1) = FnMsg(RetArr(1), "V002", "SAM_tProductMst", "PrdID")
        End If
        Return RetArr
    End Function

    ''' <summary>
    ''' PrdID, PrdDesc and the interest parameters are required (V711), and a new product's PrdID
    ''' must not exist yet (V710); the parent product PrdTopLvl, when given, must exist (V002).
    ''' Each flag set to Y requires its value above 0: IsMinBaln MinBalnAmt, IsReqMinIntDue
    ''' MinIntDueDay, IsReqMonthBaln MonthBalnDays (V711 when blank, V002 otherwise).
    ''' </summary>
    Public Function FnRecordValidation(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Dim RetArr(2) As String
        Dim ds As DataSet = FnParse(XMLStr, RetArr(1))
        Dim Prd As DataRow = ds.Tables("SAM_tProductMst").Rows(0)
        Dim Params As DataRow = ds.Tables("SAM_tPrdParams").Rows(0)
        ' The tags that count as new differ from FnKeyvaldtn: here NC and GC trigger the duplicate
        ' check, not N.
        Dim strMode As String = objGen.FnRtnEntColValue(_ColnEntVar, "evOprtnTag")
        ' Snapshot of the messages right after parsing, so the result compares against it rather
        ' than testing for an empty string.
        Dim strStart As String = RetArr(1)

        For Each strField As String In {"PrdID", "PrdDesc"}
            If FnText(Prd, strField) = "" Then RetArr(1) = FnMsg(RetArr(1), "V711", "SAM_tProductMst", strField)
        Next
        ' The interest parameter is read from TBLCONTROL, not from the product tables, so its
        ' caption is looked up under TBLCONTROL.
        If FnText(ds.Tables("TBLCONTROL").Rows(0), "intparam") = "" Then RetArr(1) = FnMsg(RetArr(1), "V711", "TBLCONTROL", "intparam")
        If (strMode = "NC" OrElse strMode = "GC") AndAlso FnExists(UnqID, FnText(Prd, "PrdID")) Then RetArr(1) = FnMsg(RetArr(1), "V710", "SAM_tProductMst", "PrdID")
        If FnText(Prd, "PrdTopLvl") <> "" AndAlso Not FnExists(UnqID, FnText(Prd, "PrdTopLvl")) Then RetArr(1) = FnMsg(RetArr(1), "V002", "SAM_tProductMst", "PrdTopLvl")
        RetArr(1) = FnFlagVal(RetArr(1), Params, "IsMinBaln", "MinBalnAmt")
        RetArr(1) = FnFlagVal(RetArr(1), Prd, "IsReqMinIntDue", "MinIntDueDay")
        RetArr(1) = FnFlagVal(RetArr(1), Prd, "IsReqMonthBaln", "MonthBalnDays")

        ' Passes only when no rule appended a message. For example, a blank PrdDesc appends V711,
        ' RetArr(1) then differs from strStart, and the result is "0".
        RetArr(0) = If(RetArr(1) = strStart, "-1", "0")
        Return RetArr
    End Function

    Private Function FnFlagVal(ByVal ErrMsg As String, ByVal Row As DataRow, ByVal strFlag As String, ByVal strField As String) As String
        ' A flag that is missing or not exactly "Y" skips the check entirely.
        If FnText(Row, strFlag) <> "Y" Then Return ErrMsg
        Dim strVal As String = FnText(Row, strField)
        If strVal = "" Then Return FnMsg(ErrMsg, "V711", Row.Table.TableName, strField)
        ' For example, with IsMinBaln Y, MinBalnAmt "0" or "abc" gives V002, while "" gave V711
        ' above. The caption is looked up under the row's own table.
        If Not IsNumeric(strVal) OrElse Val(strVal) <= 0 Then Return FnMsg(ErrMsg, "V002", Row.Table.TableName, strField)
        Return ErrMsg
    End Function

    Private Function FnExists(ByVal UnqID As String, ByVal PrdID As String) As Boolean
        ' The count is above 0 for an existing PrdID. PrdTopLvl reuses this lookup, so a parent
        ' must be a product of the same table.
        Return DAComCon.FnScalar(UnqID, "SELECT COUNT(*) FROM SAM_tProductMst WHERE PrdID = @id", "@id", PrdID) > 0
    End Function

    Private Function FnText(ByVal Row As DataRow, ByVal strField As String) As String
        ' A column absent from the parsed table reads as blank, so required fields report V711 and
        ' flags count as not set.
        If Not Row.Table.Columns.Contains(strField) Then Return ""
        Return Row(strField).ToString().Trim()
    End Function

    ''' <summary>
    ''' Per-request state that FnParse overwrites, so each public method parses before reading it.
    ''' </summary>
    Private _ColnEntVar() As Collection

    Private Function FnParse(ByVal XMLStr As String, ByRef ErrMsg As String) As DataSet
        Dim ds As DataSet = Nothing
        objXMLMsg.FuncGetXMLString(XMLStr, _ColnEntVar, ds, ErrMsg, ScrXmlSchema)
        _Lang = objGen.FnRtnEntColValue(_ColnEntVar, "evUsrBrwLang")
        Return ds
    End Function

    Private Function FnMsg(ByVal ErrMsg As String, ByVal MsgID As String, ByVal strTable As String, ByVal strField As String) As String
        ' The field's caption from ScrXmlCaption is filled into the message text of MsgID, read in
        ' the user's browser language.
        Dim strText As String = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, strTable, strField), objTTDepr.FNReadResource(MsgID, _Lang, "MSG"))
        Return objXMLMsg.FuncAppendMessage(ErrMsg, MsgID, "VALIDATION", strText, "")
    End Function

End Class
End Namespace
