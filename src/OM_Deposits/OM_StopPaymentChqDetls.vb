' Records cheque stop-payment entries: it parses the screen's XML message into an entity
' collection and dataset, then routes each request by its operation tag to fetch, save, draft,
' approve, reject or delete paths. Every entry point re-parses the XML into the shared fields
' dsOM, ColnEntVar and StrErrMsg. It builds one connection key from menu, user and timestamp, and
' every data-access call in that request uses it. Writes run in a serializable transaction that
' commits only on status "-1". Records needing a checker are flagged SendToEdit and queued under
' the key BrId|PrId|AcctId|ChqType|InstruId; approval or rejection later updates the row from that
' queue. Results are string arrays holding a status in element 0 and the re-serialized screen XML
' with messages in element 1.
Imports THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBSFRW.FRW.CBS_Config
Imports TTDataAccess.FRW.TTDataAccess
Imports System.Xml
Imports THEMEPROCBSFRW.FRW.TTSeqCreator
Imports THEMEPROCBSFRW.FRW.TTUnAuthorized
Imports THEMEPROCBSFRW.FRW.TTDraft
Namespace OM_Deposits
Public Class OM_StopPaymentChqDetls
#Region "Class Entity Variables"
    ''' <summary>
    ''' Working dataset for the current request; each entry point overwrites it by re-parsing the
    ''' incoming XML, and the fetch paths replace it with rebuilt tables before returning.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' Entity collection filled by FuncGetXMLString with request values such as evMnuId, evOprtnTag
    ''' and evDateTime; the fetch paths write record-status entities back into it before the XML is
    ''' re-serialized.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim strLang As String
    ''' <summary>
    ''' Set to "Y" right after a transaction begins and back to "N" after commit or rollback, so the
    ''' catch blocks roll back only while a transaction opened by this instance is still open.
    ''' </summary>
    Dim strTxnFlg As String = "N"
    ''' <summary>
    ''' HDU_PK_ID taken from TBLCONTROLDEF: the identifier of the draft or queue entry the screen
    ''' was opened from, empty when it was opened fresh.
    ''' </summary>
    Dim strKeyID As String
    ''' <summary>
    ''' Record key used by the queue, approval and delete calls, built as
    ''' BrId|PrId|AcctId|ChqType|InstruId; for example 001, SB, 1234, C and 77 give
    ''' 001|SB|1234|C|77.
    ''' </summary>
    Dim strScrMVal As String
    ''' <summary>
    ''' Display form of the key stored with queue and draft entries; built from the same five
    ''' columns as strScrMVal.
    ''' </summary>
    Dim strScrDispVal As String
    ''' <summary>
    ''' Connection string from CBS_Config; FnCallFrmUIEvent opens with whatever value an earlier
    ''' call on this instance left here.
    ''' </summary>
    Dim strConn As String
    ''' <summary>
    ''' Message XML built up across a request; FuncAppendMessage adds coded messages to it and
    ''' FuncSetXMLString embeds it in the XML returned to the screen.
    ''' </summary>
    Dim StrErrMsg As String
    ''' <summary>
    ''' Schema text passed to every parse of the screen XML and copied onto the business and
    ''' data-access objects before they validate or save.
    ''' </summary>
    Dim XMLSchema As String
    Dim ScrCaptnSchema As String
    Dim strScrID As String
    Dim strUsrID As String
    Dim OprBrID As String
    Dim strOPRTN As String
    Dim strMnuID As String
    Dim strLogDt As String
    ''' <summary>
    ''' Connection key shared by every data-access call in a request, normally menu, user and
    ''' timestamp concatenated: M1, U9 and T give M1U9T.
    ''' </summary>
    Dim strUnqID As String
    Dim strgroupid As String
    Dim strCrtdDt As String
    Dim strBRSID As String
    Dim strLyears As String
    Dim strLMon As String
    Dim strLDay As String
    Dim strUYears As String
    Dim strUmon As String
    Dim strUday As String
    Dim strLAmt As String
    Dim strUAmt As String
    ''' <summary>
    ''' Unescaped business-rule XML handed to FnBrValidation during a save.
    ''' </summary>
    Dim strBRXML As String
    ''' <summary>
    ''' Result of the business-rule check; element 0 equal to "0" stops the save, and element 1 then
    ''' carries the rule messages.
    ''' </summary>
    Dim StrLclBR() As String
    ''' <summary>
    ''' Snapshot of the record that FnSetDetl serializes into the unauthorized queue; as an instance
    ''' field it keeps its value between calls.
    ''' </summary>
    Dim dsUna As DataSet = New DataSet
    Dim strLper As String
    Dim strUper As String
    Dim strslabdet As String

    ''' <summary>
    ''' When non-empty, FnSetUnAuthorize also queues an entry under this parent menu, carrying
    ''' _ParentXML, before queuing this screen's own entry.
    ''' </summary>
    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    Dim _ParentXML As String
    Dim strOprBrID As String
    ''' <summary>
    ''' Name of the main data table, set at each entry point; FnSetDraft and the fetch helpers index
    ''' dsOM by it, so they depend on it being set first.
    ''' </summary>
    Dim strTName As String
    Dim objBSyGen As New THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN
    Dim objDALBSy As New THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS
    Dim objBL As New THEMEPROCBS.BRS_BL.BL_StopPaymentChqDetls
    Dim objDAL As New THEMEPROCBS.BRS_DAL.DAL_StopPaymentChqDetls
    Dim objTxn As New DAComCon
    Dim objXMLMsg As New THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objBConfg As New CBS_Config
    Dim objSeqGen As New DAComCon_SeqCreator
    Dim objUnAuth As New TTUnAuthorized
    ''' <summary>
    ''' objTTDepr and objthedll are two instances of the same string utility class; both convert
    ''' between datasets and XML.
    ''' </summary>
    Dim objTTDepr As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
    Dim objDrafts As New DAL_Draft
    Dim objthedll As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
    Dim objbr As New THEMEPROCBS.BRValidation.ClsBRValidation

#End Region

#Region "Enterprises Variable"

#End Region

#Region "Class Property Variables"
    ''' <summary>
    ''' Set before calling any entry point, because every parse of the screen XML validates against
    ''' this schema.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            ScrXmlSchema = XMLSchema
        End Get
        Set(ByVal Value As String)
            XMLSchema = Value
        End Set
    End Property
    ''' <summary>
    ''' Caption schema copied onto the business object in the fetch paths and onto the data-access
    ''' object before saves.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            ScrXmlCaption = ScrCaptnSchema
        End Get
        Set(ByVal Value As String)
            ScrCaptnSchema = Value
        End Set
    End Property
    Public Property ParentScrId() As String
        Get
            ParentScrId = _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
    ''' <summary>
    ''' Parent menu for which FnSetUnAuthorize creates a queue entry when none exists yet for the
    ''' record key.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            ParentMnuId = _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property
    ''' <summary>
    ''' XML stored as the parent menu's queue entry when FnSetUnAuthorize inserts one.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            ParentXML = _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property
#End Region

