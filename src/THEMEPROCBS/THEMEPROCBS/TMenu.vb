Namespace THEME_BS_Frame_Work
''' <summary>
''' Base class of menu screens: the configured settlement of an automatic grid line.
''' </summary>
Public Class TMenu

    ''' <summary>
    ''' The settlement of an automatic line (SAM_tAutoSetlmnt) for the menu (else any menu), the
    ''' operation, the option type, the product (else any) and the purpose (Reversal,
    ''' Penalty_Colln): AOprtnID, OprtnName, TxnProduct, TxnACNo, SetlmntID, HeadName, GLHeadGrp,
    ''' VchType, GLType, GLHead, AutoCr and IDHID; "0" when none is configured.
    ''' </summary>
    Protected Function Fn_SAM_sGetXsIntRev(ByVal UnqID As String, ByVal MnuID As String, ByVal OprID As String, ByVal OptnTypeID As Object, ByVal PrdID As Object,
                                           ByVal Purpose As String) As String()
        Return THEMEPROCBS.DEPOSITS_DAL.DAL_DepAcctCreation.FnRtn(DAComCon.FnGetDS(UnqID, "SELECT a.AOprtnID, COALESCE(o.OprtnName, '') AS OprtnName, a.TxnProduct, a.TxnACNo, " &
            "a.SetlmntID, s.SetlmntName AS HeadName, s.GLHeadGrp, s.VchType, s.GLHeadIdCD AS GLType, s.GLHead, s.AutoCr, s.IDHID FROM SAM_tAutoSetlmnt a " &
            "JOIN SAM_tSetlmnt s ON s.SetlmntID = a.SetlmntID LEFT JOIN SAM_tOprtnMst o ON o.OprtnID = a.AOprtnID WHERE a.MnuID IN (@mnu, '*') AND a.OprtnID = @opr " &
            "AND a.OptnTypeID = @typ AND a.PrdID IN (@prd, '*') AND a.Purpose = @pur ORDER BY a.MnuID = '*', a.PrdID = '*' LIMIT 1",
            "@mnu", MnuID, "@opr", OprID, "@typ", OptnTypeID, "@prd", PrdID, "@pur", Purpose))
    End Function

End Class
End Namespace
