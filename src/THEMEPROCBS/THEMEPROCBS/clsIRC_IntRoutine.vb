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
