' Handles a deposit instalment ledger screen on the server side. Each entry point takes the screen
' XML and unpacks it into the entity collection ColnEntVar and the dataset dsDep. It works on
' those and then rebuilds the XML with FuncSetXMLString, carrying any messages gathered in
' StrErrMsg. The result is a string array whose element 0 is "-1" when the step succeeds and "0"
' when it fails, and whose element 1 is the rebuilt XML. Request state lives in class fields that
' the methods share, so strUniqueID, strOperation and dsDep, once set, are what later calls read.
' strUniqueID is also the key under which objTxn opens and closes each connection.
Imports System.Collections.Generic
Imports TTDataAccess.FRW.TTDataAccess
Imports System.Data
Imports THEMEPROCBS
Imports THEMEPROCBS.THEMEPROCBSGEN
Imports THEMEPROCBS.DAL_THEMEPROCBS
Imports THEMEPROCBS.DEPOSITS_DAL
Imports THEMEPROCBSFRW.FRW.TTDeveloper

Namespace DEPOSITS_OM
    Partial Public Class OM_DepInstLdgr
        Dim dsCus As New DataSet
        Dim DsOprDet As New DataSet
        Dim cul As New Globalization.CultureInfo("hi-IN", True)
        Dim strApprove As String
        Dim strReject As String
        Dim DsVald As DataSet
        Dim dsGLHd As DataSet
        Dim dsDum As DataSet
        Dim dsDep As DataSet
        Dim dsApproval As DataSet
        Dim dsHdrUnqDet As DataSet
        Dim dsResult As DataSet
        Dim dsHdrDet As DataSet
        ''' <summary>
        ''' Filled by FuncGetXMLString from the incoming XML, read through FnRtnEntColValue, changed
        ''' through FnChngEntColValues, and written back into the reply by FuncSetXMLString.
        ''' </summary>
        Dim ColnEntVar() As Collection
        Dim strOperation As String
        Dim colParam As Collection
        Dim strMnuId As String
        Dim strPKID As String
        Dim strScrMnVal As String
        Dim strMnVal As String
        Dim strScrKeyVal As String
        Dim strOprBrID As String
        Dim strScrChangXML As String
        Dim strMode As String
        Dim strCrtdBy As String
        Dim strCrtdDt As String
        Dim strBusnDt, strVchEntry As String
        Dim inti As Int32
        Dim intj As Int32
        Dim strCyID, strVchNo, strVchType As String
        Dim strTxnID, strIDHFetch As String
        Dim strFASTxnID As String
        Dim strFASID(), strPenAmt(2) As String
        Dim strBsnsXML As String
        Dim strBOXml As String
        Dim strDelXml As String
        Dim strBrID As String
        Dim strGLHeadXML As String
        Dim stroprID As String
        Dim strPrdID, strAcctID As String
        Dim intInsGrp As Integer
        Dim IntHdrCnt As Integer
        Dim strsetlmntID As String
        Dim strHdrPK As String
        Dim strJVNo As String
        Dim XMLSchema As String
        Dim ScrCaptnSchema As String
        ''' <summary>
        ''' Messages accumulate here through FuncAppendMessage and go back to the screen inside the
        ''' XML built by FuncSetXMLString.
        ''' </summary>
        Dim StrErrMsg As String
        Dim strResult() As String
        Dim strUserID As String
        Dim strLogDt As String
        ''' <summary>
        ''' Used as the connection key for objTxn and the DAL calls; FnRtnListItem builds it as menu
        ''' id, user id and log date-time joined together.
        ''' </summary>
        Dim strUniqueID As String
        Dim strConn As String
        Dim strLinkID As String
        Dim strScrID As String
        Dim strMsgID As String
        Dim strLang As String
        ''' <summary>
        ''' Set to "Y" once a connection or transaction is opened, so FnDeleteFrmDB's Catch block
        ''' knows whether a rollback is needed.
        ''' </summary>
        Dim strTxnFlg As String
        Dim strSendToEdit As String
        Dim strAppTag As String
        Dim strOprtnType As String
        Dim strMsgs As String
        Dim strTName As String
        Dim strPendingApp As String
        Dim strActualApp As String
        Public Property ScrXmlSchema() As String
            Get
                Return Me.XMLSchema
            End Get
            Set(ByVal value As String)
                Me.XMLSchema = value
            End Set
        End Property
        Public Property ScrXmlCaption() As String
            Get
                Return Me.ScrCaptnSchema
            End Get
            Set(ByVal value As String)
                Me.ScrCaptnSchema = value
            End Set
        End Property
        ''' <summary>
        ''' FnInitPage pulls the operation from the parent screen only when this is non-empty;
        ''' FnDelParentFrmUnAuth passes it to FnDeleteUnAuth.
        ''' </summary>
        Private _ParentMnuId As String
        Public Property ParentScrId() As String
            Get
                Return Me._ParentScrId
            End Get
            Set(ByVal value As String)
                Me._ParentScrId = value
            End Set
        End Property
        Private _ParentScrId As String
        Public Property ParentMnuId() As String
            Get
                Return Me._ParentMnuId
            End Get
            Set(ByVal value As String)
                Me._ParentMnuId = value
            End Set
        End Property
        ''' <summary>
        ''' XML of the parent screen, parsed by FnGetParentXmlInDS; FnGrabOprIdFrmPrnt needs a
        ''' DEP_tDepAcctMst table in it with at least one row.
        ''' </summary>
        Private _ParentXML As String
        Public Property ParentXML() As String
            Get
                Return Me._ParentXML
            End Get
            Set(ByVal value As String)
                Me._ParentXML = value
            End Set
        End Property
        Dim StrRptCode As String

        ''' <summary>
        ''' A separate field from _ParentMnuId behind the ParentMnuId property; FnDelParentFrmUnAuth
        ''' passes this one to the approval lookup and the other to the deletion.
        ''' </summary>
        Dim strParentMnuId As String
        Dim StrPrntBrID As String
        Dim StrPrntPrdId As String
        Dim StrPrntAcctID As String
        Dim strPrntScrMVal As String
        Dim objDalTxn As New DAL_DepInstLdgr
        Dim ObjILP As New clsInstLdgrPosting
        Dim objDal As New DEPOSITS_DAL.DAL_DepInstLdgr
        Dim objDraft As New THEMEPROCBSFRW.FRW.TTDraft.DAL_Draft
        Dim objTdll As New StrManip
        Dim objTxn As New DAComCon
        Dim objXMLMsg As New THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage
        Dim objseq As New THEMEPROCBSFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
        Dim objBConfg As New THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config
        Dim objApprval As New THEMEPROCBSFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Dim ObjChrgCal As New clsDmdChrgCalc
        Dim ObjIntCalc As New clsIRC_IntRoutine
        Dim objBRVld As New BRValidation.ClsBRValidation
        Dim objBLCom As New clsBLBusnValidation
        Dim objDALCom As New clsDALBusnValidation
        Dim objBsnscmp As New clsBusnsOprtnComp
        Dim objBnkSys As New DAL_THEMEPROCBS.clsTHEMEPROCBS
        Dim objBnkSysGen As New clsTHEMEPROCBSGEN
        Dim objVchEntry As New THEMEPROCBS.FAS.clsDAL_VoucherEntry
        Dim ObjApprptn As New DALAppropriation.clsDALAppropriation
        Dim objReports As New DAL_Reports.DAL_ViewReport
        Dim objViewReport As New THEMEPROCBS.OM_Reports.Report
        ''' <summary>
        ''' Receives the array returned by Fn_SAM_sParentAppr1 in FnDelParentFrmUnAuth.
        ''' </summary>
        Dim StrApp(2) As String

        ''' <summary>
        ''' Loads the screen for a request. Operation "N" prepares a blank new entry after checking
        ''' that the operation is allowed at the branch. "V", "U", "M", "H" and "G" load an existing
        ''' record through FnSelect. For any other code, element 0 of the result stays unset.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim strRes(2) As String
                dsDep = New DataSet
                strTxnFlg = ""
                ' Rebuilds dsDep and ColnEntVar from the request before FnAsgnXMLToStrVar reads
                ' values such as strOperation from them.
                Call objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
                Call FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)
                ' A new-operation request with strIDHFetch set to "Y" goes down the load path
                ' through FnSelect, not the blank-entry setup.
                If strIDHFetch = "Y" And strOperation = "N" Then
                    strOperation = "M"
                End If
                Select Case strOperation
                    Case "N"
                        strConn = objBConfg.GetCnStr
                        ' Only the "N" path opens a connection here, but the Finally block closes
                        ' strUniqueID's connection on every path.
                        objTxn.FuncCreateConnection(strUniqueID, strConn)
                        strTxnFlg = "Y"
                        Call objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "HideKeyFlds")
                        ' A "-1" reply lets the new entry go ahead; any other reply adds
                        ' validation message V031 against OprID and returns "0".
                        strResult = objDALCom.Fn_SAM_sCHKOperation(strUniqueID, strMnuId, strOprBrID, stroprID)
                        If strResult(0) = "-1" Then
                            ' Looks up the product linked to the chosen operation; its first row
                            ' supplies PrdID for the DDC check and the product defaults below.
                            strResult = objDal.Fn_SAM_sSelOprtnPrdID(strUniqueID, dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("OprID"), strMnuId)
                            If strResult(0) = "-1" Then
                                ' dsDum holds this lookup's result, and is empty when the lookup
                                ' does not return -1. The PrdID read for the DDC check and the
                                ' product defaults set below come from it.
                                dsDum = objTdll.FnXMLToDS(strResult(1), "")
                            Else
                                dsDum = New DataSet
                            End If
                            ' The DDC check runs only when the header carries a DDCID column and
                            ' the product lookup returned data.
                            If dsDep.Tables("DEP_tInstLdgrHdr").Columns.Contains("DDCID") AndAlso dsDum.Tables.Count <> 0 Then
                                Dim strDDCRes(2) As String
                                Dim dsDDC As New DataSet
                                strDDCRes = objDal.Fn_SAM_sSelIsDDCReq(strUniqueID, dsDum.Tables(0).Rows(0).Item("PrdID"))
                                If strDDCRes(0) = "-1" Then
                                    Dim drTask As DataRow
                                    Dim dcTask As DataColumnCollection
                                    ' TBLOMTASK is rebuilt from scratch. The blank row added
                                    ' before the columns stays at index 0, and each later
                                    ' FnTaskGroup call with IsNewDataRow True writes into a fresh
                                    ' row after it.
                                    dsDep.Tables.Remove("TBLOMTASK")
                                    dsDep.Tables.Add("TBLOMTASK")
                                    drTask = dsDep.Tables("TBLOMTASK").NewRow
                                    dsDep.Tables("TBLOMTASK").Rows.Add(drTask)
                                    dcTask = dsDep.Tables("TBLOMTASK").Columns
                                    With dcTask
                                        .Add("CTLID", Type.GetType("System.String"))
                                        .Add("ENABLE", Type.GetType("System.String"))
                                        .Add("VISIBLE", Type.GetType("System.String"))
                                        .Add("READONLY", Type.GetType("System.String"))
                                        .Add("ROWHIDE", Type.GetType("System.String"))
                                        .Add("CLEARCTL", Type.GetType("System.String"))
                                        .Add("FOCUSTOCTRL", Type.GetType("System.String"))
                                    End With
                                    dsDDC = objTdll.FnXMLToDS(strDDCRes(1), "")
                                    ' When the product needs a DDC, TXTDDCID is enabled and shown.
                                    ' Otherwise it is disabled and hidden, its row is hidden and
                                    ' its value cleared.
                                    If dsDDC.Tables(0).Rows(0).Item("IsDDCReq") = "Y" Then
                                        FnTaskGroup(dsDep, "TXTDDCID", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                                    Else
                                        FnTaskGroup(dsDep, "TXTDDCID", "n"c, "n"c, "n"c, "y"c, "y"c, Nothing, True)
                                    End If
                                End If
                            End If
                            ' A new entry always starts in instalment group 1.
                            dsDep.Tables(strTName).Rows(0).Item("InsGrpID") = 1
                            Call objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("Oprtn") = strOperation
                            dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("BusnDt") = strBusnDt
                            dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("BrID") = strOprBrID
                            dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("CyID") = strCyID
                            ' Adds a task row that puts the focus on TXTAcctID. All other flags
                            ' are left out, so they are written as empty strings.
                            FnTaskGroup(dsDep, "TXTAcctID", , , , , , "TXTAcctID", True)
                            ' If the product lookup failed, PrdID and AppropReq are blanked
                            ' instead of keeping values from the incoming XML.
                            If dsDum.Tables.Count <> 0 Then
                                If dsDum.Tables(0).Rows.Count <> 0 Then
                                    dsDep.Tables(strTName).Rows(0).Item("PrdID") = dsDum.Tables(0).Rows(0).Item("PrdID")
                                    dsDep.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = dsDum.Tables(0).Rows(0).Item("ShowApprop")
                                    dsDep.Tables(strTName).Rows(0).Item("BrID") = strOprBrID
                                End If
                            Else
                                dsDep.Tables(strTName).Rows(0).Item("PrdID") = ""
                                dsDep.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = ""
                            End If
                            ' The "N" path reports success once the operation check passes,
                            ' whether or not the product lookup found anything.
                            strRes(0) = "-1"
                        Else
                            Dim strMsg As String
                            strRes(0) = "0"
                            ' Builds message text from resource V031 in the user's language, using
                            ' the OprID caption from the screen caption schema.
                            strMsg = objXMLMsg.FnGetMsg("V031", strLang, "OprID", "DEP_tInstLdgrHdr", ScrXmlCaption)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V031", "VALIDATION", strMsg, "")
                        End If
                    Case "V", "U", "M", "H", "G"
                        ' Any reply other than "0" from FnSelect counts as success and is
                        ' normalised to "-1". DynTlBrChange is set to "P|Y" only in that case.
                        strRes = FnSelect(strXml)
                        If strRes(0) <> "0" Then
                            dsDep.Tables("TBLCONTROLDEF").Rows(0).Item("DynTlBrChange") = "P|Y"
                            strRes(0) = "-1"
                        End If
                End Select
                ' The rebuilt XML is returned on both success and failure, so validation messages
                ' reach the screen.
                strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                FnFetchFrmDB = strRes
            Catch ex As Exception
                Throw
            Finally
                objTxn.FuncCloseConnection(strUniqueID)
            End Try
        End Function

        ''' <summary>
        ''' Writes one row of control instructions into TBLOMTASK: the control id, the enable,
        ''' visible, read-only, row-hide and clear flags, and a control to focus. It returns no
        ''' value and relies on the table already having all seven columns.
        ''' </summary>
        Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
            Try
                ' Without IsNewDataRow the last existing row is overwritten; an empty table gives
                ' index -1 and the row access fails.
                Dim intRow As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
                If IsNewDataRow Then
                    ' Example: with 1 row, intRow goes from 0 to 1, Rows.Count of 1 is not above
                    ' 1, so a second row is added and filled.
                    intRow = intRow + 1
                    If dsTask.Tables("TBLOMTASK").Rows.Count <= intRow Then
                        Dim drNew As DataRow = dsTask.Tables("TBLOMTASK").NewRow
                        dsTask.Tables("TBLOMTASK").Rows.Add(drNew)
                    End If
                End If
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("CTLID") = CtlID
                ' A Char parameter left out is Nothing, that is Chr(0), so an omitted flag is
                ' written as an empty string instead of a character.
                If yRnEnable <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intRow).Item("ENABLE") = yRnEnable
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intRow).Item("ENABLE") = ""
                End If
                If yRnVisible <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intRow).Item("VISIBLE") = yRnVisible
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intRow).Item("VISIBLE") = ""
                End If
                If yRnReadOnly <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intRow).Item("READONLY") = yRnReadOnly
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intRow).Item("READONLY") = ""
                End If
                If yRnRowHide <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intRow).Item("ROWHIDE") = yRnRowHide
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intRow).Item("ROWHIDE") = ""
                End If
                If yRnClearCtl <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intRow).Item("CLEARCTL") = yRnClearCtl
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intRow).Item("CLEARCTL") = ""
                End If
                ' VB treats Nothing and "" as equal in this comparison, so an empty control id is
                ' also written as "".
                If FocusToCtlID <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intRow).Item("FOCUSTOCTRL") = FocusToCtlID
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intRow).Item("FOCUSTOCTRL") = ""
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Routes a save request by operation code. The default result is "-1" with the request XML
        ''' unchanged, which is what any code not listed returns.
        ''' </summary>
        Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
            Try
                Dim strRes(2) As String
                strRes(0) = "-1"
                strRes(1) = strXml
                Call FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)
                Select Case strOperation
                    ' Codes NC, MC, GC, VA, A and R all go to FnConfirm, which receives the
                    ' AllowOverride flag; drafts go to FnSetDraft, VR to FnReject and P to
                    ' Fnprint.
                    Case "NC", "MC", "GC", "VA", "A", "R"
                        strRes = FnConfirm(strXml, AllowOverride)
                    Case "NF", "GF"
                        strRes = FnSetDraft(strXml)
                    Case "VR"
                        strRes = FnReject(strXml, AllowOverride)
                    Case "P"
                        strRes = Fnprint(strXml, AllowOverride)
                End Select
                FnSetToDB = strRes
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Deletes the instalment ledger entries of group intInsGrp for the operating branch and
        ''' business date. Commit and rollback are decided by the reply from FnDeleteInstLdgrEntry.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim strDelRes(2) As String
                Dim strRes(2) As String
                Call FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                ' The delete runs in one read-committed transaction, so a failed reply leaves no
                ' partial change behind.
                objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.ReadCommitted)
                ' Marks the transaction as open before the delete, so an exception thrown by the
                ' delete is rolled back in the Catch block.
                strTxnFlg = "Y"
                strDelRes = ObjILP.FnDeleteInstLdgrEntry(strUniqueID, strOprBrID, strBusnDt, intInsGrp, "DEP", "Y")
                If strDelRes(0) = "-1" Then
                    objTxn.FuncCommitTransaction(strUniqueID)
                    strRes(0) = "-1"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "Process", objTdll.FNReadResource("P002", strLang, "MSG"), "")
                Else
                    ' On failure, element 1 of the delete reply is used as the message code, and
                    ' its text is read from resources in the user's language.
                    objTxn.FuncRollbackTransaction(strUniqueID)
                    strRes(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strDelRes(1), "Process", objTdll.FNReadResource(strDelRes(1), strLang, "MSG"), "")
                End If
                strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                FnDeleteFrmDB = strRes
            Catch ex As Exception
                If strTxnFlg = "Y" Then
                    objTxn.FuncRollbackTransaction(strUniqueID)
                End If
                Throw
            Finally
                objTxn.FuncCloseConnection(strUniqueID)
            End Try
        End Function

        ''' <summary>
        ''' Returns the XML of a lookup list for the purpose code given. ColnEntVar and dsDep are
        ''' rebuilt first, so this call replaces state left by earlier calls.
        ''' </summary>
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
            Try
                Dim colParamName As New Collection
                colParam = New Collection
                dsDep = New DataSet
                Call objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
                strUserID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strMnuId = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strLogDt = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                ' Joins menu id, user id and log date-time into the key that the list query runs
                ' under.
                strUniqueID = strMnuId & strUserID & strLogDt
                Select Case strPurpose
                    ' BSOPR sends three parameters, the last an empty operation id, so the list
                    ' covers operations for the menu and branch.
                    Case "BSOPR"
                        colParam.Add(objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVMNUID"))
                        colParam.Add(objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVBRID"))
                        colParam.Add("")
                        colParamName.Add("@p_MnuID")
                        colParamName.Add("@p_BrID")
                        colParamName.Add("@p_OprID")
                    ' "CY", like any other code, sends empty parameter collections.
                    Case "CY"
                End Select
                objBnkSys.FuncInitComp()
                dsDep = objBnkSys.FnRtnListItem(strUniqueID, strPurpose, colParam, colParamName)
                FnRtnListItem = objTdll.FnDSToXML(dsDep)
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Parses ParentXML into a new DataSet. XmlReadMode.Auto takes an inline schema when there
        ''' is one and otherwise infers tables from the elements.
        ''' </summary>
        Private Function FnGetParentXmlInDS() As DataSet
            Try
                Dim dsGrabbedPrntXmlDS As New DataSet
                Dim srPrntXml As New System.IO.StringReader(ParentXML)
                dsGrabbedPrntXmlDS.ReadXml(srPrntXml, XmlReadMode.Auto)
                Return dsGrabbedPrntXmlDS
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Reads the parent record's approval details into StrApp and then removes the parent
        ''' screen's entry for the parent menu, main value and branch through FnDeleteUnAuth. It
        ''' returns no value.
        ''' </summary>
        Private Function FnDelParentFrmUnAuth()
            Dim dsParentAppr As DataSet
            Dim strResult(2) As String
            Try
                dsParentAppr = New DataSet
                StrApp = objDalTxn.Fn_SAM_sParentAppr1(strUniqueID, Me.strParentMnuId, strPrntScrMVal, StrPrntBrID)
                objApprval.FnDeleteUnAuth(strUniqueID, Me._ParentMnuId, strPrntScrMVal, StrPrntBrID)

            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Copies the operation of the parent deposit account into the header. When the parent has
        ''' no instalment group yet, the screen is switched to a new entry.
        ''' </summary>
        Private Function FnGrabOprIdFrmPrnt(ByRef dsDep As DataSet)
            Dim dsData As New DataSet
            Dim dsGrabbedPrntXmlDS As DataSet
            Dim StrBrId, strBusnsDt As String
            Dim strResult(2) As String

            dsGrabbedPrntXmlDS = New DataSet
            dsGrabbedPrntXmlDS = FnGetParentXmlInDS()
            StrBrId = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' The parent values are read before the Try block, so a missing table or row fails
            ' before any connection is opened.
            StrPrntPrdId = dsGrabbedPrntXmlDS.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID")
            StrPrntAcctID = dsGrabbedPrntXmlDS.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID")
            strBusnsDt = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            Try
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                ' Finds the operation for the parent's product and account at the user's branch
                ' and business date; element 1 holds the result as XML.
                strResult = objDalTxn.Fn_Dep_sSelOprtnIDFrmPrnt(strUniqueID, StrBrId, StrPrntPrdId, StrPrntAcctID, strBusnsDt)
                If strResult(0) = "-1" Then
                    dsData = objTdll.FnXMLToDS(strResult(1))
                    dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("OprID") = dsData.Tables("Table").Rows(0).Item("OprtnID")
                    dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("DOprID") = dsData.Tables("Table").Rows(0).Item("OprtnName")
                    ' InsGrpID 0 means no group exists yet: evOprtnTag and strOperation both
                    ' become "N". Any other value is copied into the header.
                    If dsData.Tables("Table").Rows(0).Item("InsGrpID") = 0 Then
                        Call objBnkSysGen.FnChngEntColValues(ColnEntVar, "evOprtnTag", "N")
                        strOperation = "N"
                    Else
                        dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("InsGrpID") = dsData.Tables("Table").Rows(0).Item("InsGrpID")
                    End If
                End If
            Catch ex As Exception
                Throw
            Finally
                objTxn.FuncCloseConnection(strUniqueID)

            End Try
        End Function
        '-------------------------------------------------------Page Initialiser------------------------------------------------------------------
        Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

            ' Builds the screen's first state. It sets the task name, clears the record status,
            ' fills header defaults from the entity collection and, for DS130 opened from a
            ' parent, takes the operation from the parent.
            Dim strRes(2) As String

            Try
                dsDep = New DataSet
                Call objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
                strMnuId = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                Call objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "HideDepAmt")
                Call objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")
                dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("BusnDt") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                ' When evOprtnTag is "U" the header keeps the branch id that came in with the XML.
                If objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag") <> "U" Then
                    dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("BrID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                End If
                dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("CyID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVBRCYID")
                dsDep.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                dsDep.Tables("TBLCONTROL").Rows(0).Item("ScrID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strScrID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evScrId")

                'Set the menu id when the screen id and menu id differ.
                If strScrID = "DS130" And strMnuId = "DM198" Then
                    ' The new menu id is written both to the entity collection and to strMnuId, so
                    ' the reply and later steps in this call see DM130.
                    objBnkSysGen.FnChngEntColValues(ColnEntVar, "evMnuId", "DM130")
                    strMnuId = "DM130"
                End If

                ' Because VB compares Nothing as equal to "", an unset ParentMnuId also skips the
                ' parent lookup.
                If strScrID = "DS130" And Not (_ParentMnuId = "") Then
                    FnGrabOprIdFrmPrnt(dsDep)
                End If

                ' Initialisation always reports success; any failure comes back as a rethrown
                ' exception.
                strRes(0) = "-1"
                strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)

                FnInitPage = strRes
            Catch ex As Exception
                Throw
            End Try
        End Function
    End Class
End Namespace
