Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS.DEPOSITS_DAL
''' <summary>
''' Duplicate certificates in DEP_tDupCertDetl, keyed BrID, PrdID, AcctID and ReceiptID (the
''' duplicate's number, from sequence ReceiptID); ReceiptNo is the original receipt of
''' DEP_tRcptRegister. An approved change first copies the approved row into the _H table.
''' DAL_PREmeturetitycalculation runs the same code on a table of its own (TblName). Screen rows
''' come back in a table named DEP_tDupCertDetl, as the screens name it.
''' </summary>
Public Class DAL_CertStatus

    Public Property ScrXmlSchema() As String

    Protected Overridable ReadOnly Property TblName() As String
        Get
            Return "DEP_tDupCertDetl"
        End Get
    End Property

    Private Const CertCols As String = "BrID, PrdID, AcctID, ReceiptID, ReceiptNo, CertType, CertIssDt, TXTCorearName, TXTReson, TTDUndeliverdt"
    Private Const StatCols As String = "Approve, Reject, SendToEdit, CrtdBy, CrtdDt, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt"
    Private Const CertKey As String = "BrID = @br AND PrdID = @prd AND AcctID = @acct AND ReceiptID = @id"

    Private objXMLMsg As New TTXMLMessage.clsXMLMessage

    ''' <summary>
    ''' Inserts the certificate of the XML's first table with the flags it carries.
    ''' </summary>
    Public Function FnsDEPInscertStatus(ByVal UnqID As String, ByVal XMLStr As String, ByVal AllowOverride As String, ByVal ApprovedYN As String, ByVal FinalYN As String) As String()
        Dim RetArr(2) As String
        Dim Row As DataRow = FnRow(XMLStr, RetArr(1))
        RetArr(0) = If(DAComCon.FnInsRow(UnqID, TblName, Row) > 0, "-1", "0")
        Return RetArr
    End Function

    ''' <summary>
    ''' Changes the certificate of the XML's first table. ModeFlag "N": writes the data and flags it
    ''' carries (FinalYN "Y": an approved row is first kept in the history); "Y": only marks the row
    ''' as waiting for a checker; "R": rejected.
    ''' </summary>
    Public Function FnsDEPupdcertStatus(ByVal UnqID As String, ByVal XMLStr As String, ByVal AllowOverride As String, ByVal ModeFlag As String, ByVal FinalYN As String) As String()
        Dim RetArr(2) As String
        Dim Row As DataRow = FnRow(XMLStr, RetArr(1))
        Dim Prms() As Object = {"@br", Row("BrID"), "@prd", Row("PrdID"), "@acct", Row("AcctID"), "@id", Row("ReceiptID")}
        Dim Cnt As Integer
        Select Case ModeFlag
            Case "Y"
                Cnt = DAComCon.FnExecute(UnqID, "UPDATE " & TblName & " SET SendToEdit = 'Y' WHERE " & CertKey, Prms)
            Case "R"
                Cnt = DAComCon.FnExecute(UnqID, "UPDATE " & TblName & " SET Reject = 'Y', SendToEdit = 'N' WHERE " & CertKey, Prms)
            Case Else
                If FinalYN = "Y" Then
                    DAComCon.FnExecute(UnqID, "INSERT INTO " & TblName & "_H (" & CertCols & ", " & StatCols & ") SELECT " & CertCols & ", " & StatCols &
                                       " FROM " & TblName & " WHERE " & CertKey & " AND Approve = 'Y'", Prms)
                End If
                Cnt = DAComCon.FnUpdRow(UnqID, TblName, Row, "BrID", "PrdID", "AcctID", "ReceiptID")
        End Select
        RetArr(0) = If(Cnt > 0, "-1", "0")
        Return RetArr
    End Function

    ''' <summary>
    ''' "-1" with the certificate; "0" when there is none.
    ''' </summary>
    Public Function FnsDEPselCertStatus(ByVal UnqID As String, ByVal BrID As String, ByVal PrdID As String, ByVal AcctID As String, ByVal ReceiptID As String) As String()
        Return FnScrRows(DAComCon.FnGetDS(UnqID, "SELECT " & CertCols & " FROM " & TblName & " WHERE " & CertKey,
                                          "@br", BrID, "@prd", PrdID, "@acct", AcctID, "@id", ReceiptID))
    End Function

    ''' <summary>
    ''' "-1" with the certificate as history row PKID held it; "0" when there is none.
    ''' </summary>
    Public Function FnsDEPselCertStatus_H(ByVal UnqID As String, ByVal PKID As String) As String()
        Return FnScrRows(DAComCon.FnGetDS(UnqID, "SELECT " & CertCols & " FROM " & TblName & "_H WHERE HistID = @pk", "@pk", If(IsNumeric(PKID), PKID, Nothing)))
    End Function

    ''' <summary>
    ''' Defaults of a new duplicate, one row of table LON_tInstEnt: the next ReceiptID, and the
    ''' account's latest certificate receipt not cancelled (ReceiptNo, CertType its DocType,
    ''' CertIssDt), blank when there is none.
    ''' </summary>
    Public Function FnGetData(ByVal UnqID As String, ByVal BrID As String, ByVal AcctID As String, ByVal PrdID As String) As String()
        Dim dsSeq As DataSet = New TTDeveloper.StrManip().FnXMLToDS(New TTSeqCreator.DAComCon_SeqCreator().GetNextValue(UnqID, "ReceiptID"))
        Dim ReceiptID As String = If(dsSeq.Tables.Count > 0, CStr(dsSeq.Tables(0).Rows(0)("Value")), "")
        Dim ds As DataSet = DAComCon.FnGetDS(UnqID, "SELECT @id AS ReceiptID, r.DocType AS CertType, r.IssuedDt AS CertIssDt, '' AS TXTCorearName, '' AS TXTReson, " &
            "'' AS TTDUndeliverdt, r.RcptNo AS ReceiptNo FROM (SELECT 1 AS One) d LEFT JOIN DEP_tRcptRegister r ON r.BrID = @br AND r.PrdID = @prd " &
            "AND r.AcctID = @acct AND r.Cancelled = 'N' ORDER BY r.RcptNo DESC LIMIT 1", "@id", ReceiptID, "@br", BrID, "@prd", PrdID, "@acct", AcctID)
        ds.Tables(0).TableName = "LON_tInstEnt"
        Return DAComCon.FnRtnArr(ds)
    End Function

    ''' <summary>
    ''' Deletes the certificate and the menu's queue entries and drafts of the account (Key
    ''' BrID|PrdID|AcctID, and Key|ReceiptID, the key they are saved under); "0" with V017 when
    ''' there is no such certificate.
    ''' </summary>
    Public Function FnDelCertstatus(ByVal UnqID As String, ByVal MnuID As String, ByVal XMLStr As String, ByVal Mode As String, ByVal BrID As String, ByVal PrdID As String,
                                    ByVal AcctID As String, ByVal ReceiptID As String, ByVal Key As String, ByVal Lang As String) As String()
        Dim RetArr(2) As String
        RetArr(1) = TTXMLMessage.clsXMLMessage.EmptyMsg
        If DAComCon.FnExecute(UnqID, "DELETE FROM " & TblName & " WHERE " & CertKey, "@br", BrID, "@prd", PrdID, "@acct", AcctID, "@id", ReceiptID) = 0 Then
            RetArr(0) = "0"
            RetArr(1) = objXMLMsg.FuncAppendMessage(RetArr(1), "V017", "VALIDATION", New TTDeveloper.StrManip().FNReadResource("V017", Lang, "MSG"), "")
            Return RetArr
        End If
        For Each strTbl As String In {"FRW_tUnAuth", "FRW_tDraft"}
            DAComCon.FnExecute(UnqID, "DELETE FROM " & strTbl & " WHERE MnuID = @mnu AND ScrMVal IN (@key, @key4)", "@mnu", MnuID, "@key", Key, "@key4", Key & "|" & ReceiptID)
        Next
        RetArr(0) = "-1"
        Return RetArr
    End Function

    Private Function FnRow(ByVal XMLStr As String, ByRef ErrMsg As String) As DataRow
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing
        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, ErrMsg, ScrXmlSchema)
        Return ds.Tables(0).Rows(0)
    End Function

    Private Function FnScrRows(ByVal ds As DataSet) As String()
        ds.Tables(0).TableName = "DEP_tDupCertDetl"
        Return DAComCon.FnRtnArr(ds)
    End Function

End Class
End Namespace
