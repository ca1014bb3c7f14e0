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

End Class
End Namespace
