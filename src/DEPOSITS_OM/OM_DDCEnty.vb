' Handles one data-entry screen for the DEP_tDDCEntity record. Each request arrives as XML, and
' each reply is a string array whose slot 0 is "-1" for success or "0" for failure and whose slot
' 1 is the screen XML rebuilt with any messages. Public entry points parse the XML into dsOM and
' ColnEntVar, open a connection under a key built from user, menu and date, and route on the
' operation tag to private workers. The save paths also begin a ReadCommitted transaction, and the
' workers commit or roll it back themselves. All methods share instance fields, so calls on one
' instance must not overlap, and workers depend on fields that their caller has already set.
Imports System.Data
Imports System.Resources

Imports TTDataAccess.FRW.TTDataAccess

Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBSFRW.FRW.TTSeqCreator
Imports THEMEPROCBSFRW.FRW.CBS_Config
Imports THEMEPROCBSFRW.FRW.TTUnAuthorized
Imports THEMEPROCBSFRW.FRW.TTDraft
Imports THEMEPROCBS
Imports THEMEPROCBS.DAL_THEMEPROCBS
Imports THEMEPROCBS.THEMEPROCBSGEN
Imports THEMEPROCBS.DEPOSITS_DAL
Imports THEMEPROCBS.DEPOSITS_BL

Namespace DEPOSITS_OM

