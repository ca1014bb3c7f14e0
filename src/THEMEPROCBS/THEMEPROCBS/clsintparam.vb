Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS
''' <summary>
''' Interest parameters in SAM_tIntParam, one row a level and id: level "P" a product (id PrdID),
''' level "A" an account (id AcctID). The *AllowOverride columns are booleans and read back as
''' True/False. A change first copies the row as it stood into SAM_tIntParam_H under the key's next
''' LnkID (1, 2, …), the number that DAL_ProductEntity gives the same version of the product.
''' </summary>
Public Class clsintparam

    Private Const StatCols As String = "IntLvl,LvlID,Approve,Reject,SendToEdit,CrtdBy,CrtdDt,LstModBy,LstModDt,LstApprvdBy,LstApprvdDt,HistID,LnkID"

    ''' <summary>
    ''' The product's parameters, one row of parameter columns only; "0" when it has none. The
    ''' interest-type filter of account opening (IntType) is not applied here.
    ''' </summary>
    Public Function FnGetPrdIntParam(ByVal UnqID As String, ByVal PrdID As String, ByVal AcctID As String, ByVal IntType As String) As String()
        Return FnParams(UnqID, "", "P", PrdID, Nothing)
    End Function

    ''' <summary>
    ''' The parameters of the version LnkID that history holds for the level and id.
    ''' </summary>
    Public Function FnGetHisIntParam(ByVal UnqID As String, ByVal Lvl As String, ByVal PrdID As String, ByVal LnkID As String, ByVal AcctID As String) As String()
        Return FnParams(UnqID, "_H", Lvl, FnLvlID(Lvl, PrdID, AcctID), If(IsNumeric(LnkID), LnkID, Nothing))
    End Function

    ''' <summary>
    ''' Inserts the parameter row of XMLStr (element format, with its status columns) for the level
    ''' and id (PrdID for "P", AcctID for "A").
    ''' </summary>
    Public Function FnInsPrdIntParam(ByVal UnqID As String, ByVal Lvl As String, ByVal PrdID As String, ByVal XMLStr As String, ByVal AcctID As String, ByVal Approve As String) As String()
        Dim Row As DataRow = FnRow(XMLStr, Lvl, FnLvlID(Lvl, PrdID, AcctID))
        Return FnResult(DAComCon.FnInsRow(UnqID, "SAM_tIntParam", Row))
    End Function

    ''' <summary>
    ''' Moves the row of the level and id to history, then gives it the columns of XMLStr (Mode "M"
    ''' a change, "A" an approval); Approve "Y" makes it approved. "0" when there is no such row.
    ''' </summary>
    Public Function FnUpdPrdIntParam(ByVal UnqID As String, ByVal Lvl As String, ByVal PrdID As String, ByVal XMLStr As String, ByVal AcctID As String, ByVal Mode As String, ByVal Approve As String) As String()
        Dim strID As String = FnLvlID(Lvl, PrdID, AcctID)
        Dim Row As DataRow = FnRow(XMLStr, Lvl, strID)
        If UCase(Approve) = "Y" Then
            FnSet(Row, "Approve", "Y")
            FnSet(Row, "Reject", "N")
            FnSet(Row, "SendToEdit", "N")
        End If
        Dim LnkID As Object = DAComCon.FnScalar(UnqID, "SELECT COALESCE(MAX(LnkID), 0) + 1 FROM SAM_tIntParam_H WHERE IntLvl = @lvl AND LvlID = @id", "@lvl", Lvl, "@id", strID)
        DAComCon.FnExecute(UnqID, "INSERT INTO SAM_tIntParam_H SELECT NULL, @lnk, t.* FROM SAM_tIntParam t WHERE IntLvl = @lvl AND LvlID = @id", "@lvl", Lvl, "@id", strID, "@lnk", LnkID)
        Return FnResult(DAComCon.FnUpdRow(UnqID, "SAM_tIntParam", Row, "IntLvl", "LvlID"))
    End Function

    ' ---- account level ("A", LvlID 'BrID|PrdID|AcctID') ----

    Private Function FnAcctKey(ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As String
        Return BrID & "|" & PrdID & "|" & AcctID
    End Function

    ''' <summary>
    ''' The account's parameters, one row of parameter columns; "0" when it has none. With no
    ''' AcctID (an account not opened yet) the product's, which a new account starts with.
    ''' </summary>
    Public Function FnGetActIntParam(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As String()
        If AcctID = "" Then Return FnGetPrdIntParam(UnqID, PrdID, "", "")
        Return FnParams(UnqID, "", "A", FnAcctKey(BrID, PrdID, AcctID), Nothing)
    End Function

    ''' <summary>
    ''' The account's parameters of version LnkID (the account history's LnkID) from history.
    ''' </summary>
    Public Function FnGetHisAcctIntParam(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal LnkID As String, ByVal AcctID As String) As String()
        Return FnGetHisIntParam(UnqID, "A", PrdID, LnkID, FnAcctKey(BrID, PrdID, AcctID))
    End Function

    ''' <summary>
    ''' Inserts the account's parameter row of AcctXML (element format, with its status columns);
    ''' a parameter it lacks is taken from the product's row PrdXML.
    ''' </summary>
    Public Function FnInsActIntParam(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctXML As String, ByVal PrdXML As String,
                                     ByVal AcctID As String, ByVal AddrFlag As String) As String()
        Dim Row As DataRow = FnRow(AcctXML, "A", FnAcctKey(BrID, PrdID, AcctID))
        Dim dsPrd As DataSet = New TTDeveloper.StrManip().FnXMLToDS(PrdXML)
        If dsPrd.Tables.Count > 0 AndAlso dsPrd.Tables(0).Rows.Count > 0 Then
            For Each Col As DataColumn In dsPrd.Tables(0).Columns
                If Row.Table.Columns.Contains(Col.ColumnName) Then Continue For
                Dim strVal As String = dsPrd.Tables(0).Rows(0)(Col).ToString()
                If Col.ColumnName.EndsWith("AllowOverride", StringComparison.OrdinalIgnoreCase) Then strVal = If({"TRUE", "T", "Y", "1"}.Contains(UCase(strVal)), "1", "0")
                FnSet(Row, Col.ColumnName, strVal)
            Next
        End If
        Return FnResult(DAComCon.FnInsRow(UnqID, "SAM_tIntParam", Row))
    End Function

    ''' <summary>
    ''' Moves the account's row to history and gives it the columns of AcctXML (Oprtn "M" a change,
    ''' "A" an approval); Approve "Y" makes it approved.
    ''' </summary>
    Public Function FnUpdActIntParam(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctXML As String, ByVal PrdXML As String,
                                     ByVal AcctID As String, ByVal Oprtn As String, ByVal Approve As String) As String()
        Return FnUpdPrdIntParam(UnqID, "A", PrdID, AcctXML, FnAcctKey(BrID, PrdID, AcctID), Oprtn, Approve)
    End Function

    ' ---- rates: product credit rates (SAM_tPrdIRHdr/SAM_tPrdIRDetl, slabs of SAM_tSlabInfo), special
    ' ---- rates (SAM_tPrdSPLRates), the account's frozen rate (DEP_tPrdIntRateDetl) ----

    ''' <summary>
    ''' The product's credit rate (IRType CRDT) for a deposit made on DepDt: of the approved header
    ''' with the latest EffDate on or before DepDt, the first slab row whose duration slab holds the
    ''' period (months of 30 days, years of 360) and whose amount slab holds DepAmt (a row without a
    ''' slab of a kind holds any). SPLROI is the special rate PrdSplRateID in force on DepDt; IntDev
    ''' "-" (or N) takes IntDevPerc off, any other adds it. "-1" with ROI, SPLROI, IntDevPerc,
    ''' GROSSROI (ROI + SPLROI) and NETROI (GROSSROI ± IntDevPerc); "0" when no rate applies.
    ''' </summary>
    Public Function FnGetROI(ByVal UnqID As String, ByVal PrdID As String, ByVal DepDt As String, ByVal Opt As String, ByVal PerdMnth As String, ByVal PerdDays As String,
                             ByVal DepAmt As String, ByVal IntDev As String, ByVal IntDevPerc As String, ByVal PrdSplRateID As String) As String()
        Dim Dt As Object = If(IsDate(DepDt), CObj(CDate(DepDt)), Nothing)
        Dim Days As Double = Val(PerdMnth) * 30 + Val(PerdDays)
        Dim Rate As Object = DAComCon.FnScalar(UnqID, "SELECT d.ROI FROM SAM_tPrdIRHdr h JOIN SAM_tPrdIRDetl d ON d.IRID = h.IRID " &
            "LEFT JOIN SAM_tSlabInfo s ON s.SlabID = d.DurSlab LEFT JOIN SAM_tSlabInfo a ON a.SlabID = d.AmtSlab " &
            "WHERE h.PrdID = @prd AND h.IRType = 'CRDT' AND h.Approve = 'Y' AND h.EffDate = (SELECT MAX(EffDate) FROM SAM_tPrdIRHdr " &
            "WHERE PrdID = @prd AND IRType = 'CRDT' AND Approve = 'Y' AND EffDate <= @dt) " &
            "AND (d.DurSlab IS NULL OR @days BETWEEN COALESCE(s.LowerLmtYrs, 0) * 360 + COALESCE(s.LowerLmtMns, 0) * 30 + COALESCE(s.LowerLmtDays, 0) " &
            "AND COALESCE(s.UpperLmtYrs, 0) * 360 + COALESCE(s.UpperLmtMns, 0) * 30 + COALESCE(s.UpperLmtDays, 0)) " &
            "AND (d.AmtSlab IS NULL OR @amt BETWEEN COALESCE(a.LowerLimitAmt, 0) AND COALESCE(a.UpperLimitAmt, @amt)) ORDER BY d.PKID LIMIT 1",
            "@prd", PrdID, "@dt", Dt, "@days", Days, "@amt", Val(DepAmt))
        If Rate Is Nothing Then Return FnResult(0)
        Dim SplRate As Object = DAComCon.FnScalar(UnqID, "SELECT SplRate FROM SAM_tPrdSPLRates WHERE PrdID = @prd AND SplRateID = @spl AND Approve = 'Y' " &
            "AND EffDate <= @dt ORDER BY EffDate DESC LIMIT 1", "@prd", PrdID, "@spl", PrdSplRateID, "@dt", Dt)
        Dim Gross As Double = CDbl(Rate) + If(SplRate Is Nothing, 0, CDbl(SplRate))
        Dim Dev As Double = Val(IntDevPerc) * If({"-", "N"}.Contains(UCase(Trim(IntDev))), -1, 1)
        Dim ds As New DataSet()
        Dim dtRoi As DataTable = ds.Tables.Add("Table")
        For Each strCol As String In {"ROI", "SPLROI", "IntDevPerc", "GROSSROI", "NETROI"}
            dtRoi.Columns.Add(strCol)
        Next
        dtRoi.Rows.Add({CDbl(Rate), Gross - CDbl(Rate), Dev, Gross, Gross + Dev}.Select(Function(v) CObj(v.ToString("0.000", Globalization.CultureInfo.InvariantCulture))).ToArray())
        Return DAComCon.FnRtnArr(ds)
    End Function

    ''' <summary>
    ''' The rate frozen on the account at its approval, in FnGetROI's shape.
    ''' </summary>
    Public Function FnGetAcctROI(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String, ByVal DepDt As String) As String()
        Return DAComCon.FnRtnArr(DAComCon.FnGetDS(UnqID, "SELECT ROI, SPLROI, IntDevPerc, GROSSROI, NETROI FROM DEP_tPrdIntRateDetl WHERE BrID = @br AND PrdID = @prd AND AcctID = @acct",
            "@br", BrID, "@prd", PrdID, "@acct", AcctID))
    End Function

    ''' <summary>
    ''' The product's approved rate header of the currency and rate type in force on DepDt (without
    ''' its approval columns) and its slab rows: "1" when there is one, else "0".
    ''' </summary>
    Public Function FnFetchIntDetl(ByVal UnqID As String, ByVal PrdID As String, ByVal CyID As String, ByVal IRType As String, ByVal DepDt As String) As String()
        Dim ds As DataSet = DAComCon.FnGetDS(UnqID, "SELECT PrdID, CyID, IRType, EffDate, IRID, DurSlabType, AmtSlabType, PerSlabType FROM SAM_tPrdIRHdr " &
            "WHERE PrdID = @prd AND CyID = @cy AND IRType = @typ AND Approve = 'Y' AND EffDate <= @dt ORDER BY EffDate DESC LIMIT 1; " &
            "SELECT d.* FROM SAM_tPrdIRDetl d WHERE d.IRID = (SELECT IRID FROM SAM_tPrdIRHdr WHERE PrdID = @prd AND CyID = @cy AND IRType = @typ AND Approve = 'Y' " &
            "AND EffDate <= @dt ORDER BY EffDate DESC LIMIT 1) ORDER BY d.PKID", "@prd", PrdID, "@cy", CyID, "@typ", IRType, "@dt", If(IsDate(DepDt), CObj(CDate(DepDt)), Nothing))
        Dim RetArr() As String = DAComCon.FnRtnArr(ds)
        If RetArr(0) = "-1" Then RetArr(0) = "1"
        Return RetArr
    End Function

    ''' <summary>
    ''' Freezes on the account the rate that applies to it at its approval (FnGetROI for its date,
    ''' period, amount, deviation and special rate), with the approver; XMLStr (the product's rate
    ''' header IRHDR and slabs IRDET) gives the currency and rate type. "-1", or "0" when no rate
    ''' applies.
    ''' </summary>
    Public Function FnINSRateDetl(ByVal UnqID As String, ByVal XMLStr As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String, ByVal CyID As String,
                                  ByVal IntDev As String, ByVal IntDevPerc As String, ByVal PrdSplRateID As String, ByVal IntRateType As String, ByVal DepDt As String,
                                  ByVal Opt As Integer, ByVal PerdMnth As String, ByVal PerdDays As String, ByVal DepAmt As String, ByVal ApprvDt As String, ByVal ApprvBy As String) As String()
        Dim RetArr() As String = FnGetROI(UnqID, PrdID, DepDt, "0", PerdMnth, PerdDays, DepAmt, IntDev, IntDevPerc, PrdSplRateID)
        If RetArr(0) <> "-1" Then Return RetArr
        Dim Row As DataRow = New TTDeveloper.StrManip().FnXMLToDS(RetArr(1)).Tables(0).Rows(0)
        Dim Hdr As DataTable = New TTDeveloper.StrManip().FnXMLToDS(XMLStr).Tables("IRHDR")
        For Each Pair As String() In {({"BrID", BrID}), ({"PrdID", PrdID}), ({"AcctID", AcctID}), ({"CyID", CyID}), ({"IntRateType", IntRateType}),
                                      ({"EffDate", DepDt}), ({"PerdMnth", PerdMnth}), ({"PerdDays", PerdDays}), ({"DepAmt", DepAmt}), ({"IntDev", IntDev}),
                                      ({"PrdSplRateID", PrdSplRateID}), ({"LstApprvdBy", ApprvBy}), ({"LstApprvdDt", ApprvDt}),
                                      ({"IRType", If(Hdr IsNot Nothing AndAlso Hdr.Rows.Count > 0, Hdr.Rows(0)("IRType").ToString(), "CRDT")})}
            FnSet(Row, Pair(0), Pair(1))
        Next
        DAComCon.FnExecute(UnqID, "DELETE FROM DEP_tPrdIntRateDetl WHERE BrID = @br AND PrdID = @prd AND AcctID = @acct", "@br", BrID, "@prd", PrdID, "@acct", AcctID)
        Return FnResult(DAComCon.FnInsRow(UnqID, "DEP_tPrdIntRateDetl", Row))
    End Function

    Private Function FnLvlID(ByVal Lvl As String, ByVal PrdID As String, ByVal AcctID As String) As String
        Return If(Lvl = "A", AcctID, PrdID)
    End Function

    Private Function FnParams(ByVal UnqID As String, ByVal strSuffix As String, ByVal Lvl As String, ByVal strID As String, ByVal LnkID As Object) As String()
        Dim ds As DataSet = DAComCon.FnGetDS(UnqID, "SELECT * FROM SAM_tIntParam" & strSuffix & " WHERE IntLvl = @lvl AND LvlID = @id" &
            If(strSuffix = "", "", " AND LnkID = @lnk"), "@lvl", Lvl, "@id", strID, "@lnk", LnkID)
        For Each strCol As String In StatCols.Split(","c)
            If ds.Tables(0).Columns.Contains(strCol) Then ds.Tables(0).Columns.Remove(strCol)
        Next
        Return DAComCon.FnRtnArr(ds)
    End Function

    ''' <summary>
    ''' Row 0 of the parameter XML with its level and id, the *AllowOverride values as 1 or 0.
    ''' </summary>
    Private Function FnRow(ByVal XMLStr As String, ByVal Lvl As String, ByVal strID As String) As DataRow
        Dim Row As DataRow = New TTDeveloper.StrManip().FnXMLToDS(XMLStr).Tables(0).Rows(0)
        For Each Col As DataColumn In Row.Table.Columns
            If Col.ColumnName.EndsWith("AllowOverride", StringComparison.OrdinalIgnoreCase) Then
                Row(Col) = If({"TRUE", "T", "Y", "1"}.Contains(UCase(Row(Col).ToString().Trim())), "1", "0")
            End If
        Next
        FnSet(Row, "IntLvl", Lvl)
        FnSet(Row, "LvlID", strID)
        Return Row
    End Function

    Private Sub FnSet(ByVal Row As DataRow, ByVal strCol As String, ByVal Val As String)
        If Not Row.Table.Columns.Contains(strCol) Then Row.Table.Columns.Add(strCol, GetType(String))
        Row(strCol) = Val
    End Sub

    Private Function FnResult(ByVal Cnt As Integer) As String()
        Dim RetArr(2) As String
        RetArr(0) = If(Cnt > 0, "-1", "0")
        RetArr(1) = TTXMLMessage.clsXMLMessage.EmptyMsg
        Return RetArr
    End Function

End Class
End Namespace
