' Serves a screen that changes the rate of interest on a deposit account. It loads the account and
' its rate data for display, recalculates the rate and maturity amount, and saves a change either
' straight to the account or through a pending-approval queue with approve and reject steps. Every
' public call takes an XML message, and FnAssgnEvToStr first copies its event values and account
' keys into instance fields that every later step reads. Connections and transactions are keyed by
' a unique id built from those values and are opened and closed around each call. fnMatAmtCalc and
' fnROICalc fill the rate and maturity columns, and results go back as a string array holding a
' status code ("-1" success, "0" failure) and the screen XML with any messages.
Imports System.Xml
Imports System.Data
Imports TTDataAccess.FRW.TTDataAccess
Namespace OM_Deposits


''' <summary>
''' Per-call state lives in instance fields set by FnAssgnEvToStr, so two calls running at once on
''' one instance would overwrite each other's keys, ids and messages.
''' </summary>
Public Class OM_ChangeROI
#Region "Declarations..."
    ''' <summary>
    ''' Class-level result arrays. fnMatAmtCalc writes into this StrRet and returns the same array.
    ''' FnFetchFrmDB declares a local StrRet that hides this one, so after the maturity step its M
    ''' path holds the shared array.
    ''' </summary>
    Dim StrRet(2), StrLclRet(2) As String

    ''' This Private Variable will hold the String Value for pkid of each and every field in the Control and Detail Tables.
    Dim strXML As String
    Dim strScrID As String 'To be Used while Updating the DB by using Funcupdate
    Dim strUsrID As String
    Dim strOPRTN As String ' ADD MODIFY ETC
    Dim strMnuID As String
    Dim strLogDt As String
    Dim StringXml As String ' XML String From the call to Retrive individual value
    ''' <summary>
    ''' Branch, product and account joined by "|" in FnAssgnEvToStr; for example "01", "FD1" and
    ''' "77" give "01|FD1|77". It identifies the account to every pending-queue call.
    ''' </summary>
    Dim strScrMVal As String
    Dim strConn As String
    Dim strUnqID As String 'Key for each User which hosues the data
    ''' <summary>
    ''' Read from TBLCONTROLDEF.HDU_PK_ID; used as the key for the pending record in U and for the
    ''' history lookup in H.
    ''' </summary>
    Dim strPkid As String
    Dim strDtTime As String
    ''' <summary>
    ''' Operating branch from the evBrId event value, which differs from Strbrid, the account's
    ''' branch taken from the screen data.
    ''' </summary>
    Dim stropbrid As String
    ''' <summary>
    ''' Stays empty in this class; it is passed as the display field when a pending record is
    ''' inserted or updated.
    ''' </summary>
    Dim strdispfld As String = ""
    ''' <summary>
    ''' XML of the screen DataSet as parsed by FnAssgnEvToStr. The M, V, H and MC paths rebuild
    ''' their working DataSet from it, and R saves it unchanged.
    ''' </summary>
    Dim strscreenxml As String


    ''' It Holds Entered Attribute of each User Which executes the operation 
    Dim ColnEntVar() As Collection
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String

    ''' Holds the values which Have been Passed from UL
    ''' Possibly Concatenated to be Passed for Authorization etc.
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' Holds the Error Messages
    Dim dsobj As New DataSet, ds As New DataSet
    ''' <summary>
    ''' Browser language, or the branch default language when that is empty; it selects the resource
    ''' text for every message code.
    ''' </summary>
    Dim strLang As String
    Dim StrMsgParam As String
    Dim strret1 As String
    Dim Strbrid As String
    Dim strprdid As String
    ''' <summary>
    ''' Product type from FnGetPrdType, used only to fetch history rows.
    ''' </summary>
    Dim strPrdType As String
    Dim stracctid As String

    Private _ParentMnuId As String

    Private _ParentScrId As String

    Private _ParentXML As String
    Dim objTheDll As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip ''This Object Shall be used for extracting XML Values
    Dim objDraft As New THEMEPROCBSFRW.FRW.TTDraft.DAL_Draft
    Dim objXMLMsg As New THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objuna As New THEMEPROCBSFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objdal As New THEMEPROCBS.DAL_Deposits.DAL_ChangeROI
    Dim objBSGen As New THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN
    Dim objIRC As New THEMEPROCBS.clsIRC_IntRoutine
    Dim objBConfg As New THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Every connection and transaction call on this object is keyed by strUnqID, so that value
    ''' must be set before FuncCreateConnection.
    ''' </summary>
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objbl As New THEMEPROCBS.BL_Deposits.BL_ChangeROI
    Dim objparam As New THEMEPROCBS.clsintparam
    Dim objsys As New THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS
    Dim objbr As New THEMEPROCBS.BRValidation.ClsBRValidation


#End Region


    ''' <summary>
    ''' Schema passed to FuncGetXMLString whenever a message is parsed into the entity collection.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property

    ''' <summary>
    ''' Caption passed to FnupdInstEnt on every save and copied onto objbl before validation.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property

    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property

    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property