Public Class OM_DDCEnty

    ''' <summary>
    ''' dsOM is the working screen dataset shared by every method. Most methods refill it from their
    ''' XML argument. Some replace it with a freshly built DETAIL set or with a stored copy, and
    ''' that copy is what goes back to the screen.
    ''' </summary>
    Private dsOM, dsRes, dsAdds As DataSet

    ''' <summary>
    ''' ColnEntVar holds the entity variables (ev* values) filled by FuncGetXMLString and read
    ''' through FnRtnEntColValue. FnFetchDDCDetl and FnChkRtnDS overwrite some of them before the
    ''' reply is serialized.
    ''' </summary>
    Private ColnEntVar() As Collection
    ''' <summary>
    ''' strTxnFlg starts as "N" and becomes "Y" once a connection has been opened. The catch blocks
    ''' check it before rolling back or closing. Nothing in this class sets it back to "N".
    ''' </summary>
    Private strLang, StrMsgParam, strCusID, strDDCNo, strTxnFlg As String
    Private strKeyID As String
    ''' <summary>
    ''' strScrMVal is the record key "BrID|DDCNo"; for example, BrID "01" and DDCNo "500" give
    ''' "01|500". It is rebuilt by each worker before any queue or draft call that passes it.
    ''' </summary>
    Private strScrMVal, strConn, StrErrMsg, XMLSchema, ScrCaptnSchema As String
    ''' <summary>
    ''' strUnqID is the key under which the connection and transaction are opened. Every later data
    ''' call, commit, rollback and close receives this same key.
    ''' </summary>
    Private strScrID, strUsrID, strOPRTN, strMnuID, OprBrID, strLogDt, strUnqID As String
    ''' <summary>
    ''' _ParentMnuId is only read by FnSetUnAuthorize, where a non-blank value also queues an entry
    ''' under the parent menu.
    ''' </summary>
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
    ''' <summary>
    ''' stroprbrid is set by FnFetchDDCDetl and FnFetchHDU before they call FnChkRtnDS. FnChkRtnDS
    ''' reads it, so that call order matters.
    ''' </summary>
    Private stroprbrid As String

    Private objAdds As New DAL_Address
    Private objBSyGen As New clsTHEMEPROCBSGEN
    Private objDALBSy As New clsTHEMEPROCBS
    Private objBL As New BL_DDCEnty
    Private objDAL As New DAL_DDCEnty
    ''' <summary>
    ''' objTxn owns the connections and transactions, each one addressed by the strUnqID key.
    ''' </summary>
    Private objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objXMLMsg As New clsXMLMessage
    Private objBConfg As New CBS_Config
    ''' <summary>
    ''' objseq is the sequence source behind FnGenID, which gives a provisional number, and FnSetID,
    ''' which confirms it when the record is saved.
    ''' </summary>
    Private objseq As New DAComCon_SeqCreator
    ''' <summary>
    ''' objUnAuth is the pending-approval store. FnInsUpdDDCEnty and FnSetUnAuthorize write to it,
    ''' FnFetchDDCDetl and FnFetchHDU read it, and FnApprove and FnReject settle it.
    ''' </summary>
    Private objUnAuth As New TTUnAuthorized
    Private objTTDepr As New StrManip
    Private objDrafts As New DAL_Draft

    Public Sub New()
        ' Marks that no connection is open yet, so a catch block that runs before
        ' FuncCreateConnection neither rolls back nor closes.
        strTxnFlg = "N"
    End Sub

    ''' <summary>
    ''' This schema is handed to every FuncGetXMLString call and copied into objBL and objDAL. It
    ''' must be set before any public method is called.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal value As String)
            XMLSchema = value
        End Set
    End Property

    ''' <summary>
    ''' The caption schema is used by FnReadCaption to put the field's screen caption into
    ''' validation and process messages.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return ScrCaptnSchema
        End Get
        Set(ByVal value As String)
            ScrCaptnSchema = value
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

    ''' <summary>
    ''' The parent menu id makes FnSetUnAuthorize also create a queue entry under that menu, holding
    ''' ParentXML, when none exists yet.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property

    ''' <summary>
    ''' ParentXML is the payload stored with the parent-menu queue entry that FnSetUnAuthorize
    ''' inserts.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property

    ''' <summary>
    ''' Serves read-only requests. It opens a connection but no transaction. For tag "N" it
    ''' validates the key and assigns a provisional number, and for "V", "M", "H", "G" and "U" it
    ''' delegates to FnView. Any other tag returns the array with all three slots unset.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String,
                                 Optional ByVal blnAllowOverride As String = "false") As String()
        Try
            Dim strRes(2) As String

            ' Fills dsOM, ColnEntVar and StrErrMsg from the request. All the ev* reads below
            ' depend on this step.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            ' Unlike FnSetToDB and FnDeleteFrmDB, this method takes the date part of the key from
            ' evDateTime rather than evLogDt.
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            ' Key example: user "U1", menu "M5" and date "T9" give "U1M5T9".
            strUnqID = strUsrID & strMnuID & strLogDt

            strConn = objBConfg.GetCnStr
            ' The flag is raised only after this call, so a failure here is rethrown without a
            ' close.
            objTxn.FuncCreateConnection(strUnqID, strConn)

            strTxnFlg = "Y"
            Select Case strOPRTN
                Case "N"
                    objBL.ScrXmlSchema = XMLSchema
                    objBL.ScrXmlCaption = ScrCaptnSchema
                    strRes = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    ' On a successful key check, the validator's returned XML replaces dsOM, and
                    ' the new number is written into that copy.
                    If strRes(0) = "-1" Then
                        objXMLMsg.FuncGetXMLString(strRes(1), ColnEntVar, dsOM, StrErrMsg)
                        ' FnGenID draws the next "DDC" value for the row's branch. The number is
                        ' only provisional: FnInsUpdDDCEnty passes it through FnSetID at save time
                        ' and reports the change if the sequence has moved on.
                        dsOM.Tables("DEP_tDDCEntity").Rows(0)("DDCNo") = FnGenID(strUnqID,
                                                                                 "DDC",
                                                                                 dsOM.Tables("DEP_tDDCEntity").Rows(0)("BrID"))
                        strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                ' Both case groups lead to FnView, which splits them again: "V" and "M" read the
                ' main table, while "H", "G" and "U" go through FnFetchHDU.
                Case "V", "M", "H"
                    strRes = FnView(strUnqID, XMLStr)
                Case "G", "U"
                    strRes = FnView(strUnqID, XMLStr)
            End Select

            objTxn.FuncCloseConnection(strUnqID)
            Return strRes
        Catch ex As Exception
            ' Rethrows after closing, but only if a connection was recorded as open.
            If strTxnFlg = "Y" Then
                objTxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Serves save requests inside one ReadCommitted transaction. Confirm-type tags go to
    ''' FnConfirm, and "NF" and "GF" go to FnSetDraft. Those workers issue the commit or rollback.
    ''' For any other tag neither happens here, and the unset array is returned.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strRes(2) As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            ' The date part of the key comes from evLogDt, not evDateTime.
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strUnqID = strUsrID & strMnuID & strLogDt

            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' The transaction must be begun before the flag is raised and before any worker runs,
            ' because every worker ends by committing or rolling back under strUnqID.
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"

            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    strRes = FnConfirm(strUnqID, XMLStr, AllowOverride)
                Case "NF", "GF"
                    strRes = FnSetDraft(strUnqID, XMLStr)
            End Select

            objTxn.FuncCloseConnection(strUnqID)
            Return strRes
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Validates the key and then passes the request XML to FnsDEPUpdDDCEnty with override set to
    ''' False, all in its own transaction. Slot 0 is normalized to "-1" or "0", and slot 1 carries
    ''' the message text from whichever step ran last.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As String = "false") As String()
        Try
            Dim strRes(2), strRes1(2) As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

            strConn = objBConfg.GetCnStr
            strUnqID = strUsrID & strMnuID & strLogDt
            objTxn.FuncCreateConnection(strUnqID, strConn)
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"

            objBL.ScrXmlSchema = XMLSchema
            objBL.ScrXmlCaption = ScrCaptnSchema
            ' A key-check failure skips the data call entirely and rolls back.
            strRes = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)

            If strRes(0) = "-1" Then

                objDAL.ScrXmlSchema = XMLSchema
                ' The request XML goes to the data layer unchanged. The key validation above is
                ' its only guard.
                strRes = objDAL.FnsDEPUpdDDCEnty(strUnqID, XMLStr, False)

                ' Commit happens only when the data call itself reports "-1". Any other reply is
                ' rolled back.
                If strRes(0) = "-1" Then
                    objTxn.FuncCommitTransaction(strUnqID)
                    strRes1(0) = "-1"
                Else
                    objTxn.FuncRollbackTransaction(strUnqID)
                    strRes1(0) = "0"
                End If
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                strRes1(0) = "0"
            End If
            ' Slot 1 is the raw slot 1 of the last reply, not a rebuilt screen XML.
            strRes1(1) = strRes(1)

            Return strRes1

        Catch ex As Exception
            ' On an exception, the transaction is rolled back before the error is rethrown. The
            ' Finally block then closes the connection again.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
                objTxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Reacts to screen events. Only a TextChanged on TXTCusID does any work. Every other control
    ''' or event opens and closes a connection and returns the screen XML unchanged with status
    ''' "-1".
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal blnAllowOverride As String = "false") As String()
        Try
            Dim strBrID, strMsg1, strCusExists, strMsg As String
            Dim strRes(2), strResAdds(2) As String
            Dim strResCorp(2) As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            ' Status starts as success, so events that are not handled still report "-1".
            strRes(0) = "-1"

            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strUnqID = strUsrID & strMnuID & strLogDt

            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' Both the control name and the event name must match exactly, since the comparison is
            ' case-sensitive string equality.
            If Ctrl = "TXTCusID" And EventName = "TextChanged" Then

                strTxnFlg = "Y"
                strBrID = dsOM.Tables("DEP_tDDCEntity").Rows(0)("BrID")
                strCusID = dsOM.Tables("DEP_tDDCEntity").Rows(0)("CusID")

                ' First check: FnChkCusID returns "0" when the customer is not accepted for this
                ' branch. In that case the reply is message V002 with status "0".
                strCusExists = objDAL.FnChkCusID(strUnqID,
                                                 dsOM.Tables("DEP_tDDCEntity").Rows(0)("BrID"),
                                                 dsOM.Tables("DEP_tDDCEntity").Rows(0)("CusID"))
                ' Returns early. The Finally block still closes the connection.
                If strCusExists = "0" Then

                    StrMsgParam = clsXMLMessage.FnReadCaption(ScrCaptnSchema, "DEP_tDDCEntity", "CusID")
                    StrMsgParam = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, objTTDepr.FNReadResource("V002", strLang, "MSG"))

                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", StrMsgParam)

                    strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    strRes(0) = "0"
                    Return strRes
                End If

                ' Second check: a "1" from FnchkCustomer rejects the customer with message V023.
                ' The fourth argument is passed empty.
                strResCorp = objDAL.FnchkCustomer(strUnqID, strBrID, strCusID, "")

                If strResCorp(0) = "1" Then
                    StrMsgParam = clsXMLMessage.FnReadCaption(ScrCaptnSchema, "DEP_tDDCEntity", "CusID")
                    strMsg = objTTDepr.FNReadResource("V023", strLang, "MSG")
                    strMsg1 = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strMsg)

                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strMsg1)

                    strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    strRes(0) = "0"
                    Return strRes
                End If

                ' The customer lookup replaces strRes, so on success slot 0 stays "-1" from this
                ' reply, and slot 1 is overwritten at the end.
                strRes = objDAL.FnSelFrmCustmr(strUnqID, strBrID, strCusID)
                If strRes(0) = "-1" Then

                    dsRes = objTTDepr.FnXMLToDS(strRes(1))

                    ' A null DDCLName is stored as an empty string, so the screen field is always
                    ' assigned.
                    If dsRes.Tables(0).Rows(0).IsNull("DDCLName") Then
                        dsOM.Tables("DEP_tDDCEntity").Rows(0)("DDCLName") = ""
                    Else
                        dsOM.Tables("DEP_tDDCEntity").Rows(0)("DDCLName") = dsRes.Tables(0).Rows(0)("DDCLName")
                    End If

                    ' The customer's address list is fetched under purpose "CUS". If the fetch
                    ' fails, the name is still returned but without an address.
                    strResAdds = objAdds.FuncFetchAddDetail(strUnqID, strCusID, "CUS")
                    If strResAdds(0) = "-1" Then
                        dsAdds = New DataSet
                        dsAdds = objTTDepr.FnXMLToDS(strResAdds(1))
                        dsAdds.Tables(0).TableName = "ITEMDET"
                        dsAdds.DataSetName = "NewDataSet"
                        ' Setting Add to "Y" with the address XML in attribute form lets the
                        ' screen show the fetched address list.
                        dsOM.Tables("TBLCONTROL").Rows(0)("Add") = "Y"
                        dsOM.Tables("TBLCONTROL").Rows(0)("Address") = objTTDepr.FnXMLInAttrFrmt(dsAdds)
                    End If
                Else
                    ' A failed lookup reuses message V002, the same one as the first check.
                    strRes(0) = "0"
                    StrMsgParam = clsXMLMessage.FnReadCaption(ScrCaptnSchema, "DEP_tDDCEntity", "CusID")
                    StrMsgParam = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, objTTDepr.FNReadResource("V002", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", StrMsgParam)
                End If
                objTxn.FuncCloseConnection(strUnqID)
            End If

            ' Every path that is not an early return builds its reply here from dsOM and the
            ' accumulated StrErrMsg.
            strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strRes

        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Prefills a blank screen with the operating branch (as BrID and OpBrID) and the business
    ''' date, taken from the entity variables. It opens no connection and always reports "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal blnAllowOverride As String = "false") As String()
        Try
            Dim strRes(2) As String

            dsOM = New DataSet

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            ' The same evBrId value feeds both the entity BrID and the control OpBrID.
            dsOM.Tables("DEP_tDDCEntity").Rows(0)("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("TBLCONTROL").Rows(0)("OpBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("TBLCONTROL").Rows(0)("BusnsDate") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

            strRes(0) = "-1"
            strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            FnInitPage = strRes
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the list items for a given purpose as dataset XML. It passes the menu and branch as
    ''' named parameters and opens no connection through objTxn.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String) As String
        Try
            dsOM = New DataSet
            Dim clnParams, clnParamName As New Collection

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strUnqID = strUsrID & strMnuID & strLogDt

            ' Values and names are paired by position: the first value goes with p_MnuID and the
            ' second with p_BrID, so both Add sequences must stay in the same order.
            clnParams.Add(objBSyGen.FnRtnEntColValue(ColnEntVar, "EVMNUID"))
            clnParams.Add(objBSyGen.FnRtnEntColValue(ColnEntVar, "EVBRID"))

            clnParamName.Add("p_MnuID")
            clnParamName.Add("p_BrID")

            ' Initialises the generic data object before the list query.
            objDALBSy.FuncInitComp()
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, clnParams, clnParamName)

            Return objTTDepr.FnDSToXML(dsOM)

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Asks the sequence store for the next value of a purpose, optionally scoped to a branch. It
    ''' returns the Value column of the first row of the reply.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        Try
            Dim dsColl, dsVal As New DataSet

            dsColl = objTTDepr.FnXMLToDS(objseq.GetNextValue(strUniqueID, strPurpose, strBrID))

            ' If the reply has no table or no row, the function ends without assigning a result
            ' and returns Nothing.
            If dsColl.Tables.Count > 0 Then
                If dsColl.Tables(0).Rows.Count > 0 Then
                    FnGenID = dsColl.Tables(0).Rows(0)("Value")
                    Exit Function
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Offers the current number back to the sequence store. If the store reports it was changed,
    ''' the store's value is returned; otherwise the caller's value is kept.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        Try
            Dim dsColl, dsVal As New DataSet

            dsVal = objTTDepr.FnXMLToDS(objseq.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID))

            ' Example: the screen holds "500"; if the reply has Changed "1" and Value "501", the
            ' result is "501". If Changed is "0", "500" is returned.
            If dsVal.Tables(0).Rows(0)("Changed") <> "0" Then
                FnSetID = dsVal.Tables(0).Rows(0)("Value")
            Else
                FnSetID = strCurVal
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Second-level router for the read tags, working on the strOPRTN already set by FnFetchFrmDB.
    ''' Any tag not listed leaves every slot unset.
    ''' </summary>
    Private Function FnView(ByVal strUnqID As String, ByVal XMLStr As String) As String()
        Try
            Dim strRes(2) As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' "V" and "M" must pass the key check before the record is read. "G", "U" and "H" are
            ' looked up by the stored key id instead.
            Select Case strOPRTN
                Case "V", "M"
                    objBL.ScrXmlSchema = XMLSchema
                    objBL.ScrXmlCaption = ScrCaptnSchema
                    strRes = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If strRes(0) = "-1" Then
                        strRes = FnFetchDDCDetl(strUnqID, XMLStr)
                    End If
                Case "G", "U", "H"
                    strRes = FnFetchHDU(strUnqID, XMLStr)
            End Select
            Return strRes
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Runs record validation and then dispatches the confirm-type tags within the transaction
    ''' opened by FnSetToDB.
    ''' </summary>
    Private Function FnConfirm(ByVal strUnqID As String, ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strRes(2) As String

            objBL.ScrXmlSchema = XMLSchema
            objBL.ScrXmlCaption = ScrCaptnSchema
            strRes = objBL.FnRecordValdtion(strUnqID, XMLStr)

            ' A validation reply of "0" is returned as it stands, and no commit or rollback is
            ' issued here.
            If strRes(0) <> "0" Then
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                    strRes = FnInsUpdDDCEnty(strUnqID, XMLStr, AllowOverride)
                ElseIf strOPRTN = "A" Then
                    strRes = FnApprove(strUnqID, XMLStr, AllowOverride)
                ElseIf strOPRTN = "R" Then
                    strRes = FnReject(strUnqID, XMLStr, AllowOverride)
                End If
            End If
            Return strRes
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Inserts or updates the entity row, confirms the sequence number for new records, queues the
    ''' record for approval when required, and commits or rolls back. Slot 1 is always rebuilt from
    ''' dsOM, so the screen sees any renumbering.
    ''' </summary>
    Private Function FnInsUpdDDCEnty(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strNewID, strDALMVal As String
            Dim dsOM_2, dsOM_Addrs As New DataSet
            Dim strRes(2), strRes1(2), strRes2(2) As String

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")

            ' Only the insert tags confirm the number. "MC" keeps the DDCNo the screen sent.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then

                strNewID = dsOM.Tables("DEP_tDDCEntity").Rows(0)("DDCNo")
                ' FnSetID may return a different number than the one FnGenID gave when the screen
                ' opened.
                strNewID = FnSetID(strUnqID,
                                   strNewID,
                                   "DDC",
                                   dsOM.Tables("DEP_tDDCEntity").Rows(0)("BrID"))
                ' When the number changed, the row is updated and message P010 reports the new
                ' number, so the user learns which number was actually saved.
                If dsOM.Tables("DEP_tDDCEntity").Rows(0)("DDCNo") <> strNewID Then
                    dsOM.Tables("DEP_tDDCEntity").Rows(0)("DDCNo") = strNewID
                    StrMsgParam = clsXMLMessage.FnReadCaption(ScrCaptnSchema, "DEP_tDDCEntity", "DDCNo")
                    ' The caption is passed twice, joined by "|", to fill the parameter slots of
                    ' the P010 text.
                    StrMsgParam = clsXMLMessage.FnAssgnMsgParam(StrMsgParam & "|" & StrMsgParam, objTTDepr.FNReadResource("P010", strLang, "MSG"))

                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", StrMsgParam & " : " & strNewID)
                End If
            End If

            ' The key is built after any renumbering, so the queue entry and draft handling use
            ' the final number.
            strScrMVal = dsOM.Tables("DEP_tDDCEntity").Rows(0)("BrID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("DEP_tDDCEntity").Rows(0)("DDCNo")
            ' HDU_PK_ID identifies the draft that a "GC" save must delete afterwards.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            ' The copy sent to the data layer drops both control tables. FnAssignToDS stamps audit
            ' columns onto the first table of this copy.
            dsOM_2 = dsOM.Copy
            dsOM_2.Tables.Remove("TBLCONTROL")
            dsOM_2.Tables.Remove("TBLCONTROLDEF")

            dsOM_Addrs = dsOM.Copy
            dsOM_Addrs.Tables.Remove("DEP_tDDCEntity")
            dsOM_Addrs.Tables.Remove("TBLCONTROLDEF")

            ' The columns stamped depend on whether the menu needs approval. A "0" from FnChkApprv
            ' writes the row as auto-approved; any other reply writes it as pending and marks
            ' SENDTOEDIT "Y".
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strRes2 = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strRes2(0) = "0" Then
                    FnAssignToDS(dsOM_2, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsOM_2, "LSTAPPRVDDT", strLogDt)
                    FnAssignToDS(dsOM_2, "APPROVE", "Y")
                    FnAssignToDS(dsOM_2, "DELETED", "N")
                    FnAssignToDS(dsOM_2, "REJECT", "N")
                    FnAssignToDS(dsOM_2, "SENDTOEDIT", "N")
                Else
                    ' Empty values leave the new column null in every row, because FnAssignToDS
                    ' skips assignment for "".
                    FnAssignToDS(dsOM_2, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsOM_2, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsOM_2, "APPROVE", "N")
                    FnAssignToDS(dsOM_2, "DELETED", "N")
                    FnAssignToDS(dsOM_2, "REJECT", "")
                    FnAssignToDS(dsOM_2, "SENDTOEDIT", "Y")
                End If
                ' Creator and creation time are stamped on both insert paths, after the approval
                ' columns.
                FnAssignToDS(dsOM_2, "CRTDBY", strUsrID)
                FnAssignToDS(dsOM_2, "CRTDDT", strLogDt)

                ' The data layer's slot 1 becomes the running message text, and slot 2 is kept as
                ' strDALMVal.
                strRes = objDAL.FnsDEPInsDDCEnty(strUnqID,
                                                objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM_2, StrErrMsg),
                                                AllowOverride)
                StrErrMsg = strRes(1)
                strDALMVal = strRes(2)

                ' A successful "GC" insert removes the draft it came from. If the delete fails,
                ' Err007 is added, and its "0" status carries forward into the rollback below.
                If strOPRTN = "GC" And strRes(0) = "-1" Then
                    strRes = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                    If strRes(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err007", "Error", objTTDepr.FNReadResource("Err007", strLang, "MSG"))
                    Else
                        strRes(1) = StrErrMsg
                    End If
                End If

            ElseIf strOPRTN = "MC" Then
                ' "MC" stamps only modifier and time before updating the existing row.
                FnAssignToDS(dsOM_2, "LSTMODDT", strLogDt)
                FnAssignToDS(dsOM_2, "LSTMODBY", strUsrID)

                strRes = objDAL.FnsDEPUpdDDCEnty(strUnqID,
                                                objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM_2, StrErrMsg),
                                                AllowOverride)
                StrErrMsg = strRes(1)
                strDALMVal = strRes(2)
            End If

            If strRes(0) = "-1" Then
                StrErrMsg = strRes(1)
            End If
            ' After a successful write, FnChkApprv is asked a second time. Only a "-1" reply
            ' queues the full dsOM through FnSetUnAuthorize; any other reply is treated as success
            ' with nothing queued.
            If strRes(0) = "-1" Then
                strRes = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strRes(0) = "-1" Then
                    strRes = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, OprBrID, strLogDt, strUsrID)
                    If strRes(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err009", "Error", objTTDepr.FNReadResource("Err009", strLang, "MSG"))
                    End If
                Else
                    ' Forcing "-1" here lets records that need no approval be committed.
                    strRes(0) = "-1"
                End If
            End If

            ' A single commit covers the write, the draft delete and the queue entry, so any
            ' failed step undoes all of them.
            If strRes(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                strRes1(0) = "-1"
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                strRes1(0) = "0"
            End If
            ' The reply comes from dsOM, not dsOM_2, so the screen gets back its own tables,
            ' including the control tables.
            strRes1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strRes1
        Catch ex As Exception
            ' Exceptions roll back and close when a connection was opened, and the Finally block
            ' closes again.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
                objTxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Loads one record for "V" or "M". For "M" it first looks for a pending queued version of the
    ''' record and shows that instead when one is found. Otherwise it reads the main table, rebuilds
    ''' dsOM as a DETAIL set with address data, and maps the final status to a reply.
    ''' </summary>
    Private Function FnFetchDDCDetl(ByVal strUnqID As String, ByVal XMLstr As String, Optional ByVal blnAllowOverride As String = "false") As String()
        Try
            Dim strRes(2), strResCopy(2), strResStatus(2) As String
            Dim TblSelStatus, TblDependStatus As DataTable
            Dim DrSelStatus As DataRow
            Dim DsSelStatus, DsRecStatus As New DataSet
            Dim strOpBrID, strDDCNo, strCustID As String

            TblSelStatus = New DataTable("DEP_tDDCEntity")
            TblDependStatus = New DataTable("TBLCONTROL")
            Dim tblcontrolDef As New DataTable("TBLCONTROLDEF")

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            ' The incoming tables are copied so that TBLCONTROLDEF can be carried into the rebuilt
            ' set.
            TblSelStatus = dsOM.Tables("DEP_tDDCEntity").Copy
            TblDependStatus = dsOM.Tables("TBLCONTROL").Copy
            tblcontrolDef = dsOM.Tables("TBLCONTROLDEF").Copy

            ' Stored for FnChkRtnDS, which writes it into TBLCONTROL.OpBrID.
            stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strOpBrID = dsOM.Tables("DEP_tDDCEntity").Rows(0)("BrID")
            strDDCNo = dsOM.Tables("DEP_tDDCEntity").Rows(0)("DDCNo")
            strCustID = dsOM.Tables("DEP_tDDCEntity").Rows(0)("CusID")

            strScrMVal = dsOM.Tables("DEP_tDDCEntity").Rows(0)("BrID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("DEP_tDDCEntity").Rows(0)("DDCNo")

            ' The queue lookup uses the key "BrID|DDCNo" under the current menu and operating
            ' branch.
            If strOPRTN = "M" Then

                strScrMVal = strOpBrID + "|" + strDDCNo
                strResStatus = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, OprBrID)
                If strResStatus(0) = "-1" Then
                    ' A queued entry found here replaces dsOM with the stored copy. That reply's
                    ' status then decides whether the main table is read at all.
                    strResStatus = FnChkRtnDS(objTTDepr.FnXMLToDS(strResStatus(1)), XMLstr)
                End If
            End If

            ' The main table is read for every tag except "M", and for "M" only when the queue
            ' path produced a "0" status.
            If (strOPRTN = "M" And strResStatus(0) = "0") Or strOPRTN <> "M" Then

                ' FnsDEPSelDDCEnty receives the tag, the number and the branch; its reply XML
                ' holds the row in its first table.
                strResStatus = objDAL.FnsDEPSelDDCEnty(strUnqID, strOPRTN, strDDCNo, strOpBrID)

                If strResStatus(0) = "-1" Then
                    DsSelStatus = objTTDepr.FnXMLToDS(strResStatus(1))

                    TblSelStatus = New DataTable()
                    TblSelStatus = DsSelStatus.Tables(0).Copy

                    ' An empty DBrID column is added so that the rebuilt row carries that field.
                    TblSelStatus.Columns.Add("DBrID", Type.GetType("System.String"))
                    TblSelStatus.Rows(0)("DBrID") = ""
                    TblSelStatus.TableName = "DEP_tDDCEntity"

                    ' The customer id is read from the stored row rather than the screen's copy,
                    ' so the address belongs to the saved record.
                    strCustID = TblSelStatus.Rows(0)("CusID")
                    strResStatus = objAdds.FuncFetchAddDetail(strUnqID, strCustID, "CUS")
                    If strResStatus(0) = "-1" Then
                        DsSelStatus = New DataSet
                        DsSelStatus = objTTDepr.FnXMLToDS(strResStatus(1))
                        ' TBLCONTROL is rebuilt with just the Address and Add columns and one row.
                        TblDependStatus = New DataTable
                        TblDependStatus.Columns.Add("Address", Type.GetType("System.String"))
                        TblDependStatus.Columns.Add("Add", Type.GetType("System.String"))
                        DrSelStatus = TblDependStatus.NewRow
                        TblDependStatus.Rows.Add(DrSelStatus)
                        TblDependStatus.Rows(0)("Address") = objTTDepr.FnXMLInAttrFrmt(DsSelStatus)
                        TblDependStatus.TableName = "TBLCONTROL"

                        ' dsOM is replaced only when the address fetch succeeded. If it failed,
                        ' dsOM keeps the parsed request tables, and the status becomes the address
                        ' reply's status.
                        dsOM = New DataSet
                        dsOM.Tables.Add(TblSelStatus)
                        dsOM.Tables.Add(TblDependStatus)
                        dsOM.Tables.Add(tblcontrolDef)
                        dsOM.DataSetName = "DETAIL"

                        dsOM.Tables("TBLCONTROL").Rows(0)("Add") = "Y"

                        ' FnReturnRecStatusEnt receives ColnEntVar along with the flags "Y" and
                        ' "N" before the reply is serialized.
                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stroprbrid, "Y", "N")
                        strResStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                    ' For "M" and "V", the SendToEdit, LstModBy and LstModDt values of the stored
                    ' row are copied into the entity variables returned to the screen.
                    If strOPRTN = "M" Or strOPRTN = "V" Then
                        strResCopy = objDAL.FnFetchRecStatus(strUnqID, dsOM.Tables("DEP_tDDCEntity").Rows(0)("BrID"), dsOM.Tables("DEP_tDDCEntity").Rows(0)("DDCNo"))
                        If strResCopy(0) = "-1" Then
                            DsRecStatus = objTTDepr.FnXMLToDS(strResCopy(1))
                            objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", DsRecStatus.Tables(0).Rows(0)("SendToEdit"))

                            objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", DsRecStatus.Tables(0).Rows(0)("LstModBy"))
                            objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", DsRecStatus.Tables(0).Rows(0)("LstModDt"))
                        End If
                    End If
                End If
                strResStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            ' strResStatus holds whichever reply came last: the queue check, the main select, or
            ' the address fetch.
            If strResStatus(0) = "-1" Then
                strRes(0) = "-1"
                strRes(1) = strResStatus(1)
            ElseIf strResStatus(0) = "6" Then
                strRes(0) = "0"

                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "VALIDATION", objTTDepr.FNReadResource("P009", strLang, "MSG"))
                strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Else
                ' For "M", any other status is still returned as success with its slot 1. For "V",
                ' it becomes message P019 and a failed reply.
                If strOPRTN = "M" Then
                    strRes(0) = "-1"
                    strRes(1) = strResStatus(1)
                Else
                    strRes(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "VALIDATION", objTTDepr.FNReadResource("P019", strLang, "MSG"))
                    strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End If
            Return strRes
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Settles a pending queue entry. The queued dataset is written over the main row, the entry is
    ''' removed, and everything is committed only if both steps succeed. Otherwise it rolls back
    ''' with a message chosen from the reply status.
    ''' </summary>
    Private Function FnApprove(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim DSUnAuth, DsXML, DsRetXML, DSMod As New DataSet
            Dim strAddrs, strErrCode As String
            Dim iCnt As Integer
            Dim strRes(2), strRes1(2) As String

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

            ' The key must match the one FnInsUpdDDCEnty used when it queued the record.
            strScrMVal = dsOM.Tables("DEP_tDDCEntity").Rows(0)("BrID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("DEP_tDDCEntity").Rows(0)("DDCNo")
            strAddrs = dsOM.Tables("TBLCONTROL").Rows(0)("Address")

            ' Only status "1" writes to the main table. Column 0 of the reply row holds the queued
            ' dataset XML, and columns 1 onward hold values assigned onto the entity row before
            ' the update. Statuses "2" to "5" only select a refusal message (nothing pending, the
            ' maker approving, a rejected entry) and roll back.
            strRes = objUnAuth.FnApprove(strUnqID, strMnuID, strScrMVal, OprBrID, strUsrID, strLogDt)
            If strRes(0) = "1" Then

                ' The reply XML is parsed into a dataset whose first row carries the queued
                ' payload and the values to apply.
                DsRetXML = objTTDepr.FnXMLToDS(strRes(1))

                ' The stored payload replaces dsOM, so the screen is sent back the approved data.
                DsXML = objTTDepr.FnXMLToDS(DsRetXML.Tables(0).Rows(0)(0))
                dsOM = DsXML.Copy


                ' FnInsUpdDDCEnty queues the full dsOM, including TBLCONTROL and TBLCONTROLDEF;
                ' both are removed here before the update.
                DSUnAuth = DsXML.Copy
                DSUnAuth.Tables.Remove("TBLCONTROL")
                DSUnAuth.Tables.Remove("TBLCONTROLDEF")

                ' Example: a reply row with three columns adds columns 1 and 2 to the entity
                ' table, each holding that row's value.
                For iCnt = 1 To DsRetXML.Tables(0).Columns.Count - 1
                    FnAssignToDS(DSUnAuth, DsRetXML.Tables(0).Columns(iCnt).ToString, DsRetXML.Tables(0).Rows(0)(iCnt))
                Next
                ' The update uses the AllowOverride flag passed in from FnSetToDB.
                strRes = objDAL.FnsDEPUpdDDCEnty(strUnqID,
                                                objXMLMsg.FuncSetXMLString(ColnEntVar, DSUnAuth, StrErrMsg),
                                                AllowOverride)
                StrErrMsg = strRes(1)

                ' P003 needs both the update and the queue delete to succeed. A failure in either
                ' gives Err014.
                If strRes(0) = "-1" Then
                    strRes = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, OprBrID)
                    If strRes(0) = "-1" Then
                        strErrCode = "P003"
                    Else
                        strErrCode = "Err014"
                    End If
                Else
                    strErrCode = "Err014"
                End If
            ElseIf strRes(0) = "2" Then
                strErrCode = "P014"
                strRes(0) = "0"
            ElseIf strRes(0) = "3" Then
                strErrCode = "P007"
                strRes(0) = "0"
            ElseIf strRes(0) = "4" Then
                strErrCode = "V040"
                strRes(0) = "0"
            ElseIf strRes(0) = "5" Then
                strErrCode = "P008"
                strRes(0) = "0"
            End If

            ' The message type is "PROCESS" even for error codes such as Err014.
            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strErrCode, "PROCESS", objTTDepr.FNReadResource(strErrCode, strLang, "MSG"))
            ' Slot 0 of the reply was already forced to "0" for every refusal status, so only a
            ' fully successful approval commits.
            If strRes(0) = "-1" Then
                strRes1(0) = "-1"
                objTxn.FuncCommitTransaction(strUnqID)
            Else
                strRes1(0) = "0"
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            strRes1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strRes1
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Rejects a pending queue entry and then writes the request XML as it stands to the main
    ''' table, committing with P004 or rolling back with Err006.
    ''' </summary>
    Private Function FnReject(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strRes(2) As String
            Dim UnAuthXML As New DataSet

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

            strScrMVal = dsOM.Tables("DEP_tDDCEntity").Rows(0)("BrID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("DEP_tDDCEntity").Rows(0)("DDCNo")

            ' The queue is addressed by the same "BrID|DDCNo" key and operating branch used when
            ' the record was queued.
            strRes = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, OprBrID)
            ' A "0" from the queue reject skips the table update, and that "0" then leads to the
            ' rollback below.
            If strRes(0) <> "0" Then
                strRes = objDAL.FnsDEPUpdDDCEnty(strUnqID, Xmlstr, AllowOverride)
                StrErrMsg = strRes(1)
            End If
            ' Success here needs the table update to report "-1".
            If strRes(0) = "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strLang, "MSG"))
                objTxn.FuncCommitTransaction(strUnqID)
            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err006", "Error", objTTDepr.FNReadResource("Err006", strLang, "MSG"))
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strRes

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves the whole screen dataset as a draft inside the transaction from FnSetToDB, then
    ''' commits with P005 or rolls back with Err004.
    ''' </summary>
    Private Function FnSetDraft(ByVal strUnqID As String, ByVal Xmlstr As String) As String()
        Try
            Dim strAddrs, strDrfts As String
            Dim strRes(2) As String

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

            ' The draft payload is the full dsOM, control tables included, which FnChkRtnDS later
            ' expects when it reloads the draft.
            strAddrs = objTTDepr.FnDSToXML(dsOM)

            strScrMVal = dsOM.Tables("DEP_tDDCEntity").Rows(0)("BrID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("DEP_tDDCEntity").Rows(0)("DDCNo")

            ' HDU_PK_ID decides the branch. When it is blank, a new draft is inserted under the
            ' "BrID|DDCNo" key; otherwise the draft with that id is updated.
            strDrfts = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            With objDrafts
                If strDrfts = "" Then
                    strRes = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, OprBrID, "", strAddrs, strUsrID, strLogDt)
                Else
                    strRes = .FnUpdateDraft(strUnqID, strDrfts, "", strAddrs, strUsrID, strLogDt)
                End If
            End With

            If strRes(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"))
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err004", "Error", objTTDepr.FNReadResource("Err004", strLang, "MSG"))
            End If
            strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strRes

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes the queue entry for a saved record, optionally creating a parent-menu entry first. It
    ''' normalizes insert results to "-1" or "0"; the update branch returns its reply as it stands.
    ''' The caller passes strLogDt as ModDt and strUsrID as ModBy, and the OprBrID parameter hides
    ''' the field of the same name.
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Try
            Dim strResAccsDet(2), strRes(2) As String

            With objUnAuth
                .FuncInitComp()
                ' Only "MC" first checks whether an entry for this menu and key already exists.
                If Oprtn = "MC" Then
                    strResAccsDet = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    ' "0" means no entry exists yet, so one is inserted, along with a parent entry
                    ' when needed.
                    If strResAccsDet(0) = "0" Then
                        If _ParentMnuId <> "" Then
                            strResAccsDet = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If strResAccsDet(0) = "0" Then
                                ' The parent entry is inserted only when the parent has none. Its
                                ' payload is _ParentXML, and this menu's own entry follows only if
                                ' the parent insert succeeded.
                                strResAccsDet = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, "", strUsrID, strLogDt, _ParentXML)
                                If strResAccsDet(0) = "-1" Then
                                    strResAccsDet = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, "", strUsrID, strLogDt, Xmlstr)
                                    ' A failed own insert after a successful parent insert reports
                                    ' "0", so the caller rolls back both inserts.
                                    If strResAccsDet(0) <> "-1" Then
                                        strResAccsDet(0) = "0"
                                    End If
                                Else
                                    strResAccsDet(0) = "0"
                                End If
                            Else
                                ' The parent already has an entry, so only this menu's entry is
                                ' inserted.
                                strResAccsDet = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, "", strUsrID, strLogDt, Xmlstr)
                                If strResAccsDet(0) <> "-1" Then
                                    strResAccsDet(0) = "0"
                                End If
                            End If
                        Else
                            strResAccsDet = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, "", strUsrID, strLogDt, Xmlstr)
                            If strResAccsDet(0) <> "-1" Then
                                strResAccsDet(0) = "0"
                            End If
                        End If
                    Else
                        ' An existing entry is updated in place with the new payload and the
                        ' modifier.
                        strResAccsDet = .FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, "", Xmlstr, ModBy, ModDt)
                    End If

                ElseIf _ParentMnuId <> "" Then
                    ' For the insert tags, the same parent-first logic runs without looking for an
                    ' existing own entry.
                    strResAccsDet = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                    If strResAccsDet(0) = "0" Then
                        strResAccsDet = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, "", strUsrID, strLogDt, _ParentXML)
                        If strResAccsDet(0) = "-1" Then
                            strResAccsDet = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, "", strUsrID, strLogDt, Xmlstr)
                            If strResAccsDet(0) <> "-1" Then
                                strResAccsDet(0) = "0"
                            End If
                        Else
                            strResAccsDet(0) = "0"
                        End If
                    Else

                        strResAccsDet = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, "", strUsrID, strLogDt, Xmlstr)
                        If strResAccsDet(0) <> "-1" Then
                            strResAccsDet(0) = "0"
                        End If
                    End If
                Else
                    ' With no parent menu set, a single entry is inserted for this menu.
                    strResAccsDet = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, "", strUsrID, strLogDt, Xmlstr)
                    If strResAccsDet(0) <> "-1" Then
                        strResAccsDet(0) = "0"
                    End If
                End If
            End With
            Return strResAccsDet
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads a record by its stored key id. "G" reads a draft, "U" a queue entry and "H" a row from
    ''' the main table. A blank key id, or any result other than "-1", appends V017.
    ''' </summary>
    Private Function FnFetchHDU(ByVal strUnqID As String, ByVal XMLstr As String) As String()
        Try
            Dim strRes(2), strResCopy(2) As String
            Dim TblSelStatus, TblDependStatus As DataTable
            Dim DrSelStatus As DataRow
            Dim DsSelStatus As New DataSet
            Dim strBrID, strDDCNo As String

            TblSelStatus = New DataTable("DEP_tDDCEntity")
            TblDependStatus = New DataTable("TBLCONTROL")
            Dim tblcontrolDef As New DataTable("TBLCONTROLDEF")

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The key id comes from the request's TBLCONTROLDEF, the same field FnSetDraft and
            ' FnInsUpdDDCEnty rely on.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strBrID = dsOM.Tables("DEP_tDDCEntity").Rows(0)("BrID")
            strDDCNo = dsOM.Tables("DEP_tDDCEntity").Rows(0)("DDCNo")
            strScrMVal = dsOM.Tables("DEP_tDDCEntity").Rows(0)("BrID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("DEP_tDDCEntity").Rows(0)("DDCNo")

            stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")

            ' A blank key id yields status "0" with the request XML, which V017 below then
            ' replaces with the rebuilt dsOM.
            If strKeyID <> "" Then

                If strOPRTN = "G" Then

                    ' The draft payload is unpacked by FnChkRtnDS, which restores this key id into
                    ' the loaded copy.
                    strRes = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If strRes(0) = "-1" Then
                        strRes = FnChkRtnDS(objTTDepr.FnXMLToDS(strRes(1)), XMLstr, strOPRTN)
                    End If

                ElseIf strOPRTN = "U" Then

                    ' The queue entry is fetched by the same key id and unpacked the same way as a
                    ' draft.
                    strRes = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If strRes(0) = "-1" Then
                        strRes = FnChkRtnDS(objTTDepr.FnXMLToDS(strRes(1)), XMLstr, strOPRTN)
                    End If

                ElseIf strOPRTN = "H" Then

                    TblSelStatus = dsOM.Tables("DEP_tDDCEntity").Copy
                    TblDependStatus = dsOM.Tables("TBLCONTROL").Copy
                    tblcontrolDef = dsOM.Tables("TBLCONTROLDEF").Copy

                    ' The key id is converted to Integer for this lookup, so a non-numeric value
                    ' raises InvalidCastException.
                    strRes = objDAL.FnsDEPSelDDCEnty(strUnqID, strOPRTN, "", "", CType(strKeyID, Integer))
                    If strRes(0) = "-1" Then

                        DsSelStatus = objTTDepr.FnXMLToDS(strRes(1))
                        TblSelStatus = DsSelStatus.Tables(0).Copy

                        ' As in FnFetchDDCDetl, a blank DBrID column is added to the loaded row.
                        TblSelStatus.Columns.Add("DBrID", Type.GetType("System.String"))
                        TblSelStatus.Rows(0)("DBrID") = ""
                        TblSelStatus.TableName = "DEP_tDDCEntity"

                        ' This path uses FuncFetchAddDetail_H rather than FuncFetchAddDetail for
                        ' the customer's "CUS" addresses.
                        strRes = objAdds.FuncFetchAddDetail_H(strUnqID, TblSelStatus.Rows(0)("CusID"), "CUS")
                        If strRes(0) = "-1" Then

                            DsSelStatus = New DataSet
                            DsSelStatus = objTTDepr.FnXMLToDS(strRes(1))

                            ' Unlike FnFetchDDCDetl, TBLCONTROL here gets only an Address column,
                            ' with no Add flag.
                            TblDependStatus = New DataTable
                            TblDependStatus.Columns.Add("Address", Type.GetType("System.String"))
                            DrSelStatus = TblDependStatus.NewRow
                            TblDependStatus.Rows.Add(DrSelStatus)
                            TblDependStatus.Rows(0)("Address") = objTTDepr.FnXMLInAttrFrmt(DsSelStatus)
                            TblDependStatus.TableName = "TBLCONTROL"

                            dsOM = New DataSet
                            dsOM.Tables.Add(TblSelStatus)
                            dsOM.Tables.Add(TblDependStatus)
                            dsOM.Tables.Add(tblcontrolDef)
                            dsOM.DataSetName = "DETAIL"

                            ' Record-status entity values are set with flags "Y" and "N" before
                            ' serializing; FnChkRtnDS passes "N" and "N".
                            objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stroprbrid, "Y", "N")
                            strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    End If
                End If

            Else
                ' Slot 1 is set here but is replaced by the V017 reply below.
                strRes(0) = "0"
                strRes(1) = XMLstr
            End If

            ' Every non-success result, including a failed address fetch for "H", appends V017 to
            ' the reply.
            If strRes(0) <> "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTTDepr.FNReadResource("V017", strLang, "MSG"))
                strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strRes
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Unpacks a stored screen copy. Cell (0,0) of the given dataset holds saved dataset XML, which
    ''' becomes dsOM with the caller's current key id written back. Record-status values from the
    ''' main table are added, and OpBrID is set from stroprbrid. The tag used is the strOPRTN field.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Try
            Dim DsTmp, DsRecStatus As New DataSet
            Dim strSelStatusXML As String
            Dim strRes(2), strResCopy(2), KeyVal As String

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The current request's key id is saved before dsOM is replaced, because the stored
            ' copy may carry a different one.
            KeyVal = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strScrMVal = dsOM.Tables("DEP_tDDCEntity").Rows(0)("BrID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("DEP_tDDCEntity").Rows(0)("DDCNo")

            ' If the outer dataset has no table or no row, every slot of the result is left unset.
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    ' Only the first column of the first row is used as the payload.
                    strSelStatusXML = DS.Tables(0).Rows(0)(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(strSelStatusXML)
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy
                            ' Writing the current key id back means a later draft save updates the
                            ' same draft instead of inserting a new one.
                            dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = KeyVal
                            strRes(0) = "-1"

                            ' Passes stroprbrid, so FnFetchDDCDetl or FnFetchHDU must set it
                            ' before this call.
                            objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stroprbrid, "N", "N")
                            ' The operating branch shown is the caller's, not the one saved in the
                            ' copy.
                            dsOM.Tables("TBLCONTROL").Rows(0)("OpBrID") = stroprbrid
                            ' The modified-status values are read from the main table by the row's
                            ' BrID and DDCNo. If that read fails, they are left as they were.
                            strResCopy = objDAL.FnFetchRecStatus(strUnqID, dsOM.Tables("DEP_tDDCEntity").Rows(0)("BrID"), dsOM.Tables("DEP_tDDCEntity").Rows(0)("DDCNo"))
                            If strResCopy(0) = "-1" Then
                                DsRecStatus = objTTDepr.FnXMLToDS(strResCopy(1))
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", DsRecStatus.Tables(0).Rows(0)("SendToEdit"))
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", DsRecStatus.Tables(0).Rows(0)("LstModBy"))
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", DsRecStatus.Tables(0).Rows(0)("LstModDt"))
                            End If
                            strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            ' An empty payload yields "0" with dsOM as the caller last parsed it.
                            strRes(0) = "0"
                            strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        strRes(0) = "0"
                        strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If
            Return strRes
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Turns a multi-table reply into a DETAIL screen set when its status parses to -1. For "M",
    ''' the first table's first cell tells which source the reply came from; a queue source is
    ''' handed to FnChkRtnDS. The address table is marked with STATUS "U" and packed into
    ''' TBLCONTROL.Address. A status that does not parse as a number raises an exception.
    ''' </summary>
    Private Function FnChkRtnDSfrmStr(ByVal StrRtn() As String, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Try
            Dim DtSnglAddrs As New DataTable
            Dim DsUsrAddrs, DsSelStatus, DsUnAuthstatus As New DataSet
            Dim strRes(2) As String
            Dim drSnglAddrs As DataRow
            Dim iCnt As Integer

            ' The comparison is numeric, so "-1" and "-1.0" both pass.
            If CType(StrRtn(0), Double) = -1 Then
                If Oprtn = "M" Then

                    DsUsrAddrs = objTTDepr.FnXMLToDS(StrRtn(1))
                    ' The marker cell is read before the marker table "Table" is removed.
                    Dim Type As String = DsUsrAddrs.Tables(0).Rows(0)(0)
                    DsUsrAddrs.Tables.Remove("Table")

                    ' For a main-table source, the entity data is in Table1 and the address rows
                    ' are in Table2.
                    If Type = "from original table" Then
                        DsUnAuthstatus = DsUsrAddrs.Copy
                        DsUnAuthstatus.Tables.Remove("Table2")
                        DsSelStatus = DsUsrAddrs.Copy
                        DsSelStatus.Tables.Remove("Table1")
                    ElseIf Type = "from unauthorize table" Then
                        ' A queue source is unpacked by FnChkRtnDS, which reads the payload from
                        ' the first remaining table.
                        strRes = FnChkRtnDS(DsUsrAddrs, XMLstr)
                        Return strRes
                    End If
                Else
                    ' Without "M", the entity data is in "Table" and the address rows are in
                    ' "Table1".
                    DsUsrAddrs = objTTDepr.FnXMLToDS(StrRtn(1))
                    DsUnAuthstatus = DsUsrAddrs.Copy
                    DsUnAuthstatus.Tables.Remove("Table1")
                    DsSelStatus = DsUsrAddrs.Copy
                    DsSelStatus.Tables.Remove("Table")
                End If
                DsSelStatus.DataSetName = "NewDataSet"
                DsSelStatus.Tables(0).TableName = "ITEMDET"
                ' Each address row gets STATUS "U". The column is added once, on the first pass.
                For iCnt = 0 To DsSelStatus.Tables(0).Rows.Count - 1
                    If Not DsSelStatus.Tables(0).Columns.Contains("STATUS") Then
                        DsSelStatus.Tables(0).Columns.Add("STATUS", Type.GetType("System.String"))
                    End If
                    DsSelStatus.Tables(0).Rows(iCnt)("STATUS") = "U"

                Next
                ' The addresses are packed as attribute-format XML into a one-row TBLCONTROL
                ' table.
                DtSnglAddrs.Columns.Add("Address", Type.GetType("System.String"))
                drSnglAddrs = DtSnglAddrs.NewRow
                DtSnglAddrs.Rows.Add(drSnglAddrs)
                DtSnglAddrs.Rows(0)("Address") = objTTDepr.FnXMLInAttrFrmt(DsSelStatus)
                DtSnglAddrs.TableName = "TBLCONTROL"
                DsSelStatus = New DataSet
                DsSelStatus.Tables.Add(DtSnglAddrs)

                DsUsrAddrs = New DataSet
                DtSnglAddrs = New DataTable
                ' The entity table is taken from the first table left in DsUnAuthstatus.
                DtSnglAddrs = DsUnAuthstatus.Tables(0).Copy
                DsUsrAddrs.Tables.Add(DtSnglAddrs)
                DsUsrAddrs.Tables(0).TableName = "DEP_tDDCEntity"

                DtSnglAddrs = New DataTable
                DtSnglAddrs = DsSelStatus.Tables(0).Copy
                DsUsrAddrs.Tables.Add(DtSnglAddrs)

                DsUsrAddrs.DataSetName = "DETAIL"

                ' The request is parsed again to recover its TBLCONTROLDEF for the new set.
                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                DtSnglAddrs = New DataTable
                DtSnglAddrs = dsOM.Tables("TBLCONTROLDEF").Copy

                If DsUsrAddrs.Tables.Count > 0 Then
                    dsOM = New DataSet
                    dsOM = DsUsrAddrs.Copy
                    dsOM.Tables.Add(DtSnglAddrs)
                    strRes(0) = "-1"

                    ' A blank DBrID column is added here too, as in the other load paths.
                    dsOM.Tables("DEP_tDDCEntity").Columns.Add("DBrID", Type.GetType("System.String"))
                    dsOM.Tables("DEP_tDDCEntity").Rows(0)("DBrID") = ""
                    strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End If
            Return strRes
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds a string column to the first table and writes the value into every row. An empty value
    ''' leaves the column null. Adding a column name the table already has raises
    ''' DuplicateNameException, so each name may be stamped once per dataset.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim IntCtr As Integer

            ' The column is always added, even when the value is empty and no row is written.
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            For IntCtr = 0 To DSet.Tables(0).Rows.Count - 1
                ' The check is per row but its result is the same for every row, so a "" value
                ' fills nothing.
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(IntCtr)(ItmName) = ItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds an address table from XML, stamps it with approval or modification fields for the tag
    ''' plus PURPOSE, ID and SUBID, and adds a copy to the given dataset. Adding a table whose name
    ''' already exists in that dataset raises DuplicateNameException.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal strUnqID As String, ByRef dsAdds As DataSet, ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String)
        Try
            Dim DsAddrs As New DataSet
            Dim DtAddrs As New DataTable
            Dim strResStatus(2) As String

            DsAddrs = objTTDepr.FnXMLToDS(strAddsXml)

            ' Approval stamping follows FnInsUpdDDCEnty's rule, but no DELETED column is added
            ' here.
            If Oprtn = "NC" Or Oprtn = "GC" Then

                strResStatus = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strResStatus(0) = "0" Then
                    FnAssignToDS(DsAddrs, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(DsAddrs, "LSTAPPRVDDT", AccessdDt)
                    FnAssignToDS(DsAddrs, "APPROVE", "Y")
                    FnAssignToDS(DsAddrs, "REJECT", "N")
                    FnAssignToDS(DsAddrs, "SENDTOEDIT", "N")
                Else
                    FnAssignToDS(DsAddrs, "LSTAPPRVDBY", "")
                    FnAssignToDS(DsAddrs, "LSTAPPRVDDT", "")
                    FnAssignToDS(DsAddrs, "APPROVE", "N")
                    FnAssignToDS(DsAddrs, "REJECT", "")
                    FnAssignToDS(DsAddrs, "SENDTOEDIT", "Y")
                End If

                FnAssignToDS(DsAddrs, "CRTDBY", AccessdBy)
                FnAssignToDS(DsAddrs, "CRTDDT", AccessdDt)

            ElseIf Oprtn = "MC" Then
                FnAssignToDS(DsAddrs, "LSTMODBY", AccessdBy)
                FnAssignToDS(DsAddrs, "LSTMODDT", AccessdDt)
            End If

            ' Purpose and key columns are stamped for every tag, after the tag-specific fields.
            FnAssignToDS(DsAddrs, "PURPOSE", Purp)
            FnAssignToDS(DsAddrs, "ID", KeyFldID)
            FnAssignToDS(DsAddrs, "SUBID", SubID)
            ' A copy is added because a DataTable can belong to only one DataSet at a time.
            DtAddrs = DsAddrs.Tables(0).Copy
            dsAdds.Tables.Add(DtAddrs)

        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
End Namespace
