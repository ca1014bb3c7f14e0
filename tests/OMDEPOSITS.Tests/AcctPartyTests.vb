Imports System.IO

''' <summary>
''' What the joint-holder and authorised-person tests share: the rows of examples/AcctParties.sql,
''' a new approved joint account of customer C001 for each test, and grids built as the UI sends
''' them. Menus JNT01/AUT01 save without a checker, JNT02/AUT02 with one.
''' </summary>
Public MustInherit Class AcctPartyTests

    Protected ReadOnly Acct As String = "T" & DateTime.Now.Ticks.ToString()

    Protected Sub New()
        Scalar(Example("AcctParties.sql"))
        Scalar("INSERT INTO DEP_tDepAcctMst (BrID, PrdID, AcctID, CusID, ApplntLName, AccType, Approve) VALUES ('001', 'FD01', @p0, 'C001', 'Asha Rao', 'JNTLY', 'Y')", Acct)
    End Sub

    Protected ReadOnly Property Key() As String
        Get
            Return "001|FD01|" & Acct
        End Get
    End Property

    ''' <summary>
    ''' A grid (ITEMDET rows, attribute format) of rows "Name=Value;…"; "" for none.
    ''' </summary>
    Protected Shared Function Grid(ByVal ParamArray Rows() As String) As String
        If Rows Is Nothing OrElse Rows.Length = 0 Then Return ""
        Return New XElement("NewDataSet", Rows.Select(Function(r) New XElement("ITEMDET", r.Split(";"c).Select(
            Function(f) New XAttribute(f.Split("="c)(0), f.Substring(f.IndexOf("="c) + 1)))))).ToString(SaveOptions.DisableFormatting)
    End Function

    ''' <summary>
    ''' TBLCONTROL of name and value pairs.
    ''' </summary>
    Protected Shared Function Ctl(ByVal ParamArray NameVals() As String) As String
        Return New XElement("TBLCONTROL", Enumerable.Range(0, NameVals.Length \ 2).Select(
            Function(i) New XElement(NameVals(2 * i), NameVals(2 * i + 1)))).ToString(SaveOptions.DisableFormatting)
    End Function

    ''' <summary>
    ''' The account's links of strTable as "ID:Approve|…" in ID order.
    ''' </summary>
    Protected Function Links(ByVal strTable As String, ByVal IDCol As String) As String
        Return CStr(Scalar("SELECT COALESCE(GROUP_CONCAT(CONCAT(" & IDCol & ", ':', Approve) ORDER BY " & IDCol & " SEPARATOR '|'), '') FROM " & strTable & " WHERE AcctID = @p0", Acct))
    End Function

    Protected Function Queue(ByVal Mnu As String, Optional ByVal strCol As String = "UnAuthID") As Object
        Return Scalar("SELECT " & strCol & " FROM FRW_tUnAuth WHERE MnuID = @p0 AND ScrMVal = @p1", Mnu, Key)
    End Function

    ''' <summary>
    ''' The screen's menu with a checker, its link table and the party's column.
    ''' </summary>
    Protected MustOverride ReadOnly Property Checker() As String()

    ''' <summary>
    ''' Runs job Tag of the screen (D deletes, any other saves) on the Checker menu as Usr with grid Rows.
    ''' </summary>
    Protected MustOverride Function Run(ByVal Tag As String, ByVal Usr As String, ByVal ParamArray Rows() As String) As String()

    ''' <summary>
    ''' Grid rows: two new parties (IDs Nothing), or a change of the stored parties IDs that keeps
    ''' the first and deletes the second (GrdRecStatus D).
    ''' </summary>
    Protected MustOverride Function Rows(ByVal IDs() As String) As String()

    ''' <summary>
    ''' Refused approvals answer 0 and write nothing: nothing pending (P014), the maker's own entry
    ''' (P007), a rejected one (V040).
    ''' </summary>
    <Fact>
    Public Sub Approve_NothingPendingByMakerOrAfterReject_RefusedWithZero()
        Assert.Equal("0 P014", StatMsgs(Run("A", "CHECKER")))
        Run("NC", "MAKER", Rows(Nothing))
        Assert.Equal("0 P007", StatMsgs(Run("A", "MAKER")))
        Run("R", "CHECKER", Rows(Nothing))
        Assert.Equal("0 V040", StatMsgs(Run("A", "CHECKER")))
        Assert.Equal("N|R", CStr(Scalar("SELECT GROUP_CONCAT(DISTINCT Approve) FROM " & Checker(1) & " WHERE AcctID = @p0", Acct)) & "|" & CStr(Queue(Checker(0), "Status")))
    End Sub

    ''' <summary>
    ''' A change waits for the checker with the stored links as they were (only SendToEdit and
    ''' LstModBy change); its reject leaves them approved and unmarked, so they cannot be deleted
    ''' (V099); the approval of the change applies it and the deleted row stays deleted.
    ''' </summary>
    <Fact>
    Public Sub Checker_ChangeWaits_RejectKeepsApproved_ApprovalApplies()
        Run("NC", "MAKER", Rows(Nothing))
        Assert.Equal("P003", Msgs(Run("A", "CHECKER")(1)))
        Dim Before As String = Links(Checker(1), Checker(2))
        Dim IDs() As String = Before.Replace(":Y", "").Split("|"c)
        Dim Marks As String = "SELECT CONCAT_WS(',', GROUP_CONCAT(DISTINCT SendToEdit), GROUP_CONCAT(DISTINCT LstModBy)) FROM " & Checker(1) & " WHERE AcctID = @p0"
        Assert.Equal("-1", Run("MC", "MAKER", Rows(IDs))(0))
        Assert.Equal(Before & "|Y,MAKER", Links(Checker(1), Checker(2)) & "|" & CStr(Scalar(Marks, Acct)))
        Assert.Equal("P004", Msgs(Run("R", "CHECKER", Rows(IDs))(1)))
        Assert.Equal(Before & "|N,MAKER", Links(Checker(1), Checker(2)) & "|" & CStr(Scalar(Marks, Acct)))
        Dim Reply() As String = Run("D", "MAKER")
        Assert.Equal({"0", "V099"}, {Reply(0), Msgs(Reply(1))})
        Run("MC", "MAKER", Rows(IDs))
        Assert.Equal("P003", Msgs(Run("A", "CHECKER")(1)))
        Assert.Equal(IDs(0) & ":Y", Links(Checker(1), Checker(2)))
    End Sub

End Class
