' Posts a deposit installment-ledger transaction. The screen XML is loaded into the shared dsDep
' dataset and checked in order: the DDC number, then whether approval is needed, then business
' validation and rule validation. Only then is the entry written through ObjILP inside a
' read-committed transaction. FnInsertTransDet drives this whole path and shares class state such
' as dsDep, StrErrMsg, strBsnsXML, strUniqueID and intInsGrp. After a commit it calls Print only
' when the first business row's Option is "BCSH", and it stores the new group id in dsDep's header
' first, because Print reads it from there.
Imports THEMEPROCBS.DEPOSITS_DAL
Imports TTDataAccess.FRW
Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBS.BRValidation
Imports DAL_LOANS
Imports THEMEPROCBS

Namespace DEPOSITS_OM

    Partial Public Class OM_DepInstLdgr

        'BO

        'View Report

        Private Function FnInsertTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean) As String()
            ' A first entry of "-1" in the returned array means the ledger entry was committed;
            ' any other value means nothing was committed and StrErrMsg carries the reasons. On
            ' every return, the second entry is dsDep serialized together with StrErrMsg. The
            ' Finally below closes the connection on every exit, including the early validation
            ' returns.
            Try
                Dim _strBOXml As String
                Dim i As Integer
                Dim dsFetch As DataSet     'For fetching from DAL
                ' Result of FnInsertInstLdgrEntry: entry 0 is the status; entry 1 is the new group
                ' id on "-1" or a message on "0"; entry 4 is the message on "-1".
                Dim strNarrtnID As String() = New String(4) {}
                Dim dsLogin As DataSet
                Dim _strApprReq As Boolean
                Dim strMsgXML As String
                Dim DDCNoChk() As String = New String(2) {}
                Dim DDCNoXML As String
                Dim CtrlNm As String
                Dim LangCode As String

                'Initialization
                strTxnFlg = ""

                Dim arrTemp As String()
                Dim arrTemp1 As String()
                arrTemp = New String(2) {}
                arrTemp1 = New String(2) {}

                Dim dsBO As DataSet

                Dim arrAppBO As String()

                ' Set to "Y" when a rejection carries messages from posting or business
                ' validation; the closing branches roll back whether it is "Y" or "N".
                Dim GstrAllowOverrideFlg As String = "N" 'To know Override happened or not
                'Dataset
                ' BO
                dsBO = New DataSet
                dsLogin = New DataSet
                dsFetch = New DataSet
                _strApprReq = True

                arrAppBO = New String(2) {}
                DsVald = New DataSet

                'Convert XML into Dataset.             
                objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
                ' Unless the group id was fetched earlier, it is cleared to 0 so posting assigns
                ' one; every rejection path below turns a 0 back into 1.
                If strIDHFetch <> "Y" Then
                    dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0
                End If
                strConn = objBConfg.GetCnStr
                ' The connection opens here, but the transaction only begins after all validation
                ' has passed.
                objTxn.FuncCreateConnection(strUniqueID, strConn)

                'Check for an invalid DDC No
                strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                ' The DDC check runs only for operation "NC" when the header has a DDCID column;
                ' an empty DDCID skips it, and a "0" from FunDDCNoChk rejects the request.
                If strOperation = "NC" And dsDep.Tables("DEP_tInstLdgrHdr").Columns.Contains("DDCID") Then
                    DDCNoXML = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("DDCID")
                    strBrID = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("BrID")
                    If DDCNoXML <> "" Then
                        DDCNoChk = objDal.FunDDCNoChk(strUniqueID, strBrID, DDCNoXML)
                        If DDCNoChk(0) = "0" Then
                            CtrlNm = "DEP_tInstLdgrHdr"
                            LangCode = "DDCID"
                            Dim DDCFldCptn As String
                            ' The V002 text gets the screen caption of the DDCID field as its
                            ' parameter.
                            DDCFldCptn = clsXMLMessage.FnReadCaption(ScrXmlCaption, CtrlNm, LangCode)
                            Dim strMsg As String
                            strMsg = objTdll.FNReadResource("V002", strLang, "MSG")
                            Dim strID As String
                            strID = clsXMLMessage.FnAssgnMsgParam(DDCFldCptn, strMsg)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strID)

                            If dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then
                                dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1
                            End If
                            arrTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                            arrTemp(0) = "0"
                            Return arrTemp
                        End If
                    End If
                End If
                'code block ends here

                'End of Instalation group Validation

                If strBsnsXML <> "" Then
                    ' A "0" from the approval check sets strAppTag to "Y", which later selects
                    ' Func_DEP_sINSInstLdgr_H and message P020 instead of FnInsertUnauthTxn and
                    ' P006.
                    arrTemp = objApprval.FnChkApprvTXN(strUniqueID, FnRtnXMLForApprvl())
                    If arrTemp(0) = "0" Then
                        strAppTag = "Y"
                    Else
                        strAppTag = "N"
                    End If

                    strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)
                    'BUSINESS VALIDATION
                    arrAppBO = objDALCom.Fn_SAM_sBusnsValdn(strUniqueID, strBsnsXML, strMnuId, strOprBrID)
                    '****************************************************************************
                    If arrAppBO(0) = "-1" Then
                        ' The entity forms are decoded in two passes. "&amp;lt;" does not contain
                        ' "&lt;", so the first two replacements leave it alone and the last two
                        ' turn it into "<". For example, "&lt;a&gt;&amp;gt;" becomes "<a>>". A
                        ' bare "&amp;" is left as it is.
                        _strBOXml = strXML.Replace("&lt;", "<")
                        _strBOXml = _strBOXml.Replace("&gt;", ">")
                        _strBOXml = _strBOXml.Replace("&amp;gt;", ">")
                        _strBOXml = _strBOXml.Replace("&amp;lt;", "<")
                        ' The decoded XML is wrapped in a MAINTAG element before it goes to
                        ' FnBrValidation.
                        _strBOXml = "<MAINTAG>" & _strBOXml & "</MAINTAG>"
                        arrAppBO = objBRVld.FnBrValidation(strMnuId, _strBOXml, strOperation, strUniqueID, strLang, AllowOverride, ScrXmlCaption, strLogDt, strUserID)

                        ' A rule-validation "0" ends the request here, with arrAppBO(1) as the
                        ' messages and no ledger write.
                        If arrAppBO(0) = "0" Then
                            StrErrMsg = arrAppBO(1)
                            'If the instalation group id is 0 then the validation is looped through all the rows only for instalation group and get stoped 
                            If dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then
                                dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1
                            End If
                            arrAppBO(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                            objTxn.FuncRollbackTransaction(strUniqueID)
                            objTxn.FuncCloseConnection(strUniqueID)
                            Return arrAppBO
                        End If

                        dsFetch = objTdll.FnXMLToDS(strBsnsXML, "")
                        'HdrUnqID  AutoCr
                        For i = 0 To dsFetch.Tables(0).Rows.Count - 1
                            If dsFetch.Tables(0).Rows(i).Item("Purpose") = "Auto" Then
                                dsFetch.Tables(0).Rows(i).Item("AutoCr") = dsFetch.Tables(0).Rows(i + 1).Item("AutoCr")
                                ' UCase makes the match on the three closure operation types
                                ' case-insensitive.
                                If UCase(strOprtnType) = "PRECLOSURE" Or UCase(strOprtnType) = "CLOSURE" Or UCase(strOprtnType) = "PRECLOSUREWD" Then
                                    IntHdrCnt = dsFetch.Tables(0).Rows(i).Item("HdrUnqID")
                                    dsFetch.Tables(0).Rows(i + 1).Item("HdrUnqID") = IntHdrCnt
                                    dsDep.Tables("TBLCONTROL").Rows(0).Item("HdrCnt") = IntHdrCnt
                                    dsDep.Tables("TBLCONTROL").Rows(0).Item("GetGridRowsCnt") = dsDep.Tables("TBLCONTROL").Rows(0).Item("GetGridRowsCnt") + 1
                                    dsFetch.Tables(0).Rows(i + 1).Item("GrdRecStatus") = "NI"
                                End If
                            End If
                        Next

                        ' The changed rows are written back into both the BOXML column and strXML,
                        ' which is what the posting below reads.
                        strBsnsXML = objTdll.FnDSToXML(dsFetch)
                        dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strBsnsXML
                        strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                    End If

                    ' Only a "0" status from business validation leads to the message branch;
                    ' every other status posts.
                    If arrAppBO(0) <> "0" Then
                        ' From here on strTxnFlg is "Y", so an exception makes the Catch roll
                        ' back.
                        objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.ReadCommitted)
                        strTxnFlg = "Y" 'Transaction began
                        ObjILP.ScrXmlCaption = ScrCaptnSchema
                        strNarrtnID = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "DEP", "", AllowOverride, 0)
                        If strNarrtnID(0) = "-1" Then
                            arrTemp(0) = strNarrtnID(0)
                            StrErrMsg = strNarrtnID(4)
                            intInsGrp = strNarrtnID(1)

                            If strAppTag = "Y" Then
                                ' arrTemp is replaced by the result of the direct or unauthorised
                                ' insert, and its first entry now decides commit or rollback.
                                arrTemp = objDal.Func_DEP_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                            Else
                                arrTemp = objApprval.FnInsertUnauthTxn(strUniqueID, FnRtnXMLForApprvl())
                            End If
                            'if Op is Generate Cheque then delete that from the SAS_tDraft table as well.
                            If strOperation = "GC" And arrTemp(0) <> "0" Then
                                objDraft.FnInitComp()
                                arrTemp = objDraft.FnDeleteDraft(strUniqueID, strPKID)
                                If arrTemp(0) = "0" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Process", objTdll.FNReadResource("P027", strLang, "MSG"))
                                End If
                            End If

                        ElseIf strNarrtnID(0) = "0" And strNarrtnID(1) = "0" Then
                            arrTemp(0) = "0"

                        ElseIf strNarrtnID(0) = "0" Then
                            StrErrMsg = strNarrtnID(1)
                            GstrAllowOverrideFlg = "Y"
                            arrTemp(0) = strNarrtnID(0)
                        End If
                    Else
                        ' Each error row yields a message built from its ERRORNO and the caption
                        ' of its CTRL under Dep_tInstLdgrHdr, followed by a space and the row's
                        ' VALUE. For example, VALUE "500" adds " 500" after the message.
                        DsVald = objTdll.FnXMLToDS(arrAppBO(1), "")
                        'Error captions like 'Amount' and 'Loan Type' missing in return xml of BO
                        For inti = 0 To DsVald.Tables(0).Rows.Count - 1
                            strMsgXML = objXMLMsg.FnGetMsg(DsVald.Tables(0).Rows(inti).Item("ERRORNO"), strLang, DsVald.Tables(0).Rows(inti).Item("CTRL"), "Dep_tInstLdgrHdr", ScrXmlCaption)
                            strMsgXML = strMsgXML + " " + DsVald.Tables(0).Rows(inti).Item("VALUE")
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, DsVald.Tables(0).Rows(inti).Item("ERRORNO"), "VALIDATION", strMsgXML)
                        Next
                        arrTemp(0) = "0"
                        arrTemp(1) = StrErrMsg
                        GstrAllowOverrideFlg = "Y"

                    End If
                End If

                ' strTxnFlg is cleared before the commit, so from this point on the Catch no
                ' longer rolls back.
                If arrTemp(0) = "-1" Then
                    strTxnFlg = "N"
                    objTxn.FuncCommitTransaction(strUniqueID)
                    ' The header now holds the committed group id, which Print copies into the
                    ' report data.
                    dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("InsGrpID") = intInsGrp

                    dsFetch = objTdll.FnXMLToDS(strBsnsXML, "")
                    If dsFetch.Tables(0).Rows(0).Item("Option") = "BCSH" Then
                        dsDep.Tables("TBLCONTROLDEF").Rows(0).Item("URL") = Print(dsFetch)
                    End If
                    ' GrdRecStatus is emptied on every row, including rows marked "NI" above, and
                    ' DeletedRec is cleared before BOXML goes back to the screen.
                    For i = 0 To dsFetch.Tables(0).Rows.Count - 1
                        dsFetch.Tables(0).Rows(i).Item("GrdRecStatus") = ""
                    Next

                    strBsnsXML = objTdll.FnDSToXML(dsFetch)
                    dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strBsnsXML
                    dsDep.Tables("TBLCONTROL").Rows(0).Item("DeletedRec") = ""

                    'Assigining the Vs101-In case of UnAuth.
                    strMsgs = clsXMLMessage.FnAssgnMsgParam(intInsGrp.ToString, objTdll.FNReadResource("P023", strLang, "MSG"))
                    If strAppTag = "Y" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objTdll.FNReadResource("P020", strLang, "MSG"))
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "Process", objTdll.FNReadResource("P006", strLang, "MSG"))
                    End If

                    'Showing the Integration record id  after posting
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "Process", strMsgs)

                ElseIf arrTemp(0) = "0" And GstrAllowOverrideFlg = "N" Then
                    objTxn.FuncRollbackTransaction(strUniqueID)
                    'set the Instalation Group Id to its default
                    If dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then
                        dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1
                    End If
                    strTxnFlg = "N"
                Else
                    objTxn.FuncRollbackTransaction(strUniqueID)
                    'set the Instalation Group Id to its default
                    If dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then
                        dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1
                    End If
                    strTxnFlg = "N"
                End If

                arrTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                Return arrTemp

            Catch
                ' A rollback happens only when a transaction began and the commit had not yet been
                ' reached; the exception is then rethrown unchanged.
                If strTxnFlg = "Y" Then
                    objTxn.FuncRollbackTransaction(strUniqueID)
                End If
                Throw
            Finally
                objTxn.FuncCloseConnection(strUniqueID)
            End Try
        End Function

        ''' <summary>
        ''' Builds the viewer URL for report CHP_DEP. Report data comes from the challan records for
        ''' the business rows, with the header's InsGrpID stamped onto the first record. Each
        ''' configured parameter is filled from its source, and the function returns the URL or
        ''' Nothing when the parameter list isn't returned with "-1".
        ''' </summary>
        Private Function Print(ByVal dsBoxml As DataSet)
            Dim dsReport As DataSet
            Dim arrStrArray As String()
            Dim Url As String = ""
            Dim dsGlob As DataSet
            Dim strPrmName() As String
            Dim strPrmFld() As String
            Dim strPrmTbl() As String

            dsReport = New DataSet
            dsGlob = New DataSet
            StrRptCode = "CHP_DEP"

            ' strBOXml starts as the business rows in element format and stays that way if the
            ' challan fetch returns "0".
            strBOXml = objTdll.FnXMLInEltFrmt(dsBoxml)
            arrStrArray = New String(2) {}
            arrStrArray = objDalTxn.Fn_Dep_sGrtRecForChalln(strUniqueID, stroprID, strBOXml)

            If arrStrArray(0) <> "0" Then
                dsGlob = objTdll.FnXMLToDS(arrStrArray(1))
                ' The challan data is renamed to NewDataSet/ITEMDET, and only its first row
                ' receives InsGrpId, after the column is added if absent.
                dsGlob.DataSetName = "NewDataSet"
                dsGlob.Tables(0).TableName = "ITEMDET"
                If Not dsGlob.Tables(0).Columns.Contains("InsGrpId") Then
                    dsGlob.Tables(0).Columns.Add(New DataColumn("InsGrpId"))
                End If
                dsGlob.Tables(0).Rows(0)("InsGrpId") = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("InsGrpID")
                strBOXml = objTdll.FnDSToXML(dsGlob)
            End If

            'to get the param name and table name
            arrStrArray = objReports.FnGetParamByOrder(strUniqueID, StrRptCode)

            'if we get in dataset then call the view report function defined in CBS_ViewReport DLL
            If arrStrArray(0) = "-1" Then
                dsReport = objTdll.FnXMLToDS(arrStrArray(1))
                ' The three arrays are sized to the parameter count, so index i lines up across
                ' them.
                ReDim strPrmName(dsReport.Tables(0).Rows.Count - 1)
                ReDim strPrmFld(dsReport.Tables(0).Rows.Count - 1)
                ReDim strPrmTbl(dsReport.Tables(0).Rows.Count - 1)

                For i As Integer = 0 To dsReport.Tables(0).Rows.Count - 1
                    strPrmName(i) = dsReport.Tables(0).Rows(i)("ParameterName")
                    strPrmTbl(i) = dsReport.Tables(0).Rows(i)("ParamTblName")
                    strPrmFld(i) = dsReport.Tables(0).Rows(i)("ParameterField")
                    'For each parameter in report, add its value from the entity value or the dataset to pass the parameters in report
                    Dim CnfgValSource As String
                    CnfgValSource = dsReport.Tables(0).Rows(i)("ParamSection")
                    ' ParamSection picks the value source: "D" reads a dsDep table field, "H"
                    ' reads an entity value from ColnEntVar, "X" uses the whole strBOXml, and "V"
                    ' uses ParamValue. Any other section leaves the bare name. For example, name
                    ' "Grp" with "V" and ParamValue "7" gives "Grp=7".
                    If CnfgValSource = "D" Then
                        strPrmName(i) = strPrmName(i) & "=" & FnGetFldValues(dsDep, strPrmTbl(i), strPrmFld(i))
                    ElseIf CnfgValSource = "H" Then
                        strPrmName(i) = strPrmName(i) & "=" & objBnkSysGen.FnRtnEntColValue(ColnEntVar, strPrmFld(i))
                    ElseIf CnfgValSource = "X" Then
                        strPrmName(i) = strPrmName(i) & "=" & strBOXml
                    ElseIf CnfgValSource = "V" Then
                        strPrmName(i) = strPrmName(i) + "=" + dsReport.Tables(0).Rows(i).Item("ParamValue")
                    End If
                Next
                ' ViewReport receives the parameters as "name=value" strings and returns the URL
                ' that the caller puts into TBLCONTROLDEF.
                Url = objViewReport.ViewReport(strUniqueID, StrRptCode, strUserID, strPrmName)
                arrStrArray(0) = "-1"
                Return Url
            Else
                ' Leaving here returns Nothing, which the caller then assigns to the URL column.
                Exit Function
            End If
            'Function definition ends here
        End Function


    End Class
End Namespace
