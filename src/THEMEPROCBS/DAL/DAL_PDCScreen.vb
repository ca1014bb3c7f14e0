Namespace THEMEPROCBS.DAL_Loans
''' <summary>
''' The part of the loans PDC screen's data access that the deposit PDC screen uses: the MICR
''' master (SAM_tMICRMst), which the loans module keeps.
''' </summary>
Public Class DAL_PDCScreen

    ''' <summary>
    ''' Table "Table" with DraweeBankName and BranchName of the MICR code; "0" when it is unknown.
    ''' </summary>
    Public Function FnGetMICRDetails(ByVal UnqID As String, ByVal MICRNO As String, ByVal BrID As String) As String()
        Return DAComCon.FnRtnArr(DAComCon.FnGetDS(UnqID, "SELECT DraweeBankName, BranchName FROM SAM_tMICRMst WHERE MICRNO = @micr", "@micr", MICRNO))
    End Function

End Class
End Namespace
