Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS.DAL_THEMEPROCBS
''' <summary>
''' Framework services of the business tier: list items for the screens' dropdowns and the
''' record-status text of an entry.
''' </summary>
Public Class clsTHEMEPROCBS

    Public Sub FuncInitComp()
    End Sub

    Public Function GetCnStr() As String
        Return New CBS_Config.CBS_Config().GetCnStr()
    End Function

    ''' <summary>
    ''' The rows of the list query stored for Purpose in FRW_tListItem, with the parameters named
    ''' in Names taking the Values at the same position ("@" is added where a name lacks it). An
    ''' unknown purpose gives a DataSet with no tables.
    ''' </summary>
    Public Function FnRtnListItem(ByVal UnqID As String, ByVal Purpose As String, ByVal Values As Collection, ByVal Names As Collection) As DataSet
        Dim strSQL As Object = DAComCon.FnScalar(UnqID, "SELECT SqlText FROM FRW_tListItem WHERE Purpose = @p", "@p", Purpose)
        If strSQL Is Nothing Then Return New DataSet()
        Dim Prms As New List(Of Object)
        If Values IsNot Nothing AndAlso Names IsNot Nothing Then
            For Indx As Integer = 1 To Math.Min(Values.Count, Names.Count)
                Prms.Add("@" & CStr(Names(Indx)).TrimStart("@"c))
                Prms.Add(Values(Indx))
            Next
        End If
        Return DAComCon.FnGetDS(UnqID, CStr(strSQL), Prms.ToArray())
    End Function

    ''' <summary>
    ''' Sets EVRECSTATUS: rejected (RS003) or pending (RS002) while the queue holds an entry for
    ''' the menu and key, authorised (RS001) when the caller reads the authorised record (StatusChk
    ''' "Y"), else "".
    ''' </summary>
    Public Function FnReturnRecStatusEnt(ByVal UnqID As String, ByVal Lang As String, ByVal MnuID As String, ByVal ScrMVal As String, ByRef ColnEntVar() As Collection,
                                         ByVal Oprtn As String, ByVal BrID As String, ByVal StatusChk As String, ByVal ReadStatus As String) As Boolean
        Dim Status As Object = DAComCon.FnScalar(UnqID, "SELECT Status FROM FRW_tUnAuth WHERE MnuID = @mnu AND ScrMVal = @key", "@mnu", MnuID, "@key", ScrMVal)
        Dim strID As String = If(Status Is Nothing, If(StatusChk = "Y", "RS001", ""), If(CStr(Status) = "R", "RS003", "RS002"))
        Call New THEMEPROCBSGEN.clsTHEMEPROCBSGEN().FnChngEntColValues(ColnEntVar, "EVRECSTATUS", New TTDeveloper.StrManip().FNReadResource(strID, Lang, "MSG"))
        Return True
    End Function

    ''' <summary>
    ''' FnReturnRecStatusEnt for a ledger transaction: authorised, rejected, else pending.
    ''' </summary>
    Public Function FnReturnRecStatusTxn(ByVal UnqID As String, ByVal Lang As String, ByVal HdrXML As String, ByRef ColnEntVar() As Collection, ByVal Approve As String, ByVal Reject As String) As Boolean
        Dim strID As String = If(Approve = "Y", "RS001", If(Reject = "Y", "RS003", "RS002"))
        Call New THEMEPROCBSGEN.clsTHEMEPROCBSGEN().FnChngEntColValues(ColnEntVar, "EVRECSTATUS", New TTDeveloper.StrManip().FNReadResource(strID, Lang, "MSG"))
        Return True
    End Function

    ''' <summary>
    ''' The product charges linked to the account (Dep_tAcctCharges, approved in SAM_tPrdChrgHdr)
    ''' with what clsDmdChrgCalc needs: PrdChrgID, Amt (the instalment, else the deposit), Yrs,
    ''' Mnths and Days (the period) and CalcDays (days from DepEffDt to BusnDt); "" when none.
    ''' </summary>
    Public Function Fn_SAM_sGetChrgs(ByVal UnqID As String, ByVal MnuID As String, ByVal OprID As String, ByVal SetGLHeadID As Object, ByVal BrID As Object,
                                     ByVal PrdID As Object, ByVal AcctID As Object, ByVal BusnDt As String) As String
        Dim RetArr() As String = DEPOSITS_DAL.DAL_DepAcctCreation.FnRtn(DAComCon.FnGetDS(UnqID, "SELECT h.PrdChrgID, IF(COALESCE(a.InstallAmt, 0) > 0, a.InstallAmt, COALESCE(a.DepAmt, 0)) AS Amt, " &
            "FLOOR(COALESCE(a.PerdMnth, 0) / 12) AS Yrs, MOD(COALESCE(a.PerdMnth, 0), 12) AS Mnths, COALESCE(a.PerdDays, 0) AS Days, " &
            "COALESCE(DATEDIFF(@dt, a.DepEffDt), 0) AS CalcDays FROM Dep_tAcctCharges c JOIN DEP_tDepAcctMst a ON a.BrID = c.BrID AND a.PrdID = c.PrdID AND a.AcctID = c.AcctID " &
            "JOIN SAM_tPrdChrgHdr h ON h.PrdID = a.PrdID AND h.ChrgID = c.ChargeID AND h.Approve = 'Y' WHERE c.BrID = @br AND c.PrdID = @prd AND c.AcctID = @acct ORDER BY h.PrdChrgID",
            "@br", BrID, "@prd", PrdID, "@acct", AcctID, "@dt", DALAppropriation.clsDALAppropriation.FnDt(BusnDt)))
        Return If(RetArr(0) = "-1", RetArr(1), "")
    End Function

    ''' <summary>
    ''' TxnPrdID and TxnAcctNo of line InsGrpSlNo of the group in its last copy (DEP_IDH); "0"
    ''' when there is none.
    ''' </summary>
    Public Function FnSAM_sGetAcctFrmIDH(ByVal UnqID As String, ByVal OprBrID As String, ByVal InsGrpID As Object, ByVal BusnDt As String, ByVal InsGrpSlNo As Object) As String()
        Return DEPOSITS_DAL.DAL_DepAcctCreation.FnRtn(DAComCon.FnGetDS(UnqID, "SELECT TxnPrdID, TxnAcctNo FROM DEP_IDH WHERE OprBrID = @obr AND BusnDt = @dt AND InsGrpID = @grp " &
            "AND InsGrpSlNo = @sl ORDER BY CopyNo DESC, PK_ID LIMIT 1", "@obr", OprBrID, "@dt", DALAppropriation.clsDALAppropriation.FnDt(BusnDt), "@grp", InsGrpID, "@sl", InsGrpSlNo))
    End Function

End Class
End Namespace