#Region "Public Functions Ordered alphabetically"


    ''' <summary>
    ''' Entry for read-type operations. It opens a connection, then for N it validates the key
    ''' fields and pre-assigns a new InstruId and instruction date. For V, U, M, H and G it hands
    ''' off to FnView. Any other tag returns the three-element array with nothing filled in. The
    ''' connection is closed in Finally on every path.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try

            Dim strKeyVal As String
            ' Element 0 is the status ("-1" success, "0" failure) and element 1 the XML returned
            ' to the screen; bound 2 gives three elements.
            Dim StrRtnArr(2) As String
            'Populate the Entity Col values and dataset
            Call objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strCrtdDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evModifiedDate")
            strTName = "SAM_tIssueChqDetls"
            ' Table 0 must hold at least one row, or building the key throws before any database
            ' work starts.
            strKeyVal = dsOM.Tables(0).Rows(0)("BrId") & "|" & dsOM.Tables(0).Rows(0)("PrId") & "|" & dsOM.Tables(0).Rows(0)("AcctId") & "|" & dsOM.Tables(0).Rows(0)("ChqType") & "|" & dsOM.Tables(0).Rows(0)("InstruId")
            strScrMVal = strKeyVal
            strScrDispVal = dsOM.Tables(0).Rows(0)("BrId") & "|" & dsOM.Tables(0).Rows(0)("PrId") & "|" & dsOM.Tables(0).Rows(0)("AcctId") & "|" & dsOM.Tables(0).Rows(0)("ChqType") & "|" & dsOM.Tables(0).Rows(0)("InstruId")
            strUnqID = strMnuID & strUsrID & strLogDt
            strConn = objBConfg.GetCnStr
            'create connection
            objTxn.FuncCreateConnection(strUnqID, strConn)


            Select Case strOPRTN
                Case "N"
                    objBL.ScrXmlSchema = XMLSchema
                    objBL.ScrXmlCaption = ScrCaptnSchema
                    ' Key validation returns "-1" when the key may be used for a new record; only
                    ' then is a sequence number drawn.
                    StrRtnArr = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    'Gives the KeyValues
                    If StrRtnArr(0) = "-1" Then
                        ' Draws the next DEPIPC sequence value for the operator branch; FnSetDetl
                        ' later confirms it through FnSetID when the record is actually saved.
                        dsOM.Tables(strTName).Rows(0)("InstruId") = FnGenID(strUnqID, "DEPIPC", strOprBrID)

                        dsOM.Tables(strTName).Rows(0)("InstrcDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                        StrRtnArr(1) = ""
                        ' Re-serialized so the caller receives XML carrying the new InstruId and
                        ' the business date.
                        StrRtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                Case "V", "U", "M", "H", "G"
                    StrRtnArr = FnView(strUnqID, XMLStr)
            End Select

            Return StrRtnArr
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Entry for writes. It stores operation, user, menu and timestamp in fields, then routes
    ''' confirmations (NC, MC, GC, A, R) to FnConfirm and draft saves (NF, GF) to FnSetDraft. Those
    ''' callees build the connection key and read strTName from these fields, so the fields must be
    ''' filled here first. This method opens no connection itself, and any other tag returns an
    ''' empty array.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try

            Dim StrRtnArr(2) As String
            Call objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema) ' Populates the Collection Array with values For Audit
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strTName = "SAM_tIssueChqDetls"
            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    StrRtnArr = FnConfirm(XMLStr, AllowOverride)
                Case "NF", "GF"
                    StrRtnArr = FnSetDraft(XMLStr)
            End Select
            Return StrRtnArr

        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Handles D. Within one serializable transaction it checks the record's state, clears any
    ''' pending queue entries for the key and updates the row. It commits only when every step
    ''' returns "-1" and rolls back on anything else or on an exception.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal Xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strKeyVal As String
            Dim StrRtnArr(2) As String
            Call objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema) ' Populates the Collection Array with values For Audit
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strTName = "SAM_tIssueChqDetls"
            ' This key puts the user before the menu, e.g. U9M1T rather than M1U9T; it is only
            ' used within this call.
            strUnqID = strUsrID & strMnuID & strLogDt
            strConn = objBConfg.GetCnStr
            'create connection
            objTxn.FuncCreateConnection(strUnqID, strConn)
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Serializable)
            strKeyVal = dsOM.Tables(0).Rows(0)("BrId") & "|" & dsOM.Tables(0).Rows(0)("PrId") & "|" & dsOM.Tables(0).Rows(0)("AcctId") & "|" & dsOM.Tables(0).Rows(0)("ChqType") & "|" & dsOM.Tables(0).Rows(0)("InstruId")
            strScrMVal = strKeyVal
            strScrDispVal = dsOM.Tables(0).Rows(0)("BrId") & "|" & dsOM.Tables(0).Rows(0)("PrId") & "|" & dsOM.Tables(0).Rows(0)("AcctId") & "|" & dsOM.Tables(0).Rows(0)("ChqType") & "|" & dsOM.Tables(0).Rows(0)("InstruId")
            Select Case strOPRTN
                Case "D"
                    ' First state check: "-1" goes straight to the delete update; otherwise the
                    ' send-to-edit check decides whether the delete may go ahead.
                    StrRtnArr(0) = objDAL.FnAcctEntApprvdChk(strUnqID, CType(dsOM.Tables(strTName).Rows(0)("BrId"), String), CType(dsOM.Tables(strTName).Rows(0)("PrID"), String), CType(dsOM.Tables(strTName).Rows(0)("AcctId"), String), CType(dsOM.Tables(0).Rows(0)("InstruId"), String))
                    If StrRtnArr(0) = "-1" Then
                        ' Pending queue entries for this key are removed before the row update, so
                        ' nothing remains waiting for approval after the delete.
                        StrRtnArr = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If StrRtnArr(0) = "-1" Then
                            StrRtnArr = objDAL.FnStopPaymentChq_UPD(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg), AllowOverride)
                            If StrRtnArr(0) = "-1" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"))
                                StrRtnArr(1) = StrErrMsg
                            Else
                                ' A failed update returns its own message XML in element 1, which
                                ' replaces StrErrMsg, and the status becomes "0" so the
                                ' transaction rolls back.
                                StrErrMsg = StrRtnArr(1)
                                StrRtnArr(0) = "0"
                            End If
                        End If
                    Else
                        StrRtnArr(0) = objDAL.FnAcctEntSendToEditChk(strUnqID, CType(dsOM.Tables(strTName).Rows(0)("BrId"), String), CType(dsOM.Tables(strTName).Rows(0)("PrID"), String), CType(dsOM.Tables(strTName).Rows(0)("AcctId"), String), CType(dsOM.Tables(0).Rows(0)("InstruId"), String))
                        If StrRtnArr(0) = "-1" Then
                            StrRtnArr = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If StrRtnArr(0) = "-1" Then
                                StrRtnArr = objDAL.FnStopPaymentChq_UPD(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg), AllowOverride)
                                If StrRtnArr(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"))
                                Else
                                    StrErrMsg = StrRtnArr(1)
                                    StrRtnArr(0) = "0"
                                End If
                            End If
                        Else
                            ' Both state checks failed: V099 is appended and element 0 keeps the
                            ' check's non-success value, so the rollback below runs.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"))
                        End If
                    End If
                    If StrRtnArr(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
            End Select
            ' Element 1 always ends as the re-serialized screen XML with messages, replacing any
            ' message text placed there above.
            StrRtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return StrRtnArr
        Catch ex As Exception
            ' Rolls back the open transaction before rethrowing, and the Finally block then closes
            ' the connection.
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Handles control events. Only TXTAcctID is recognised, and for it the method just opens and
    ''' closes a connection using strUnqID and strConn left by an earlier call on this instance. It
    ''' always returns "-1" with the parsed XML re-serialized unchanged.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim StrRtnArr(2) As String
            Dim dsOther As DataSet
            Dim dsAcctBal As DataSet
            Dim drAcct As DataRow
            Dim StrUnqID1 As String
            Dim strOUTXML As String
            Dim strOthrID As String
            Dim strCurAcctStAux As String
            Dim strOverride As String
            Dim StrRtn() As String = New String(2) {}

            Call objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case Ctrl
                Case "TXTAcctID"
                    Try
                        objTxn.FuncCreateConnection(strUnqID, strConn)
                    Catch ex As Exception
                        Throw
                    Finally
                        objTxn.FuncCloseConnection(strUnqID)
                        drAcct = Nothing
                        dsAcctBal = Nothing
                        dsOther = Nothing
                    End Try

            End Select
            StrRtnArr(0) = "-1"
            StrRtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return StrRtnArr
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Prepares a blank screen: it defaults the instruction date to the business date and the
    ''' branch to the operator's branch, then returns the XML. SAM_tIssueChqDetls must already
    ''' contain a row.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim StrRtnArr(2) As String
            dsOM = New DataSet
            Call objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM.Tables("SAM_tIssueChqDetls").Rows(0)("InstrcDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("SAM_tIssueChqDetls").Rows(0)("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

            StrRtnArr(0) = "-1"
            StrRtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return StrRtnArr

        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Fetches list items for the given purpose with empty filter collections and returns them as
    ''' XML. dsOM is replaced by the list result, so it no longer holds screen data afterwards.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Try
            dsOM = New DataSet
            Dim EntColl As New Collection
            Dim ProdTypeReq As New Collection
            Call objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strUnqID = strMnuID & strUsrID & strLogDt
            objDALBSy.FuncInitComp()
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, ProdTypeReq, EntColl)
            Return objTTDepr.FnDSToXML(dsOM)
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes one UI directive row into TBLOMTASK for control CtlID. Without IsNewDataRow it
    ''' overwrites the last row. With it, it targets the index one past the last row and appends a
    ''' row when needed. Each flag not supplied is stored as an empty string.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            'STATUS  -->  '' 0        1           2           3
            '             CTLID      ENABLE      VISIBLE     CLEARCTL
            Dim iRowCnt As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1


            ' Example: with 2 rows iRowCnt starts at 1; a new row moves it to 2, and since Count 2
            ' <= 2 a row is added. On an empty table without IsNewDataRow the index stays -1 and
            ' the row access throws.
            If IsNewDataRow Then
                iRowCnt += 1
                'Check weather the expected row already present in DS, if not add new row
                If dsTask.Tables("TBLOMTASK").Rows.Count <= iRowCnt Then
                    Dim drTask As DataRow = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(drTask)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(iRowCnt)("CTLID") = CtlID

            ' A Char left as Nothing is Chr(0), so passing Chr(0) also counts as not supplied and
            ' writes an empty string.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRowCnt)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRowCnt)("ENABLE") = ""
            End If
            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRowCnt)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRowCnt)("VISIBLE") = ""
            End If
            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRowCnt)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRowCnt)("READONLY") = ""
            End If
            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRowCnt)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRowCnt)("ROWHIDE") = ""
            End If
            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRowCnt)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRowCnt)("CLEARCTL") = ""
            End If
            ' Nothing and an empty string compare equal here, so both leave FOCUSTOCTRL empty.
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRowCnt)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRowCnt)("FOCUSTOCTRL") = ""
            End If


        Catch
            Throw
        End Try
    End Function
