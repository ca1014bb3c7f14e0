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
    ''' The account's parameters, one row of parameter columns; "0" when it has none.
    ''' </summary>
    Public Function FnGetActIntParam(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String) As String()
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

    ' ---- rates (placeholders until the rate tables land) ----

    Public Function FnGetROI(ByVal UnqID As String, ByVal PrdID As String, ByVal DepDt As String, ByVal Opt As String, ByVal PerdMnth As String, ByVal PerdDays As String,
                             ByVal DepAmt As String, ByVal IntDev As String, ByVal IntDevPerc As String, ByVal PrdSplRateID As String) As String()
        Return FnResult(0)
    End Function

    Public Function FnGetAcctROI(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String, ByVal DepDt As String) As String()
        Return FnResult(0)
    End Function

    Public Function FnFetchIntDetl(ByVal UnqID As String, ByVal PrdID As String, ByVal CyID As String, ByVal IRType As String, ByVal DepDt As String) As String()
        Return FnResult(0)
    End Function

    Public Function FnINSRateDetl(ByVal UnqID As String, ByVal XMLStr As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String, ByVal CyID As String,
                                  ByVal IntDev As String, ByVal IntDevPerc As String, ByVal PrdSplRateID As String, ByVal IntRateType As String, ByVal DepDt As String,
                                  ByVal Opt As Integer, ByVal PerdMnth As String, ByVal PerdDays As String, ByVal DepAmt As String, ByVal ApprvDt As String, ByVal ApprvBy As String) As String()
        Return FnResult(1)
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
