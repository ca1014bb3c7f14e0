Namespace THEMEPROCBS.DAL_Reports
''' <summary>
''' Report parameters, kept in SAM_tRptParam.
''' </summary>
Public Class DAL_ViewReport

    ''' <summary>
    ''' The parameters of the report in their order: ParameterName, ParamTblName, ParameterField,
    ''' ParamSection (D screen field, H entity variable, X transaction reference, V literal) and
    ''' ParamValue; "0" when the report has none.
    ''' </summary>
    Public Function FnGetParamByOrder(ByVal UnqID As String, ByVal RptID As String) As String()
        Return DEPOSITS_DAL.DAL_DepAcctCreation.FnRtn(DAComCon.FnGetDS(UnqID, "SELECT ParameterName, ParamTblName, ParameterField, ParamSection, ParamValue " &
            "FROM SAM_tRptParam WHERE RptID = @rpt ORDER BY ParamOrder", "@rpt", RptID))
    End Function

End Class
End Namespace
