#Region " OVERVIEW "
'----------------------------------------------------------------------------------------------------------
' Namespace                 : OM_DEPOSITS.OM_Deposits
'
' Main Class                : OM_IssuePaymentChqDetls
'
' File Name                 : OM_Issue_PaymentChqDetls.vb
'
' Classes in File           : OM - Transaction
'----------------------------------------------------------------------------------------------------------
'Purpose : Issue of payment cheque details for deposit accounts.
#End Region

Namespace OM_Deposits
    Public Class OM_IssuePaymentChqDetls

#Region " REGION : Declaration "

        ''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Declarations Of Global Data Types
        ''''''''''''''''''''''''''''''''''''''''''''''''''
        Private dsOM As DataSet ' DS to Store the XML Format data
        ''' <summary>
        ''' Entity collection parsed from each incoming message by FuncGetXMLString. Every method
        ''' reads screen id, user, operation tag, menu, log time and branch from it through
        ''' FnRtnEntColValue. FnFetchDetls and FnFetchHDU write record-status values back into it
        ''' before it is serialised into the reply.
        ''' </summary>
        Private ColnEntVar() As Collection ' ARR Of COL to Store Entity Values as Key Val Pair
        Private strLang As String ' String to Store Userlang

        ''' <summary>
        ''' Set to "Y" right after FnSetDetl, FnApprove, FnReject or FnSetDraft begins a
        ''' transaction. Their Catch blocks roll back only when it is "Y", so an exception raised
        ''' before FuncBeginTransaction does not roll back a transaction that never started.
        ''' </summary>
        Private strTxnFlg As String = "N"
        ''' <summary>
        ''' Holds HDU_PK_ID from TBLCONTROLDEF, the key of the draft or queued record the screen was
        ''' loaded from. FnSetDetl uses it to delete the draft after a "GC" confirm, and FnFetchHDU
        ''' uses it to pick the draft or queue entry to load.
        ''' </summary>
        Private strKeyID As String
        ''' <summary>
        ''' Record key built from row 0 of the first table as BrId|PrId|AcctId|ChqType|InstruId,
        ''' e.g. "001|SB|1234|P|77". The unauthorised queue is read, written, approved, rejected and
        ''' cleared under this key, so it has to be rebuilt whenever InstruId changes.
        ''' </summary>
        Private strScrMVal As String 'Txt to store multiplevalued scrkeyvalues
        ''' <summary>
        ''' Display text sent with queue and draft entries, built from the same five columns as
        ''' strScrMVal.
        ''' </summary>
        Private strScrDispVal As String 'Txt to store multipleval screen values

        ''' <summary>
        ''' Connection string from CBS_Config. FnFetchFrmDB, FnDeleteFrmDB, FnConfirm and FnSetDraft
        ''' fill it before they open a connection.
        ''' </summary>
        Private strConn As String 'Conn string
        ''' <summary>
        ''' Accumulated message block. FuncAppendMessage adds coded messages to it, and
        ''' FuncSetXMLString embeds it in the reply XML.
        ''' </summary>
        Private StrErrMsg As String
        Private XMLSchema As String
        Private ScrCaptnSchema As String


        Private strScrID As String
        Private strUsrID As String
        Private OprBrID As String
        Private strOPRTN As String
        Private strMnuID As String
        Private strLogDt As String
        ''' <summary>
        ''' Connection and transaction key passed to every objTxn and data-layer call, so all calls
        ''' in one request share one connection. It is built by concatenating menu id, user id and
        ''' log date-time.
        ''' </summary>
        Private strUnqID As String
        Private strgroupid As String
        Private strCrtdDt As String
        Private strBRSID As String
        Private strLyears As String
        Private strLMon As String
        Private strLDay As String
        Private strUYears As String
        Private strUmon As String
        Private strUday As String
        Private strLAmt As String
        Private strUAmt As String
        ''' <summary>
        ''' Snapshot of the record that FnSetDetl writes to the unauthorised queue. It is copied
        ''' from dsTemp after the flags are set, so the queued XML carries the approval and creation
        ''' columns.
        ''' </summary>
        Private dsUna As New Data.DataSet

        Private strLper As String
        Private strUper As String
        Private strslabdet As String
        ''' <summary>
        ''' Parent menu for nested screens. When it is set, FnSetUnAuthorize queues the parent
        ''' record (with _ParentXML) ahead of this record, but only if the parent has no queue entry
        ''' yet.
        ''' </summary>
        Private _ParentMnuId As String
        Private _ParentScrId As String
        Private _ParentXML As String
        Private strOprBrID As String
        ''' <summary>
        ''' Name of the detail table. Each public entry point sets it to "SAM_tIssueChqDetls", and
        ''' it is used for table lookups and when FnFetchDetls rebuilds dsOM.
        ''' </summary>
        Private strTName As String
        Private strprdid As String
        Private strcheckamt As String
        '******************* Class Variables
        Private objBSyGen As New THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN
        Private objDALBSy As New THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS
        Private objBL As New THEMEPROCBS.BRS_BL.BL_IssuePaymentChqDetls
        Private objDAL As New THEMEPROCBS.BRS_DAL.DAL_IssuePaymentChqDetls
        ''' <summary>
        ''' Connection and transaction manager keyed by strUnqID; create, begin, commit, rollback
        ''' and close all take that same key.
        ''' </summary>
        Private objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon

        Private objXMLMsg As New THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objBConfg As New THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config
        ''' <summary>
        ''' Sequence generator. GetNextValue proposes an instruction number for a new screen
        ''' (FnGenID), and SetNextValue fixes the number when the entry is confirmed (FnSetID).
        ''' </summary>
        Private objSeqGen As New THEMEPROCBSFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
        Private objUnAuth As New THEMEPROCBSFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Private objTTDepr As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
        Private objDrafts As New THEMEPROCBSFRW.FRW.TTDraft.DAL_Draft
        Private objthedll As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
