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

End Class
