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
    ''' C, interest compounded quarterly: P·((1 + r/400)^(4t) − 1). A recurring deposit (its product PrdID
    ''' of group RD in SAM_tPrdGroup) of n monthly installments I (DepAmt) earns I·r/1200·n(n+1)/2, or compounded quarterly the sum over k = 1…n of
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
        Dim blnRD As Boolean = CStr(DAComCon.FnScalar(UnqID, "SELECT GroupID FROM SAM_tPrdGroup WHERE PrdID = @prd", "@prd", FnValue(Acct, "PrdID"))) = "RD"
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
    ''' Interest routine for one account (BrID, PrdID, AcctID); see FnCalc. BusnDt is not used.
    ''' </summary>
    Public Function FnIntRoutine(ByVal UnqID As String, ByVal CalcType As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String,
                                 ByVal CalcToDt As String, ByVal ValueDt As String, ByVal BusnDt As String, ByVal UsrID As String) As String()
        Return FnCalc(UnqID, CalcType, BrID, PrdID, AcctID, CalcToDt, ValueDt, UsrID)
    End Function

    ''' <summary>
    ''' Interest routine (or its report) for the accounts of a branch and product.
    ''' </summary>
    Public Function FnIntRoutine(ByVal UnqID As String, ByVal CalcType As String, ByVal BrID As String, ByVal PrdID As String,
                                 ByVal CalcToDt As String, ByVal ValueDt As String, ByVal BusnDt As String, ByVal UsrID As String) As String()
        Return FnCalc(UnqID, CalcType, BrID, PrdID, "", CalcToDt, ValueDt, UsrID)
    End Function

    ''' <summary>
    ''' Interest routine for the accounts of a product at every branch.
    ''' </summary>
    Public Function FnIntRoutine(ByVal UnqID As String, ByVal CalcType As String, ByVal PrdID As String,
                                 ByVal CalcToDt As String, ByVal ValueDt As String, ByVal BusnDt As String, ByVal UsrID As String) As String()
        Return FnCalc(UnqID, CalcType, "", PrdID, "", CalcToDt, ValueDt, UsrID)
    End Function

    ''' <summary>
    ''' The interest of each approved, open account of the scope (BrID and AcctID "" for any) from
    ''' the end of its last calculation (else DepEffDt) up to CalcToDt (at most MatDt): PrinBaln at
    ''' the account's rate for the days, kept in DEP_tIntCalc (CalcCd INT, Status C) until
    ''' FnCapitaliseRoutine credits it. CalcType Reports only reports it: its rows (Status R) replace
    ''' the scope's earlier report. (0) "-1" and (1) the rows, or "0" and V970 when no account has
    ''' interest to calculate.
    ''' </summary>
    Private Function FnCalc(ByVal UnqID As String, ByVal CalcType As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String,
                            ByVal CalcToDt As String, ByVal ValueDt As String, ByVal UsrID As String) As String()
        Dim ToDt As Date = CDate(CalcToDt)
        Dim strStatus As String = If(UCase(CalcType) = "REPORTS", "R", "C")
        If strStatus = "R" Then
            DAComCon.FnExecute(UnqID, "DELETE FROM DEP_tIntCalc WHERE CalcCd = 'INT' AND Status = 'R' AND PrdID = @prd AND (@br = '' OR BrID = @br) AND (@acct = '' OR AcctID = @acct)",
                "@prd", PrdID, "@br", BrID, "@acct", AcctID)
        End If
        Dim IDs As New List(Of String)
        For Each Acct As DataRow In IntPosting.FnAccts(UnqID, PrdID, BrID, AcctID, "INT", "C,P", ToDt, "").Rows
            If IsDBNull(Acct("DepEffDt")) Then Continue For
            Dim FromDt As Date = CDate(If(IsDBNull(Acct("LastDt")), Acct("DepEffDt"), Acct("LastDt")))
            Dim UpTo As Date = If(Not IsDBNull(Acct("MatDt")) AndAlso CDate(Acct("MatDt")) < ToDt, CDate(Acct("MatDt")), ToDt)
            Dim Amt As Decimal = IntPosting.FnInterest(Acct("PrinBaln"), Acct("ROI"), FromDt, UpTo)
            If Amt <= 0 Then Continue For
            IDs.Add(IntPosting.FnAddCalc(UnqID, Acct, "INT", CalcType, FromDt, UpTo, DALAppropriation.clsDALAppropriation.FnDt(ValueDt), Acct("PrinBaln"), Acct("ROI"), Amt, strStatus, UsrID))
        Next
        If IDs.Count = 0 Then Return {"0", "V970", ""}
        Return {"-1", DAComCon.FnRtnXML(DAComCon.FnGetDS(UnqID, "SELECT * FROM DEP_tIntCalc WHERE FIND_IN_SET(CalcID, @ids) ORDER BY CalcID", "@ids", String.Join(",", IDs))), ""}
    End Function

    ''' <summary>
    ''' CalcType Capitalise credits to each account of the scope (product PrdID; branch BrID and
    ''' account AcctID, "" for any) the interest calculated up to CalcToDt and not yet credited: a
    ''' line of operation 120 (option INT, type 3: into IntBaln) by settlement BINT per account,
    ''' posted on BusnDt with value date ValueDt; its rows become credited (P) by the capitalisation
    ''' of CalcToDt (CapzDt). Reversal takes back what the capitalisation of CalcToDt credited
    ''' (settlement TINT) and marks its rows reversed (V), with the same accounts' later rows not
    ''' credited (no RevGrpID), so that the period is calculated anew.
    ''' (0) "-1" and (1) the lines, or "0" and V972 (V971) when there is nothing to credit (reverse).
    ''' </summary>
    Public Function FnCapitaliseRoutine(ByVal UnqID As String, ByVal CalcType As String, ByVal PrdID As String, ByVal CalcToDt As String, ByVal ValueDt As String,
                                        ByVal BusnDt As String, ByVal UsrID As String, ByVal BrID As String, ByVal AcctID As String) As String()
        Dim blnRev As Boolean = UCase(CalcType) = "REVERSAL"
        Dim Rows As DataTable = DAComCon.FnGetDS(UnqID, "SELECT BrID, PrdID, AcctID, SUM(Amt) AS Amt, GROUP_CONCAT(CalcID) AS CalcIDs FROM DEP_tIntCalc " &
            "WHERE CalcCd = 'INT' AND PrdID = @prd AND (@br = '' OR BrID = @br) AND (@acct = '' OR AcctID = @acct) AND " &
            If(blnRev, "Status = 'P' AND CapzDt = @cdt", "Status = 'C' AND ToDt <= @cdt") & " GROUP BY BrID, PrdID, AcctID ORDER BY BrID, AcctID",
            "@prd", PrdID, "@br", If(BrID, ""), "@acct", If(AcctID, ""), "@cdt", CDate(CalcToDt)).Tables(0)
        If Rows.Rows.Count = 0 Then Return {"0", If(blnRev, "V971", "V972"), ""}
        Dim Lines As DataTable = IntPosting.FnLines()
        For Each Row As DataRow In Rows.Rows
            IntPosting.FnAddLine(Lines, Row, "120", "INT", If(blnRev, "TINT", "BINT"), Row("Amt"), If(blnRev, "Interest credit reversed, to ", "Interest to ") & CalcToDt, Row("CalcIDs"))
            If blnRev Then DAComCon.FnExecute(UnqID, "UPDATE DEP_tIntCalc SET Status = 'V', LstModDt = NOW() WHERE BrID = @br AND PrdID = @prd AND AcctID = @acct AND CalcCd = 'INT' " &
                "AND Status = 'C' AND ToDt > @cdt", "@br", Row("BrID"), "@prd", Row("PrdID"), "@acct", Row("AcctID"), "@cdt", CDate(CalcToDt))
        Next
        IntPosting.FnPost(UnqID, CDate(BusnDt), CDate(ValueDt), UsrID, Lines)
        IntPosting.FnMark(UnqID, Lines, CDate(BusnDt), If(blnRev, "Status = 'V', RevGrpID = @grp", "Status = 'P', CapzDt = @cdt, OprBrID = @obr, BusnDt = @dt, InsGrpID = @grp"),
            "@cdt", CDate(CalcToDt))
        Return {"-1", IntPosting.FnGrid(Lines), ""}
    End Function

    ''' <summary>
    ''' Charges of calculation code CalcCd (27: the DDC collection charge) for the accounts that
    ''' stored procedure AcctsSP gives for BrID, PrdID and CalcToDt: for each, from the end of its
    ''' last charge of CalcType (else the day before DepEffDt) to CalcToDt, the amount that AmtSP
    ''' gives and the days that DaysSP gives ("": none), charged as the product's charge whose
    ''' ChrgID is CalcCd (clsDmdChrgCalc: its slab holding the amount and the days). Each charge
    ''' is debited to the account (operation 121, settlement TDDC) on CalcToDt and kept in
    ''' DEP_tIntCalc (Status P). (0) "-1" and (1) the lines, or "0" and V978 when nothing is due.
    ''' </summary>
    Public Function FnChrgRoutine(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal CalcToDt As String, ByVal UsrID As String,
                                  ByVal CalcType As String, ByVal CalcCd As String, ByVal AcctsSP As String, ByVal AmtSP As String, ByVal ExpoCol As String,
                                  ByVal ExpoCtrl As String, ByVal DaysSP As String) As String()
        Dim ToDt As Date = CDate(CalcToDt)
        Dim PrdChrgID As Object = DAComCon.FnScalar(UnqID, "SELECT PrdChrgID FROM SAM_tPrdChrgHdr WHERE PrdID = @prd AND ChrgID = @cd AND Approve = 'Y' LIMIT 1",
            "@prd", PrdID, "@cd", CalcCd)
        Dim Lines As DataTable = IntPosting.FnLines()
        For Each Acct As DataRow In DAComCon.FnGetDS(UnqID, "CALL " & AcctsSP & "(@br, @prd, @dt)", "@br", BrID, "@prd", PrdID, "@dt", ToDt).Tables(0).Rows
            If PrdChrgID Is Nothing Then Exit For
            Dim Last As Object = DAComCon.FnScalar(UnqID, "SELECT MAX(ToDt) FROM DEP_tIntCalc WHERE BrID = @br AND PrdID = @prd AND AcctID = @acct AND CalcCd = @cd " &
                "AND CalcType = @type AND Status = 'P'", "@br", Acct("BrID"), "@prd", Acct("PrdID"), "@acct", Acct("AcctID"), "@cd", CalcCd, "@type", CalcType)
            Dim FromDt As Date = If(Last Is Nothing, CDate(Acct("DepEffDt")).AddDays(-1), CDate(Last))
            Dim Prms() As Object = {"@br", Acct("BrID"), "@prd", Acct("PrdID"), "@acct", Acct("AcctID"), "@from", FromDt, "@to", ToDt}
            Dim Amt As Decimal = CDec(DAComCon.FnScalar(UnqID, "CALL " & AmtSP & "(@br, @prd, @acct, @from, @to)", Prms))
            Dim Days As Integer = If(DaysSP = "", 0, CInt(DAComCon.FnScalar(UnqID, "CALL " & DaysSP & "(@br, @prd, @acct, @from, @to)", Prms)))
            If Amt <= 0 Then Continue For
            Dim Chrg As Decimal = CDec(New clsDmdChrgCalc().FnChrgRoutine(UnqID, PrdID, CStr(PrdChrgID), Amt, 0, 0, Days, 0).Tables(0).Rows(0)("ChrgAmt"))
            If Chrg <= 0 Then Continue For
            IntPosting.FnAddLine(Lines, Acct, "121", "PRIN", "TDDC", Chrg, "DDC collection charge to " & CalcToDt,
                IntPosting.FnAddCalc(UnqID, Acct, CalcCd, CalcType, FromDt, ToDt, ToDt, Amt, Nothing, Chrg, "P", UsrID, Days))
        Next
        If Lines.Rows.Count = 0 Then Return {"0", "V978", ""}
        IntPosting.FnPost(UnqID, ToDt, ToDt, UsrID, Lines)
        IntPosting.FnMark(UnqID, Lines, ToDt, "OprBrID = @obr, BusnDt = @dt, InsGrpID = @grp")
        Return {"-1", IntPosting.FnGrid(Lines), ""}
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