#End Region

#Region "Private Functions Ordered alphabetically"

#Region "Confirmation functions"
    ''' <summary>
    ''' Opens the connection for a confirmation and dispatches it: NC, MC and GC go to FnSetDetl, A
    ''' to FnApprove and R to FnReject. It relies on strOPRTN, strMnuID, strUsrID and strLogDt being
    ''' set by FnSetToDB. The callee commits or rolls back its own transaction, and this method
    ''' closes the connection in Finally afterwards.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim StrRtnArr(2) As String
            strConn = objBConfg.GetCnStr
            strUnqID = strMnuID & strUsrID & strLogDt
            objTxn.FuncCreateConnection(strUnqID, strConn)
            'Depending upon the Operation call the appropriate function
            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                objBL.ScrXmlSchema = XMLSchema
                objBL.ScrXmlCaption = ScrXmlCaption
                StrRtnArr(0) = "-1"
                If StrRtnArr(0) <> "0" Then
                    StrRtnArr = FnSetDetl(strUnqID, XMLStr, AllowOverride)
                End If
            ElseIf strOPRTN = "A" Then
                StrRtnArr = FnApprove(strUnqID, XMLStr, AllowOverride)
            ElseIf strOPRTN = "R" Then
                StrRtnArr = FnReject(strUnqID, XMLStr, AllowOverride)
            End If
            Return StrRtnArr
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Saves a new (NC, GC) or modified (MC) record. FnChkApprv decides whether the menu needs a
    ''' checker, and the row's approval flags are stamped to match. The row is written inside a
    ''' transaction and, when a checker is needed, a snapshot is queued in the unauthorized table.
    ''' It returns "-1" after commit or "0" after rollback, with messages in element 1.
    ''' </summary>
    Private Function FnSetDetl(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim dsUnaLocal As DataSet = New DataSet
            Dim dsOther As DataSet = New DataSet
            Dim strBRValdnKeyVal As String
            Dim strKeyVal As String
            Dim StrRtnArr(2) As String
            Dim ScrDispVal As String = Nothing
            Dim StrRtnArr1(2) As String
            Dim AccrCoBrwout(2) As String
            Dim StrRtnArr3(2) As String

            Call objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            Call objTxn.FuncCreateConnection(strUnqID, strConn) 'create connection

            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            'Copy the Key values
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' strKeyID is kept so a GC save can delete the draft it came from. dsOther receives
            ' the audit and flag columns, while dsOM stays as the screen data returned to the
            ' caller.
            dsOther = dsOM.Copy

            'Call functions to set the xml and DAL components
            objDAL.ScrXmlSchema = XMLSchema
            objDAL.ScrXmlCaption = ScrXmlCaption
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                'Call appropriate function based upon whether record is to send to edit or not  

                StrRtnArr = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                ' "0" means no checker is needed, so the record is stamped as approved
                ' automatically; otherwise it is stored with Approve N and SendToEdit Y to wait
                ' for a checker.
                If StrRtnArr(0) = "0" Then
                    'Add columns
                    FnAssignToDS(dsOther, "LstApprvdBy", "Auto")
                    FnAssignToDS(dsOther, "LstApprvdDt", strLogDt)
                    FnAssignToDS(dsOther, "Approve", "Y")
                    FnAssignToDS(dsOther, "Reject", "N")
                    FnAssignToDS(dsOther, "SendToEdit", "N")
                    'Copy to dsUna
                    dsUna = dsOther.Copy
                Else
                    'Add columns
                    FnAssignToDS(dsOther, "LstApprvdBy", "")
                    ' Empty values leave these new columns as DBNull, because FnAssignToDS only
                    ' writes non-empty values.
                    FnAssignToDS(dsOther, "LstApprvdDt", "")
                    FnAssignToDS(dsOther, "Approve", "N")
                    FnAssignToDS(dsOther, "Reject", "")
                    FnAssignToDS(dsOther, "SendToEdit", "Y")
                    'copy to dsUna


                    dsUna = dsOther.Copy
                End If
                ' FnAssignToDS adds a new column each time, and ADO.NET rejects a duplicate column
                ' name, so each column name can be assigned only once per dataset.
                FnAssignToDS(dsOther, "CrtdBy", strUsrID)
                FnAssignToDS(dsOther, "CrtdDt", strLogDt)
                'do DB Operations
                Call objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Serializable)


                strTxnFlg = "Y"
                ' Offers the InstruId drawn at fetch time to the DEPIPC sequence; if the sequence
                ' reports a change, the returned value replaces it in both datasets so the saved
                ' row and the reply agree.
                dsOM.Tables(0).Rows(0)("InstruId") = FnSetID(strUnqID, dsOM.Tables(0).Rows(0)("InstruId"), "DEPIPC", strOprBrID)
                dsOther.Tables(0).Rows(0)("InstruId") = dsOM.Tables(0).Rows(0)("InstruId")
                Dim strBRXMLNew As String
                strBRXMLNew = objthedll.FnDSToXML(dsOther)
                ' The XML is unescaped before business-rule validation, so the rule engine
                ' receives raw markup.
                strBRXML = Replace(strBRXMLNew, "&gt;", ">")
                strBRXML = Replace(strBRXML, "&lt;", "<")

                ' Business rules run before the insert; a "0" result returns status "0" with the
                ' rule messages and nothing is inserted.
                StrLclBR = objbr.FnBrValidation(strMnuID, strBRXML, strOPRTN, strUnqID, strLang, False)
                If StrLclBR(0) = "0" Then
                    StrErrMsg = StrLclBR(1)
                    StrRtnArr1(0) = "0"
                    StrRtnArr1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return StrRtnArr1
                End If

                strKeyVal = dsOM.Tables(0).Rows(0)("BrId") & "|" & dsOM.Tables(0).Rows(0)("PrId") & "|" & dsOM.Tables(0).Rows(0)("AcctId") & "|" & dsOM.Tables(0).Rows(0)("ChqType") & "|" & dsOM.Tables(0).Rows(0)("InstruId")
                strScrMVal = strKeyVal
                strScrDispVal = dsOM.Tables(0).Rows(0)("BrId") & "|" & dsOM.Tables(0).Rows(0)("PrId") & "|" & dsOM.Tables(0).Rows(0)("AcctId") & "|" & dsOM.Tables(0).Rows(0)("ChqType") & "|" & dsOM.Tables(0).Rows(0)("InstruId")
                strCrtdDt = dsOther.Tables(0).Rows(0)("CrtdDt")
                ' The insert receives dsOther, including the flag and creator columns, and its
                ' message XML becomes StrErrMsg. Afterwards the queue snapshot is re-copied from
                ' dsOther, so it carries the confirmed InstruId and every stamped column.
                StrRtnArr = objDAL.FnStopPaymentChq_Ins(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsOther, StrErrMsg), AllowOverride)
                StrErrMsg = StrRtnArr(1)
                ' StrRtnArr carries the insert's status; the queue entry is written further down,
                ' only when the menu needs a checker.
                If StrRtnArr(0) <> "-1" Then
                    strBRValdnKeyVal = "0"
                End If

                'Copy it for update during Unauth Record  
                dsUna = dsOther.Copy
                ' A GC save comes from a draft. After a successful insert the draft named by
                ' strKeyID is deleted. A failed delete appends P027 and leaves status "0", which
                ' rolls back the insert too.
                If (strOPRTN = "GC") And (StrRtnArr(0) = "-1") Then
                    StrRtnArr = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                    If StrRtnArr(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"))
                    Else
                        StrRtnArr(1) = StrErrMsg
                    End If
                End If
            ElseIf (strOPRTN = "MC") Then
                strKeyVal = dsOM.Tables(0).Rows(0)("BrId") & "|" & dsOM.Tables(0).Rows(0)("PrId") & "|" & dsOM.Tables(0).Rows(0)("AcctId") & "|" & dsOM.Tables(0).Rows(0)("ChqType") & "|" & dsOM.Tables(0).Rows(0)("InstruId")
                strScrMVal = strKeyVal
                strScrDispVal = dsOM.Tables(0).Rows(0)("BrId") & "|" & dsOM.Tables(0).Rows(0)("PrId") & "|" & dsOM.Tables(0).Rows(0)("AcctId") & "|" & dsOM.Tables(0).Rows(0)("ChqType") & "|" & dsOM.Tables(0).Rows(0)("InstruId")
                'copy it for updation 
                dsUna = dsOther.Copy
                ' For MC the queue snapshot was copied before the flag and audit columns are
                ' added, so it holds only the screen data. The checker decision matches new
                ' records, but a modification stamps LstModBy and LstModDt instead of approval
                ' columns.
                StrRtnArr = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If StrRtnArr(0) = "0" Then
                    FnAssignToDS(dsOther, "Approve", "Y")
                    FnAssignToDS(dsOther, "SendToEdit", "N")
                    FnAssignToDS(dsOther, "Reject", "N")
                    FnAssignToDS(dsOther, "LstModDt", strLogDt)
                    FnAssignToDS(dsOther, "LstModBy", strUsrID)
                Else
                    FnAssignToDS(dsOther, "Approve", "N")
                    FnAssignToDS(dsOther, "SendToEdit", "Y")
                    FnAssignToDS(dsOther, "Reject", "N")
                    FnAssignToDS(dsOther, "LstModDt", strLogDt)
                    FnAssignToDS(dsOther, "LstModBy", strUsrID)
                End If
                FnAssignToDS(dsOther, "CrtdBy", strUsrID)
                FnAssignToDS(dsOther, "CrtdDt", strLogDt)
                Call objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Serializable)


                strTxnFlg = "Y"

                'copy it for updation 
                StrRtnArr = objDAL.FnStopPaymentChq_UPD(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsOther, StrErrMsg), AllowOverride)
                ' The update's message XML becomes StrErrMsg on success and failure alike.
                If StrRtnArr(0) = "-1" Then
                    StrErrMsg = StrRtnArr(1)
                Else
                    StrErrMsg = StrRtnArr(1)
                End If
            End If
            ' Only a successful write reaches the queue step, and FnChkApprv is asked again. On
            ' "-1" dsUna is queued. On "0" no checker is involved, no entry is needed, and the
            ' status is forced to "-1".
            If StrRtnArr(0) = "-1" Then
                StrRtnArr = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If StrRtnArr(0) = "-1" Then
                    StrRtnArr = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsUna), strUnqID, strOPRTN, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID"), strLogDt, strUsrID)
                    ' A queue failure appends E002 and keeps "0", so the row write rolls back
                    ' together with it.
                    If StrRtnArr(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"))
                    End If
                Else
                    StrRtnArr(0) = "-1"
                End If
            End If


            If StrRtnArr(0) = "-1" Then
                Call objTxn.FuncCommitTransaction(strUnqID)
                strTxnFlg = "N"
                StrRtnArr3(0) = "-1"
                StrRtnArr3(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                Call objTxn.FuncRollbackTransaction(strUnqID)
                strTxnFlg = "N"
                StrRtnArr3(0) = "0"


                StrRtnArr3(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            ' The reply serializes dsOM, the screen data, rather than dsOther with its audit
            ' columns.
            Return StrRtnArr3
        Catch ex As Exception
            If strTxnFlg = "Y" Then
                Call objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        Finally

        End Try

    End Function
    ''' <summary>
    ''' Approves the pending queue entry for the record key within one transaction. The queue
    ''' component returns the stored snapshot, the record row is updated with Approve Y, SendToEdit
    ''' N and Reject N, and then the queue entry is deleted. The reply shows the approved snapshot
    ''' with the outcome message.
    ''' </summary>
    Private Function FnApprove(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Dim dsOther As DataSet = New DataSet
        Dim dsool As DataSet = New DataSet
        Dim dsVal As DataSet = New DataSet
        Dim counter As Integer
        Dim strKeyVal As String
        Dim StrRtnArr(2) As String
        Dim StrMsgCode As String
        Dim ScrDispVal As String = Nothing
        Dim StrPrcsStatus(2) As String
        Try

            Call objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            ' Rebuilt from the fields with the same formula FnConfirm used, so the parameter is
            ' replaced by an equal string.
            strUnqID = strMnuID & strUsrID & strLogDt

            strKeyVal = dsOM.Tables(0).Rows(0)("BrId") & "|" & dsOM.Tables(0).Rows(0)("PrId") & "|" & dsOM.Tables(0).Rows(0)("AcctId") & "|" & dsOM.Tables(0).Rows(0)("ChqType") & "|" & dsOM.Tables(0).Rows(0)("InstruId")
            strScrMVal = strKeyVal
            strScrDispVal = dsOM.Tables(0).Rows(0)("BrId") & "|" & dsOM.Tables(0).Rows(0)("PrId") & "|" & dsOM.Tables(0).Rows(0)("AcctId") & "|" & dsOM.Tables(0).Rows(0)("ChqType") & "|" & dsOM.Tables(0).Rows(0)("InstruId")
            With objUnAuth
                'begin transaction 
                Call objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Serializable)

                strTxnFlg = "Y"

                'approve
                StrPrcsStatus = .FnApprove(strUnqID, strMnuID, strScrMVal, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"), strUsrID, strLogDt)

                ' Meaning of the approval status. "1" means a pending record was found and is
                ' applied. "2" (nothing pending, P014), "3", "4" and "5" are refusals, and the
                ' transaction rolls back.
                Select Case StrPrcsStatus(0)
                    Case "1" 'Unauthorized record found
                        ' StrPrcsStatus(1) is XML of a queue row: its first cell holds the stored
                        ' record XML and its remaining columns are queue fields.
                        dsVal = objTTDepr.FnXMLToDS(StrPrcsStatus(1))
                        ' dsOM becomes the stored snapshot, so the reply shows the approved data
                        ' rather than what the checker's screen sent.
                        dsOther = objTTDepr.FnXMLToDS(dsVal.Tables(0).Rows(0)(0))
                        dsOM = dsOther.Copy
                        dsool = dsOther.Copy


                        ' Copies every queue column from index 1 on into the record copy; columns
                        ' Xml, A and B add A and B with their row-0 values.
                        For counter = 1 To dsVal.Tables(0).Columns.Count - 1
                            FnAssignToDS(dsool, dsVal.Tables(0).Columns(counter).ToString, CType(dsVal.Tables(0).Rows(0)(counter), String))
                        Next counter
                        ' FnAssignToDS cannot add a column that already exists, so flag columns
                        ' already present are set directly instead.
                        If Not dsool.Tables(0).Columns.Contains("Approve") Then
                            FnAssignToDS(dsool, "Approve", "Y")
                            FnAssignToDS(dsool, "SENDTOEDIT", "N")
                            FnAssignToDS(dsool, "CrtdDt", strLogDt)
                            FnAssignToDS(dsool, "CrtdBy", strUsrID)
                        Else
                            dsool.Tables(0).Rows(0)("Approve") = "Y"
                            dsool.Tables(0).Rows(0)("SendToEdit") = "N"
                        End If
                        If Not dsool.Tables(0).Columns.Contains("Reject") Then
                            FnAssignToDS(dsool, "Reject", "N")
                        Else
                            dsool.Tables(0).Rows(0)("Reject") = "N"
                        End If


                        ' The approved snapshot is written first; the queue entry is only removed
                        ' once this update returns "-1".
                        StrPrcsStatus = objDAL.FnStopPaymentChq_UPD(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsool, StrErrMsg), AllowOverride)
                        If StrPrcsStatus(0) = "-1" Then
                            'delete from unauth
                            If StrPrcsStatus(0) = "-1" Then
                                ' Deleting the queue entry completes the approval: P003 on
                                ' success, Err014 otherwise, and this status decides commit or
                                ' rollback.
                                StrPrcsStatus = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"))
                                If StrPrcsStatus(0) = "-1" Then
                                    StrMsgCode = "P003"
                                Else
                                    StrMsgCode = "Err014"
                                End If
                            Else
                                StrMsgCode = "Err014"
                            End If
                        End If
                    Case "2" 'No new record
                        StrMsgCode = "P014"
                    Case "3" 'Same user has Freezed/modified the record
                        StrMsgCode = "P007"
                    Case "4"
                        StrMsgCode = "V040"
                    Case "5"
                        StrMsgCode = "P008"
                End Select

            End With
            'Display Msg and Set the XML string to return

            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrMsgCode, "PROCESS", objTTDepr.FNReadResource(StrMsgCode, strLang, "MSG"))
            ' Commit or rollback follows the last status.
            If StrPrcsStatus(0) = "-1" Then
                StrRtnArr(0) = "-1"
                Call objTxn.FuncCommitTransaction(strUnqID)
                strTxnFlg = "N"
            Else
                StrRtnArr(0) = "0"
                Call objTxn.FuncRollbackTransaction(strUnqID)
                strTxnFlg = "N"
            End If
            StrRtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return StrRtnArr


        Catch ex As Exception
            If strTxnFlg = "Y" Then
                Call objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        Finally

        End Try

    End Function
    ''' <summary>
    ''' Rejects a pending queue entry: the queue component records the rejection, then the row is
    ''' updated with Reject Y and the checker's user and timestamp. It appends P004 and commits on
    ''' success, or appends Err006 and rolls back otherwise.
    ''' </summary>
    Private Function FnReject(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim dsOther As DataSet = New DataSet
            Dim strKeyVal As String
            Dim StrRtnArr(2) As String
            Dim ScrDispVal As String = Nothing

            Call objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strUnqID = strMnuID & strUsrID & strLogDt
            'Get the key value
            strKeyVal = dsOM.Tables(0).Rows(0)("BrId") & "|" & dsOM.Tables(0).Rows(0)("PrId") & "|" & dsOM.Tables(0).Rows(0)("AcctId") & "|" & dsOM.Tables(0).Rows(0)("ChqType") & "|" & dsOM.Tables(0).Rows(0)("InstruId")
            strScrMVal = strKeyVal
            strScrDispVal = dsOM.Tables(0).Rows(0)("BrId") & "|" & dsOM.Tables(0).Rows(0)("PrId") & "|" & dsOM.Tables(0).Rows(0)("AcctId") & "|" & dsOM.Tables(0).Rows(0)("ChqType") & "|" & dsOM.Tables(0).Rows(0)("InstruId")
            'Reject
            Call objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Serializable)


            strTxnFlg = "Y"
            StrRtnArr = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"))
            ' Any queue result other than "0" counts as success and goes on to the row update; "0"
            ' leads straight to Err006 and rollback.
            If StrRtnArr(0) <> "0" Then
                'Copy the Unauthorized dataset
                dsOther = dsOM.Copy
                ' The row is updated from the data the screen sent, not from the queued snapshot.
                FnAssignToDS(dsOther, "Reject", "Y")
                FnAssignToDS(dsOther, "LstModDt", strLogDt)
                FnAssignToDS(dsOther, "LstModBy", strUsrID)


                StrRtnArr = objDAL.FnStopPaymentChq_UPD(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsOther, StrErrMsg), AllowOverride)
            End If
            'Display successful msg and Set the XML string to return
            If StrRtnArr(0) = "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strLang, "MSG"))
                Call objTxn.FuncCommitTransaction(strUnqID)
                strTxnFlg = "N"
            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err006", "Error", objTTDepr.FNReadResource("Err006", strLang, "MSG"))
                Call objTxn.FuncRollbackTransaction(strUnqID)
                strTxnFlg = "N"
            End If
            StrRtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return StrRtnArr

        Catch ex As Exception
            If strTxnFlg = "Y" Then
                Call objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try

    End Function
