Imports System.Xml

Namespace THEMEPROCBS
''' <summary>
''' Interest routines of deposit accounts.
''' </summary>
Public Class clsIRC_IntRoutine

    ''' <summary>
    ''' Interest to maturity of a deposit, projected on screen (Mode "ONSCR", nothing posted).
    ''' XMLStr holds table ACCTINST (the account: DepAmt, for RD the installment, PerdMnth,
    ''' PerdDays) and table INTPARAMS (the screen's hidden fields: ROI, the rate XML with NETROI, and
    ''' NewDataSet, the interest parameters with IntCalcType), nested as elements. A fixed deposit
    ''' earns simple interest P·r·t/100 for t = months/12 + days/365, or, when IntCalcType starts with
    ''' C, interest compounded quarterly: P·((1 + r/400)^(4t) − 1). A recurring deposit of n monthly
    ''' installments I (DepAmt = InstallAmt) earns I·r/1200·n(n+1)/2, or compounded quarterly the sum over k = 1…n of
    ''' I·((1 + r/400)^(k/3) − 1). The result's Tables(0) has column INTEREST (2 decimals), or, with
    ''' no rate, a first cell V760.
    ''' </summary>
    Public Function FnCalcMatAmt(ByVal UnqID As String, ByVal XMLStr As String, ByVal MatDt As String, ByVal FromDt As String, ByVal ToDt As String,
                                 ByVal UsrID As String, ByVal Mode As String) As DataSet
        Dim Doc As New XmlDocument() With {.XmlResolver = Nothing}
        Doc.LoadXml(XMLStr)
        Dim Acct As XmlElement = CType(Doc.GetElementsByTagName("ACCTINST")(0), XmlElement)
        Dim Prms As XmlElement = CType(Doc.GetElementsByTagName("INTPARAMS")(0), XmlElement)
        Dim Rate As Double = Val(FnValue(Prms, "NETROI"))
        Dim ds As New DataSet()
        Dim dt As DataTable = ds.Tables.Add("Table")
        If Acct Is Nothing OrElse Rate <= 0 Then
            dt.Columns.Add("MSGID")
            dt.Rows.Add("V760")
            Return ds
        End If
        Dim Amt As Double = Val(FnValue(Acct, "DepAmt"))
        Dim Mnths As Integer = CInt(Val(FnValue(Acct, "PerdMnth")))
        Dim Days As Integer = CInt(Val(FnValue(Acct, "PerdDays")))
        Dim blnCmp As Boolean = UCase(FnValue(Prms, "IntCalcType")).StartsWith("C")
        Dim blnRD As Boolean = Amt > 0 AndAlso Val(FnValue(Acct, "InstallAmt")) = Amt
        Dim Interest As Double
        If blnRD Then
            For k As Integer = 1 To Mnths
                Interest += If(blnCmp, Amt * ((1 + Rate / 400) ^ (k / 3) - 1), Amt * Rate / 1200 * k)
            Next
        Else
            Dim Yrs As Double = Mnths / 12 + Days / 365
            Interest = If(blnCmp, Amt * ((1 + Rate / 400) ^ (4 * Yrs) - 1), Amt * Rate * Yrs / 100)
        End If
        dt.Columns.Add("INTEREST")
        dt.Rows.Add(Math.Round(Interest, 2).ToString("0.00", Globalization.CultureInfo.InvariantCulture))
        Return ds
    End Function

    ''' <summary>
    ''' The renewal screen's routines on the (old) account BrID, PrdID, AcctID; Tables(0) has column
    ''' INTEREST (2 decimals), no row when there is no such account.
    '''   CLSWODINT     overdue interest on Amt: simple, at the account's rate, for the days from its
    '''                 maturity to AsOnDt (0 before maturity); nothing is written.
    '''   DEMAND        the interest earned by AsOnDt less the interest paid (the closure dues of
    '''                 clsDALAppropriation, type 2), made the open account's interest held (IntBaln).
    '''   CLSWODINTUPD  the CLSWODINT interest, added to the account's interest held.
    ''' </summary>
    Public Function FnIntRoutineOnSCR(ByVal UnqID As String, ByVal Routine As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String,
                                      ByVal FromDt As String, ByVal ToDt As String, ByVal AsOnDt As String, ByVal UsrID As String, ByVal Amt As String) As DataSet
        Dim ds As New DataSet()
        ds.Tables.Add("Table").Columns.Add("INTEREST")
        Dim dtAcct As DataTable = DALAppropriation.clsDALAppropriation.FnAcct(UnqID, BrID, PrdID, AcctID)
        If dtAcct.Rows.Count = 0 Then Return ds
        Dim Acct As DataRow = dtAcct.Rows(0)
        Dim Prms() As Object = {"@br", BrID, "@prd", PrdID, "@acct", AcctID, "@amt", 0}
        Dim Interest As Double
        If UCase(Routine) = "DEMAND" Then
            Dim dsDues As DataSet = New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(
                New DALAppropriation.clsDALAppropriation().FnGetODAmt(UnqID, AcctID, PrdID, BrID, Nothing, AsOnDt, AsOnDt, "CLOSURE"))
            Interest = Math.Max(Val(dsDues.Tables(0).Select("OptnTypeID = '2'")(0)("OverDueAmt")), 0)
            Prms(7) = Interest
            DAComCon.FnExecute(UnqID, "UPDATE DEP_tDepAcctMst SET IntBaln = @amt WHERE BrID = @br AND PrdID = @prd AND AcctID = @acct AND AcctStatus = 'O'", Prms)
        Else
            Dim Days As Integer = If(IsDBNull(Acct("MatDt")), 0, Math.Max((CDate(AsOnDt) - CDate(Acct("MatDt"))).Days, 0))
            Interest = Math.Round(Val(Amt) * CDbl(Acct("ROI")) * Days / 36500, 2)
            Prms(7) = Interest
            If UCase(Routine) = "CLSWODINTUPD" Then DAComCon.FnExecute(UnqID, "UPDATE DEP_tDepAcctMst SET IntBaln = IntBaln + @amt WHERE BrID = @br AND PrdID = @prd AND AcctID = @acct", Prms)
        End If
        ds.Tables(0).Rows.Add(DALAppropriation.clsDALAppropriation.FnAmt(Interest))
        Return ds
    End Function

    ''' <summary>
    ''' The first value named strName under Elt, as an element or an attribute; "" when none.
    ''' </summary>
    Private Function FnValue(ByVal Elt As XmlElement, ByVal strName As String) As String
        If Elt Is Nothing Then Return ""
        For Each Node As XmlElement In Elt.GetElementsByTagName("*")
            If String.Equals(Node.Name, strName, StringComparison.OrdinalIgnoreCase) AndAlso Not Node.ChildNodes.OfType(Of XmlElement)().Any() Then Return Node.InnerText
            For Each Attr As XmlAttribute In Node.Attributes
                If String.Equals(Attr.Name, strName, StringComparison.OrdinalIgnoreCase) Then Return Attr.Value
            Next
        Next
        Return ""
    End Function

End Class
End Namespace
