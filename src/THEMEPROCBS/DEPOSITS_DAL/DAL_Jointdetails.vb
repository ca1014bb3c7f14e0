Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS.DEPOSITS_DAL
''' <summary>
''' The joint holders of a deposit account (DEP_tAcctJntHldrLnk): existing customers (JntHldrID a
''' CusID of CUS_tCusMst, JntHldrBrID its branch) linked to the account. The grid
''' TBLCONTROL.GrdJointDet_GrdXml carries JntHldrBrID, JntHldrID, MemLName and GrdRecStatus.
''' </summary>
Public Class DAL_Jointdetails

    Public Property ScrXmlSchema() As String

    Private Shared ReadOnly Lnk As New clsAcctLnk("DEP_tAcctJntHldrLnk", "JntHldrID", "GrdJointDet_GrdXml")

    ''' <summary>
    ''' Links the holders of the grid, stamped by the caller (IsApprv "Y" approved, "N" pending).
    ''' </summary>
    Public Function FuncInsJointDet(ByVal UnqID As String, ByVal XMLStr As String, ByVal IsApprv As String, ByVal AllowOverride As String) As String()
        Return Lnk.FnApply(UnqID, XMLStr, False)
    End Function

    ''' <summary>
    ''' Oprtn "R" marks the links rejected, "Y" with IsApprv "N" marks them changed (the change waits
    ''' for a checker); any other writes the grid over the links after keeping them in history (an
    ''' approved change or an approval).
    ''' </summary>
    Public Function FuncUpdJointDet(ByVal UnqID As String, ByVal XMLStr As String, ByVal AllowOverride As String, ByVal Oprtn As String, ByVal IsApprv As String) As String()
        If Oprtn = "R" Then Return Lnk.FnReject(UnqID, XMLStr)
        If Oprtn = "Y" AndAlso IsApprv = "N" Then Return Lnk.FnPend(UnqID, XMLStr)
        Return Lnk.FnApply(UnqID, XMLStr, True)
    End Function

    ''' <summary>
    ''' The grid rows of the account's holders (IsHist "Y": of the history version PKID).
    ''' </summary>
    Public Function FuncSelJointDetLink(ByVal UnqID As String, ByVal MnuID As String, ByVal IsHist As String, ByVal BrID As String, ByVal PrdID As String,
                                        ByVal AcctID As String, ByVal PKID As String) As String()
        Return Lnk.FnSelect(UnqID, "l.JntHldrBrID, l.JntHldrID, c.ApplntLName AS MemLName, 'U' AS GrdRecStatus", "LEFT JOIN CUS_tCusMst c ON c.CusID = l.JntHldrID",
                            IsHist, BrID, PrdID, AcctID, PKID)
    End Function

    Public Function FnGetDescFld(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As String()
        Return clsAcctLnk.FnDesc(UnqID, BrID, PrdID, AcctID)
    End Function

    Public Function FnFetchRecStatus(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As String()
        Return Lnk.FnRecStat(UnqID, BrID, PrdID, AcctID)
    End Function

    ''' <summary>
    ''' The account's own customer (CusID); "0" when there is no such account.
    ''' </summary>
    Public Function FuncSelCusID(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As String()
        Return DAL_DepAcctCreation.FnRtn(DAComCon.FnGetDS(UnqID, "SELECT CusID FROM DEP_tDepAcctMst WHERE " & clsAcctLnk.AcctKey, clsAcctLnk.FnKeyPrms(BrID, PrdID, AcctID)))
    End Function

    ''' <summary>
    ''' One row: msg "-1" with the customer's name (MemLName) when the branch has the customer, else "0".
    ''' </summary>
    Public Function FnSelFrmCustmr(ByVal UnqID As String, ByVal BrID As String, ByVal CusID As String) As String()
        Return DAL_DepAcctCreation.FnRtn(DAComCon.FnGetDS(UnqID, "SELECT IF(c.CusID IS NULL, '0', '-1') AS msg, c.ApplntLName AS MemLName FROM (SELECT 1 AS One) d " &
            "LEFT JOIN CUS_tCusMst c ON c.CusID = @cus AND c.BrID = @br", "@br", BrID, "@cus", CusID))
    End Function

    ''' <summary>
    ''' "-1" when a holder of the account is not approved (the delete may go at once).
    ''' </summary>
    Public Function FnjointAppChk(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As String
        Return Lnk.FnChk(UnqID, BrID, PrdID, AcctID, "COALESCE(Approve, 'N') <> 'Y'")
    End Function

    Public Function FnjointholdeditChk(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As String()
        Return Lnk.FnEditChk(UnqID, BrID, PrdID, AcctID)
    End Function

    Public Function FnDeljointholder(ByVal UnqID As String, ByVal MnuID As String, ByVal XMLStr As String, ByVal Oprtn As String, ByVal BrID As String,
                                     ByVal PrdID As String, ByVal AcctID As String, ByVal Lang As String) As String()
        Return Lnk.FnDelete(UnqID, BrID, PrdID, AcctID)
    End Function

End Class
End Namespace