#End Region

#Region "Private Functions called by Confirmation functions"
    ''' <summary>
    ''' Saves the whole screen dataset as a draft in its own transaction. With no HDU_PK_ID it
    ''' inserts a new draft under menu, key and branch; otherwise it updates that draft. P005
    ''' follows a commit and P026 a rollback. strTName must already be set, as FnSetToDB does.
    ''' </summary>
    Public Function FnSetDraft(ByVal Xmlstr As String) As String()
        Dim StrRtnArr(2) As String
        Dim strDrftData As String
        Dim intMaxChrCnt As Integer
        Dim strDrftDet As String
        Dim strDrftID As String

        Dim strKeyVal As String
        Dim ScrDispVal As String = Nothing
        Dim objDrftDet As TTDataAccess.FRW.TTDataAccess.DAComCon
        Dim Grptaskstr As String
        Try

            Call objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)


            strConn = objBConfg.GetCnStr
            strUnqID = strMnuID & strUsrID & strLogDt
            objTxn.FuncCreateConnection(strUnqID, strConn)

            ' The entire dataset, including the control and task tables, is stored so FnFetchHDU
            ' can restore the screen as it was.
            Grptaskstr = objTTDepr.FnDSToXML(dsOM)
            strKeyVal = dsOM.Tables(strTName).Rows(0)("BrID") & "|" & dsOM.Tables(strTName).Rows(0)("BRDID")
            strScrMVal = strKeyVal
            strScrDispVal = dsOM.Tables(0).Rows(0)("BrId") & "|" & dsOM.Tables(0).Rows(0)("PrId") & "|" & dsOM.Tables(0).Rows(0)("AcctId") & "|" & dsOM.Tables(0).Rows(0)("ChqType") & "|" & dsOM.Tables(0).Rows(0)("InstruId")

            Call objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Serializable)


            strTxnFlg = "Y"
            strDrftID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            With objDrafts
                ' An empty HDU_PK_ID marks the first save of this draft.
                If strDrftID = "" Then
                    StrRtnArr = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strScrDispVal, Grptaskstr, strUsrID, strLogDt)
                Else
                    StrRtnArr = .FnUpdateDraft(strUnqID, strDrftID, strScrDispVal, Grptaskstr, strUsrID, strLogDt)
                End If
            End With


            If StrRtnArr(0) = "-1" Then

                Call objTxn.FuncCommitTransaction(strUnqID)

                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"))
                StrRtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                Call objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"))
                StrRtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return StrRtnArr
        Catch ex As Exception
            If strTxnFlg = "Y" Then
                Call objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Adds a string column named ItmName to table 0 and, when ItmVal is non-empty, writes it into
    ''' every row; an empty value leaves DBNull in each row. ADO.NET rejects a duplicate column
    ''' name, so a name already present makes this throw.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            For Rcnt As Integer = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(Rcnt)(ItmName) = ItmVal.ToString
                End If
            Next
        Catch
            Throw
        End Try
    End Function


#End Region

#Region "ID generating functions"
    ''' <summary>
    ''' Draws the next sequence value for the purpose and branch and returns the Value of the first
    ''' row. When the reply has no table or no rows, the function returns Nothing.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        Try
            Dim dsIDVals As New DataSet
            Dim dsinit As New DataSet
            Dim strVal As String
            With objSeqGen
                dsinit = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID))
                If dsinit.Tables.Count > 0 Then
                    If dsinit.Tables(0).Rows.Count > 0 Then

                        strVal = dsinit.Tables(0).Rows(0)("Value")
                        Return strVal

                    End If
                End If
            End With
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Offers strCurVal to the sequence for the purpose and branch. If the reply's Changed is not
    ''' "0", its Value is used; otherwise the current value is kept, so 77 with Changed 0 returns
    ''' 77. The reply must contain a row, or indexing it throws.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        Try
            Dim dsIDVals As New DataSet
            Dim dsUpd As New DataSet
            Dim strVal As String
            With objSeqGen
                dsUpd = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID))

                If dsUpd.Tables(0).Rows(0)("Changed") <> "0" Then
                    strVal = dsUpd.Tables(0).Rows(0)("Value")
                Else
                    strVal = strCurVal
                End If
                Return strVal
            End With
        Catch
            Throw
        End Try
    End Function
