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
    ''' Deletes the slab when the XML's evOprtnTag is "D", else updates the columns it carries;
    ''' "0" when there is no such slab. (1) is the XML's message block.
    ''' </summary>
    Public Function FnUPDSlabInfo(ByVal UnqID As String, ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim RetArr(2) As String
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing
        Call New TTXMLMessage.clsXMLMessage().FuncGetXMLString(XMLStr, ColnEntVar, ds, RetArr(1))
        Dim Row As DataRow = ds.Tables("SAM_tSlabInfo").Rows(0)

        DAComCon.FnExecute(UnqID, "INSERT INTO SAM_tSlabInfo_H (" & SlabCols & ", " & StatCols & ") SELECT " & SlabCols & ", " & StatCols &
            " FROM SAM_tSlabInfo WHERE SlabID = @id", "@id", Row("SlabID"))
        Dim Cnt As Integer
        If New THEMEPROCBSGEN.clsTHEMEPROCBSGEN().FnRtnEntColValue(ColnEntVar, "evOprtnTag") = "D" Then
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