#Region "Retrive..."
    ''' FetchFromDB >> Retrive Values From DB
    Public Function FnFetchFrmDB(ByVal XMLStr As String, ByVal blnAllowOverride As Boolean) As String()
        ' Loads screen data by operation tag. M and V validate the screen and fill it with the
        ' account's current details, U loads a pending record, and H loads history. Each path
        ' returns "-1" or "0" in element 0 and the screen XML with messages in element 1. A tag
        ' that matches no Case leaves the Select, and the function then returns Nothing.
        Try
            ' Local array that hides the class field of the same name.
            Dim StrRet(2) As String
            Dim DSxml As New DataSet, DSObj1 As New DataSet
            Dim DSOBJ2 As New DataSet
            Dim ds As New DataSet
            Dim strparam(2) As String
            Dim strUnAuthRetVal() As String
            Dim StrRetVal() As String
            Dim strHistRet() As String

            objXMLMsg.FuncGetXMLString(XMLStr, DSObj1, DSxml, StrErrMsg)
            ' Must run first. It sets the operation tag, keys and unique id that the rest of the
            ' method reads, and it closes its own connection on exit, which is why the connection
            ' is opened again on the next line.
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strUnqID, strConn)

            Select Case strOPRTN
                Case "M"
                    ' Works on a fresh DataSet rebuilt from the saved screen XML rather than on
                    ' the sets parsed from the message.
                    DSOBJ2 = objTheDll.FnXMLToDS(strscreenxml, "")
                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, DSOBJ2, StrErrMsg)
                    ' Business-rule check in fixed M mode. "-1" lets the account lookup run; any
                    ' other code returns "0" with the rule's message.
                    StrRet = objbr.FnBrValidation(strMnuID, objTheDll.FnDSToXML(DSOBJ2), "M", strUnqID, strLang,
                                False, "",
                                "", "", "", "")
                    If StrRet(0) = "-1" Then
                        ' Reads the account's current details. On a code other than "-1" the copy
                        ' is skipped, and that code is returned with the screen XML.
                        StrRet = objdal.FnGetData(strUnqID, Strbrid, stracctid, strprdid)
                        If StrRet(0) = "-1" Then
                            Dim dschngdetails As New DataSet
                            dschngdetails = objTheDll.FnXMLToDS(StrRet(1), "")
                            DSOBJ2.Tables("DEP_tDepAcctMst").Rows(0)("DepEffDt") =
                                dschngdetails.Tables("TBLCONTROL").Rows(0)("DepEffDt")
                            DSOBJ2.Tables("TBLCONTROL").Rows(0)("OldROI") =
                                dschngdetails.Tables("TBLCONTROL").Rows(0)("OldROI")
                            DSOBJ2.Tables("DEP_tDepAcctMst").Rows(0)("MatDt") =
                                dschngdetails.Tables("TBLCONTROL").Rows(0)("MatDt")
                            ' DAcctID takes the lookup's ApplntLName column, a column with a
                            ' different name from its target.
                            DSOBJ2.Tables("DEP_tDepAcctMst").Rows(0)("DAcctID") =
                                dschngdetails.Tables("TBLCONTROL").Rows(0)("ApplntLName")
                            DSOBJ2.Tables("TBLCONTROL").Rows(0)("IntRepayFreq") =
                                dschngdetails.Tables("TBLCONTROL").Rows(0)("IntRepayFreq")
                            DSOBJ2.Tables("DEP_tDepAcctMst").Rows(0)("LstApprvdDt") =
                                dschngdetails.Tables("TBLCONTROL").Rows(0)("LstApprvdDt")
                            DSOBJ2.Tables("DEP_tDepAcctMst").Rows(0)("DepDt") =
                                dschngdetails.Tables("TBLCONTROL").Rows(0)("DepDt")
                            DSOBJ2.Tables("DEP_tDepAcctMst").Rows(0)("DepAmt") =
                                dschngdetails.Tables("TBLCONTROL").Rows(0)("DepAmt")
                            DSOBJ2.Tables("DEP_tDepAcctMst").Rows(0)("InstallAmt") =
                                dschngdetails.Tables("TBLCONTROL").Rows(0)("InstallAmt")
                            DSOBJ2.Tables("DEP_tDepAcctMst").Rows(0)("PerdDays") =
                                dschngdetails.Tables("TBLCONTROL").Rows(0)("PerdDays")
                            DSOBJ2.Tables("DEP_tDepAcctMst").Rows(0)("PerdMnth") =
                                dschngdetails.Tables("TBLCONTROL").Rows(0)("PerdMnth")
                            DSOBJ2.Tables("DEP_tDepAcctMst").Rows(0)("PerdYrs") =
                                dschngdetails.Tables("TBLCONTROL").Rows(0)("PerdYrs")
                            DSOBJ2.Tables("DEP_tDepAcctMst").Rows(0)("PrdSplRateID") =
                                dschngdetails.Tables("TBLCONTROL").Rows(0)("PrdSplRateID")
                            DSOBJ2.Tables("DEP_tDepAcctMst").Rows(0)("AcctCyID") =
                                dschngdetails.Tables("TBLCONTROL").Rows(0)("AcctCyID")

                            ' Interest parameters of the account. On success their first table is
                            ' renamed ITEMDET and stored in attribute form in TBLCONTROL.param,
                            ' which fnMatAmtCalc reads when the tag is not M.
                            strparam = objparam.FnGetActIntParam(strUnqID, Strbrid, strprdid, stracctid)
                            If strparam(0) = "-1" Then
                                ds = objTheDll.FnXMLToDS(strparam(1), "")
                                ds.Tables(0).TableName = "ITEMDET"
                                DSOBJ2.Tables("TBLCONTROL").Rows(0)("param") = objTheDll.FnXMLInAttrFrmt(ds)
                            End If

                            ' With tag M, fnMatAmtCalc sets ROI, GROSSROI and NetROI but skips the
                            ' maturity amount. A "0" result carries its message, such as V760,
                            ' into StrErrMsg.
                            StrRet = fnMatAmtCalc(DSOBJ2, strOPRTN)

                            If StrRet(0) = "0" Then
                                StrErrMsg = StrRet(1)
                            End If
                        End If

                        ' Element 0 now holds the maturity step's code, or the account lookup's
                        ' failure code when the lookup did not succeed.
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DSOBJ2, StrErrMsg)
                        Return StrRet
                    End If
                    ' Validation failed: the rule's message from element 1 becomes the envelope
                    ' before the screen is serialized.
                    StrRet(0) = "0"
                    StrErrMsg = StrRet(1)
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DSOBJ2, StrErrMsg)
                    Return StrRet
                Case "U"
                    ' The pending key must be read from dsobj before the next lines replace dsobj
                    ' with the pending record.
                    strPkid = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    strUnAuthRetVal = objuna.FnGETUnAuth(strUnqID, strPkid)
                    dsobj = objTheDll.FnXMLToDS(strUnAuthRetVal(1), "")
                    ' The pending record keeps the full screen XML in its first cell, so that cell
                    ' is parsed a second time to get the screen DataSet.
                    DSOBJ2 = objTheDll.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0), "")
                    objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stropbrid,
                                                "N", "N")
                    ' Branch, account and product are re-read from the pending record, so the
                    ' status lookup below targets that record rather than the keys from the
                    ' message.
                    Strbrid = DSOBJ2.Tables(0).Rows(0)("BrID")
                    stracctid = DSOBJ2.Tables(0).Rows(0)("AcctID")
                    strprdid = DSOBJ2.Tables(0).Rows(0)("PrdID")

                    ' Last-modified status, user and time are copied into the entity collection
                    ' when found. If they are not found, the collection is left as it was and the
                    ' path still returns "-1".
                    StrLclRet = objdal.FnFetchRecStat(strUnqID, Strbrid, strprdid, stracctid)
                    If StrLclRet(0) = "-1" Then
                        Dim dschngdetails As New DataSet
                        dschngdetails = objTheDll.FnXMLToDS(StrLclRet(1), "")
                        objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus",
                                                    dschngdetails.Tables(0).Rows(0)("SendToEdit"))
                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy",
                                                    dschngdetails.Tables(0).Rows(0)("LstModBy"))
                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate",
                                                    dschngdetails.Tables(0).Rows(0)("LstModDt"))
                    End If

                    StrRet(0) = "-1"
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DSOBJ2, StrErrMsg)
                    Return StrRet


                ' Same validation and account copy as M, without the rate and maturity step,
                ' followed by record-status flags and the modified fields.
                Case "V"
                    DSOBJ2 = objTheDll.FnXMLToDS(strscreenxml, "")
                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, DSOBJ2, StrErrMsg)
                    StrLclRet = objbr.FnBrValidation(strMnuID, objTheDll.FnDSToXML(DSOBJ2), "M", strUnqID, strLang,
                                False, "",
                                "", "", "", "")
                    If StrLclRet(0) = "-1" Then
                        StrRetVal = objdal.FnGetData(strUnqID, Strbrid, stracctid, strprdid)
                        If StrRetVal(0) = "-1" Then
                            Dim dschngdetails As New DataSet
                            dschngdetails = objTheDll.FnXMLToDS(StrRetVal(1), "")
                            DSOBJ2.Tables("DEP_tDepAcctMst").Rows(0)("DepEffDt") =
                                dschngdetails.Tables("TBLCONTROL").Rows(0)("DepEffDt")
                            DSOBJ2.Tables("TBLCONTROL").Rows(0)("OldROI") =
                                dschngdetails.Tables("TBLCONTROL").Rows(0)("OldROI")
                            DSOBJ2.Tables("DEP_tDepAcctMst").Rows(0)("MatDt") =
                                dschngdetails.Tables("TBLCONTROL").Rows(0)("MatDt")
                            DSOBJ2.Tables("DEP_tDepAcctMst").Rows(0)("DAcctID") =
                                dschngdetails.Tables("TBLCONTROL").Rows(0)("ApplntLName")
                            DSOBJ2.Tables("TBLCONTROL").Rows(0)("IntRepayFreq") =
                                dschngdetails.Tables("TBLCONTROL").Rows(0)("IntRepayFreq")
                            DSOBJ2.Tables("DEP_tDepAcctMst").Rows(0)("LstApprvdDt") =
                                dschngdetails.Tables("TBLCONTROL").Rows(0)("LstApprvdDt")
                            DSOBJ2.Tables("DEP_tDepAcctMst").Rows(0)("DepDt") =
                                dschngdetails.Tables("TBLCONTROL").Rows(0)("DepDt")
                            DSOBJ2.Tables("DEP_tDepAcctMst").Rows(0)("DepAmt") =
                                dschngdetails.Tables("TBLCONTROL").Rows(0)("DepAmt")
                            DSOBJ2.Tables("DEP_tDepAcctMst").Rows(0)("InstallAmt") =
                                dschngdetails.Tables("TBLCONTROL").Rows(0)("InstallAmt")
                            DSOBJ2.Tables("DEP_tDepAcctMst").Rows(0)("PerdDays") =
                                dschngdetails.Tables("TBLCONTROL").Rows(0)("PerdDays")
                            DSOBJ2.Tables("DEP_tDepAcctMst").Rows(0)("PerdMnth") =
                                dschngdetails.Tables("TBLCONTROL").Rows(0)("PerdMnth")
                            DSOBJ2.Tables("DEP_tDepAcctMst").Rows(0)("PerdYrs") =
                                dschngdetails.Tables("TBLCONTROL").Rows(0)("PerdYrs")
                            DSOBJ2.Tables("DEP_tDepAcctMst").Rows(0)("PrdSplRateID") =
                                dschngdetails.Tables("TBLCONTROL").Rows(0)("PrdSplRateID")
                            DSOBJ2.Tables("DEP_tDepAcctMst").Rows(0)("AcctCyID") =
                                dschngdetails.Tables("TBLCONTROL").Rows(0)("AcctCyID")
                            objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stropbrid,
                                                        "Y", "N")

                            StrLclRet = objdal.FnFetchRecStat(strUnqID, Strbrid, strprdid, stracctid)
                            If StrLclRet(0) = "-1" Then
                                Dim dschngdetails1 As New DataSet
                                dschngdetails1 = objTheDll.FnXMLToDS(StrLclRet(1), "")
                                objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus",
                                                            dschngdetails1.Tables(0).Rows(0)("SendToEdit"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy",
                                                            dschngdetails1.Tables(0).Rows(0)("LstModBy"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate",
                                                            dschngdetails1.Tables(0).Rows(0)("LstModDt"))
                            End If

                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DSOBJ2, StrErrMsg)
                            ' The integer -1 is stored as the string "-1" through implicit
                            ' conversion.
                            StrRet(0) = -1
                            Return StrRet
                        End If

                        ' Account lookup failed: message P019 is appended and "0" is returned.
                        StrRet(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS",
                                                                objTheDll.FNReadResource("P019", strLang, "MSG"), "")

                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DSOBJ2, StrErrMsg)
                        Return StrRet

                    End If

                    ' Validation failed: the rule's message replaces the envelope, and "0" goes
                    ' back in the class-level StrLclRet array.
                    StrErrMsg = StrLclRet(1)
                    StrLclRet(0) = "0"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DSOBJ2, StrErrMsg)
                    Return StrLclRet

                ' History view: after validation it loads history rows by product type and pending
                ' key.
                Case "H"
                    DSOBJ2 = objTheDll.FnXMLToDS(strscreenxml, "")
                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, DSOBJ2, StrErrMsg)
                    StrLclRet = objbr.FnBrValidation(strMnuID, objTheDll.FnDSToXML(DSOBJ2), "M", strUnqID, strLang,
                                False, "",
                                "", "", "", "")
                    If StrLclRet(0) = "-1" Then

                        strPkid = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                        strHistRet = objdal.FnGetHist(strUnqID, strPrdType, strPkid)
                        If strHistRet(0) = "-1" Then

                            Dim dsGetXML As New DataSet
                            Dim dtGetTable As New DataTable

                            dsGetXML = objTheDll.FnXMLToDS(strHistRet(1), "")
                            ' Copied because a DataTable can belong to only one DataSet, so adding
                            ' dsobj's own table would throw. The copy keeps the control definition
                            ' alongside the history rows.
                            dtGetTable = dsobj.Tables("TBLCONTROLDEF").Copy()
                            dsGetXML.Tables.Add(dtGetTable)

                            objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN,
                                                        stropbrid,
                                                        "Y", "N")
                            Dim dschngdetails As New DataSet
                            StrLclRet = objdal.FnFetchRecStat(strUnqID, Strbrid, strprdid, stracctid)
                            If StrLclRet(0) = "-1" Then
                                dschngdetails = objTheDll.FnXMLToDS(StrLclRet(1), "")
                                objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus",
                                                            dschngdetails.Tables(0).Rows(0)("SendToEdit"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy",
                                                            dschngdetails.Tables(0).Rows(0)("LstModBy"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate",
                                                            dschngdetails.Tables(0).Rows(0)("LstModDt"))
                            End If


                            ' This path returns the history DataSet rather than the screen
                            ' DataSet.
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsGetXML, StrErrMsg)
                            StrRet(0) = -1
                            Return StrRet
                        End If

                        StrRet(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS",
                                                                objTheDll.FNReadResource("P019", strLang, "MSG"), "")

                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DSOBJ2, StrErrMsg)
                        Return StrRet

                    End If

                    StrErrMsg = StrLclRet(1)
                    StrLclRet(0) = "0"
                    ' On validation failure this path serializes dsobj, the parsed message data,
                    ' rather than DSOBJ2.
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet

            End Select
        Catch
            Throw
        Finally
            ' Closes the connection keyed by strUnqID even when a Case returns early or an
            ' exception is rethrown.
            objDATxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

#End Region

#Region "Update..."
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()

        ' True while a transaction is open. Finally rolls back when it is still True, which
        ' happens only if an exception escapes between the begin and the commit or rollback.
        Dim txnScope As Boolean
        ' Saves by operation tag: MC recalculates the screen and saves or queues the change, A
        ' approves a queued change, and R rejects one. Each path opens a transaction, commits when
        ' its result is "-1" and rolls back otherwise, then returns the status with the input XML
        ' and messages.
        Try
            Dim DSxml, DSInput As DataSet
            Dim StrSvAuth() As String
            Dim strupd As String
            Dim strlog As String
            Dim strBrNm() As String

            ''This Function Shall Extract the Values which Have been Received by UL and Will Assign the AttriBute Values to VariaBles LIKE >> strPkid = ABC|pqr|14012007 '' strXML = "<Root><ctrlId><HdrText>XYZ</HdrText></ctrlId></Root>"

            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            ' Opened again because FnAssgnEvToStr closes the connection it used for the
            ' product-type lookup.
            objDATxn.FuncCreateConnection(strUnqID, strConn)


            DSxml = New DataSet
            DSInput = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, DSInput, DSxml, StrErrMsg)
            ' History logging flag for this screen and menu, "Y" or another value, passed to every
            ' FnupdInstEnt call.
            strlog = objdal.FnIsHistoryReq(strUnqID, strScrID, strMnuID)
            ' Approval check: "0" saves straight to the account, and any other code routes MC
            ' through the pending queue.
            StrSvAuth = objuna.FnChkApprv(strUnqID, strMnuID)
            ' When the change goes through approval and logging is on, logging is turned off for
            ' this first save.
            If StrSvAuth(0) = "-1" And strlog = "Y" Then
                strlog = "N"
            End If
            Select Case strOPRTN
                Case "MC"
                    Dim strVal, strrecmod, strXML As String
                    strrecmod = "Y"
                    ' Stays "-1" unless a step fails; it decides between commit and rollback
                    ' below.
                    strVal = "-1" ' default in case of add type
                    ' Read-committed transaction keyed by the unique id; txnScope marks it open
                    ' for the rollback in Finally.
                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.xReadCommitted)
                    txnScope = True
                    ds = objTheDll.FnXMLToDS(strscreenxml, "")
                    strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    ' Full calculation with tag MC, including the maturity amount. It runs before
                    ' validation, so the rule check and the saved XML both see the computed ROI
                    ' and MatAmt.
                    StrRet = fnMatAmtCalc(ds, strOPRTN)
                    If StrRet(0) = "-1" Then
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        objbl.ScrXmlCaption = _ScrXmlCaption
                        StrRet = objbr.FnBrValidation(strMnuID, objTheDll.FnDSToXML(ds), "M", strUnqID, strLang,
                                False, "",
                                "", "", "", "")
                        If StrRet(0) = "-1" Then
                            strConn = objsys.GetCnStr
                            ' Serialized after the calculation, so the saved data carries ROI,
                            ' GROSSROI, NetROI and MatAmt.
                            strXML = objTheDll.FnDSToXML(ds)
                            If StrSvAuth(0) = "0" Then
                                StrRet = objdal.FnupdInstEnt(strMnuID, strUnqID, strXML, strDtTime, strUsrID,
                                                             strrecmod, strlog,
                                                             strOPRTN,
                                                             strLang, AllowOverride, _ScrXmlCaption, strDtTime,
                                                             strUsrID, strScrID, stropbrid)
                                If StrRet(0) <> "-1" Then
                                    strVal = "0"
                                End If
                            Else
                                ' Looks up a pending entry for this account. A "0" leads to an
                                ' account update followed by inserting a new pending record; any
                                ' other code leads to validation with the real tag and an update
                                ' of the existing pending record.
                                StrSvAuth = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid)
                                If StrSvAuth(0) = "0" Then
                                    StrRet = objdal.FnupdInstEnt(strMnuID, strUnqID, strXML, strDtTime, strUsrID,
                                                                 strrecmod, strlog,
                                                                 strOPRTN,
                                                                 strLang, AllowOverride, _ScrXmlCaption, strDtTime,
                                                                 strUsrID, strScrID, stropbrid)
                                    If StrRet(0) <> "-1" Then
                                        strVal = "0"
                                    End If
                                    If StrRet(0) = "-1" Then
                                        StrRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid,
                                                                       strdispfld, strUsrID, strDtTime, strXML)
                                        If StrRet(0) <> "-1" Then
                                            strVal = "0"
                                        End If


                                    End If
                                Else
                                    ' This second validation uses the actual operation tag, the
                                    ' override flag and the caption, unlike the fixed M check
                                    ' above.
                                    StrRet = objbr.FnBrValidation(strMnuID, strXML, (strOPRTN), strUnqID, strLang,
                                                       AllowOverride, _ScrXmlCaption, strDtTime, strUsrID,
                                                       strMnuID, stropbrid)
                                    ' StrRet(0) is compared with the integer -1, so the string
                                    ' "-1" converts and matches.
                                    If StrRet(0) = -1 Then
                                        StrRet = objuna.FnUpdateUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid,
                                                                       strdispfld,
                                                                       strXML, strUsrID, strDtTime)
                                        If StrRet(0) <> "-1" Then
                                            strVal = "0"
                                        End If
                                    Else
                                        StrErrMsg = StrRet(1)
                                        strVal = "0"
                                    End If

                                End If

                            End If
                            ' A commit appends success message P001; a rollback replaces the
                            ' envelope with the failing step's message from element 1.
                            If strVal = "-1" Then
                                objDATxn.FuncCommitTransaction(strUnqID)
                                txnScope = False
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS",
                                                                        objTheDll.FNReadResource("P001", strLang, "MSG"),
                                                                        "")
                            Else
                                objDATxn.FuncRollbackTransaction(strUnqID)
                                txnScope = False
                                StrErrMsg = StrRet(1)
                            End If
                        Else
                            strVal = "0"
                            StrErrMsg = StrRet(1)
                        End If

                    Else
                        strVal = "0"
                        StrErrMsg = StrRet(1)
                    End If

                    ' Returns the input message XML (DSxml) with the outcome messages, not the
                    ' calculated DataSet.
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DSxml, StrErrMsg)
                    StrRet(0) = strVal
                    Return StrRet

                Case "A"
                    ' Approval: FnApprove returns a code in element 0. "1" carries the pending
                    ' record to apply, while "2" to "5" map to message codes below.
                    Dim DSUnAuth As New DataSet, DSauth As New DataSet, DSAuth_temp As New DataSet

                    strupd = "N"
                    Dim strdelete As String
                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.xReadCommitted)
                    txnScope = True
                    ' Defaults to "0" with an empty message, so a code outside "1" to "5" rolls
                    ' back and leaves the envelope unchanged.
                    StrLclRet = New String() {"0", "", ""}

                    strBrNm = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)

                    If strBrNm(0) = "1" Then
                        DSUnAuth = objTheDll.FnXMLToDS(strBrNm(1), "")
                        ' The first cell holds the saved screen XML. It is parsed and then copied,
                        ' so extra columns can be added without touching the parsed original.
                        DSauth = objTheDll.FnXMLToDS(DSUnAuth.Tables(0).Rows(0).Item(0), "")
                        DSAuth_temp = DSauth.Copy()
                        Dim fldName As String
                        Dim fldVal As String
                        ' Starts at 1 to skip column 0, the XML cell. Each remaining column of the
                        ' pending row is written into the copy, and the column is added when it is
                        ' absent.
                        For i = 1 To DSUnAuth.Tables(0).Columns.Count - 1
                            fldName = DSUnAuth.Tables(0).Columns(i).ToString
                            fldVal = DSUnAuth.Tables(0).Rows(0).Item(i)
                            FnAssignToDS(DSAuth_temp, fldName, fldVal)
                        Next
                        strXML = objTheDll.FnDSToXML(DSAuth_temp)
                        ' "N" goes in the record-modified slot that MC fills with "Y".
                        StrLclRet = objdal.FnupdInstEnt(strMnuID, strUnqID, strXML, strDtTime, strUsrID,
                                                        strupd, strlog, strOPRTN,
                                                        strLang, AllowOverride, _ScrXmlCaption, strDtTime, strUsrID,
                                                        strScrID, stropbrid)
                        If StrLclRet(0) = "-1" Then
                            ' The pending row is deleted only after the account update succeeds,
                            ' and both steps share one transaction.
                            StrLclRet = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid)
                        End If

                        If StrLclRet(0) = "-1" Then
                            strdelete = "P003"

                        End If
                    ElseIf strBrNm(0) = "2" Then

                        strdelete = "P014"

                    ElseIf strBrNm(0) = "3" Then

                        strdelete = "P007"
                    ElseIf strBrNm(0) = "4" Then

                        strdelete = "V040"
                    ElseIf strBrNm(0) = "5" Then

                        strdelete = "P008"

                    End If
                    ' Codes "2" to "5" force failure and append their message. For example, when
                    ' FnApprove returns "3", P007 is appended and the transaction rolls back, and
                    ' because StrLclRet(1) is still empty the envelope keeps P007.
                    If strdelete = "P014" Or strdelete = "P007" Or strdelete = "V040" Or strdelete = "P008" Then
                        StrLclRet(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strdelete, "PROCESS",
                                                                objTheDll.FNReadResource(strdelete, strLang, "MSG"), "")

                    End If
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        txnScope = False

                        ' strdelete is always P003 here, because "-1" can only be reached through
                        ' code "1" with both the update and the delete succeeding.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strdelete, "PROCESS",
                                                                objTheDll.FNReadResource(strdelete, strLang, "MSG"), "")


                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        txnScope = False
                        ' A failing update or delete supplies its message in element 1; an empty
                        ' message leaves the appended code message in place.
                        If StrLclRet(1) <> "" Then
                            StrErrMsg = StrLclRet(1)
                        End If

                    End If

                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DSxml, StrErrMsg)
                    Return StrLclRet

                ' Rejection: FnReject runs first, and only when it returns "-1" is the screen XML
                ' saved with record flag "R".
                Case "R"
                    Dim strauth1 As String

                    strauth1 = "R"

                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.xReadCommitted)
                    txnScope = True
                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, stropbrid)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objdal.FnupdInstEnt(strMnuID, strUnqID, strscreenxml, strDtTime, strUsrID, strauth1,
                                                        strlog, strOPRTN,
                                                        strLang, AllowOverride, _ScrXmlCaption, strDtTime, strUsrID,
                                                        strScrID, stropbrid)
                    End If


                    If StrLclRet(0) = "-1" Then


                        ' Element 1 is set again from DSxml after the commit or rollback, so the
                        ' result that lasts from here is the P004 or E001 message in StrErrMsg.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS",
                                                                objTheDll.FNReadResource("P004", strLang, "MSG"), "")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR",
                                                                objTheDll.FNReadResource("E001", strLang, "MSG"), "")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                    End If
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        txnScope = False
                        StrLclRet(0) = "-1"
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        txnScope = False

                    End If
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DSxml, StrErrMsg)
                    Return StrLclRet
            End Select
        Catch
            Throw
        Finally
            ' Rolls back only a transaction that no path closed, which happens when an exception
            ' is rethrown mid-path.
            If txnScope = True Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            objDATxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

#End Region
#Region "Function Call From UserInterface"
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String,
                                     ByVal Eventname As String, ByVal AllowOverride As Boolean) As Object
        ' Parses the message into the entity collection with the screen schema and returns it
        ' re-serialized with "-1"; the control and event names are not used.
        Try
            ''This Variable will hold the Return Values >> 1st Value will be Error Condition and the Second Value will be Error Message
            Dim Strret(2) As String
            Dim DSxml As DataSet
            DSxml = New DataSet
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, DSxml, StrErrMsg, _ScrXmlSchema)
            Strret(0) = "-1"
            Strret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DSxml, StrErrMsg)

            Return Strret
        Catch
            Throw

        End Try
    End Function
#End Region

#Region "Delete From DB, Spl addition of Columns for this Function only"
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        ' Same round trip as FnCallFrmUIEvent: no row is deleted, and the message is parsed and
        ' returned with "-1".
        Try
            ''This Variable will hold the Return Values >> 1st Value will be Error Condition and the Second Value will be Error Message
            Dim Strret(2) As String
            Dim DSCopy As DataSet
            ''Pass on the Values to varaibles which Shall Be Used Within the CLASS

            DSCopy = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, DSCopy, StrErrMsg, _ScrXmlSchema)
            Strret(0) = "-1"
            Strret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DSCopy, StrErrMsg)

            Return Strret
        Catch
            Throw
        End Try
    End Function
#End Region

#Region "INIT PAGE"

    ''' FnInitPage >> Fn will be Called By UserInterface Via UniversalServer Before the Page is build
    Public Function FnInitPage(ByVal strxml As String, ByVal blnAllowOverride As Boolean) As String()
        ' Before the page is built, sets both the operating branch and the account branch to the
        ' branch from evBrId, then returns the screen XML.
        Try
            Dim DSCopy As New DataSet
            Dim StrRet(2) As String

            DSCopy.DataSetName = "DETAIL"

            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, DSCopy, StrErrMsg, _ScrXmlSchema)
            DSCopy.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            DSCopy.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID") = objBSGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DSCopy, StrErrMsg)
            Return StrRet
        Catch
            Throw
        End Try

    End Function