#End Region

#Region "View Functions"
    ''' <summary>
    ''' V and M validate the key fields and then load the saved record through FnFetchDetls; G, U
    ''' and H load a draft or queue entry through FnFetchHDU. Other tags return an empty array.
    ''' </summary>
    Private Function FnView(ByVal strUnqID As String, ByVal XMLStr As String) As String()
        Try
            Dim StrRtnArr(2) As String
            Call objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Based upon the Operation call the appropriate View function
            Select Case strOPRTN
                Case "V", "M"
                    objBL.ScrXmlSchema = XMLSchema
                    objBL.ScrXmlCaption = ScrCaptnSchema
                    StrRtnArr = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If StrRtnArr(0) = "-1" Then
                        StrRtnArr = FnFetchDetls(strUnqID, XMLStr)
                    End If
                Case "G", "U", "H"
                    StrRtnArr = FnFetchHDU(strUnqID, XMLStr)
            End Select
            Return StrRtnArr

        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Loads a record for view or modify. For M it first looks for a pending queue entry and, if
    ''' one exists, shows that snapshot instead of the table row. Otherwise it reads the row and
    ''' rebuilds dsOM from the result plus the screen's control tables. It then fills the grid XML
    ''' and record-status entities and maps the outcome to a status and message.
    ''' </summary>
    Private Function FnFetchDetls(ByVal strUnqID As String, ByVal XMLstr As String) As String()
        Try
            Dim StrRtnArr(2) As String
            Dim StrRtnArr1() As String = New String(2) {}
            Dim dsOther As New DataSet
            Dim dsTname As New DataTable(strTName)
            Dim dsContDef As New DataTable("TBLCONTROLDEF")
            Dim dsTask As New DataTable("TBLOMTASK")
            Dim dsControl As New DataTable("TBLCONTROL")
            Dim strNewKeyVal As String
            Dim AuthPndng As String
            Dim strKeyVals As String
            Dim ScrDispVal As String
            Dim UnAuthKeyVal As String
            Dim strOverride As String
            Dim strOUTXML As String
            With objDAL
                Call objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strKeyVals = dsOM.Tables(0).Rows(0)("BrId") & "|" & dsOM.Tables(0).Rows(0)("PrId") & "|" & dsOM.Tables(0).Rows(0)("AcctId") & "|" & dsOM.Tables(0).Rows(0)("ChqType") & "|" & dsOM.Tables(0).Rows(0)("InstruId")
                strScrMVal = strKeyVals
                strScrDispVal = dsOM.Tables(0).Rows(0)("BrId") & "|" & dsOM.Tables(0).Rows(0)("PrId") & "|" & dsOM.Tables(0).Rows(0)("AcctId") & "|" & dsOM.Tables(0).Rows(0)("ChqType") & "|" & dsOM.Tables(0).Rows(0)("InstruId")


                dsOther = New DataSet
                ' Control, task and control-value tables are copied first because dsOM is replaced
                ' below and the screen needs them back.
                dsContDef = dsOM.Tables("TBLCONTROLDEF").Copy
                dsTask = dsOM.Tables("TBLOMTASK").Copy
                dsControl = dsOM.Tables("TBLCONTROL").Copy


                'Check for un-auth
                If strOPRTN = "M" Then
                    ' Looks for a pending change under the record key so a modify starts from the
                    ' queued data.
                    StrRtnArr1 = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"))

                    If StrRtnArr1(0) = "-1" Then
                        ' When a pending entry is found, its stored XML becomes dsOM, and status
                        ' "-1" skips the table read.
                        StrRtnArr1 = FnChkRtnDS(objTTDepr.FnXMLToDS(StrRtnArr1(1), ""), XMLstr, strOPRTN)
                    End If

                End If

                'Call the DAL if not unauth
                If (strOPRTN = "M" And StrRtnArr1(0) = "0") Or (strOPRTN <> "M") Then
                    ' Runs for V, and for M when the queue lookup returned "0".
                    StrRtnArr1 = objDAL.FnSELChqDetl(strUnqID, CType(dsOM.Tables(strTName).Rows(0)("BrId"), String), CType(dsOM.Tables(strTName).Rows(0)("PrId"), String), CType(dsOM.Tables(strTName).Rows(0)("AcctId"), String), CType(dsOM.Tables(strTName).Rows(0)("InstruId"), String))
                    If StrRtnArr1(0) <> "0" Then
                        ' The first table of the result is the main record; the further tables
                        ' hold detail rows for the grid.
                        dsOther = objTTDepr.FnXMLToDS(StrRtnArr1(1))
                        dsTname = dsOther.Tables(0).Copy
                        dsTname.TableName = strTName
                        dsOM = New DataSet
                        dsOM.Tables.Add(dsTname)
                        dsOM.Tables.Add(dsContDef)
                        dsOM.Tables.Add(dsTask)
                        dsOM.Tables.Add(dsControl)
                        dsOM.DataSetName = "DETAIL"
                        ' After the first default table is removed, the next table is renamed
                        ' ITEMDET and stored in attribute form in the grid's cell of TBLCONTROL.
                        dsOther.Tables.Remove("Table")
                        dsOther.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("TBLCONTROL").Rows(0)("GrdIssueChqDetl_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsOther)
                        StrRtnArr1(0) = "-1"

                        AuthPndng = "Y"
                        strOverride = "N"

                        Dim dsRcstatus As New DataSet
                        StrRtnArr = objDAL.FNStopChqRecdStatus(strUnqID, CType(dsOM.Tables("SAM_tIssueChqDetls").Rows(0)("BrId"), String), CType(dsOM.Tables("SAM_tIssueChqDetls").Rows(0)("PrId"), String), CType(dsOM.Tables("SAM_tIssueChqDetls").Rows(0)("AcctId"), String), CType(dsOM.Tables(strTName).Rows(0)("InstruId"), String))
                        If StrRtnArr(0) <> "0" Then
                            dsRcstatus = objTTDepr.FnXMLToDS(StrRtnArr(1))
                            If dsRcstatus.Tables.Count > 0 AndAlso dsRcstatus.Tables(0).Rows.Count > 0 Then
                                ' Copies SendToEdit, LstModBy and LstModDt into the entity
                                ' collection so the returned XML reports the record's status.
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CType((dsRcstatus.Tables(0).Rows(0)("SendToEdit")), String))
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", CType((dsRcstatus.Tables(0).Rows(0)("LstModBy")), String))
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", CType((dsRcstatus.Tables(0).Rows(0)("LstModDt")), String))
                            End If
                        End If
                    End If
                End If

            End With





            Call objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"), AuthPndng, strOverride)
            If strOPRTN <> "V" Then
                ' For any operation other than V, adds a task row for TTDInstrcDt_TEXT: enable n,
                ' visible y, read-only y, row-hide n, clear n, no focus target.
                FnTaskGroup(dsOM, "TTDInstrcDt_TEXT", "n", "y", "y", "n", "n", "", True)
            End If

            ' Serialized here so that success returns dsOM with the updated entities and task
            ' rows.
            StrRtnArr1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            If StrRtnArr1(0) = "-1" Then
                StrRtnArr(0) = "-1"
                StrRtnArr(1) = StrRtnArr1(1)
            ElseIf StrRtnArr1(0) = "6" Then
                StrRtnArr(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "VALIDATION", objTTDepr.FNReadResource("P009", strLang, "MSG"))
                StrRtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                If strOPRTN = "M" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTTDepr.FNReadResource("V017", strLang, "MSG"))
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "VALIDATION", objTTDepr.FNReadResource("P019", strLang, "MSG"))
                End If

                StrRtnArr(0) = "0"
                StrRtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return StrRtnArr


        Catch
            Throw
        End Try
    End Function
