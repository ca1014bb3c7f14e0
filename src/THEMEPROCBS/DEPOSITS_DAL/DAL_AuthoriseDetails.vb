Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS.DEPOSITS_DAL
''' <summary>
''' The persons authorised to operate a deposit account: each person once in DEP_tAuthoriseDetl
''' (AuthID from sequence AUTH, AuthBrID, Title, initial, ApplntLName), linked to accounts by
''' DEP_tAcctAuthLnk. The grid TBLCONTROL.GrdAuthDet_GrdXml carries the person's columns with
''' IfExists (Y: a stored person, only linked) and GrdRecStatus.
''' </summary>
Public Class DAL_AuthoriseDetails

    Public Property ScrXmlSchema() As String

    Private Shared ReadOnly Lnk As New clsAcctLnk("DEP_tAcctAuthLnk", "AuthID", "GrdAuthDet_GrdXml")
    Private Const PersonCols As String = "d.AuthBrID, d.Title, d.initial, d.ApplntLName, 'Y' AS IfExists, 'U' AS GrdRecStatus"

    ''' <summary>
    ''' Takes the next id of the sequence for the branch (the shared one when the branch has none).
    ''' </summary>
    Public Function FuncGenGuarID(ByVal UnqID As String, ByVal Purpose As String, ByVal BrID As String) As String
        Dim strXml As String = New TTSeqCreator.DAComCon_SeqCreator().SetNextValue(UnqID, "", Purpose, "", BrID)
        If strXml = "" Then Return ""
        Return CStr(New TTDeveloper.StrManip().FnXMLToDS(strXml).Tables(0).Rows(0)("Value"))
    End Function

    Public Function FnSetAutoNum(ByVal UnqID As String, ByVal Purpose As String, ByVal BrID As String) As String
        Return FuncGenGuarID(UnqID, Purpose, BrID)
    End Function

    ''' <summary>
    ''' Links the persons of the grid, stamped by the caller (IsApprv "Y" approved, "N" pending),
    ''' storing first those not on file.
    ''' </summary>
    Public Function FuncInsAuthDet(ByVal UnqID As String, ByVal XMLStr As String, ByVal IsApprv As String, ByVal AllowOverride As String) As String()
        Return Lnk.FnApply(UnqID, XMLStr, False, Sub(Row) FnPerson(UnqID, Row))
    End Function

    ''' <summary>
    ''' Stage "R" marks the links rejected, "Y" with IsMod "N" marks them changed (the change waits
    ''' for a checker); any other writes the grid over the links after keeping them in history (an
    ''' approved change or an approval).
    ''' </summary>
    Public Function FuncUpdAuthtDet(ByVal UnqID As String, ByVal XMLStr As String, ByVal AllowOverride As String, ByVal Stage As String, ByVal IsMod As String) As String()
        If Stage = "R" Then Return Lnk.FnReject(UnqID, XMLStr)
        If Stage = "Y" AndAlso IsMod = "N" Then Return Lnk.FnPend(UnqID, XMLStr)
        Return Lnk.FnApply(UnqID, XMLStr, True, Sub(Row) FnPerson(UnqID, Row))
    End Function

    ''' <summary>
    ''' The grid rows of the account's persons (IsHist "Y": of the history version PKID).
    ''' </summary>
    Public Function FuncSelAuthDetLink(ByVal UnqID As String, ByVal MnuID As String, ByVal IsHist As String, ByVal BrID As String, ByVal PrdID As String,
                                       ByVal AcctID As String, ByVal PKID As String) As String()
        Return Lnk.FnSelect(UnqID, "l.AuthID, " & PersonCols, "LEFT JOIN DEP_tAuthoriseDetl d ON d.AuthID = l.AuthID", IsHist, BrID, PrdID, AcctID, PKID)
    End Function

    Public Function FnGetDescFld(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As String()
        Return clsAcctLnk.FnDesc(UnqID, BrID, PrdID, AcctID)
    End Function

    Public Function FnFetchRecStatus(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As String()
        Return Lnk.FnRecStat(UnqID, BrID, PrdID, AcctID)
    End Function

    ''' <summary>
    ''' Title, initial and ApplntLName of the stored person whose AuthID is the first item.
    ''' </summary>
    Public Function FuncSelAuthrecords(ByVal UnqID As String, ByVal colParam As Collection) As DataSet
        Return DAComCon.FnGetDS(UnqID, "SELECT Title, initial, ApplntLName FROM DEP_tAuthoriseDetl WHERE AuthID = @id", "@id", colParam(1))
    End Function

    ''' <summary>
    ''' "-1" when a link of the account is not approved (the delete may go at once).
    ''' </summary>
    Public Function FnAuthAppChk(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As String
        Return Lnk.FnChk(UnqID, BrID, PrdID, AcctID, "COALESCE(Approve, 'N') <> 'Y'")
    End Function

    Public Function FnAutheditChk(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As String()
        Return Lnk.FnEditChk(UnqID, BrID, PrdID, AcctID)
    End Function

    ''' <summary>
    ''' Deletes the account's links, and the persons (with their AUTH addresses) that no other
    ''' account links.
    ''' </summary>
    Public Function FnDelAuthdet(ByVal UnqID As String, ByVal MnuID As String, ByVal XMLStr As String, ByVal Oprtn As String, ByVal BrID As String,
                                 ByVal PrdID As String, ByVal AcctID As String, ByVal Lang As String) As String()
        Dim Prms() As Object = clsAcctLnk.FnKeyPrms(BrID, PrdID, AcctID)
        Dim strOnly As String = "(SELECT l.AuthID FROM DEP_tAcctAuthLnk l WHERE l.BrID = @br AND l.PrdID = @prd AND l.AcctID = @acct AND NOT EXISTS " &
            "(SELECT 1 FROM DEP_tAcctAuthLnk o WHERE o.AuthID = l.AuthID AND NOT (o.BrID = @br AND o.PrdID = @prd AND o.AcctID = @acct)))"
        DAComCon.FnExecute(UnqID, "DELETE FROM SAM_tAddDetl WHERE PURPOSE = 'AUTH' AND ID IN " & strOnly, Prms)
        DAComCon.FnExecute(UnqID, "DELETE FROM DEP_tAuthoriseDetl WHERE AuthID IN " & strOnly, Prms)
        Return Lnk.FnDelete(UnqID, BrID, PrdID, AcctID)
    End Function

    ''' <summary>
    ''' Stores the person of a grid row that is new (IfExists other than Y) or not approved on file
    ''' (a pending person, whom the approval of the queued grid approves).
    ''' </summary>
    Private Sub FnPerson(ByVal UnqID As String, ByVal Row As DataRow)
        If Row.Table.Columns.Contains("IfExists") AndAlso Row("IfExists").ToString() = "Y" AndAlso
           DAComCon.FnScalar(UnqID, "SELECT COUNT(*) FROM DEP_tAuthoriseDetl WHERE AuthID = @id AND Approve = 'Y'", "@id", Row("AuthID")) > 0 Then Exit Sub
        clsAcctLnk.FnUpsert(UnqID, "DEP_tAuthoriseDetl", Row, "AuthID")
    End Sub

End Class
End Namespace