#End Region

#Region "FnRtnListItem"
    ''' <summary>
    ''' Reads the event values directly rather than through FnAssgnEvToStr, builds the unique id,
    ''' and returns the list items for strPurpose as XML.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        '1.Purpose
        '1.FreeCode
        '2.Desc
        '3.BrowseHelpText
        '2.Extended return

        'Fn1 Will be Called by the UL for Initial Bind of the ListItems incase the Change of Value of DDl Would Load the Binding of Items for Second DDL.
        '4.Sorting Key
        '5.Data Type x
        '6./Size of the DATA x
        '7.DDL VALUE FIELD VALUE = Desc x
        '8.DDL TEXT FIELD VALUE = Code x

        Dim strret As DataSet
        Dim DSInput As New DataSet
        Dim DSCopy As New DataSet
        Dim ColnEntityVariable As New Collection
        Dim CollRetVariables As New Collection

        Try
            objXMLMsg.FuncGetXMLString(strxml, DSCopy, DSInput, StrErrMsg)
            strScrID = DSCopy.Tables(0).Rows(0)("evScrId")
            strUsrID = DSCopy.Tables(0).Rows(0)("evUsrId")
            strDtTime = DSCopy.Tables(0).Rows(0)("evDateTime")
            ' Spaces are kept here, while FnAssgnEvToStr strips them, so the two ids differ when
            ' evDateTime contains spaces.
            strUnqID = strUsrID & strScrID & strDtTime
            strret = objsys.FnRtnListItem(strUnqID, strPurpose, ColnEntityVariable, CollRetVariables)
            Return objTheDll.FnDSToXML(strret)
        Catch
            Throw
        End Try

    End Function
#End Region

#Region "Maturity calculation"
    ''' <summary>
    ''' Fills ROI, GROSSROI and NetROI on the screen DataSet and, for tags other than M, the
    ''' maturity amount for FD and RD products. SB and NOSB products are returned unchanged. It
    ''' writes into and returns the class-level StrRet: "-1" on success, or "0" with the message.
    ''' </summary>
    Private Function fnMatAmtCalc(ByRef ds As DataSet, ByVal StrOprtn As String) As String()

        Try
            Dim strDepAmt, strdef, strint, strval, strxml As String
            Dim dsoldparam As New DataSet, dsTrsfr As New DataSet
            Dim dsGrpID As New DataSet
            Dim DSOBJ2 As New DataSet, DsBind As New DataSet
            Dim strgrpIDRet(2), strgroupID As String

            StrRet(0) = "-1"
            ' The product group decides the path; if the lookup fails, strgroupID stays unset.
            strgrpIDRet = objdal.FnGetGroupID(strUnqID, strprdid)
            'Checking whether the grpId retrieved successfully  from DB
            If strgrpIDRet(0) = "-1" Then
                dsGrpID = objTheDll.FnXMLToDS(strgrpIDRet(1), "")
                'Fetching the groupId from the Dataset
                strgroupID = dsGrpID.Tables(0).Rows(0)("GroupID")
            End If
            If strgroupID = "FD" Or strgroupID = "RD" Then
                strDepAmt = ds.Tables("DEP_tDepAcctMst").Rows(0)("DepAmt")
            End If
            ' SB and NOSB skip the whole calculation and return "-1".
            If (strgroupID <> "SB" And strgroupID <> "NOSB") Then
                ' The rate is looked up on a copy, which is later reshaped into the calculator's
                ' input tables without altering the screen data.
                DSOBJ2 = ds.Copy()
                ' Deposit amount from the first table, kept for the FD maturity sum.
                strdef = ds.Tables(0).Rows(0)("DepAmt")
                fnROICalc(strUnqID, strgroupID, strprdid, stracctid, DSOBJ2)
                ds.Tables("TBLCONTROL").Rows(0)("ROI") = DSOBJ2.Tables("TBLCONTROL").Rows(0)("ROI")
                strval = ds.Tables("TBLCONTROL").Rows(0)("ROI")
                ' "0.00" is no rate (none covers the deposit, or the product has no group): V760.
                If strval = "0.00" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V760", "Validation", objTheDll.FNReadResource("V760", strLang, "MSG"), "")
                    StrRet(0) = "0"
                    StrRet(1) = StrErrMsg
                    Return StrRet
                End If
                ' ROI holds XML in attribute form. Setting every column to element mapping and
                ' writing it out again with GetXml produces element-form XML, which is reparsed
                ' before GROSSROI and NetROI are read.
                dsTrsfr = objTheDll.FnXMLToDS(strval, "")
                For Each var As DataColumn In dsTrsfr.Tables(0).Columns
                    var.ColumnMapping = MappingType.Element
                Next
                strval = dsTrsfr.Tables(0).DataSet.GetXml()
                dsTrsfr = objTheDll.FnXMLToDS(strval, "")
                ds.Tables("TBLCONTROL").Rows(0)("GROSSROI") = dsTrsfr.Tables(0).Rows(0)("GROSSROI")
                ds.Tables("TBLCONTROL").Rows(0)("NetROI") = dsTrsfr.Tables(0).Rows(0)("NetROI")
                ' Tag M stops here with rates only, so neither param nor the maturity date is
                ' needed on that path.
                If StrOprtn <> "M" Then
                    ' Drops the control-definition and task tables and renames the first table
                    ' ACCTINST to form the calculator's input.
                    DSOBJ2.Tables.Remove("TBLCONTROLDEF")
                    DSOBJ2.Tables.Remove("TBLOMTASK")
                    DSOBJ2.Tables(0).TableName = "ACCTINST"

                    ' param holds the attribute-form parameters stored during the fetch. The
                    ' content of its NewDataSet element replaces the param column as a new
                    ' NewDataSet column.
                    strxml = DSOBJ2.Tables("TBLCONTROL").Rows(0)("param")
                    dsoldparam = objTheDll.FnXMLToDS(strxml, "")
                    strxml = objTheDll.FnXMLInAttrFrmt(dsoldparam)
                    strDepAmt = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(strxml, "NewDataSet")
                    DSOBJ2.Tables("TBLCONTROL").Columns.Remove("param")
                    DSOBJ2.Tables("TBLCONTROL").Columns.Add("NewDataSet")
                    DSOBJ2.Tables("TBLCONTROL").Rows(0)("NewDataSet") = strDepAmt
                    Dim strmatDt As String

                    DSOBJ2.Tables("TBLCONTROL").TableName = "INTPARAMS"
                    ' Maturity date comes from ACCTINST, the renamed first table.
                    strmatDt = DSOBJ2.Tables(0).Rows(0)("MatDt")

                    Dim strMatdepcal, strTp, strXmlStr As String
                    If strgroupID = "FD" Then
                        strXmlStr = objTheDll.FnDSToXML(DSOBJ2)
                        ' FnDSToXML escapes the parameter XML stored as text in NewDataSet.
                        ' Turning &lt; and &gt; back into angle brackets makes it nested elements
                        ' in the string FnCalcMatAmt receives.
                        strXmlStr = Replace(strXmlStr, "&lt;", "<")
                        strXmlStr = Replace(strXmlStr, "&gt;", ">")

                        ' Only a repayment frequency of "ONE" gets an interest calculation. Any
                        ' other frequency sets the maturity amount to the deposit amount.
                        If (dsoldparam.Tables(0).Rows(0).Item("IntRepayFreq") = "ONE") Then


                            DsBind = objIRC.FnCalcMatAmt(strUnqID, strXmlStr, strmatDt, strLogDt, strLogDt, strUsrID,
                                                         "ONSCR")
                            If DsBind.Tables(0).Columns.Contains("INTEREST") Then
                                strint = DsBind.Tables(0).Rows(0)("INTEREST")

                                ' Example: INTEREST 850.5 and DepAmt 10000 give MatAmt 10850.5.
                                ' CDbl makes this a numeric sum rather than a string join.
                                ds.Tables(0).Rows(0)("MatAmt") = CDbl(strint) + CDbl(strdef)
                                StrRet(0) = "-1"
                            Else
                                ' With no INTEREST column, the calculator's first cell holds a
                                ' message code, which is appended with its resource text and
                                ' returned as "0".
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg,
                                                                        DsBind.Tables(0).Rows(0).Item(0),
                                                                        "Validation",
                                                                        objTheDll.FNReadResource(DsBind.Tables(0).Rows(0).Item(0), strLang, "MSG"),
                                                                        "")
                                StrRet(0) = "0"
                                StrRet(1) = StrErrMsg
                            End If

                        Else
                            strdef = ds.Tables(0).Rows(0)("DepAmt")
                            ds.Tables(0).Rows(0)("MatAmt") = ""
                            ds.Tables(0).Rows(0)("MatAmt") = strdef
                            StrRet(0) = "-1"

                        End If

                    ElseIf strgroupID = "RD" Then

                        ' For RD the calculator sees the installment as the deposit amount.
                        strMatdepcal = DSOBJ2.Tables(0).Rows(0)("InstallAmt")
                        DSOBJ2.Tables(0).Rows(0)("DepAmt") = strMatdepcal
                        ' Total paid in is the installment times the months; for example, 500 by
                        ' 12 months gives 6000.
                        strTp = DSOBJ2.Tables(0).Rows(0)("InstallAmt") * DSOBJ2.Tables(0).Rows(0)("PerdMnth")

                        strXmlStr = objTheDll.FnDSToXML(DSOBJ2)
                        strXmlStr = Replace(strXmlStr, "&lt;", "<")
                        strXmlStr = Replace(strXmlStr, "&gt;", ">")
                        DsBind = objIRC.FnCalcMatAmt(strUnqID, strXmlStr, strmatDt, strLogDt, strLogDt, strUsrID, "ONSCR")
                        If DsBind.Tables(0).Columns.Contains("INTEREST") Then
                            strint = DsBind.Tables(0).Rows(0)("INTEREST")
                            ds.Tables(0).Rows(0)("MatAmt") = ""
                            ' MatAmt is the interest plus the total installments; for example, 412
                            ' plus 6000 gives 6412, and DepAmt on the screen becomes the total of
                            ' 6000.
                            ds.Tables(0).Rows(0)("MatAmt") = CDbl(strint) + CDbl(strTp)
                            ds.Tables(0).Rows(0)("DepAmt") = strTp
                            StrRet(0) = "-1"
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg,
                                                                    DsBind.Tables(0).Rows(0).Item(0),
                                                                    "Validation",
                                                                    objTheDll.FNReadResource(DsBind.Tables(0).Rows(0).Item(0), strLang, "MSG"),
                                                                    "")
                            StrRet(0) = "0"
                            StrRet(1) = StrErrMsg
                        End If

                    End If
                End If
            End If
            Return StrRet
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Looks up the rate and stores it in TBLCONTROL.ROI of dsOM as attribute-form XML, or "0.00"
    ''' when the lookup fails or returns no tables. It branches on the class field strOPRTN, not on
    ''' a parameter, and any group outside the listed ones makes no call.
    ''' </summary>
    Private Function fnROICalc(ByVal strUnqID As String, ByVal strgroupID As String, ByVal strprid As String, ByVal stracctid As String, ByRef dsOM As DataSet)
        Dim strretVal(2) As String, dsRetXml As New DataSet
        Try
            ' Product rate by term and amount. SB and NOSB pass zeros for term and amount, FD
            ' passes months, days and deposit amount, and RD passes months only.
            If strOPRTN <> "V" Then
                Select Case strgroupID
                    Case "SB", "NOSB"
                        ' The table is named Dep_tDepAcctMst here. DataSet name lookup ignores
                        ' case when only one table matches, so this finds DEP_tDepAcctMst.
                        strretVal = objparam.FnGetROI(strUnqID, strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0)("DepDt"),
                                                      "0", "0", "0", "0",
                                                      dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDev"),
                                                      dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDevPerc"),
                                                      dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PrdSplRateID"))
                    Case "FD"
                        strretVal = objparam.FnGetROI(strUnqID, strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0)("DepDt"),
                                                      "0",
                                                      dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PerdMnth"),
                                                      dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PerdDays"),
                                                      dsOM.Tables("Dep_tDepAcctMst").Rows(0)("DepAmt"),
                                                      dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDev"),
                                                      dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDevPerc"),
                                                      dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PrdSplRateID"))

                    Case "RD"
                        strretVal = objparam.FnGetROI(strUnqID, strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0)("DepDt"),
                                                      "0",
                                                      dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PerdMnth"), "0", "0",
                                                      dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDev"),
                                                      dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDevPerc"),
                                                      dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PrdSplRateID"))

                End Select
            Else
                ' Tag V reads the account's own rate for its branch, and all three groups make the
                ' same call.
                Select Case strgroupID
                    Case "SB", "NOSB"
                        strretVal = objparam.FnGetAcctROI(strUnqID, Strbrid, strprid, stracctid,
                                                          dsOM.Tables("Dep_tDepAcctMst").Rows(0)("DepDt"))
                    Case "FD"
                        strretVal = objparam.FnGetAcctROI(strUnqID, Strbrid, strprid, stracctid,
                                                          dsOM.Tables("Dep_tDepAcctMst").Rows(0)("DepDt"))

                    Case "RD"
                        strretVal = objparam.FnGetAcctROI(strUnqID, Strbrid, strprid, stracctid,
                                                          dsOM.Tables("Dep_tDepAcctMst").Rows(0)("DepDt"))

                End Select

            End If
            ' Comparing with the integer -1 converts the string code to a number.
            If strretVal(0) = -1 Then
                dsRetXml = objTheDll.FnXMLToDS(strretVal(1), "")
                If dsRetXml.Tables.Count > 0 Then
                    Dim strRoiXml As String = objTheDll.FnXMLInAttrFrmt(dsRetXml)
                    dsOM.Tables("TBLCONTROL").Rows(0)("ROI") = strRoiXml
                Else
                    dsOM.Tables("TBLCONTROL").Rows(0)("ROI") = "0.00"
                End If
            Else
                dsOM.Tables("TBLCONTROL").Rows(0)("ROI") = "0.00"
            End If
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Parses the message and loads every instance field the other methods rely on: event values,
    ''' unique id, account keys, product type, screen master value, pending key and screen XML. It
    ''' returns nothing; its results live in the fields and in the ByRef arguments.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection,
                                    ByRef DS As DataSet) As Object
        Try
            ' DS is replaced, so the caller's variable, dsobj in both callers, then refers to the
            ' newly parsed screen data.
            DS = New DataSet
            Dim dsTemp As New DataSet

            ' The first parse fills the entity collection using the schema; the second fills
            ' dsTemp, whose first table holds the event values read below.
            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strXML, dsTemp, DS, StrErrMsg)
            strScrID = dsTemp.Tables(0).Rows(0)("evScrId")
            strUsrID = dsTemp.Tables(0).Rows(0)("evUsrId")
            strOPRTN = dsTemp.Tables(0).Rows(0)("evOprtnTag")
            strMnuID = dsTemp.Tables(0).Rows(0)("evMnuId")
            strLogDt = dsTemp.Tables(0).Rows(0)("evLogDt")
            strLang = dsTemp.Tables(0).Rows(0)("evUsrBrwLang")
            If strLang = "" Then
                strLang = dsTemp.Tables(0).Rows(0)("evBrDefLangId")
            End If
            strDtTime = dsTemp.Tables(0).Rows(0)("evDateTime")
            ' User, screen and date-time joined with spaces removed; for example "U1", "S2" and
            ' "10 30" give "U1S21030". The result keys the connection and transaction.
            strUnqID = strUsrID & strScrID & strDtTime
            strUnqID = Replace(strUnqID, " ", "")
            strConn = objBConfg.GetCnStr
            ' Account keys come from the first table of the screen data, which therefore must
            ' contain BrID, AcctID and PrdID.
            Strbrid = DS.Tables(0).Rows(0)("BrID")
            stracctid = DS.Tables(0).Rows(0)("AcctID")
            strprdid = DS.Tables(0).Rows(0)("PrdID")
            stropbrid = dsTemp.Tables(0).Rows(0)("evBrId")
            ' Opened only for the product-type lookup and closed in Finally, so callers must open
            ' the connection again.
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            strPrdType = objdal.FnGetPrdType(strUnqID, strprdid)
            Me.strScrMVal = Strbrid & "|" & strprdid & "|" & stracctid
            ' Requires a TBLCONTROLDEF table with an HDU_PK_ID value; if the table or row is
            ' missing, the exception is rethrown.
            strPkid = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strscreenxml = objTheDll.FnDSToXML(DS)

        Catch
            Throw
        Finally
            objDATxn.FuncCloseConnection(strUnqID)

        End Try
    End Function

#Region "Function Assign to DS"

    ''' <summary>
    ''' Sets column ItmName in every row of the first table to ItmVal, adding it as a string column
    ''' when absent. With several rows, all of them get the same value, and no row is written when
    ''' ItmName is empty.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String,
                                  ByVal ItmVal As String)
        Dim blnFlag As Boolean = False
        Dim dcTemp As New DataColumn
        Try
            For i = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(i).ColumnName = ItmName Then
                    blnFlag = True
                    Exit For
                End If
            Next
            If blnFlag = False Then
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If
            For i = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmName <> "" Then
                    DSet.Tables(0).Rows(i).Item(ItmName) = ItmVal.ToString
                End If
            Next
        Catch
            Throw
        End Try

    End Function
#End Region

End Class
End Namespace