#End Region

#End Region

#Region "Common Functions used across the DataEntries"



    ''' <summary>
    ''' Writes a queue entry for the key in strScrMVal. For MC an existing entry for this menu is
    ''' updated with ModBy and ModDt; otherwise a new one is inserted. When _ParentMnuId is set and
    ''' the parent has no entry, a parent entry with _ParentXML is inserted first, and if that fails
    ''' this menu's entry is skipped. Any insert result other than "-1" becomes "0".
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Try
            Dim StrRtnArr(2) As String
            Dim counter As Integer
            Dim strRephHT As String
            Dim StrRtnArr1(2) As String
            Dim dsUnauth As DataSet
            '************inserting into unauthorized table**********

            Dim strOutXML As String
            With objUnAuth
                .FuncInitComp()

                If Oprtn = "MC" Then

                    ' A fetch status of "0" means nothing is queued yet for this menu and key, so
                    ' a new entry is inserted; any other status updates the existing one.
                    StrRtnArr = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    If StrRtnArr(0) = "0" Then
                        If _ParentMnuId <> "" Then
                            StrRtnArr = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If StrRtnArr(0) = "0" Then
                                ' For a child screen whose parent has nothing queued, this yields
                                ' two entries keyed by strScrMVal, the parent's first and then
                                ' this menu's.
                                StrRtnArr = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, _ParentXML)
                                If StrRtnArr(0) = "-1" Then
                                    StrRtnArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, Xmlstr)
                                    If StrRtnArr(0) <> "-1" Then
                                        StrRtnArr(0) = "0"
                                    End If
                                Else
                                    StrRtnArr(0) = "0"
                                End If
                            Else
                                StrRtnArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, Xmlstr)
                                If StrRtnArr(0) <> "-1" Then
                                    StrRtnArr(0) = "0"
                                End If
                            End If
                        Else

                            StrRtnArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, Xmlstr)
                            If StrRtnArr(0) <> "-1" Then
                                StrRtnArr(0) = "0"
                            End If
                        End If
                    Else
                        StrRtnArr = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, Xmlstr, ModBy, ModDt)
                    End If

                Else
                    ' Non-MC operations, which are NC and GC from FnSetDetl, always insert a new
                    ' entry.
                    If _ParentMnuId <> "" Then
                        StrRtnArr = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If StrRtnArr(0) = "0" Then

                            StrRtnArr = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, _ParentXML)
                            If StrRtnArr(0) = "-1" Then
                                StrRtnArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, Xmlstr)
                                If StrRtnArr(0) <> "-1" Then
                                    StrRtnArr(0) = "0"
                                End If
                            Else
                                StrRtnArr(0) = "0"
                            End If
                        Else
                            StrRtnArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, Xmlstr)
                            If StrRtnArr(0) <> "-1" Then
                                StrRtnArr(0) = "0"
                            End If
                        End If
                    Else
                        StrRtnArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, Xmlstr)
                        If StrRtnArr(0) <> "-1" Then
                            StrRtnArr(0) = "0"
                        End If
                    End If
                End If

            End With

            Return StrRtnArr
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Loads a screen from a draft (G) or a queue entry (U) identified by HDU_PK_ID and restores it
    ''' through FnChkRtnDS. An empty HDU_PK_ID returns the incoming XML with status "0". Every
    ''' non-success result ends with V017 appended.
    ''' </summary>
    Private Function FnFetchHDU(ByVal strUnqID As String, ByVal XMLstr As String) As String()
        Try
            Dim StrRtnArr(2) As String
            Dim StrRtnArr1(2) As String
            Dim dsOther As New DataSet
            Dim dsTname As New DataTable(strTName)
            Dim dsContDef As New DataTable("TBLCONTROLDEF")
            Dim dsTask As New DataTable("TBLOMTASK")
            Dim dsControl As New DataTable("TBLCONTROL")
            With objDAL
                Call objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                ' Operator branch kept in a field for the record-status call made while rebuilding
                ' the screen.
                OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
                strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                If strKeyID <> "" Then
                    If strOPRTN = "G" Then
                        StrRtnArr = objDrafts.FnGetDraft(strUnqID, strKeyID)

                        If StrRtnArr(0) = "-1" Then
                            StrRtnArr = FnChkRtnDS(objTTDepr.FnXMLToDS(StrRtnArr(1)), XMLstr, strOPRTN)
                        End If
                    ElseIf strOPRTN = "U" Then

                        StrRtnArr = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                        If StrRtnArr(0) = "-1" Then
                            StrRtnArr = FnChkRtnDS(objTTDepr.FnXMLToDS(StrRtnArr(1)), XMLstr, strOPRTN)
                        End If
                    ElseIf strOPRTN = "H" Then


                        ' The control tables are copied first so they survive the rebuild of dsOM,
                        ' as in FnFetchDetls.
                        dsContDef = dsOM.Tables("TBLCONTROLDEF").Copy
                        dsTask = dsOM.Tables("TBLOMTASK").Copy
                        dsControl = dsOM.Tables("TBLCONTROL").Copy
                        If StrRtnArr(0) = "-1" Then
                            dsOther = objTTDepr.FnXMLToDS(StrRtnArr(1))
                            dsTname = dsOther.Tables(0).Copy
                            dsTname.TableName = strTName

                            dsOM = New DataSet
                            dsOM.Tables.Add(dsTname)
                            dsOM.Tables.Add(dsContDef)
                            dsOM.Tables.Add(dsTask)
                            dsOM.Tables.Add(dsControl)
                            dsOM.DataSetName = "DETAIL"
                            dsOther.Tables.Remove("table")
                            dsOther.Tables(0).TableName = "ITEMDET"
                            dsOM.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsOther)
                            dsOM.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID")

                            If StrRtnArr(0) = "-1" Then
                                Dim dsRcstatus As New DataSet
                                StrRtnArr1 = objDAL.Func_BRS_sBRSRecdStat(strUnqID, CType(dsOM.Tables("BRS_tBillsReceivDet").Rows(0)("BrID"), String), CType(dsOM.Tables("BRS_tBillsReceivDet").Rows(0)("BRDID"), String))
                                If StrRtnArr1(0) <> "0" Then
                                    dsRcstatus = objTTDepr.FnXMLToDS(StrRtnArr1(1))
                                    If dsRcstatus.Tables.Count > 0 AndAlso dsRcstatus.Tables(0).Rows.Count > 0 Then
                                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CType((dsRcstatus.Tables(0).Rows(0)("SendToEdit")), String))
                                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", CType((dsRcstatus.Tables(0).Rows(0)("LstModBy")), String))
                                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", CType((dsRcstatus.Tables(0).Rows(0)("LstModDt")), String))
                                    End If
                                End If
                                Call objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, OprBrID, "N", "N")
                                StrRtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                            End If
                        End If
                    End If
                Else
                    StrRtnArr(0) = "0"
                    ' The request XML is returned unchanged here; the V017 step then re-serializes
                    ' dsOM with the message.
                    StrRtnArr(1) = XMLstr
                End If
                If StrRtnArr(0) <> "-1" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTTDepr.FNReadResource("V017", strLang, "MSG"))
                    StrRtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
                Return StrRtnArr
            End With
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Restores a saved screen. The first cell of DS holds the stored dataset XML, which replaces
    ''' dsOM. It returns "-1" when the restored data has rows and "0" when it is empty. If DS itself
    ''' has no rows, element 0 stays Nothing. For U and M it also refreshes the record-status
    ''' entities.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Try

            Dim StrRtnArr(2) As String
            Dim dsOther As New DataSet
            Dim Keyvalue As String
            Call objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            Keyvalue = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    Dim StrXML As String = DS.Tables(0).Rows(0)(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(StrXML)
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy
                            ' The stored XML's own HDU_PK_ID is overwritten with the request's
                            ' value, so later saves target the same draft or queue entry the
                            ' screen was opened from.
                            dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = Keyvalue
                            StrRtnArr(0) = "-1"
                            If Oprtn = "U" Or Oprtn = "M" Then

                                Call objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, OprBrID, "N", "N")
                            End If
                        Else
                            StrRtnArr(0) = "0"
                        End If
                    Else
                        StrRtnArr(0) = "0"
                    End If
                End If
            End If

            StrRtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return StrRtnArr
        Catch
            Throw
        End Try
    End Function
#End Region

End Class
End Namespace
