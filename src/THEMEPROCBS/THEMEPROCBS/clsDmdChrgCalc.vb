Namespace THEMEPROCBS
''' <summary>
''' Demand charges of deposit accounts from the product's charge definitions
''' (SAM_tPrdChrgHdr/SAM_tPrdChrgDETL, slabs of SAM_tSlabInfo).
''' </summary>
Public Class clsDmdChrgCalc

    ''' <summary>
    ''' The charge PrdChrgID of product PrdID on an account of amount Amt and period Yrs, Mnths,
    ''' Days: ChrgAmt of its first slab row whose duration slab holds the period (months of 30
    ''' days, years of 360) and whose amount slab holds Amt (a row without a slab of a kind holds
    ''' any), 0 when none applies; OptnTypeID 8, the option of charges and penalties.
    ''' </summary>
    Public Function FnChrgRoutine(ByVal UnqID As String, ByVal PrdID As String, ByVal PrdChrgID As String, ByVal Amt As Object, ByVal Yrs As Object, ByVal Mnths As Object,
                                  ByVal Days As Object, ByVal CalcDays As Object) As DataSet
        Dim Perd As Double = Val(Yrs.ToString()) * 360 + Val(Mnths.ToString()) * 30 + Val(Days.ToString())
        Dim Chrg As Object = DAComCon.FnScalar(UnqID, "SELECT d.ChrgAmt FROM SAM_tPrdChrgHdr h JOIN SAM_tPrdChrgDETL d ON d.PrdChrgID = h.PrdChrgID " &
            "LEFT JOIN SAM_tSlabInfo s ON s.SlabID = d.DurSlab LEFT JOIN SAM_tSlabInfo a ON a.SlabID = d.AmtSlab WHERE h.PrdID = @prd AND h.PrdChrgID = @chg " &
            "AND (d.DurSlab IS NULL OR @days BETWEEN COALESCE(s.LowerLmtYrs, 0) * 360 + COALESCE(s.LowerLmtMns, 0) * 30 + COALESCE(s.LowerLmtDays, 0) " &
            "AND COALESCE(s.UpperLmtYrs, 0) * 360 + COALESCE(s.UpperLmtMns, 0) * 30 + COALESCE(s.UpperLmtDays, 0)) " &
            "AND (d.AmtSlab IS NULL OR @amt BETWEEN COALESCE(a.LowerLimitAmt, 0) AND COALESCE(a.UpperLimitAmt, @amt)) ORDER BY d.PKID LIMIT 1",
            "@prd", PrdID, "@chg", PrdChrgID, "@days", Perd, "@amt", Val(Amt.ToString()))
        Dim ds As New DataSet()
        Dim dt As DataTable = ds.Tables.Add("Table")
        dt.Columns.Add("ChrgAmt")
        dt.Columns.Add("OptnTypeID")
        dt.Rows.Add(DALAppropriation.clsDALAppropriation.FnAmt(If(Chrg Is Nothing, 0, CDbl(Chrg))), "8")
        Return ds
    End Function

End Class
End Namespace
