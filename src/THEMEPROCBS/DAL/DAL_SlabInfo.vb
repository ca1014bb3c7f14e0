Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS
''' <summary>
''' Slabs in SAM_tSlabInfo. Every change first copies the row as it stood into SAM_tSlabInfo_H,
''' so the history holds each earlier version under its own HistID.
''' </summary>
Public Class DAL_SlabInfo

    Private Const SlabCols As String = "SlabID, SlabType, LowerLmtYrs, LowerLmtMns, LowerLmtDays, UpperLmtYrs, UpperLmtMns, UpperLmtDays, " &
        "LowerLimitAmt, UpperLimitAmt, LowerLimitPerc, UpperLimitPerc, SlabDetail"
    Private Const StatCols As String = "Approve, Reject, SendToEdit, CrtdBy, CrtdDt, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt"

    ''' <summary>
    ''' Inserts the SAM_tSlabInfo row of the screen XML; (1) is the XML's message block.
    ''' </summary>
    Public Function FnInsSlabInfo(ByVal UnqID As String, ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim RetArr(2) As String
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing
        Call New TTXMLMessage.clsXMLMessage().FuncGetXMLString(XMLStr, ColnEntVar, ds, RetArr(1))
        RetArr(0) = If(DAComCon.FnInsRow(UnqID, "SAM_tSlabInfo", ds.Tables("SAM_tSlabInfo").Rows(0)) > 0, "-1", "0")
        Return RetArr
    End Function

    ''' <summary>
    ''' By the XML's evOprtnTag: "R" (the checker rejected a change) marks the slab rejected and no
    ''' longer sent to edit, "MC" without APPROVE "Y" (a change waits for the checker) marks it sent
    ''' to edit; both stamp LstModBy and LstModDt from evUsrId and evDateTime and leave the values
    ''' and Approve as they are. Else the slab as it stands goes to history, then "D" deletes it and
    ''' any other tag updates the columns the XML carries. "0" when there is no such slab. (1) is
    ''' the XML's message block.
    ''' </summary>
    Public Function FnUPDSlabInfo(ByVal UnqID As String, ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim RetArr(2) As String
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing
        Call New TTXMLMessage.clsXMLMessage().FuncGetXMLString(XMLStr, ColnEntVar, ds, RetArr(1))
        Dim Row As DataRow = ds.Tables("SAM_tSlabInfo").Rows(0)
        Dim objGen As New THEMEPROCBSGEN.clsTHEMEPROCBSGEN()
        Dim strTag As String = objGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
        Dim Cnt As Integer

        If strTag = "R" OrElse (strTag = "MC" AndAlso Not (Row.Table.Columns.Contains("Approve") AndAlso Row("Approve").ToString() = "Y")) Then
            Cnt = DAComCon.FnExecute(UnqID, "UPDATE SAM_tSlabInfo SET " & If(strTag = "R", "Reject = 'Y', SendToEdit = 'N'", "SendToEdit = 'Y'") &
                ", LstModBy = @by, LstModDt = @dt WHERE SlabID = @id", "@id", Row("SlabID"),
                "@by", objGen.FnRtnEntColValue(ColnEntVar, "evUsrId"), "@dt", CDate(objGen.FnRtnEntColValue(ColnEntVar, "evDateTime")))
            RetArr(0) = If(Cnt > 0, "-1", "0")
            Return RetArr
        End If

        DAComCon.FnExecute(UnqID, "INSERT INTO SAM_tSlabInfo_H (" & SlabCols & ", " & StatCols & ") SELECT " & SlabCols & ", " & StatCols &
            " FROM SAM_tSlabInfo WHERE SlabID = @id", "@id", Row("SlabID"))
        If strTag = "D" Then
            Cnt = DAComCon.FnExecute(UnqID, "DELETE FROM SAM_tSlabInfo WHERE SlabID = @id", "@id", Row("SlabID"))
        Else
            Cnt = DAComCon.FnUpdRow(UnqID, "SAM_tSlabInfo", Row, "SlabID")
        End If
        RetArr(0) = If(Cnt > 0, "-1", "0")
        Return RetArr
    End Function

    ''' <summary>
    ''' The slab's fields: from the main table by SlabID when Hist is "N", else the history row
    ''' PKID. "-1" found, "0" not.
    ''' </summary>
    Public Function Fngetdata(ByVal UnqID As String, ByVal Hist As String, ByVal SlabID As String, ByVal PKID As String) As String()
        If Hist = "N" Then Return DAComCon.FnRtnArr(DAComCon.FnGetDS(UnqID, "SELECT " & SlabCols & " FROM SAM_tSlabInfo WHERE SlabID = @id", "@id", SlabID))
        Return DAComCon.FnRtnArr(DAComCon.FnGetDS(UnqID, "SELECT HistID, " & SlabCols & " FROM SAM_tSlabInfo_H WHERE HistID = @pk", "@pk", If(IsNumeric(PKID), PKID, Nothing)))
    End Function

    ''' <summary>
    ''' SendToEdit, LstModBy and LstModDt of the slab; "0" when there is no such slab.
    ''' </summary>
    Public Function Func_SAM_sSlabRecdStat(ByVal UnqID As String, ByVal SlabID As String) As String()
        Return DAComCon.FnRtnArr(DAComCon.FnGetDS(UnqID, "SELECT SendToEdit, LstModBy, LstModDt FROM SAM_tSlabInfo WHERE SlabID = @id", "@id", SlabID))
    End Function

End Class
End Namespace