#End Region


        ''' <summary>
        ''' Schema passed to FuncGetXMLString when each message is parsed. It is also forwarded to
        ''' objBL and objDAL before validation or writes.
        ''' </summary>
        Public Property ScrXmlSchema() As String
            Get
                Return XMLSchema
            End Get
            Set(ByVal Value As String)
                XMLSchema = Value
            End Set
        End Property
        ''' <summary>
        ''' Caption schema handed on to objBL and objDAL together with ScrXmlSchema.
        ''' </summary>
        Public Property ScrXmlCaption() As String
            Get
                Return ScrCaptnSchema
            End Get
            Set(ByVal Value As String)
                ScrCaptnSchema = Value
            End Set
        End Property
        Public Property ParentScrId() As String
            Get
                Return _ParentScrId
            End Get
            Set(ByVal Value As String)
                _ParentScrId = Value
            End Set
        End Property


        Public Property ParentMnuId() As String
            Get
                Return _ParentMnuId
            End Get
            Set(ByVal Value As String)
                _ParentMnuId = Value
            End Set
        End Property
        ''' <summary>
        ''' XML of the parent screen record. FnSetUnAuthorize inserts it into the unauthorised queue
        ''' under ParentMnuId when the parent has no pending entry.
        ''' </summary>
        Public Property ParentXML() As String
            Get
                Return _ParentXML
            End Get
            Set(ByVal Value As String)
                _ParentXML = Value
            End Set
        End Property

#Region " REGION : DB Transaction Functions "

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Purpose    : All the function related with Get data from DB
        'Parameters : 
        'Returns    : String array of size 3
        '               strArray(0) -> Transaction status flag 
        '                                   0 -> Failure
        '                                   -1 -> Success
        '                                   1 - 6 -> For User Defined Process
        '               strArray(1) -> XML Data
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
            ' Loads data for a screen action, with the operation tag choosing the path. "N"
            ' validates the key fields and prepares a new instruction; the view, modify, draft,
            ' queue and history tags go to FnView; any other tag returns an array of Nothing. The
            ' connection opened here is closed in Finally on every path, exceptions included.
            Try
                Dim strArr(2) As String     ' Str Arr to Return
                Dim strSMvalue As String
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                strCrtdDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evModifiedDate")
                strTName = "SAM_tIssueChqDetls"
                ' Row 0 of the first table must have BrId, PrId, AcctId, ChqType and InstruId
                ' before any database work starts, because the key strings are built from these
                ' cells.
                strSMvalue = dsOM.Tables(0).Rows(0).Item("BrId") & "|" & dsOM.Tables(0).Rows(0).Item("PrId") & "|" & dsOM.Tables(0).Rows(0).Item("AcctId") & "|" & dsOM.Tables(0).Rows(0).Item("ChqType") & "|" & dsOM.Tables(0).Rows(0).Item("InstruId")
                strScrMVal = strSMvalue
                strScrDispVal = dsOM.Tables(0).Rows(0).Item("BrId") & "|" & dsOM.Tables(0).Rows(0).Item("PrId") & "|" & dsOM.Tables(0).Rows(0).Item("AcctId") & "|" & dsOM.Tables(0).Rows(0).Item("ChqType") & "|" & dsOM.Tables(0).Rows(0).Item("InstruId")
                ' Unique key for this request: menu "M1", user "U1" and log time "T1" give
                ' "M1U1T1". The same key opens the connection and is passed to the business and
                ' data layers.
                strUnqID = strMnuID & strUsrID & strLogDt
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUnqID, strConn)
                Select Case strOPRTN
                    Case "N"
                        objBL.ScrXmlSchema = XMLSchema
                        objBL.ScrXmlCaption = ScrCaptnSchema
                        ' Key validation returns the status array. When its status is not "-1",
                        ' the array is returned unchanged with its own XML, and no instruction
                        ' number is generated.
                        strArr = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                        If strArr(0) = "-1" Then
                            ' Proposes the next "DEPIPC" sequence value for the operating branch.
                            ' At confirm, FnSetDetl passes this value to FnSetID, which may
                            ' replace it with the generator's final value.
                            dsOM.Tables(strTName).Rows(0).Item("InstruId") = FnGenID(strUnqID, "DEPIPC", strOprBrID)
                            dsOM.Tables(strTName).Rows(0).Item("InstrcDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                            strprdid = dsOM.Tables(strTName).Rows(0).Item("PrId")
                            ' The leaf amount for the chosen product goes into the hidden field of
                            ' the second table, so PrId must already be set when "N" is fetched.
                            strcheckamt = objDAL.Fn_DEP_GETCHQAMT(strUnqID, strprdid)
                            dsOM.Tables(1).Rows(0).Item("HdnChqleafamt") = strcheckamt
                            ' The validated array keeps strArr(0) = "-1"; only its XML slot is
                            ' replaced with the updated screen data.
                            strArr(1) = ""
                            strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Case "V", "U", "M", "H", "G"
                        strArr = FnView(strUnqID, XMLStr)
                End Select
                Return strArr
            Catch Exp As Exception
                Throw
            Finally
                objTxn.FuncCloseConnection(strUnqID)
            End Try
        End Function


        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Purpose    : Functions Used to save the data into DB
        'Parameters : XMLStr As String which holds the XML format data
        '           : AllowOverride As Boolean
        'Returns    : String array of size 3
        '               strArray(0) = Transaction status flag
        '                               0 -> Failure
        '                               -1 -> Success
        '                               1 - 6 -> For User Defined Process
        '               strArray(1) = XML Data
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Public Function FnSetToDB(ByVal XMLStr As String, _
                                    ByVal AllowOverride As Boolean) As String()
            ' Routes a save by operation tag. Confirm, approve and reject tags go to FnConfirm,
            ' which opens its own connection; "NF" and "GF" save a draft through FnSetDraft. Only
            ' the entity fields are filled at this level, and an unmatched tag returns an array of
            ' Nothing.
            Try
                Dim strArr(2) As String
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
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
                        strArr = FnConfirm(XMLStr, AllowOverride)
                    Case "NF", "GF"
                        strArr = FnSetDraft(XMLStr)
                End Select
                Return strArr
            Catch Exp As Exception
                Throw
            End Try
        End Function

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Purpose    : Functions Used to Delete the data from the DB
        'Parameters : XMLStr -> Holds XML Data
        'Returns    : String array of size 3
        '               strArray(0) = Transaction status flag
        '                               0 -> Failure
        '                               -1 -> Success
        '                               1 - 6 -> For User Defined Process
        '               strArray(1) = XML Data
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Public Function FnDeleteFrmDB(ByVal Xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String()
            ' Handles the "D" tag inside one transaction. The record must pass either the approved
            ' check or the send-to-edit check; its pending queue entries are then removed and the
            ' update call is made with the screen XML. Commit happens only when the final status
            ' is "-1"; an exception rolls back before rethrowing, and Finally closes the
            ' connection.
            Try
                Dim strArr(2) As String
                Dim strScrMvalue As String
                objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
                strTName = "SAM_tIssueChqDetls"
                ' Here the key puts the user id before the menu id. It only has to match within
                ' this method, since every objTxn and data call below receives the same value.
                strUnqID = strUsrID & strMnuID & strLogDt
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUnqID, strConn)
                ' The transaction begins before any check, so queue deletion and the update are
                ' committed or rolled back together.
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.UNSPECIFIED)
                strScrMvalue = dsOM.Tables(0).Rows(0).Item("BrId") & "|" & dsOM.Tables(0).Rows(0).Item("PrId") & "|" & dsOM.Tables(0).Rows(0).Item("AcctId") & "|" & dsOM.Tables(0).Rows(0).Item("ChqType") & "|" & dsOM.Tables(0).Rows(0).Item("InstruId")
                strScrMVal = strScrMvalue
                strScrDispVal = dsOM.Tables(0).Rows(0).Item("BrId") & "|" & dsOM.Tables(0).Rows(0).Item("PrId") & "|" & dsOM.Tables(0).Rows(0).Item("AcctId") & "|" & dsOM.Tables(0).Rows(0).Item("ChqType") & "|" & dsOM.Tables(0).Rows(0).Item("InstruId")
                Select Case strOPRTN
                    Case "D"
                        '''''''''''''''''''''''''''''''''''''''''''''''
                        ' Check for Authorized Operation 
                        ' i.e. Whether This Value is already Deleted, Or is it Updated
                        '''''''''''''''''''''''''''''''''''''''''''''''
                        strArr(0) = objDAL.FnAcctEntApprvdChk(strUnqID, dsOM.Tables(strTName).Rows(0).Item("BrId"), dsOM.Tables(strTName).Rows(0).Item("PrID"), dsOM.Tables(strTName).Rows(0).Item("AcctId"), dsOM.Tables(0).Rows(0).Item("InstruId"))
                        ' Approved record: pending queue entries for the key are cleared before
                        ' the update, so no queued change remains for this record.
                        If strArr(0) = "-1" Then
                            strArr = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If strArr(0) = "-1" Then
                                '****************** Calling the function to delete the record from the database
                                strArr = objDAL.FnIssuePaymentChq_UPD(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg), AllowOverride)
                                If strArr(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", _
                                    objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                    strArr(1) = StrErrMsg
                                Else
                                    ' When the update fails, the data layer's message replaces
                                    ' StrErrMsg and the status is forced to "0", so the rollback
                                    ' below runs.
                                    StrErrMsg = strArr(1)
                                    strArr(0) = "0"
                                End If
                            End If
                        Else
                            ' Record not approved: this second check decides whether it may still
                            ' be handled as a send-to-edit entry. If the check fails, V099 is
                            ' appended and the check's own status decides the rollback.
                            strArr(0) = objDAL.FnAcctEntSendToEditChk(strUnqID, dsOM.Tables(strTName).Rows(0).Item("BrId"), dsOM.Tables(strTName).Rows(0).Item("PrID"), dsOM.Tables(strTName).Rows(0).Item("AcctId"), dsOM.Tables(0).Rows(0).Item("InstruId"))
                            If strArr(0) = "-1" Then
                                strArr = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                                If strArr(0) = "-1" Then
                                    strArr = objDAL.FnIssuePaymentChq_UPD(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg), AllowOverride)
                                    If strArr(0) = "-1" Then
                                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", _
                                        objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                    Else
                                        StrErrMsg = strArr(1)
                                        strArr(0) = "0"
                                    End If
                                End If
                            Else
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", _
                                objTTDepr.FNReadResource("V099", strLang, "MSG"), "")
                            End If
                        End If
                        ' Single commit/rollback point for both branches. Any strArr(0) other than
                        ' "-1" rolls back, including a failed queue deletion.
                        If strArr(0) = "-1" Then
                            objTxn.FuncCommitTransaction(strUnqID)
                        Else
                            objTxn.FuncRollbackTransaction(strUnqID)
                        End If
                End Select
                ' The reply always carries the current screen data with the accumulated messages,
                ' replacing whatever text the data layer left in strArr(1).
                strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Return strArr
            Catch Exp As Exception
                objTxn.FuncRollbackTransaction(strUnqID)
                Throw
            Finally
                objTxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

#End Region

#Region " REGION : UIEvent Function "

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Purpose    : Called from UI Event Function
        'Parameters : XMLStr -> Holds XML Data
        '             Ctrl -> 
        '             EventName -> 
        '             AllowOverride -> 
        'ReturnType : Array of String 
        '               strArray(0) -> Transaction status flag 
        '                                   0 -> Failure
        '                                   -1 -> Success
        '                               1 - 6 -> For User Defined Process
        '               strArray(1) -> XML Data
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Public Function FnCallFrmUIEvent(ByVal XMLStr As String, _
                                                    ByVal Ctrl As String, _
                                                    ByVal EventName As String, _
                                                    Optional ByVal AllowOverride As Boolean = False) As String()

            ' UI event hook. For every control it reparses the message and returns it with status
            ' "-1" and the current message block. For "TXTAcctID" it only opens and closes a
            ' connection, using the strUnqID and strConn values left in fields by an earlier call
            ' on this instance.
            Try
                Dim strArr(2) As String
                Dim dsOver As DataSet
                Dim dRow As DataRow
                Dim dsSchema As DataSet

                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                If Ctrl = "TXTAcctID" Then
                    Try
                        objTxn.FuncCreateConnection(strUnqID, strConn)

                    Catch Exp As Exception
                        Throw
                    Finally
                        objTxn.FuncCloseConnection(strUnqID)
                        dRow = Nothing
                        dsSchema = Nothing
                        dsOver = Nothing
                    End Try
                End If
                strArr(0) = "-1"
                strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                Return strArr
            Catch Exp As Exception
                Throw
            End Try
        End Function
#End Region

#Region "Init Page"

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Name           : FnInitPage
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
            ' Prepares an empty screen. It parses the message into a fresh dataset, defaults the
            ' instruction date to the business date and the branch to the user's branch, and
            ' returns status "-1". Row 0 of the detail table must already exist in the message.
            Try
                Dim strArr(2) As String
                dsOM = New DataSet

                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

                dsOM.Tables("SAM_tIssueChqDetls").Rows(0).Item("InstrcDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                dsOM.Tables("SAM_tIssueChqDetls").Rows(0).Item("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

                strArr(0) = "-1"
                strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Return strArr
            Catch Exp As Exception
                Throw
            End Try
        End Function
#End Region

#Region " REGION : Bind Data - DropDown / List Items / Data Table"

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Purpose        : Function is used to Bind the data to the DropDown
        'Parameters     : purpose -> holds the item to be bind
        'Return Type    : Returns the data in XML Format
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Public Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String
            ' Fills a dropdown. It builds the unique key from menu, user and log time, initialises
            ' the common data component, asks it for the list named by purpose, and returns that
            ' dataset as XML text rather than as a status array.
            Try
                dsOM = New DataSet
                Dim TempColValPng As New Collection
                Dim TempColText As New Collection

                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")

                strUnqID = strMnuID & strUsrID & strLogDt

                objDALBSy.FuncInitComp()

                ' dsOM is replaced by the list data, so the screen data parsed above is not kept
                ' after this call.
                dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, TempColText, TempColValPng)
                FnRtnListItem = objTTDepr.FnDSToXML(dsOM)

            Catch Exp As Exception
                Throw
            End Try
        End Function

#End Region

#Region "Task Group "

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Purpose        : Function is used to contol the enable disable visible of the field
        'Parameters     : 
        'Return Type    : Returns the Nothing into the DS
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Public Function FnTaskGroup(ByRef dsTask As Data.DataSet, ByVal CtlID As String, _
                Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, _
                Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, _
                Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, _
                Optional ByVal IsNewDataRow As Boolean = False)
            ' Writes one row of TBLOMTASK, which sends per-control instructions (enable, visible,
            ' read-only, row hide, clear, focus) back to the screen. An omitted Char argument
            ' defaults to Nothing, which is Chr(0) and equals vbNullChar, so its column gets ""
            ' instead of a flag. For example, FnFetchDetls passes "n", "y", "y", "n", "n" and ""
            ' for TTDInstrcDt_TEXT, giving ENABLE "n", VISIBLE "y", READONLY "y", ROWHIDE "n",
            ' CLEARCTL "n" and FOCUSTOCTRL "".
            Try
                Dim ndx As Integer
                ' Assign value for ndx
                ndx = dsTask.Tables("TBLOMTASK").Rows.Count - 1
                ' If IsNewDataRow set them True(when called by row add) Increment the row index and add a row for them
                If IsNewDataRow = True Then
                    ' With IsNewDataRow, the index moves one past the last row: 3 rows give ndx 3,
                    ' and since Rows.Count 3 <= 3 a row is appended. Without it, the last existing
                    ' row is overwritten, so the table must already hold at least one row.
                    ndx = ndx + 1
                    If dsTask.Tables("TBLOMTASK").Rows.Count <= ndx Then
                        ' Add row
                        Dim Ndr As DataRow = dsTask.Tables("TBLOMTASK").NewRow
                        dsTask.Tables("TBLOMTASK").Rows.Add(Ndr)
                    End If
                End If

                'Common For New or existing Row
                dsTask.Tables("TBLOMTASK").Rows(ndx).Item("CTLID") = CtlID
                If Not yRnEnable = vbNullChar Then
                    dsTask.Tables("TBLOMTASK").Rows(ndx).Item("ENABLE") = yRnEnable
                Else
                    dsTask.Tables("TBLOMTASK").Rows(ndx).Item("ENABLE") = ""
                End If

                If Not yRnVisible = vbNullChar Then
                    dsTask.Tables("TBLOMTASK").Rows(ndx).Item("VISIBLE") = yRnVisible
                Else
                    dsTask.Tables("TBLOMTASK").Rows(ndx).Item("VISIBLE") = ""
                End If

                If Not yRnReadOnly = vbNullChar Then
                    dsTask.Tables("TBLOMTASK").Rows(ndx).Item("READONLY") = yRnReadOnly
                Else
                    dsTask.Tables("TBLOMTASK").Rows(ndx).Item("READONLY") = ""
                End If

                If Not yRnRowHide = vbNullChar Then
                    dsTask.Tables("TBLOMTASK").Rows(ndx).Item("ROWHIDE") = yRnRowHide
                Else
                    dsTask.Tables("TBLOMTASK").Rows(ndx).Item("ROWHIDE") = ""
                End If

                If Not yRnClearCtl = vbNullChar Then
                    dsTask.Tables("TBLOMTASK").Rows(ndx).Item("CLEARCTL") = yRnClearCtl
                Else
                    dsTask.Tables("TBLOMTASK").Rows(ndx).Item("CLEARCTL") = ""
                End If

                ' In VB string comparison "" equals Nothing, so an empty focus id is also written
                ' as "".
                If Not FocusToCtlID = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(ndx).Item("FOCUSTOCTRL") = FocusToCtlID
                Else
                    dsTask.Tables("TBLOMTASK").Rows(ndx).Item("FOCUSTOCTRL") = ""
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function
#End Region

#Region " REGION : DB Transation Functions (Called from FnSetToDB) "

        Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

            ' Opens the connection for confirm-type tags and dispatches. New, modify and draft
            ' confirms go to FnSetDetl, "A" goes to FnApprove and "R" goes to FnReject. Each
            ' callee begins and ends its own transaction, and Finally closes the connection on
            ' every path.
            Try
                Dim strArr(2) As String

                strConn = objBConfg.GetCnStr
                strUnqID = strMnuID & strUsrID & strLogDt

                objTxn.FuncCreateConnection(strUnqID, strConn)

                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                    objBL.ScrXmlSchema = XMLSchema
                    objBL.ScrXmlCaption = ScrXmlCaption
                    strArr(0) = "-1"
                    If strArr(0) <> "0" Then
                        strArr = FnSetDetl(strUnqID, XMLStr, AllowOverride)
                    End If
                ElseIf strOPRTN = "A" Then
                    strArr = FnApprove(strUnqID, XMLStr, AllowOverride)
                ElseIf strOPRTN = "R" Then
                    strArr = FnReject(strUnqID, XMLStr, AllowOverride)
                End If
                Return strArr
            Catch Exp As Exception
                Throw
            Finally
                objTxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
#Region " Set Details "
        Private Function FnSetDetl(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
            ' Writes a confirmed entry. New and draft confirms ("NC", "GC") mark a copy as
            ' auto-approved or pending, depending on whether the menu needs a checker, then fix
            ' the instruction number and insert; a draft confirm then deletes its draft. Modify
            ' confirm ("MC") sets the same flags plus the last-modified fields and updates. After
            ' a successful write the record is queued for approval when the menu requires it, and
            ' the transaction commits only if every step returned "-1".
            Try
                Dim strArr(2), strUStr(2), strTemp(2), strTmpArr(2) As String
                Dim dsTemp As DataSet = New DataSet
                Dim dsTempHis As DataSet = New DataSet
                Dim strScrMvalue As String
                objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                ' Creates the connection under the key FnConfirm already used; objTxn manages
                ' connections by this key.
                objTxn.FuncCreateConnection(strUnqID, strConn)

                strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")

                ' Get the Keyvalue for the Current Row 
                strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                ' Flags are written to the copy dsTemp, while dsOM stays as the screen data
                ' returned to the caller.
                dsTemp = dsOM.Copy

                objDAL.ScrXmlSchema = XMLSchema
                objDAL.ScrXmlCaption = ScrXmlCaption

                If strOPRTN = "NC" Or strOPRTN = "GC" Then
                    ' If Entry is in New Confirm Mode Def 
                    strTmpArr = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                    ' "0" means the menu needs no checker, so the entry is stamped approved by
                    ' "Auto" at the log time. Otherwise Approve "N" and SendToEdit "Y" leave it
                    ' pending.
                    If strTmpArr(0) = "0" Then
                        FnAssignToDS(dsTemp, "LstApprvdBy", "Auto")
                        FnAssignToDS(dsTemp, "LstApprvdDt", strLogDt)
                        FnAssignToDS(dsTemp, "Approve", "Y")
                        FnAssignToDS(dsTemp, "Reject", "N")
                        FnAssignToDS(dsTemp, "SendToEdit", "N")
                        dsUna = dsTemp.Copy
                    Else
                        ' FnAssignToDS skips empty values, so these calls only add the columns and
                        ' their cells stay DBNull.
                        FnAssignToDS(dsTemp, "LstApprvdBy", "")
                        FnAssignToDS(dsTemp, "LstApprvdDt", "")
                        FnAssignToDS(dsTemp, "Approve", "N")
                        FnAssignToDS(dsTemp, "Reject", "")
                        FnAssignToDS(dsTemp, "SendToEdit", "Y")

                        dsUna = dsTemp.Copy
                    End If
                    FnAssignToDS(dsTemp, "CrtdBy", strUsrID)
                    FnAssignToDS(dsTemp, "CrtdDt", strLogDt)

                    ' The transaction starts only after the flag checks, just before the sequence
                    ' number is fixed, so the number and the insert share one transaction.
                    objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.UNSPECIFIED)
                    strTxnFlg = "Y"
                    ' SetNextValue may return a different number from the one proposed at fetch,
                    ' namely when its Changed column is not "0". Both dsOM and dsTemp take the
                    ' final value, and the key strings are rebuilt from it.
                    dsOM.Tables(0).Rows(0).Item("InstruId") = FnSetID(strUnqID, dsOM.Tables(0).Rows(0).Item("InstruId"), "DEPIPC", strOprBrID)
                    dsTemp.Tables(0).Rows(0).Item("InstruId") = dsOM.Tables(0).Rows(0).Item("InstruId")

                    strScrMvalue = dsOM.Tables(0).Rows(0).Item("BrId") & "|" & dsOM.Tables(0).Rows(0).Item("PrId") & "|" & dsOM.Tables(0).Rows(0).Item("AcctId") & "|" & dsOM.Tables(0).Rows(0).Item("ChqType") & "|" & dsOM.Tables(0).Rows(0).Item("InstruId")
                    strScrMVal = strScrMvalue
                    strScrDispVal = dsOM.Tables(0).Rows(0).Item("BrId") & "|" & dsOM.Tables(0).Rows(0).Item("PrId") & "|" & dsOM.Tables(0).Rows(0).Item("AcctId") & "|" & dsOM.Tables(0).Rows(0).Item("ChqType") & "|" & dsOM.Tables(0).Rows(0).Item("InstruId")

                    ' CrtdDt was set to strLogDt on dsTemp a few lines above and is kept in the
                    ' field here.
                    strCrtdDt = dsTemp.Tables(0).Rows(0).Item("CrtdDt")
                    strArr = objDAL.FnIssuePaymentChq_Ins(strUnqID, _
                        objXMLMsg.FuncSetXMLString(ColnEntVar, dsTemp, StrErrMsg), AllowOverride)

                    ' strArr carries the insert's status; the queue entry is written further down,
                    ' only when the menu needs a checker.
                    StrErrMsg = strArr(1)

                    ' The snapshot is taken again after the insert, so the queued record matches
                    ' the inserted copy, including the final instruction number and CrtdBy/CrtdDt.
                    dsUna = dsTemp.Copy

                    ' A draft is deleted only after its confirm has been inserted. A
                    ' failed delete returns "0", which rolls back the whole confirm, insert
                    ' included.
                    If strOPRTN = "GC" And strArr(0) = "-1" Then
                        strArr = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        If strArr(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", _
                            objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                        Else
                            ' On success, the text slot of the draft-deletion array is replaced
                            ' with the accumulated message, so the insert's message is kept.
                            strArr(1) = StrErrMsg
                        End If
                    End If


                ElseIf strOPRTN = "MC" Then

                    ' If Entry is in Modify Confirm  Mode Def 
                    strScrMvalue = dsOM.Tables(0).Rows(0).Item("BrId") & "|" & dsOM.Tables(0).Rows(0).Item("PrId") & "|" & dsOM.Tables(0).Rows(0).Item("AcctId") & "|" & dsOM.Tables(0).Rows(0).Item("ChqType") & "|" & dsOM.Tables(0).Rows(0).Item("InstruId")
                    strScrMVal = strScrMvalue
                    strScrDispVal = dsOM.Tables(0).Rows(0).Item("BrId") & "|" & dsOM.Tables(0).Rows(0).Item("PrId") & "|" & dsOM.Tables(0).Rows(0).Item("AcctId") & "|" & dsOM.Tables(0).Rows(0).Item("ChqType") & "|" & dsOM.Tables(0).Rows(0).Item("InstruId")

                    ' For modify, the queued snapshot is taken before the approval and
                    ' modification flags are set, so it carries the screen values as sent.
                    dsUna = dsTemp.Copy
                    strTmpArr = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                    ' Same checker test as for new entries. In both outcomes LstModDt/LstModBy
                    ' record this user and time; only Approve and SendToEdit differ.
                    If strTmpArr(0) = "0" Then
                        ' If the Corresponding MenuID Dosent Support Aproval Mechnaims
                        FnAssignToDS(dsTemp, "Approve", "Y")
                        FnAssignToDS(dsTemp, "SendToEdit", "N")
                        FnAssignToDS(dsTemp, "Reject", "N")
                        FnAssignToDS(dsTemp, "LstModDt", strLogDt)
                        FnAssignToDS(dsTemp, "LstModBy", strUsrID)
                    Else
                        FnAssignToDS(dsTemp, "Approve", "N")
                        FnAssignToDS(dsTemp, "SendToEdit", "Y")
                        FnAssignToDS(dsTemp, "Reject", "N")
                        FnAssignToDS(dsTemp, "LstModDt", strLogDt)
                        FnAssignToDS(dsTemp, "LstModBy", strUsrID)
                    End If
                    FnAssignToDS(dsTemp, "CrtdBy", strUsrID)
                    FnAssignToDS(dsTemp, "CrtdDt", strLogDt)

                    objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.UNSPECIFIED)
                    strTxnFlg = "Y"
                    strArr = objDAL.FnIssuePaymentChq_UPD(strUnqID, _
                    objXMLMsg.FuncSetXMLString(ColnEntVar, dsTemp, StrErrMsg), AllowOverride)

                    ' Both branches take the data layer's message; the status in strArr(0) decides
                    ' the commit below.
                    If strArr(0) = "-1" Then
                        StrErrMsg = strArr(1)
                    Else
                        StrErrMsg = strArr(1)
                    End If
                End If
                ' ******** Insertion into tUnAuthorIsed is successfull , thencommit the transaction
                If strArr(0) = "-1" Then
                    ' The FnChkApprv result is reused as the status. "-1" means a checker is
                    ' needed, so the dsUna snapshot is queued; any other result means no queue
                    ' entry, and the status is reset to "-1" so the commit still happens.
                    strArr = objUnAuth.FnChkApprv(strUnqID, strMnuID)

                    If strArr(0) = "-1" Then
                        ' The queue write takes the branch from the entity collection and passes
                        ' log time and user as modification date and user. FnSetUnAuthorize uses
                        ' these two only when it updates an existing entry.
                        strArr = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsUna), strUnqID, strOPRTN, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID"), strLogDt, strUsrID)
                        If strArr(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                        End If
                    Else
                        strArr(0) = "-1"
                    End If
                End If

                ' Commit or roll back as one unit. The returned XML is built from dsOM, which
                ' holds the screen data with the final instruction number, plus the accumulated
                ' messages.
                If strArr(0) = "-1" Then

                    objTxn.FuncCommitTransaction(strUnqID)
                    strTxnFlg = "N"
                    strUStr(0) = "-1"
                    strUStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    objTxn.FuncRollbackTransaction(strUnqID)
                    strTxnFlg = "N"
                    strUStr(0) = "0"
                    strUStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
                Return strUStr
            Catch Exp As Exception
                If strTxnFlg = "Y" Then
                    objTxn.FuncRollbackTransaction(strUnqID)
                End If
                Throw
            Finally
            End Try
        End Function
#End Region
#Region " Fn Approve "

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Purpose    : Functions Used to approve the unauthorised recods
        'Parameters : strUnqID -> Unique Number
        '             XMLStr -> Holds XML Data
        '           : AllowOverride As Boolean
        'Returns    : String array of size 3
        '               strArray(0) = Transaction status flag
        '                               0 -> Failure
        '                               -1 -> Success
        '               strArray(1) = XML Data
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Private Function FnApprove(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
            ' Approves a queued entry inside one transaction. When the queue component's FnApprove
            ' returns "1" with the queued record, that record's flags are set to approved, the
            ' main record is updated, and the queue entry is deleted. Statuses 2 to 5 are mapped
            ' to messages and rolled back. Commit happens only when the final status is "-1", and
            ' the reply holds the queued record's data.
            Try
                Dim strArr(2), strTmp(2) As String
                Dim strScrMvalue As String
                Dim dsApv As New DataSet
                Dim strErrCd As String
                Dim dsTmp As New DataSet
                Dim intRCnt As Integer
                Dim dsAftrApr As New DataSet

                objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                ' The parameter is rebuilt from the same fields, so it matches the value FnConfirm
                ' passed in.
                strUnqID = strMnuID & strUsrID & strLogDt

                ''''''''''''''''''''''''''''''''''''''''''
                ' For Approval processing
                ''''''''''''''''''''''''''''''''''''''''''
                strScrMvalue = dsOM.Tables(0).Rows(0).Item("BrId") & "|" & dsOM.Tables(0).Rows(0).Item("PrId") & "|" & dsOM.Tables(0).Rows(0).Item("AcctId") & "|" & dsOM.Tables(0).Rows(0).Item("ChqType") & "|" & dsOM.Tables(0).Rows(0).Item("InstruId")
                strScrMVal = strScrMvalue
                strScrDispVal = dsOM.Tables(0).Rows(0).Item("BrId") & "|" & dsOM.Tables(0).Rows(0).Item("PrId") & "|" & dsOM.Tables(0).Rows(0).Item("AcctId") & "|" & dsOM.Tables(0).Rows(0).Item("ChqType") & "|" & dsOM.Tables(0).Rows(0).Item("InstruId")

                With objUnAuth
                    objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.UNSPECIFIED)
                    strTxnFlg = "Y"
                    strTmp = .FnApprove(strUnqID, strMnuID, strScrMVal, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"), strUsrID, strLogDt)
                    If strTmp(0) = "1" Then
                        ' strTmp(1) is XML whose first row holds the queued record's XML in column
                        ' 0 and further values in the later columns.
                        dsTmp = objTTDepr.FnXMLToDS(strTmp(1), "")
                        dsApv = objTTDepr.FnXMLToDS(dsTmp.Tables(0).Rows(0).Item(0), "")
                        ' dsOM is replaced by the queued record, so the reply shows what was
                        ' approved rather than the incoming screen data.
                        dsOM = dsApv.Copy

                        dsAftrApr = dsApv.Copy

                        ' Columns from index 1 onward are added to the approved copy: a 4-column
                        ' row adds columns 1, 2 and 3. Column 0 is the record XML itself and is
                        ' skipped.
                        For intRCnt = 1 To dsTmp.Tables(0).Columns.Count - 1
                            FnAssignToDS(dsAftrApr, dsTmp.Tables(0).Columns(intRCnt).ToString, dsTmp.Tables(0).Rows(0).Item(intRCnt))
                        Next
                        ' When the queued data has no Approve column, the flags and creation
                        ' fields are added through FnAssignToDS. Otherwise the existing cells are
                        ' overwritten directly, because FnAssignToDS always adds a new column.
                        If dsAftrApr.Tables(0).Columns.Contains("Approve") = False Then
                            FnAssignToDS(dsAftrApr, "Approve", "Y")
                            FnAssignToDS(dsAftrApr, "SENDTOEDIT", "N")
                            FnAssignToDS(dsAftrApr, "CrtdDt", strLogDt)
                            FnAssignToDS(dsAftrApr, "CrtdBy", strUsrID)
                        Else
                            dsAftrApr.Tables(0).Rows(0).Item("Approve") = "Y"
                            dsAftrApr.Tables(0).Rows(0).Item("SendToEdit") = "N"
                        End If
                        FnAssignToDS(dsAftrApr, "Reject", "N")
                        strTmp = objDAL.FnIssuePaymentChq_UPD(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsAftrApr, StrErrMsg), AllowOverride)
                        If strTmp(0) = "-1" Then
                            If strTmp(0) = "-1" Then
                                ' After the update, the queue entry for the record key is removed
                                ' in the same transaction. P003 reports success and Err014 reports
                                ' a failed removal.
                                strTmp = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"))
                                If strTmp(0) = "-1" Then
                                    strErrCd = "P003"
                                Else
                                    strErrCd = "Err014"
                                End If
                            Else
                                strErrCd = "Err014"
                            End If
                        End If
                    ElseIf strTmp(0) = "2" Then
                        ' Statuses 2 to 5 are refusals: they keep a non-success flag and are rolled
                        ' back with their own message codes.
                        strErrCd = "P014"
                    ElseIf strTmp(0) = "3" Then
                        strErrCd = "P007"
                    ElseIf strTmp(0) = "4" Then
                        strErrCd = "V040"
                    ElseIf strTmp(0) = "5" Then
                        strErrCd = "P008"
                    End If
                End With

                ' The message for the chosen code is appended whatever the outcome. strTmp(0)
                ' alone then decides commit or rollback, and only "-1" from the queue removal
                ' commits.
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strErrCd, "PROCESS", objTTDepr.FNReadResource(strErrCd, strLang, "MSG"), "")
                If strTmp(0) = "-1" Then
                    strArr(0) = "-1"
                    objTxn.FuncCommitTransaction(strUnqID)
                    strTxnFlg = "N"
                Else
                    strArr(0) = "0"
                    objTxn.FuncRollbackTransaction(strUnqID)
                    strTxnFlg = "N"
                End If
                strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Return strArr
            Catch Exp As Exception
                If strTxnFlg = "Y" Then
                    objTxn.FuncRollbackTransaction(strUnqID)
                End If
                Throw
            End Try
        End Function

#End Region

#Region " Fn Reject "
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Purpose    : Functions Used to reject the unauthorised recods
        'Parameters : strUnqID -> Unique Number
        '             XMLStr -> Holds XML Data
        '           : AllowOverride As Boolean
        'Returns    : String array of size 3
        '               strArray(0) = Transaction status flag
        '                               0 -> Failure
        '                               -1 -> Success
        '               strArray(1) = XML Data
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Private Function FnReject(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
            ' Rejects a queued entry. The queue component's FnReject runs first; unless it returns
            ' "0", the screen data is marked Reject "Y" with this user and time and written
            ' through the update call. "-1" commits with P004; anything else rolls back with
            ' Err006.
            Try
                Dim dsUnAuth As New DataSet
                Dim strArr(2) As String
                Dim strScrMvalue As String
                objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strUnqID = strMnuID & strUsrID & strLogDt

                ''''''''''''''''''''''''''''''''''''''''''
                ' For Rejection processing
                ''''''''''''''''''''''''''''''''''''''''''
                strScrMvalue = dsOM.Tables(0).Rows(0).Item("BrId") & "|" & dsOM.Tables(0).Rows(0).Item("PrId") & "|" & dsOM.Tables(0).Rows(0).Item("AcctId") & "|" & dsOM.Tables(0).Rows(0).Item("ChqType") & "|" & dsOM.Tables(0).Rows(0).Item("InstruId")
                strScrMVal = strScrMvalue
                strScrDispVal = dsOM.Tables(0).Rows(0).Item("BrId") & "|" & dsOM.Tables(0).Rows(0).Item("PrId") & "|" & dsOM.Tables(0).Rows(0).Item("AcctId") & "|" & dsOM.Tables(0).Rows(0).Item("ChqType") & "|" & dsOM.Tables(0).Rows(0).Item("InstruId")

                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.UNSPECIFIED)
                strTxnFlg = "Y"
                strArr = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"))

                ' A queue result other than "0" lets the update run, and the update's status then
                ' replaces it, so the commit depends on the update.
                If strArr(0) <> "0" Then
                    ' Copy the DS to dsUnAuth and mark it as rejected
                    dsUnAuth = dsOM.Copy
                    FnAssignToDS(dsUnAuth, "Reject", "Y")
                    FnAssignToDS(dsUnAuth, "LstModDt", strLogDt)
                    FnAssignToDS(dsUnAuth, "LstModBy", strUsrID)
                    strArr = objDAL.FnIssuePaymentChq_UPD(strUnqID, _
                        objXMLMsg.FuncSetXMLString(ColnEntVar, dsUnAuth, StrErrMsg), AllowOverride)

                End If
                If strArr(0) = "-1" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", _
                    objTTDepr.FNReadResource("P004", strLang, "MSG"), "")
                    objTxn.FuncCommitTransaction(strUnqID)
                    strTxnFlg = "N"
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err006", "Error", _
                            objTTDepr.FNReadResource("Err006", strLang, "MSG"), "")
                    objTxn.FuncRollbackTransaction(strUnqID)
                    strTxnFlg = "N"
                End If
                strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Return strArr
            Catch Exp As Exception
                If strTxnFlg = "Y" Then
                    objTxn.FuncRollbackTransaction(strUnqID)
                End If
                Throw
            End Try
        End Function
#End Region

#Region " FN Set Draft "
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Purpose    : Functions Used to save the data in Draft
        'Parameters : XMLStr As String which holds the XML format data
        'Returns    : String array of size 3
        '               strArray(0) = Transaction status flag
        '                               0 -> Failure
        '                               -1 -> Success
        '               strArray(1) = XML Data
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Public Function FnSetDraft(ByVal Xmlstr As String) As String()
            ' Saves the whole screen dataset as XML in the draft store within one transaction. An
            ' empty HDU_PK_ID inserts a new draft, and a non-empty one updates the draft it was
            ' loaded from. P005 is appended on commit and P026 on rollback, and Finally closes the
            ' connection.
            Try
                Dim strArr(2) As String
                Dim strScrMvalue, strXMLStr As String
                objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strConn = objBConfg.GetCnStr
                strUnqID = strMnuID & strUsrID & strLogDt
                objTxn.FuncCreateConnection(strUnqID, strConn)
                'converts to string format from dataset
                strXMLStr = objTTDepr.FnDSToXML(dsOM)
                ' The draft stores the full dataset as XML, so FnFetchHDU can later restore every
                ' table through FnChkRtnDS. The draft key is built from two columns of the detail
                ' table, while the display text uses the five-part key.
                strScrMvalue = dsOM.Tables(strTName).Rows(0).Item("BrID") & "|" & dsOM.Tables(strTName).Rows(0).Item("BRDID")
                strScrMVal = strScrMvalue
                strScrDispVal = dsOM.Tables(0).Rows(0).Item("BrId") & "|" & dsOM.Tables(0).Rows(0).Item("PrId") & "|" & dsOM.Tables(0).Rows(0).Item("AcctId") & "|" & dsOM.Tables(0).Rows(0).Item("ChqType") & "|" & dsOM.Tables(0).Rows(0).Item("InstruId")

                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.UNSPECIFIED)

                strTxnFlg = "Y"
                ' Get the Keyvalue for the Current Row 
                Dim strKeyID As String
                ' This local shadows the strKeyID field, so the field keeps whatever value it
                ' already had.
                strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                With objDrafts
                    If strKeyID = "" Then
                        strArr = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strScrDispVal, strXMLStr, strUsrID, strLogDt)
                    Else
                        ' for updation of the record
                        strArr = .FnUpdateDraft(strUnqID, strKeyID, strScrDispVal, strXMLStr, strUsrID, strLogDt)
                    End If
                End With
                ' If data saved successfully commit the transaction
                If strArr(0) = "-1" Then
                    ' insertion in tDraft is successfull , then commit the transaction
                    objTxn.FuncCommitTransaction(strUnqID)
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", _
                     objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                    strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    ' insertion in tDraft is not successfull , then rollback the transaction
                    objTxn.FuncRollbackTransaction(strUnqID)
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", _
                    objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                    strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
                Return strArr

            Catch Exp As Exception
                If strTxnFlg = "Y" Then
                    objTxn.FuncRollbackTransaction(strUnqID)
                End If
                Throw
            Finally
                objTxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

#End Region

#End Region

#Region " REGION : Function used for Assign Values "

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Purpose    : Assign Values to DataRow In The DataSet.(used when a Value To be Assigned to All the Records).
        'Parameters : ItmName -> Indicates the Key Name of the Column,
        '             ItmVal -> Value to be assigned.
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            ' Adds a string column named ItmName to the first table and writes ItmVal into every
            ' row. An empty ItmVal only adds the column and leaves its cells DBNull.
            ' DataColumnCollection.Add throws when the name already exists, so each name can be
            ' assigned once per dataset; FnApprove checks for Approve before calling it.
            Try
                Dim intRowCnt As Integer

                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
                For intRowCnt = 0 To DSet.Tables(0).Rows.Count - 1
                    If ItmVal <> "" Then
                        DSet.Tables(0).Rows(intRowCnt).Item(ItmName) = ItmVal.ToString
                    End If
                Next intRowCnt
            Catch Exp As Exception
                Throw
            End Try
        End Function
#End Region

#Region " Region : FN GEN ID "
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Purpose    : Generates the ID for the purticular purpose and branch
        'Parameters : strUniqueID, strPurpose and Branch
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, _
                                        Optional ByVal strBrID As String = "") As String
            ' Asks the sequence generator for the next value of a purpose and branch. The reply
            ' XML is parsed and the Value column of its first row is returned. When the reply has
            ' no table or no rows, the function returns Nothing.
            Try
                Dim dsTemp As New DataSet
                Dim dsSeq As New DataSet

                With objSeqGen
                    dsSeq = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID), "")
                    ' Set the Return Value  Based
                    If dsSeq.Tables.Count > 0 Then
                        If dsSeq.Tables(0).Rows.Count > 0 Then
                            Dim strRtn As String
                            strRtn = dsSeq.Tables(0).Rows(0).Item("Value")
                            FnGenID = strRtn
                        End If
                    End If
                End With
            Catch Exp As Exception
                Throw
            End Try
        End Function
#End Region

#Region " REGION : Fn Set ID "
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Purpose    : To Set the actual Generated Sequence.
        '             Increments the Sequence Value
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, _
                                    ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String

            ' Fixes a sequence value at save time by passing the current value to SetNextValue.
            ' When the reply's Changed column is not "0", the generator's Value is returned;
            ' otherwise the current value is kept. For example, current "77" with Changed "1" and
            ' Value "78" gives "78". The reply must hold at least one row.
            Try
                Dim dsTemp As New DataSet
                Dim dsSeq As New DataSet

                With objSeqGen
                    dsSeq = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
                    ' Set the Return Value  Based
                    If dsSeq.Tables(0).Rows(0).Item("Changed") <> "0" Then
                        FnSetID = dsSeq.Tables(0).Rows(0).Item("Value")
                    Else
                        FnSetID = strCurVal
                    End If
                End With
            Catch Exp As Exception
                Throw
            End Try
        End Function
#End Region

#Region " REGION : Fn View "
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Purpose    : Populates the Mode and Checker Tables for a particular account entry 
        'Parameters : XMLStr 
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Private Function FnView(ByVal strUnqID As String, ByVal XMLStr As String) As String()
            ' Second-level dispatch for fetch tags. "V" and "M" must pass key validation before
            ' FnFetchDetls runs; "G", "U" and "H" go to FnFetchHDU, which loads by HDU_PK_ID. Any
            ' other tag returns an array of Nothing.
            Try
                Dim strArr(2) As String
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

                ' For Modify / View Process
                ' Authorized table is populated
                Select Case strOPRTN
                    Case "V", "M"

                        objBL.ScrXmlSchema = XMLSchema
                        objBL.ScrXmlCaption = ScrCaptnSchema
                        strArr = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                        ' Load All the authorised Details
                        If strArr(0) = "-1" Then
                            strArr = FnFetchDetls(strUnqID, XMLStr)
                        End If
                    Case "G", "U", "H"
                        strArr = FnFetchHDU(strUnqID, XMLStr)
                End Select
                Return strArr
            Catch Exp As Exception
                Throw
            End Try
        End Function

        Private Function FnFetchDetls(ByVal strUnqID As String, ByVal XMLstr As String) As String()
            ' Loads a record for view or modify. For "M", a pending queue entry takes precedence
            ' and is returned through FnChkRtnDS. Otherwise, or for "V", the stored record is
            ' selected and dsOM is rebuilt from it plus copies of the three control tables. Record
            ' status values go into the entity collection, and the final status picks the message:
            ' none for "-1", P009 for "6", otherwise V017 for modify and P019 for view.
            Try
                Dim strTmpArr(2), strAuthArr(2) As String
                Dim dtTmpTabl As New DataTable(strTName)
                Dim dtAuthControlDef As New DataTable("TBLCONTROLDEF")
                Dim dtAuthOMTask As New DataTable("TBLOMTASK")
                Dim dtAuthControl As New DataTable("TBLCONTROL")
                Dim dsTmp As DataSet
                Dim strScrMvalue As String
                Dim strRecModifiedStatus, strRecSendToEditedStatus As String
                Dim dsTemp As New DataSet
                ' Set the Schema and make the entity collection
                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strScrMvalue = dsOM.Tables(0).Rows(0).Item("BrId") & "|" & dsOM.Tables(0).Rows(0).Item("PrId") & "|" & dsOM.Tables(0).Rows(0).Item("AcctId") & "|" & dsOM.Tables(0).Rows(0).Item("ChqType") & "|" & dsOM.Tables(0).Rows(0).Item("InstruId")

                strScrMVal = strScrMvalue
                strScrDispVal = dsOM.Tables(0).Rows(0).Item("BrId") & "|" & dsOM.Tables(0).Rows(0).Item("PrId") & "|" & dsOM.Tables(0).Rows(0).Item("AcctId") & "|" & dsOM.Tables(0).Rows(0).Item("ChqType") & "|" & dsOM.Tables(0).Rows(0).Item("InstruId")

                With objDAL
                    dsTmp = New DataSet
                    ' The control tables are copied before dsOM is replaced, so the screen's
                    ' control definitions, tasks and controls survive the rebuild.
                    dtAuthControlDef = dsOM.Tables("TBLCONTROLDEF").Copy
                    dtAuthOMTask = dsOM.Tables("TBLOMTASK").Copy
                    dtAuthControl = dsOM.Tables("TBLCONTROL").Copy
                    ' If The Operation is  either authorise modify  or a normal Modify
                    ' then work with tUnAuth* only
                    If strOPRTN = "M" Then

                        strAuthArr = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"))

                        If strAuthArr(0) = "-1" Then
                            strAuthArr = FnChkRtnDS(objTTDepr.FnXMLToDS(strAuthArr(1), ""), XMLstr, strOPRTN)
                        End If
                    End If
                    '*********************************************************************
                    '*                NOT APPROVED                                       *
                    '*********************************************************************
                    If (strOPRTN = "M" And strAuthArr(0) = "0") Or Not (strOPRTN = "M") Then

                        ' Reached for "V", and for "M" when the queue had no entry for the record
                        ' key.
                        strAuthArr = .FnSELChqDetl(strUnqID, dsOM.Tables(strTName).Rows(0).Item("BrId"), dsOM.Tables(strTName).Rows(0).Item("PrId"), dsOM.Tables(strTName).Rows(0).Item("AcctId"), dsOM.Tables(strTName).Rows(0).Item("InstruId"))
                        If strAuthArr(0) <> "0" Then
                            dsTemp = objTTDepr.FnXMLToDS(strAuthArr(1), "")
                            dtTmpTabl = dsTemp.Tables(0).Copy
                            dtTmpTabl.TableName = strTName
                            dsOM = New DataSet
                            dsOM.Tables.Add(dtTmpTabl)
                            dsOM.Tables.Add(dtAuthControlDef)
                            dsOM.Tables.Add(dtAuthOMTask)
                            dsOM.Tables.Add(dtAuthControl)
                            dsOM.DataSetName = "DETAIL"
                            ' The select reply holds a table named "Table" for the main record and
                            ' a further table of grid rows. Once "Table" is removed, the remaining
                            ' table is renamed ITEMDET and stored as attribute-format XML in the
                            ' grid control cell.
                            dsTemp.Tables.Remove("Table")
                            ' Rename the Tmp Ds with Item Det
                            dsTemp.Tables(0).TableName = "ITEMDET"

                            dsOM.Tables("TBLCONTROL").Rows(0).Item("GrdIssueChqDetl_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsTemp)
                            strAuthArr(0) = "-1"

                            strRecModifiedStatus = "Y"
                            strRecSendToEditedStatus = "N"
                            Dim dsTempRec As New DataSet

                            ' Status lookup on the rebuilt dataset. When it returns a row,
                            ' SendToEdit, LstModBy and LstModDt are copied into the entity
                            ' collection so the screen can show the record's edit state.
                            strTmpArr = objDAL.FNIssueChqRecdStatus(strUnqID, dsOM.Tables("SAM_tIssueChqDetls").Rows(0).Item("BrId"), dsOM.Tables("SAM_tIssueChqDetls").Rows(0).Item("PrId"), dsOM.Tables("SAM_tIssueChqDetls").Rows(0).Item("AcctId"), dsOM.Tables("SAM_tIssueChqDetls").Rows(0).Item("InstruId"))
                            If strTmpArr(0) <> "0" Then
                                dsTempRec = objTTDepr.FnXMLToDS(strTmpArr(1), "")
                                If dsTempRec.Tables.Count > 0 Then
                                    If dsTempRec.Tables(0).Rows.Count > 0 Then
                                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsTempRec.Tables(0).Rows(0).Item("SendToEdit"))
                                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsTempRec.Tables(0).Rows(0).Item("LstModBy"))
                                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsTempRec.Tables(0).Rows(0).Item("LstModDt"))
                                    End If
                                End If
                            End If

                        End If
                    End If
                End With

                ' Runs on every path, including when no record was found.
                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"), strRecModifiedStatus, strRecSendToEditedStatus)
                ' For every tag except "V", a new TBLOMTASK row makes the instruction date control
                ' read-only.
                If strOPRTN <> "V" Then
                    FnTaskGroup(dsOM, "TTDInstrcDt_TEXT", "n"c, "y"c, "y"c, "n"c, "n"c, "", True)
                End If

                ' The screen XML is built once here. On success it is returned directly; on
                ' failure it is rebuilt after the message is appended.
                strAuthArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                If strAuthArr(0) = "-1" Then
                    strTmpArr(0) = "-1"
                    strTmpArr(1) = strAuthArr(1)
                ElseIf strAuthArr(0) = "6" Then
                    strTmpArr(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "VALIDATION", _
                    objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                    strTmpArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    If strOPRTN = "M" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", _
                        objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "VALIDATION", _
                        objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                    End If
                    strTmpArr(0) = "0"
                    strTmpArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If

                Return strTmpArr
            Catch Exp As Exception
                Throw
            End Try
        End Function

#End Region

#Region " REGION : SetUn Authorize "
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Purpose    : SetUp(Write) the Unauthorised Information . To Adds / Replace data to Unauth table
        '             according to the Authorised Data.
        'Parameters : Xml Str i.e., information to be stored in the Unauthorised Table,
        '             UnqID - Unique Number
        '             Oprtn - Screen Mode
        '             OprBrID - Operating Branch
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, _
        ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", _
        Optional ByVal ModBy As String = "") As String()
            ' Writes the record to the unauthorised queue. For "MC", an existing entry under this
            ' menu is updated with the new XML; when none exists, or for other tags, a new entry
            ' is inserted. When ParentMnuId is set and the parent has no queue entry, the parent
            ' XML is inserted first, and this record only if that insert succeeded. Insert results
            ' other than "-1" are normalised to "0".
            Try
                Dim strTmpArr(2), strArr(2) As String
                With objUnAuth
                    .FuncInitComp()
                    If Oprtn = "MC" Then
                        strArr = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                        ' "0" from the fetch means there is no pending entry for this key, so an
                        ' insert is needed instead of an update.
                        If strArr(0) = "0" Then
                            If _ParentMnuId <> "" Then
                                strArr = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                                If strArr(0) = "0" Then
                                    strArr = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, _ParentXML)
                                    If strArr(0) = "-1" Then
                                        strArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, Xmlstr)
                                        If strArr(0) <> "-1" Then
                                            strArr(0) = "0"
                                        End If
                                    Else
                                        strArr(0) = "0"
                                    End If
                                Else
                                    strArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, Xmlstr)
                                    If strArr(0) <> "-1" Then
                                        strArr(0) = "0"
                                    End If
                                End If
                            Else
                                strArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, Xmlstr)
                                If strArr(0) <> "-1" Then
                                    strArr(0) = "0"
                                End If
                            End If
                        Else
                            ' Only this update path uses ModBy and ModDt; the inserts record
                            ' strUsrID and strLogDt instead.
                            strArr = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, Xmlstr, ModBy, ModDt)
                        End If
                    Else
                        ' New and draft confirms follow the same parent-first rule, without the
                        ' update path.
                        If _ParentMnuId <> "" Then
                            strArr = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If strArr(0) = "0" Then
                                strArr = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, _ParentXML)
                                If strArr(0) = "-1" Then
                                    strArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, Xmlstr)
                                    If strArr(0) <> "-1" Then
                                        strArr(0) = "0"
                                    End If
                                Else
                                    strArr(0) = "0"
                                End If
                            Else
                                strArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, Xmlstr)
                                If strArr(0) <> "-1" Then
                                    strArr(0) = "0"
                                End If
                            End If
                        Else

                            strArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, Xmlstr)
                            If strArr(0) <> "-1" Then
                                strArr(0) = "0"
                            End If
                        End If
                    End If
                End With
                Return strArr
            Catch Exp As Exception
                Throw
            End Try
        End Function
#End Region

#Region " REGION : Fn Fetch HDU [Make Control DependentFlag As 'C'] "
        Private Function FnFetchHDU(ByVal strUnqID As String, ByVal XMLstr As String) As String()
            ' Loads a record by HDU_PK_ID. "G" takes the draft and "U" takes a pending queue
            ' entry, both unpacked by FnChkRtnDS. An empty key returns status "0" with the
            ' incoming XML. Every result other than "-1" gets V017, and the screen XML is rebuilt
            ' with it.
            Try
                Dim strTmpArr(2), strArr(2) As String
                Dim dsTmp As New DataSet
                Dim dtTmpTabl As New DataTable(strTName)
                Dim dtAuthControlDef As New DataTable("TBLCONTROLDEF")
                Dim dtAuthOMTask As New DataTable("TBLOMTASK")
                Dim dtAuthControl As New DataTable("TBLCONTROL")

                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

                ' When Doubel Click / Authorise - Modify / Modify / ShortCut
                OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
                strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                ' Check - Load from Draft Operation
                If strKeyID <> "" Then

                    If strOPRTN = "G" Then

                        strArr = objDrafts.FnGetDraft(strUnqID, strKeyID)
                        If strArr(0) = "-1" Then
                            ' Return Vals like a normal Authorized Record pick
                            strArr = FnChkRtnDS(objTTDepr.FnXMLToDS(strArr(1), ""), XMLstr, strOPRTN)
                        End If

                    ElseIf strOPRTN = "U" Then
                        ' Load an Pending UnAuth Record
                        strArr = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                        If strArr(0) = "-1" Then
                            ' Return Vals like a normal Authorized Record pick
                            strArr = FnChkRtnDS(objTTDepr.FnXMLToDS(strArr(1), ""), XMLstr, strOPRTN)
                        End If

                    ElseIf strOPRTN = "H" Then

                        ' The control tables are copied before any rebuild of dsOM, so they can be
                        ' reattached to the new dataset.
                        dtAuthControlDef = dsOM.Tables("TBLCONTROLDEF").Copy
                        dtAuthOMTask = dsOM.Tables("TBLOMTASK").Copy
                        dtAuthControl = dsOM.Tables("TBLCONTROL").Copy
                        If strArr(0) = "-1" Then
                            dsTmp = objTTDepr.FnXMLToDS(strArr(1), "")
                            dtTmpTabl = dsTmp.Tables(0).Copy
                            dtTmpTabl.TableName = strTName
                            dsOM = New DataSet
                            dsOM.Tables.Add(dtTmpTabl)
                            dsOM.Tables.Add(dtAuthControlDef)
                            dsOM.Tables.Add(dtAuthOMTask)
                            dsOM.Tables.Add(dtAuthControl)
                            dsOM.DataSetName = "DETAIL"
                            dsTmp.Tables.Remove("table")
                            dsTmp.Tables(0).TableName = "ITEMDET"
                            dsOM.Tables("TBLCONTROL").Rows(0).Item("GrdActDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsTmp)
                            ' Setting Operational Branch so that it can be used 
                            ' in all other Operational Function it w'll call
                            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID")
                            If strArr(0) = "-1" Then
                                Dim dsTempRec As New DataSet
                                ' If Record successfully fetched then Obtain and change the value
                                strTmpArr = objDAL.Func_BRS_sBRSRecdStat(strUnqID, dsOM.Tables("BRS_tBillsReceivDet").Rows(0).Item("BrID"), dsOM.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRDID"))
                                If strTmpArr(0) <> "0" Then
                                    dsTempRec = objTTDepr.FnXMLToDS(strTmpArr(1), "")
                                    If dsTempRec.Tables.Count > 0 Then
                                        If dsTempRec.Tables(0).Rows.Count > 0 Then
                                            objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsTempRec.Tables(0).Rows(0).Item("SendToEdit"))
                                            objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsTempRec.Tables(0).Rows(0).Item("LstModBy"))
                                            objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsTempRec.Tables(0).Rows(0).Item("LstModDt"))
                                        End If
                                    End If
                                End If
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, OprBrID, "N", "N")
                                strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            End If
                        End If
                    End If
                Else
                    ' Empty key: there is nothing to load. The incoming message stays in strArr(1)
                    ' until the V017 message rebuilds it from dsOM.
                    strArr(0) = "0"
                    strArr(1) = XMLstr
                End If
                If strArr(0) <> "-1" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", _
                    objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                    strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
                Return strArr
            Catch Exp As Exception
                Throw
            End Try
        End Function
#End Region

        Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
            ' Unpacks a stored screen. The first row and column of DS hold the XML of a complete
            ' screen dataset, which is parsed and becomes dsOM. The current screen's HDU_PK_ID is
            ' written into it, so a later save updates the same draft or queue entry. For "U" and
            ' "M" the record status is reset to "N"/"N"; a DS with no tables or rows leaves
            ' strArr(0) as Nothing, which callers treat as not found.
            Try
                Dim strArr(2) As String
                Dim dsTemp As New DataSet
                Dim strKeyID As String
                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

                ' Get the Current HDU_KEY_ID
                strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                If DS.Tables.Count > 0 Then
                    If DS.Tables(0).Rows.Count > 0 Then
                        ' The cell is read as a string; for a draft, it is the dataset XML saved
                        ' by FnSetDraft.
                        Dim strXmlVal As String = DS.Tables(0).Rows(0).Item(0)
                        DS = New DataSet
                        ' Get the DS with all entries of the Detail Grid
                        DS = objTTDepr.FnXMLToDS(strXmlVal, "")
                        If DS.Tables.Count > 0 Then
                            If DS.Tables(0).Rows.Count > 0 Then
                                dsOM = New DataSet()
                                ' Retain Original Values
                                dsOM = DS.Copy
                                ' Set the key filds
                                dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strKeyID
                                strArr(0) = "-1"

                                If Oprtn = "U" Or Oprtn = "M" Then
                                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, OprBrID, "N", "N")
                                End If
                            Else
                                strArr(0) = "0"
                            End If
                        Else
                            strArr(0) = "0"

                        End If
                    End If
                End If
                ' The reply is built from dsOM whether or not unpacking succeeded, so on failure
                ' it holds the screen data parsed at the start.
                strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                Return strArr
            Catch Exp As Exception
                Throw
            End Try
        End Function

    End Class
End Namespace
