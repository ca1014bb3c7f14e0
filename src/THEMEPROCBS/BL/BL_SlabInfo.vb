Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS
''' <summary>
''' Rules of the slab screen. Results: "-1" passed, "0" refused with the request's XML and its
''' messages in (1).
''' </summary>
Public Class BL_SlabInfo

    Public Property ScrXmlSchema() As String
    Public Property ScrXmlCaption() As String

    Private objXMLMsg As New TTXMLMessage.clsXMLMessage
    Private objTTDepr As New TTDeveloper.StrManip

    ''' <summary>
    ''' The SlabID must name an existing slab (V002).
    ''' </summary>
    Public Function FnKeyFiledValdtion(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Dim RetArr(2) As String
        Dim Row As DataRow = FnSlabRow(XMLStr, RetArr(1))
        Dim SlabID As Object = Row("SlabID")
        If IsNumeric(SlabID) AndAlso DAComCon.FnScalar(UnqID, "SELECT COUNT(*) FROM SAM_tSlabInfo WHERE SlabID = @id", "@id", SlabID) > 0 Then
            RetArr(0) = "-1"
        Else
            RetArr(0) = "0"
            RetArr(1) = FnMsg(RetArr(1), "V002", "SlabID")
        End If
        Return RetArr
    End Function

    ''' <summary>
    ''' The slab type must be Duration, Amount or Percentage (V701); its limits numbers of at
    ''' least 0 (V002 with the field's caption), percentages at most 100, and the lower limit below
    ''' the upper (V702). Durations compare as years * 365 + months * 30 + days.
    ''' </summary>
    Public Function FnRecordValdtion(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Dim RetArr(2) As String
        Dim Row As DataRow = FnSlabRow(XMLStr, RetArr(1))
        Dim Fields() As String
        Dim MaxVal As Double = Double.MaxValue
        Select Case Row("SlabType").ToString()
            Case "Duration" : Fields = {"LowerLmtYrs", "LowerLmtMns", "LowerLmtDays", "UpperLmtYrs", "UpperLmtMns", "UpperLmtDays"}
            Case "Amount" : Fields = {"LowerLimitAmt", "UpperLimitAmt"}
            Case "Percentage" : Fields = {"LowerLimitPerc", "UpperLimitPerc"} : MaxVal = 100
            Case Else
                RetArr(0) = "0"
                RetArr(1) = FnMsg(RetArr(1), "V701", "SlabType")
                Return RetArr
        End Select

        RetArr(0) = "-1"
        For Each strField As String In Fields
            If Not Row.Table.Columns.Contains(strField) OrElse Not IsNumeric(Row(strField)) OrElse Val(Row(strField)) < 0 OrElse Val(Row(strField)) > MaxVal Then
                RetArr(0) = "0"
                RetArr(1) = FnMsg(RetArr(1), "V002", strField)
            End If
        Next
        If RetArr(0) = "-1" Then
            Dim Weights() As Double = If(Fields.Length = 6, {365.0, 30.0, 1.0}, {1.0})
            Dim Lower As Double = 0, Upper As Double = 0
            For Indx As Integer = 0 To Weights.Length - 1
                Lower += Val(Row(Fields(Indx))) * Weights(Indx)
                Upper += Val(Row(Fields(Indx + Weights.Length))) * Weights(Indx)
            Next
            If Lower >= Upper Then
                RetArr(0) = "0"
                RetArr(1) = FnMsg(RetArr(1), "V702", "SlabType")
            End If
        End If
        Return RetArr
    End Function

    ''' <summary>
    ''' The same rules as FnRecordValdtion, for a save with override allowed.
    ''' </summary>
    Public Function FnRecordAmtValdtion(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Return FnRecordValdtion(UnqID, XMLStr)
    End Function

    Private Function FnSlabRow(ByVal XMLStr As String, ByRef ErrMsg As String) As DataRow
        objXMLMsg.FuncGetXMLString(XMLStr, _ColnEntVar, _ds, ErrMsg, ScrXmlSchema)
        _Lang = New THEMEPROCBSGEN.clsTHEMEPROCBSGEN().FnRtnEntColValue(_ColnEntVar, "evUsrBrwLang")
        Return _ds.Tables("SAM_tSlabInfo").Rows(0)
    End Function

    Private _Lang As String
    Private _ColnEntVar() As Collection
    Private _ds As DataSet

    ''' <summary>
    ''' The request's XML with message MsgID added to its messages (ErrMsg).
    ''' </summary>
    Private Function FnMsg(ByVal ErrMsg As String, ByVal MsgID As String, ByVal strField As String) As String
        Dim strText As String = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tSlabInfo", strField), objTTDepr.FNReadResource(MsgID, _Lang, "MSG"))
        Return objXMLMsg.FuncSetXMLString(_ColnEntVar, _ds, objXMLMsg.FuncAppendMessage(ErrMsg, MsgID, "VALIDATION", strText, ""))
    End Function

End Class
End Namespace
