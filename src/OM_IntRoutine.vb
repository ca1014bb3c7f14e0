' Handles one screen's requests for interest, charge, payout, standing-instruction and accrual
' routines. Each public method parses the incoming XML into the shared ColnEntVar collection and a
' DataSet, then reads header values such as user, menu and log date from it. User, menu and log
' date are joined into strUnqID, which keys the connection and transaction that objTxn opens,
' commits or rolls back, and closes. FnExecute does the real work: it picks a routine object by
' CalcType, resets the transaction ID around the run when asked, and commits or rolls back on the
' routine's status. Every field is overwritten by each call, so one instance carries one request's
' state at a time.
Imports THEMEPROCBS
Imports THEMEPROCBSFRW
Imports THEMEPROCBSFRW.FRW
Imports THEMEPROCBS.THEMEPROCBSGEN

Public Class OM_IntRoutine

    Private _ScrXmlCaption As String
    ''' <summary>
    ''' Passed to FuncGetXMLString by every parsing method except FnExecute, so it must be set
    ''' before those calls.
    ''' </summary>
    Private _ScrXmlSchema As String

    ''' <summary>
    ''' Filled while parsing, then appended to in FnExecute and serialized into the XML the methods
    ''' return.
    ''' </summary>
    Private StrErrMsg As String
    ''' <summary>
    ''' Built as user ID + menu ID + log date; for example "U1", "M5" and "L9" give "U1M5L9".
    ''' Requests with the same three values share one connection and transaction key in objTxn.
    ''' </summary>
    Private strUnqID As String
    Private strScrID As String
    Private strUsrID As String
    Private strOPRTN As String
    Private strMnuID As String
    Private strLogDt As String
    Private strLang As String
    Private StrBusnsDt As String
    Private strConn As String
    ''' <summary>
    ''' Holds the TxnID column from the request; "Y" makes FnExecute re-initialize the transaction
    ''' ID before and after the routine.
    ''' </summary>
    Private strCHKBx As String
    Private dsOM As DataSet
    ''' <summary>
    ''' Filled by FuncGetXMLString, read through FnRtnEntColValue, and handed back to
    ''' FuncSetXMLString to rebuild the reply.
    ''' </summary>
    Private ColnEntVar() As Collection
    Private objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objXMLMsg As New THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage
    Private ObjTHEMEPROCBS As New DAL_THEMEPROCBS.clsTHEMEPROCBS
    Private objBConfg As New FRW.CBS_Config.CBS_Config
    Private objBSyGen As New THEMEPROCBSGEN.clsTHEMEPROCBSGEN
    Private ObjDAL As New DAL_IntRoutines
    Private objTTDepr As New FRW.TTDeveloper.StrManip
    Private ObjIntRoutine As New clsIRC_IntRoutine
    Private ObjInstLdgr As New clsInstLdgrPosting
    Private objyrend As New clsYrEndRoutine
    Private objpay As New clsDALPayOuts
    Private OBJsI As New ClsDALSISettings
    Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
    Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property
    ''' <summary>
    ''' Opens a connection under strUnqID and closes it before returning the three-element arrMsg.
    ''' </summary>
    Function FnFetchFrmDB(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()
        Try
            ' Bounds of 0 to 2 give three slots, the same shape the other methods return.
            Dim arrMsg(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, _ScrXmlSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            ' The connection must exist under this key before any objTxn call that uses it.
            strUnqID = strUsrID + strMnuID + strLogDt
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)


            Select Case strOPRTN
                Case "N"

                Case "V"

                Case "U", "M"

                Case "H"

                Case "G"

            End Select
            objTxn.FuncCloseConnection(strUnqID)
            Return arrMsg
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Reads the header values and then hands the same XML to FnExecute, which parses it again and
    ''' opens its own connection and transaction.
    ''' </summary>
    Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim arrMsg(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, _ScrXmlSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            arrMsg = FnExecute(XMLStr)
            Return arrMsg

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection and transaction, commits only when arrMsg(0) is "-1" and otherwise rolls
    ''' back. It returns arrTemp with "-1" or "0" in slot 0 and arrMsg(1) copied into slot 1.
    ''' </summary>
    Function FnDeleteFrmDB(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()
        Try
            Dim arrMsg(2) As String
            Dim arrTemp(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, _ScrXmlSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strConn = objBConfg.GetCnStr
            '-- generate the unique transaction id
            strUnqID = strUsrID + strMnuID + strLogDt
            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' Read-uncommitted isolation lets this transaction read rows that other sessions have
            ' not yet committed.
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadUncommitted)
            If arrMsg(0) = "-1" Then
                If arrMsg(0) = "-1" Then
                    objTxn.FuncCommitTransaction(strUnqID)
                    arrTemp(0) = "-1"
                Else
                    objTxn.FuncRollbackTransaction(strUnqID)
                    arrTemp(0) = "0"
                End If
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                arrTemp(0) = "0"
            End If
            arrTemp(1) = arrMsg(1)
            objTxn.FuncCloseConnection(strUnqID)
            Return arrTemp
        Catch
            ' Rolls back and closes before rethrowing, so the key is released even when a step
            ' fails.
            objTxn.FuncRollbackTransaction(strUnqID)
            objTxn.FuncCloseConnection(strUnqID)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Only parses the XML into the shared fields.
    ''' </summary>
    Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, ByVal allowoverride As Boolean) As String()
        Try
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, _ScrXmlSchema)

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Starts from a new DataSet so that parsing fills an empty one. It then defaults both dates on
    ''' the screen's control row to the business date.
    ''' </summary>
    Function FnInitPage(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()
        Try
            Dim strBusDt As String
            Dim arrMsg(2) As String
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, _ScrXmlSchema)
            strBusDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' Needs a TBLCONTROL table with at least one row; otherwise the exception is rethrown
            ' to the caller.
            dsOM.Tables("TBLCONTROL").Rows(0)("CalcToDt") = strBusDt
            dsOM.Tables("TBLCONTROL").Rows(0)("ValueDt") = strBusDt
            arrMsg(0) = "-1"
            ' Slot 0 reports success as "-1" and slot 1 carries the updated screen XML.
            arrMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return arrMsg
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Runs the selected calculation inside one connection, then returns the status in slot 0 and
    ''' the reply XML in slot 1.
    ''' </summary>
    Function FnExecute(ByVal StrXML As String) As String()
        Try

            Dim arrTemp(2) As String
            Dim dsTemp As New DataSet
            Dim dsOMTemp As New DataSet
            Dim dsAcctDet As New DataSet
            Dim STRexpocolm As String
            Dim STRexpoctrl As String
            Dim strTxnOprtn As String
            Dim strAcctID As String
            Dim strproductid As String
            Dim strbranchid As String
            Dim strCalcType As String
            Dim strCalcToDt As String
            Dim strValueDt As String
            Dim strcalctyp As String
            Dim strAcctsgetsp As String
            Dim stramtgetsp As String
            Dim strdaysgetsp As String
            Dim arrrefmsg(2) As String

            ' Parses into the local dsTemp without a schema, leaving dsOM untouched.
            objXMLMsg.FuncGetXMLString(StrXML, ColnEntVar, dsTemp, StrErrMsg)
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrBusnsDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' All seven values come from the first row of the first table. A DBNull in any of
            ' these columns fails the conversion to String and goes to the Catch.
            strCalcType = dsTemp.Tables(0).Rows(0).Item("CalcType")
            strbranchid = dsTemp.Tables(0).Rows(0).Item("BrID")
            strproductid = dsTemp.Tables(0).Rows(0).Item("PrdID")
            strAcctID = dsTemp.Tables(0).Rows(0).Item("AcctID")
            strCalcToDt = dsTemp.Tables(0).Rows(0).Item("CalcToDt")
            strValueDt = dsTemp.Tables(0).Rows(0).Item("ValueDt")
            strCHKBx = dsTemp.Tables(0).Rows(0).Item("TxnID")

            strConn = objBConfg.GetCnStr
            strUnqID = strUsrID + strMnuID + strLogDt
            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' Compares case-sensitively, unlike the UCase tests below. "AProposal" runs with no
            ' transaction, but "APROPOSAL" opens one and still reaches the accrual-proposal
            ' branch.
            If strCalcType <> "AProposal" And strCalcType <> "Areversal" And strCalcType <> "ODProposal" Then 'proposal and reversal should run online
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadUncommitted)
            End If

            ' Re-initialization runs with "N" before the routine and with "Y" after it.
            If strCHKBx.ToString() = "Y" Then
                strTxnOprtn = "N"
                arrrefmsg = ObjDAL.FnFAS_sReInitializeTXNID(strUnqID, strbranchid, strCalcToDt, strTxnOprtn)
            End If
            ' UCase makes the matching case-insensitive. The first matching branch wins, and
            ' unmatched types fall through to the ID-presence checks at the end.
            If UCase(strCalcType) = "CAPITALISE" Or UCase(strCalcType) = "REVERSAL" Then
                arrTemp = ObjIntRoutine.FnCapitaliseRoutine(strUnqID, strCalcType, strproductid, strCalcToDt, strValueDt, strCalcToDt, strUsrID, strbranchid, strAcctID)

            ElseIf UCase(strCalcType) = "PAYOUT" Then
                ' Payouts and standing instructions are always called with the currency code
                ' "INR".
                arrTemp = objpay.FnReturnBOXML(strUnqID, strCalcToDt, strbranchid, "INR", strUsrID, strLang)
            ElseIf UCase(strCalcType) = "SI" Then
                arrTemp = OBJsI.FnReturnBOXML(strUnqID, strCalcToDt, strbranchid, "INR", strUsrID, strLang)
                ' Forces success, so the commit path runs whatever the SI routine reported in slot
                ' 0.
                arrTemp(0) = "-1"

            ElseIf (UCase(strCalcType) = "CHRGCAPZ") Then
                ' CHRGCAPZ and CHRGVRDCAPZ share the accounts procedure and calc type code "27".
                ' They differ in the amount procedure, and only CHRGCAPZ has a days procedure.
                strAcctsgetsp = "CHRG_SGetDDCAccts"
                stramtgetsp = "CHRG_sGetDDCColnAmt"
                strdaysgetsp = "CHRG_sGetDDCDays"
                strcalctyp = "27"
                arrTemp = ObjIntRoutine.FnChrgRoutine(strUnqID, strbranchid, strproductid, strCalcToDt, strUsrID, strCalcType, strcalctyp, strAcctsgetsp, stramtgetsp, STRexpocolm, STRexpoctrl, strdaysgetsp)
            ElseIf (UCase(strCalcType) = "CHRGVRDCAPZ") Then
                strAcctsgetsp = "CHRG_SGetDDCAccts"
                stramtgetsp = "CHRG_sGetDDCVRDAmt"
                strdaysgetsp = ""
                strcalctyp = "27"
                arrTemp = ObjIntRoutine.FnChrgRoutine(strUnqID, strbranchid, strproductid, strCalcToDt, strUsrID, strCalcType, strcalctyp, strAcctsgetsp, stramtgetsp, STRexpocolm, STRexpoctrl, strdaysgetsp)

            ElseIf (UCase(strCalcType) = "REPORTS") Then
                arrTemp = ObjIntRoutine.FnIntRoutine(strUnqID, strCalcType, strbranchid, strproductid, strCalcToDt, strValueDt, strCalcToDt, strUsrID)
            ElseIf (UCase(strCalcType) = "AREVERSAL") Then
                arrTemp = objyrend.FnAccruEODTask(strUnqID, strbranchid, strCalcToDt, strUsrID, "AccruReversal")
            ElseIf (UCase(strCalcType) = "APROPOSAL") Then
                arrTemp = objyrend.FnAccruEODTask(strUnqID, strbranchid, strCalcToDt, strUsrID, "AccruProposal")
            ElseIf (UCase(strCalcType) = "ODPROPOSAL") Then
                arrTemp = objyrend.FnAccruEODTask(strUnqID, strbranchid, strCalcToDt, strUsrID, "ODProposal")

            ElseIf strbranchid <> "" And strproductid <> "" And strAcctID <> "" Then
                arrTemp = ObjIntRoutine.FnIntRoutine(strUnqID, strCalcType, strbranchid, strproductid, strAcctID, strCalcToDt, strValueDt, strCalcToDt, strUsrID)
            ElseIf strbranchid <> "" And strproductid <> "" Then
                arrTemp = ObjIntRoutine.FnIntRoutine(strUnqID, strCalcType, strbranchid, strproductid, strCalcToDt, strValueDt, strCalcToDt, strUsrID)
            ElseIf strproductid <> "" Then
                arrTemp = ObjIntRoutine.FnIntRoutine(strUnqID, strCalcType, strproductid, strCalcToDt, strValueDt, strCalcToDt, strUsrID)
            End If

            If strCHKBx.ToString() = "Y" Then
                strTxnOprtn = "Y"
                arrrefmsg = ObjDAL.FnFAS_sReInitializeTXNID(strUnqID, strbranchid, strCalcToDt, strTxnOprtn)

            End If

            ' Only "-1" counts as success: message P020 is appended and the work committed.
            ' Otherwise arrTemp(1) is used as the message code, and its text is looked up for
            ' strLang.
            If (arrTemp(0) = "-1") Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objTTDepr.FNReadResource("P020", strLang, "MSG"))
                objTxn.FuncCommitTransaction(strUnqID)
            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, arrTemp(1), "Error", objTTDepr.FNReadResource(arrTemp(1), strLang, "MSG"))
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            ' Slot 1 is replaced by the reply XML, while slot 0 keeps the routine's status.
            arrTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsTemp, StrErrMsg)
            objTxn.FuncCloseConnection(strUnqID)
            Return arrTemp
        Catch
            ' Rolls back and closes under strUnqID before rethrowing.
            objTxn.FuncRollbackTransaction(strUnqID)
            objTxn.FuncCloseConnection(strUnqID)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds two parallel collections, values and matching parameter names, and returns the
    ''' resulting DataSet as XML. It also replaces dsOM with that DataSet.
    ''' </summary>
    Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String) As String
        Try
            Dim ColVarListData As Collection
            Dim ColVarListCodition As Collection

            ColVarListData = New Collection
            ColVarListCodition = New Collection
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, ScrXmlSchema)
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strUnqID = strUsrID + strMnuID + strLogDt
            ' Add with no key or position appends, so the menu ID pairs with "p_MnuID" and the
            ' branch ID with "p_BrID". The two orders must stay aligned.
            ColVarListData.Add(objBSyGen.FnRtnEntColValue(ColnEntVar, "EVMNUID"), Nothing, Nothing, Nothing)
            ColVarListData.Add(objBSyGen.FnRtnEntColValue(ColnEntVar, "EVBRID"), Nothing, Nothing, Nothing)
            ColVarListCodition.Add("p_MnuID", Nothing, Nothing, Nothing)
            ColVarListCodition.Add("p_BrID", Nothing, Nothing, Nothing)
            ' FuncInitComp is called on ObjTHEMEPROCBS before its list query runs.
            ObjTHEMEPROCBS.FuncInitComp()
            dsOM = ObjTHEMEPROCBS.FnRtnListItem(strUnqID, purpose, ColVarListData, ColVarListCodition)
            Return objTTDepr.FnDSToXML(dsOM)
        Catch
            Throw
        End Try
    End Function

End Class
