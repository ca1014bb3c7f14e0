Imports System.Xml.Linq
Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS.DAL_Deposits
''' <summary>
''' Receipts of post-dated cheques for a deposit account: SAM_tPDC (key BrID, PrdID, AcctID,
''' PDCReceiptRefNo) with one SAM_tPDCDetl row a cheque; a change first copies the receipt as it
''' stood into SAM_tPDC_H. The screen sends its XML with the grids Details_GrdXml (cheques) and
''' BankDetails_GrdXml unescaped, as nested elements; plain text grids are read as well.
''' </summary>
Public Class DAL_PDC_IssueScreen

    Public Property ScrXmlSchema() As String

    Private Const KeyWhere As String = "BrID = @br AND PrdID = @prd AND AcctID = @acct AND PDCReceiptRefNo = @ref"
    Private Const RcptWhere As String = "BrID = @br AND AcctID = @acct AND PDCReceiptRefNo = @ref"

    ''' <summary>
    ''' "-1" when AcctID is an open account whose product takes post-dated cheques, else "0".
    ''' </summary>
    Public Function Fn_checkValidacct(ByVal UnqID As String, ByVal AcctID As String) As String()
        Return FnStatus(FnAcctTakesPDC(UnqID, AcctID))
    End Function

    ''' <summary>
    ''' TotalChequeAmount of the receipt's cheques (see FnCheques); "0" when there are none.
    ''' </summary>
    Public Function FnGetPDCAmt(ByVal UnqID As String, ByVal BrID As String, ByVal XMLStr As String) As String()
        Dim dtChq As DataTable = FnCheques(XMLStr, FnXRow(XMLStr, "SAM_tPDC"))
        Dim ds As New DataSet()
        ds.Tables.Add("Table").Columns.Add("TotalChequeAmount", GetType(Decimal))
        If dtChq IsNot Nothing Then ds.Tables(0).Rows.Add(dtChq.Rows.Cast(Of DataRow)().Sum(Function(r) Val(r("Amount").ToString())))
        Return DAComCon.FnRtnArr(ds)
    End Function

    ''' <summary>
    ''' N: the cheque schedule of the header, stored nowhere ("0" when the header gives none).
    ''' A: approves the receipt (ApprvdBy and LstApprvdBy are the XML's CrtdBy, the approver), or
    ''' inserts it approved when it is not stored. R: marks it rejected; "0" when it is approved.
    ''' </summary>
    Public Function FnInsertPDC1(ByVal UnqID As String, ByVal BrID As String, ByVal XMLStr As String, ByVal Mode As String) As String()
        Dim Hdr As DataRow = FnXRow(XMLStr, "SAM_tPDC")
        Select Case Mode
            Case "N"
                Dim dtChq As DataTable = FnSchedule(XMLStr, Hdr)
                If dtChq Is Nothing Then Return FnStatus(False)
                Dim ds As New DataSet()
                ds.Tables.Add(dtChq)
                Return DAComCon.FnRtnArr(ds)
            Case "A"
                Dim Prms() As Object = FnKeyPrms(Hdr).Concat({"@by", FnFld(Hdr, "CrtdBy"), "@dt", CDate(FnFld(Hdr, "CrtdDt"))}).ToArray()
                If DAComCon.FnExecute(UnqID, "UPDATE SAM_tPDC SET Approve = 'Y', Reject = 'N', SendToEdit = 'N', LstApprvdBy = @by, LstApprvdDt = @dt, " &
                                      "ApprvdBy = @by, ApprvdDt = @dt WHERE " & KeyWhere, Prms) > 0 Then Return FnStatus(True)
                Return FnUpdate(UnqID, XMLStr)
            Case Else
                Return FnStatus(DAComCon.FnExecute(UnqID, "UPDATE SAM_tPDC SET Reject = 'Y', Approve = 'N', SendToEdit = 'N', LstModBy = @by, LstModDt = @dt WHERE COALESCE(Approve, 'N') <> 'Y' AND " & KeyWhere,
                    FnKeyPrms(Hdr).Concat({"@by", FnFld(Hdr, "CrtdBy"), "@dt", CDate(FnFld(Hdr, "CrtdDt"))}).ToArray()) > 0)
        End Select
    End Function

    ''' <summary>
    ''' The receipts of the branch; "-1" also when there are none.
    ''' </summary>
    Public Function FngetPdc(ByVal UnqID As String, ByVal BrID As String) As String()
        Dim RetArr() As String = DAComCon.FnRtnArr(DAComCon.FnGetDS(UnqID, "SELECT BrID, PrdID, AcctID, PDCReceiptRefNo, PDCReceiptDt, ChequeStatus FROM SAM_tPDC WHERE BrID = @br", "@br", BrID))
        RetArr(0) = "-1"
        Return RetArr
    End Function

    ''' <summary>
    ''' "-1" when every key field is given and the receipt number is a number, else "0".
    ''' </summary>
    Public Function FnChckVald(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String, ByVal RefNo As String) As String()
        Return FnStatus(BrID <> "" AndAlso PrdID <> "" AndAlso AcctID <> "" AndAlso IsNumeric(RefNo))
    End Function

    ''' <summary>
    ''' "-1" when the receipt exists and is not approved yet, else "0".
    ''' </summary>
    Public Function FnPDCchk_ForModify(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String, ByVal RefNo As String) As String
        Return FnStatus(FnCount(UnqID, "COALESCE(Approve, 'N') <> 'Y' AND " & KeyWhere, BrID, PrdID, AcctID, RefNo) > 0)(0)
    End Function

    ''' <summary>
    ''' "-1" when the receipt exists, else "0".
    ''' </summary>
    Public Function FnPDCchk_ForView(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String, ByVal RefNo As String) As String
        Return FnStatus(FnCount(UnqID, KeyWhere, BrID, PrdID, AcctID, RefNo) > 0)(0)
    End Function

    Public Function Fnmoddata(ByVal UnqID As String, ByVal BrID As String, ByVal AcctID As String, ByVal RefNo As String) As String()
        Return Fnfetchdata(UnqID, BrID, AcctID, RefNo)
    End Function

    ''' <summary>
    ''' The banks of the receipt's cheques (MICRNO, BankName, DraweeBranch); "0" when none.
    ''' </summary>
    Public Function Fnfetchdata(ByVal UnqID As String, ByVal BrID As String, ByVal AcctID As String, ByVal RefNo As String) As String()
        Return DAComCon.FnRtnArr(DAComCon.FnGetDS(UnqID, "SELECT DISTINCT MICRNO, BankName, DraweeBranch FROM SAM_tPDCDetl WHERE " & RcptWhere,
            "@br", BrID, "@acct", AcctID, "@ref", FnRef(RefNo)))
    End Function

    Public Function Fnmodvwdata(ByVal UnqID As String, ByVal BrID As String, ByVal AcctID As String, ByVal RefNo As String) As String()
        Return Fnfetchvwdata(UnqID, BrID, AcctID, RefNo)
    End Function

    ''' <summary>
    ''' The receipt's cheques; "0" when none.
    ''' </summary>
    Public Function Fnfetchvwdata(ByVal UnqID As String, ByVal BrID As String, ByVal AcctID As String, ByVal RefNo As String) As String()
        Return DAComCon.FnRtnArr(DAComCon.FnGetDS(UnqID, "SELECT ChequeNo, ChequeDt, Amount, MICRNO, BankName, DraweeBranch, ChequeStatus FROM SAM_tPDCDetl WHERE " &
            RcptWhere & " ORDER BY ChequeNo", "@br", BrID, "@acct", AcctID, "@ref", FnRef(RefNo)))
    End Function

    ''' <summary>
    ''' History row PKID: "-1" with the receipt as it stood, "1" when there is none.
    ''' </summary>
    Public Function FnGetHist(ByVal UnqID As String, ByVal PKID As String) As String()
        Dim RetArr() As String = DAComCon.FnRtnArr(DAComCon.FnGetDS(UnqID, "SELECT * FROM SAM_tPDC_H WHERE HistID = @pk", "@pk", FnRef(PKID)))
        If RetArr(0) = "0" Then RetArr(0) = "1"
        Return RetArr
    End Function

    ''' <summary>
    ''' Inserts the receipt with its cheques (the grid's, else the header's schedule); "0", with
    ''' nothing written, when there are none or a cheque is dated more than six months after the
    ''' receipt date (today when there is none).
    ''' </summary>
    Public Function FnUpdate(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Dim Hdr As DataRow = FnXRow(XMLStr, "SAM_tPDC")
        Dim dtChq As DataTable = FnCheques(XMLStr, Hdr)
        Dim Limit As Date = If(IsDate(FnFld(Hdr, "PDCReceiptDt")), CDate(FnFld(Hdr, "PDCReceiptDt")), Today).AddMonths(6)
        If dtChq Is Nothing OrElse dtChq.Rows.Cast(Of DataRow)().Any(Function(r) Not IsDate(r("ChequeDt")) OrElse CDate(r("ChequeDt")) > Limit) Then Return FnStatus(False)
        DAComCon.FnInsRow(UnqID, "SAM_tPDC", Hdr)
        FnInsCheques(UnqID, Hdr, dtChq)
        Return FnStatus(True)
    End Function

    ''' <summary>
    ''' Updates the receipt's columns that the XML carries, after keeping it in SAM_tPDC_H, and
    ''' replaces its cheques by those of the XML (see FnCheques), if any; "0" when there is no
    ''' such receipt or it is approved (see FnPDCchk_ForModify).
    ''' </summary>
    Public Function FnupdatePDC(ByVal UnqID As String, ByVal BrID As String, ByVal XMLStr As String, ByVal Mode As String) As String()
        Dim Hdr As DataRow = FnXRow(XMLStr, "SAM_tPDC")
        If FnPDCchk_ForModify(UnqID, FnFld(Hdr, "BrID"), FnFld(Hdr, "PrdID"), FnFld(Hdr, "AcctID"), FnFld(Hdr, "PDCReceiptRefNo")) <> "-1" Then Return FnStatus(False)
        DAComCon.FnExecute(UnqID, "INSERT INTO SAM_tPDC_H SELECT NULL, t.* FROM SAM_tPDC t WHERE " & KeyWhere, FnKeyPrms(Hdr))
        If DAComCon.FnUpdRow(UnqID, "SAM_tPDC", Hdr, "BrID", "PrdID", "AcctID", "PDCReceiptRefNo") = 0 Then Return FnStatus(False)
        Dim dtChq As DataTable = FnCheques(XMLStr, Hdr)
        If dtChq IsNot Nothing Then
            DAComCon.FnExecute(UnqID, "DELETE FROM SAM_tPDCDetl WHERE " & KeyWhere, FnKeyPrms(Hdr))
            FnInsCheques(UnqID, Hdr, dtChq)
        End If
        Return FnStatus(True)
    End Function

    ''' <summary>
    ''' Deletes every receipt, with its cheques, of the account Key ("BrID|PrdID|AcctID"); "0"
    ''' when it has none.
    ''' </summary>
    Public Function FndeleteAst(ByVal UnqID As String, ByVal ScrID As String, ByVal Key As String, ByVal Returns As String, ByVal HasChild As Boolean) As String()
        Dim Parts() As String = (Key & "||").Split("|"c)
        Dim Prms() As Object = {"@br", Parts(0), "@prd", Parts(1), "@acct", Parts(2)}
        DAComCon.FnExecute(UnqID, "DELETE FROM SAM_tPDCDetl WHERE BrID = @br AND PrdID = @prd AND AcctID = @acct", Prms)
        Return FnStatus(DAComCon.FnExecute(UnqID, "DELETE FROM SAM_tPDC WHERE BrID = @br AND PrdID = @prd AND AcctID = @acct", Prms) > 0)
    End Function

    Private Function FnStatus(ByVal Done As Boolean) As String()
        Return {If(Done, "-1", "0"), TTXMLMessage.clsXMLMessage.EmptyMsg, Nothing}
    End Function

    Private Function FnRef(ByVal RefNo As String) As Object
        Return If(IsNumeric(RefNo), RefNo, Nothing)
    End Function

    Private Function FnCount(ByVal UnqID As String, ByVal strWhere As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String, ByVal RefNo As String) As Long
        Return CLng(DAComCon.FnScalar(UnqID, "SELECT COUNT(*) FROM SAM_tPDC WHERE " & strWhere, "@br", BrID, "@prd", PrdID, "@acct", AcctID, "@ref", FnRef(RefNo)))
    End Function

    Private Function FnKeyPrms(ByVal Hdr As DataRow) As Object()
        Return {"@br", FnFld(Hdr, "BrID"), "@prd", FnFld(Hdr, "PrdID"), "@acct", FnFld(Hdr, "AcctID"), "@ref", FnRef(FnFld(Hdr, "PDCReceiptRefNo"))}
    End Function

    Private Function FnFld(ByVal Row As DataRow, ByVal strCol As String) As String
        Return If(Row.Table.Columns.Contains(strCol), Row(strCol).ToString(), "")
    End Function

    ''' <summary>
    ''' The first element named Table in the XML as a row of text columns, one a child element
    ''' (nested XML as its text); an empty row when there is none.
    ''' </summary>
    Private Function FnXRow(ByVal XMLStr As String, ByVal Table As String) As DataRow
        Dim dt As New DataTable(Table)
        Dim xTbl As XElement = FnXElt(XMLStr, Table)
        If xTbl IsNot Nothing Then
            For Each xCol As XElement In xTbl.Elements()
                If Not dt.Columns.Contains(xCol.Name.LocalName) Then dt.Columns.Add(xCol.Name.LocalName, GetType(String))
            Next
        End If
        Dim Row As DataRow = dt.Rows.Add()
        If xTbl IsNot Nothing Then
            For Each xCol As XElement In xTbl.Elements()
                Row(xCol.Name.LocalName) = FnXText(xCol)
            Next
        End If
        Return Row
    End Function

    ''' <summary>
    ''' The rows of grid GridCol (ITEMDET); a table of no rows when the grid is empty.
    ''' </summary>
    Private Function FnGrid(ByVal XMLStr As String, ByVal GridCol As String) As DataTable
        Dim xGrid As XElement = FnXElt(XMLStr, GridCol)
        Dim ds As DataSet = New TTDeveloper.StrManip().FnXMLToDS(If(xGrid Is Nothing, "", FnXText(xGrid)))
        Return If(ds.Tables.Count > 0, ds.Tables(0), New DataTable())
    End Function

    Private Function FnXElt(ByVal XMLStr As String, ByVal strName As String) As XElement
        Return XElement.Parse("<X>" & XMLStr & "</X>").Descendants().FirstOrDefault(Function(e) e.Name.LocalName.Equals(strName, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Function FnXText(ByVal xElt As XElement) As String
        Return If(xElt.HasElements, String.Concat(xElt.Nodes()), xElt.Value)
    End Function

    ''' <summary>
    ''' The cheques of the receipt: the rows of Details_GrdXml, else the header's schedule.
    ''' </summary>
    Private Function FnCheques(ByVal XMLStr As String, ByVal Hdr As DataRow) As DataTable
        Dim dtChq As DataTable = FnGrid(XMLStr, "Details_GrdXml")
        Return If(dtChq.Rows.Count > 0, dtChq, FnSchedule(XMLStr, Hdr))
    End Function

    ''' <summary>
    ''' One cheque a number from FromChequeNo to ToChequeNo (zero-padded to the width of
    ''' FromChequeNo), each for Amount, dated a month after the one before from ChequeDt, drawn on
    ''' the header's bank and the MICR code of SAM_tMICRTEST. Nothing when the header gives no range
    ''' or date.
    ''' </summary>
    Private Function FnSchedule(ByVal XMLStr As String, ByVal Hdr As DataRow) As DataTable
        Dim FromNo, ToNo As Long
        If Not Long.TryParse(FnFld(Hdr, "FromChequeNo"), FromNo) OrElse Not Long.TryParse(FnFld(Hdr, "ToChequeNo"), ToNo) OrElse ToNo < FromNo OrElse
            Not IsDate(FnFld(Hdr, "ChequeDt")) Then Return Nothing
        Dim dtChq As New DataTable("Table")
        For Each strCol As String In {"ChequeNo", "ChequeDt", "Amount", "MICRNO", "BankName", "DraweeBranch"}
            dtChq.Columns.Add(strCol, GetType(String))
        Next
        Dim strMICR As String = FnFld(FnXRow(XMLStr, "SAM_tMICRTEST"), "MICRNO")
        For Num As Long = FromNo To ToNo
            dtChq.Rows.Add(Num.ToString().PadLeft(FnFld(Hdr, "FromChequeNo").Length, "0"c),
                CDate(FnFld(Hdr, "ChequeDt")).AddMonths(CInt(Num - FromNo)).ToString("dd-MM-yyyy", Globalization.CultureInfo.InvariantCulture),
                FnFld(Hdr, "Amount"), strMICR, FnFld(Hdr, "BankName"), FnFld(Hdr, "DraweeBranch"))
        Next
        Return dtChq
    End Function

    Private Sub FnInsCheques(ByVal UnqID As String, ByVal Hdr As DataRow, ByVal dtChq As DataTable)
        For Each strCol As String In {"BrID", "PrdID", "AcctID", "PDCReceiptRefNo", "ChequeStatus"}
            If Not dtChq.Columns.Contains(strCol) Then dtChq.Columns.Add(strCol, GetType(String))
        Next
        For Each Row As DataRow In dtChq.Rows
            For Each strCol As String In {"BrID", "PrdID", "AcctID", "PDCReceiptRefNo", "ChequeStatus"}
                If strCol <> "ChequeStatus" OrElse Row(strCol).ToString() = "" Then Row(strCol) = FnFld(Hdr, strCol)
            Next
            DAComCon.FnInsRow(UnqID, "SAM_tPDCDetl", Row)
        Next
    End Sub

End Class
End Namespace
