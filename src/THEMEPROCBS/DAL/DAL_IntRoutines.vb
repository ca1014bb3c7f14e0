Namespace THEMEPROCBS
''' <summary>
''' Data services of the interest-routine screen.
''' </summary>
Public Class DAL_IntRoutines

    ''' <summary>
    ''' Re-initialises the FAS transaction ids (sequence FASTXN) of branch BrID ("": the shared
    ''' numbering) around a batch run, from the ids its day book holds: "N" (before the run) gives the
    ''' branch a numbering of its own (from the shared one) that continues after the highest id in
    ''' use; "Y" (after it) sets it to the highest id the day book holds, giving back any taken and
    ''' not written. (0) "-1", (1) the current value.
    ''' </summary>
    Public Function FnFAS_sReInitializeTXNID(ByVal UnqID As String, ByVal BrID As String, ByVal CalcToDt As String, ByVal Flag As String) As String()
        Dim Prms() As Object = {"@br", If(BrID, ""), "@flag", Flag}
        DAComCon.FnExecute(UnqID, "INSERT IGNORE INTO FRW_tSequence (Purpose, BrID, CurrVal, StartVal, IncrBy, MaxVal, Prefix, Suffix, PadLen) " &
            "SELECT Purpose, @br, CurrVal, StartVal, IncrBy, MaxVal, Prefix, Suffix, PadLen FROM FRW_tSequence WHERE Purpose = 'FASTXN' AND BrID = ''", Prms)
        DAComCon.FnExecute(UnqID, "UPDATE FRW_tSequence SET CurrVal = (SELECT IF(@flag = 'Y', m.Used, GREATEST(CurrVal, m.Used)) FROM (SELECT COALESCE(MAX(CAST(FASTxnID AS UNSIGNED)), 0) AS Used " &
            "FROM FAS_tDayBook WHERE @br = '' OR BrID = @br) m) WHERE Purpose = 'FASTXN' AND BrID = @br", Prms)
        Return {"-1", CStr(DAComCon.FnScalar(UnqID, "SELECT CurrVal FROM FRW_tSequence WHERE Purpose = 'FASTXN' AND BrID = @br", Prms)), ""}
    End Function

End Class
End Namespace
