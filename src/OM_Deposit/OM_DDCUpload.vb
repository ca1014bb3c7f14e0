' Serves a deposit upload screen that saves, approves, rejects, loads and deletes Dep_tDDCUpLoad
' records keyed by branch, DDC, serial number and business date, and ships the uploaded file over
' FTP. Each public Fn method takes the screen XML, parses it into the shared entity-variable
' collection ColnEntVar and into datasets, branches on the operation tag, and calls the BL,
' business-rule, FTP, unauthorized-queue and DAL objects in turn. FnAssgnEvToStr has to run first
' in a call, because it sets the shared operation, user, language and strUnqID fields that the
' rest of the method reads. FnInitPage and FnCallFrmUIEvent do not call it. Connections and
' transactions live in objTxn under strUnqID and are closed in each Finally block. Results come
' back as string arrays with a status in slot 0 and the rebuilt screen XML in slot 1.
Imports System.Data
Imports System.IO
Namespace OM_Deposit
Public Class OM_DDCUpload



    ''' <summary>
    ''' Reads and changes entity variables held in ColnEntVar. objBnkSysGen below is a second
    ''' instance of the same class and is used the same way for the user id and the log time.
    ''' </summary>
    Dim objTHEMEPROCBSGEN As New THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN
    Dim objXMLMsg As New THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim ObjTHEMEPROCBS As New THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS
    Dim objTDll As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' Holds connections and transactions keyed by strUnqID. Every Fn method that opens a
    ''' connection closes it in its Finally block, early returns included.
    ''' </summary>
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objBbkConfig As New THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config
    Dim objuna As New THEMEPROCBSFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objdraft As New THEMEPROCBSFRW.FRW.TTDraft.DAL_Draft
    Dim objAdds As New THEMEPROCBS.DAL_Address
    Dim objDAL As New THEMEPROCBS.DAL_Deposits.DAL_DDCUpLoad
    ''' <summary>
    ''' Runs key validation and existence checks. ScrXmlSchema and ScrXmlCaption are copied onto it
    ''' right before each use, so it always sees this object's current values.
    ''' </summary>
    Dim objBL As New THEMEPROCBS.BL_Deposits.BL_DDCUpLoad
    Dim objCS As System.Configuration.ConfigurationSettings
    ''' <summary>
    ''' UploadFile returns an array whose slot 0 is "-1" when the upload went through. On any other
    ''' result, slot 1 carries a code that is used both as a message code and as a resource key.
    ''' </summary>
    Dim objFTP As New THEMEPROCBS.clsFTPConn()
    Dim objBRVld As New THEMEPROCBS.BRValidation.ClsBRValidation
    Dim objBnkSysGen As New THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN
    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    Dim _ParentXML As String
    Dim _ScrXmlCaption As String
    Dim _ScrXmlSchema As String
    Dim StrMnuId As String
    Dim strCrtdBy As String
    Dim strCrtdDtTime As String
    Dim strlang As String
    Dim strOPRTN As String
    Dim StrOprBrId As String
    Dim strCurrID As String
    Dim strBusnsDt As String
    Dim strScrID As String
    ''' <summary>
    ''' Key for objTxn connections and for every BL, DAL and queue call. It is built in
    ''' FnAssgnEvToStr from the user, the menu id and the date-time, so it changes with each
    ''' request's date-time.
    ''' </summary>
    Dim strUnqID As String
    Dim StrErrMsg As String
    Dim XMLSchema As String
    Dim StrPrdID As String
    Dim StrBrID As String
    Dim StrAcctID As String
    Dim StrConn As String
    Dim strCusId As String
    Dim strPKID As String
    ''' <summary>
    ''' Queue key for the unauthorized-change calls, joined with "|" from BrID, DDCID, SLNo and
    ''' BusnsDt. FnSetToDB, FnFetchFrmDB and FnDeleteFrmDB build it in the same order, so a change
    ''' queued by a save is found again by a fetch, an approval or a delete.
    ''' </summary>
    Dim strScrMnVal As String
    Dim strTblName As String
    Dim StrDispFld As String
    Dim StrtblNm As String
    Dim StrFldNm As String
    Dim StrMsgParam As String
    ''' <summary>
    ''' "Y" while FnSetToDB holds a transaction that has been neither committed nor rolled back; the
    ''' Finally block rolls back on "Y". Each explicit commit or rollback path sets it back to "N".
    ''' </summary>
    Dim strtxnflag As String
    ''' <summary>
    ''' Set to "0" only by the auto-approve branch of NC/GC, and read after the Select to pick
    ''' message P020 over P006.
    ''' </summary>
    Dim StrApprove As String
    Dim StrHist As String
    Dim strScrChangXML As String
    Dim SelectedItems As String
    Dim StrChrgId As String
    Dim strscreenxml As String
    Dim strLogDt As String
    Dim strUserID As String
    ''' <summary>
    ''' Entity variables parsed from the screen XML. Every method reads and changes this one field,
    ''' and it is serialized back into each response together with a dataset.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim colparam As Collection
    Dim colParamName As Collection
    ''' <summary>
    ''' Ds receives the parse done in FnAssgnEvToStr. DsRtn below receives a second parse of the
    ''' same XML and is what responses are built from, so changes to one are not seen in the other.
    ''' </summary>
    Dim Ds As New DataSet
    Dim DsObj As New DataSet
    Dim DsRtn As New DataSet
    Dim dsAutoGen As New DataSet
    Dim DsBy As New DataSet
    ''' <summary>
    ''' Declared with (2), so each of these arrays has three slots. Slot 0 carries the status: "-1"
    ''' for a step that went through and leads to commit, "0" for one that stopped. Slot 1 carries
    ''' the XML or the message.
    ''' </summary>
    Dim StrRet(2) As String
    Dim StrBLRet(2) As String
    Dim StrUnRet(2) As String
    Dim strPurpose(2) As String
    Dim strLclRet(2) As String
    Dim StrDALRet(2) As String
    Dim StrAppRet(2) As String
    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean
    Dim inti As Integer
    Dim DRW As DataRow
    Dim dsAddUpd As DataSet
    Dim dsAddRef As DataSet
    Dim dsadd As DataSet
    Dim StrDDCID As String
    Dim StringXml As String
    Dim StrSLNo As String
    Dim count As Integer
    Dim i As Integer
    Dim j As Integer
    Dim StrFileName As String
    Dim fs As FileInfo


    ''' <summary>
    ''' Caption XML handed to objBL and to the DAL update. FnReadCaption uses it to turn a table and
    ''' field into the text inserted into message V025.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
    ''' <summary>
    ''' Schema passed to every FuncGetXMLString parse and copied onto objBL and objDAL. It therefore
    ''' has to be set before any Fn method is called.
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
    ''' Prepares a new screen. It stamps the operator branch into TBLCONTROL, stamps the branch and
    ''' business date into Dep_tDDCUpLoad from evBrId and evBusnsDt, and returns "-1" with the
    ''' rebuilt XML. It skips FnAssgnEvToStr, so the shared user, operation and connection fields
    ''' keep whatever they held.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, DsRtn, StrErrMsg, _ScrXmlSchema)


            ' Row 0 has to exist in both tables. An empty table throws here, and the Catch passes
            ' the exception on unchanged.
            DsRtn.Tables("TBLCONTROL").Rows(0)("OprBrID") = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("BrID") = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("BusnsDt") = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg)
            Return StrRet

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Handles NC and GC (new save), MC (modified save), NF and GF (no work), A (approve a queued
    ''' change) and R (reject it). The save path runs key validation, business-rule validation, FTP
    ''' upload, an approval check, the row insert or update with any queue entry, and then the data
    ''' post. The transaction commits only if lclRetVal is still "-1" after all of these. Otherwise
    ''' it is rolled back and a log row is written in a new transaction.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim FTPStatus As String
        Try
            Dim strDBstatus As String
            Dim strDocum As String
            Dim tmpval As String
            Dim TmpQuestion As String


            Dim FTPArray() As String


            ' ReDim gives three empty slots. Only UploadFile fills them, so the upload test after
            ' the inner If reads an empty value when no upload was tried.
            ReDim FTPArray(2)
            Dim lclRetVal As String
            ' Stays "-1" while every step goes through. Any failing step sets "0", and each later
            ' step, as well as the final commit test, checks it before acting.
            lclRetVal = "-1"
            ' Parses into Ds and fills strOPRTN, strUnqID, the creator and time fields used below.
            ' It has to come before the connection is opened, because strUnqID is the connection
            ' key.
            FnAssgnEvToStr(strXml, ColnEntVar, Ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, DsRtn, StrErrMsg, _ScrXmlSchema)
            ' Keys come from the first table of the submitted XML and from Dep_tDDCUpLoad. The A
            ' branch later posts with these submitted keys, not with the values in the stored copy
            ' it loads.
            StrBrID = DsRtn.Tables(0).Rows(0)("BrID")
            StrDDCID = DsRtn.Tables(0).Rows(0)("DDCID")
            strPKID = DsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' For BrID 01, DDCID 05, SLNo 3 and business date D, the key is 01|05|3|D. The same
            ' four values in the same order are used in the other Fn methods, so the key matches
            ' across calls.
            strScrMnVal = DsRtn.Tables(0).Rows(0)("BrID") + "|" + DsRtn.Tables(0).Rows(0)("DDCID") + "|" + DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("SLNo") + "|" + DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("BusnsDt")
            strTblName = DsRtn.Tables(0).TableName

            StrDispFld = DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("DDCID")
            strBusnsDt = DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("BusnsDt")
            StrSLNo = DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("SLNo")


            ' Keeps the file name as entered, with any directory, because StrFileName is later
            ' reduced to the bare name under the FTP folders.
            DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("DispFileName") = DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("FileName")
            strUserID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strLogDt = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evDateTime")

            ' Opened before the Select, so even the NF and GF cases and the early validation
            ' returns pass through the Finally block that closes it.
            tranmode1 = objTxn.FuncCreateConnection(strUnqID, StrConn)

            Select Case strOPRTN
                Case "NC", "GC"

                    Dim SubXML As String
                    Dim StrMainTagXML As String


                    ' Turns escaped angle brackets back into markup: the once-escaped forms first,
                    ' then the double-escaped ones. For example, &amp;lt;Tag&amp;gt; becomes
                    ' <Tag>. Wrapping the result in MAINTAG gives FnBrValidation a single root
                    ' element.
                    SubXML = strXml.Replace("&lt;", "<")
                    SubXML = SubXML.Replace("&gt;", ">")
                    SubXML = SubXML.Replace("&amp;gt;", ">")
                    SubXML = SubXML.Replace("&amp;lt;", "<")
                    StrMainTagXML = "<MAINTAG>" & SubXML & "</MAINTAG>"
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' Key validation sees the DsRtn parse. A "0" result is handed back unchanged,
                    ' before any upload or transaction takes place.
                    StrBLRet = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg))
                    If StrBLRet(0) = "0" Then
                        Return StrBLRet
                    End If

                    ' Business-rule validation also receives the caption, the log time and the
                    ' user. A "0" result puts its message into StrErrMsg, and the upload and the
                    ' save are skipped.
                    strLclRet = objBRVld.FnBrValidation(StrMnuId, StrMainTagXML, strOPRTN, strUnqID, strlang, AllowOverride, ScrXmlCaption, strLogDt, strUserID, "", "")

                    If strLclRet(0) = "0" Then
                        StrErrMsg = strLclRet(1)
                    Else
                        ' FileInfo is used only for Name, so any directory in the entered path is
                        ' dropped. For example, C:\in\x.txt is uploaded as FTPDDCPath + BrID +
                        ' \Upload\x.txt, with FnBranchFolder checking BrID before it joins the
                        ' path.
                        StrFileName = DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("FileName")
                        fs = New System.IO.FileInfo(StrFileName)
                        StrFileName = System.Configuration.ConfigurationSettings.AppSettings.Get("FTPDDCPath") & FnBranchFolder(StrBrID) & "\Upload\" + fs.Name
                        ' The upload happens before the transaction below is begun and is not part
                        ' of it.
                        FTPArray = objFTP.UploadFile(StrFileName, StrBrID)

                        If FTPArray(0) = "-1" Then
                            ' The transaction starts only after a good upload. Setting strtxnflag
                            ' lets the Finally block roll back if an exception comes before the
                            ' explicit commit or rollback.
                            tranmode2 = objTxn.FuncBeginTransaction(strUnqID, 4096)
                            ' A "0" from FnChkApprv takes the auto-approve branch, which writes
                            ' the record approved and with history. Any other result writes the
                            ' record as pending and queues it for A or R.
                            strLclRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                            strtxnflag = "Y"

                            If strLclRet(0) = "0" Then
                                StrApprove = "0"
                                ' DsBy is a copy, so the approval fields land only in what is
                                ' saved and DsRtn, which builds the response, stays as submitted.
                                ' FnAssignToDS adds only missing columns, so a column already
                                ' present in the XML keeps its submitted value.
                                DsBy = DsRtn.Copy
                                FnAssignToDS(DsBy, "LstApprvdDt", strCrtdDtTime)
                                FnAssignToDS(DsBy, "LstApprvdBy", "AUTO")
                                FnAssignToDS(DsBy, "SendToEdit", "N")
                                FnAssignToDS(DsBy, "Approve", "Y")
                                FnAssignToDS(DsBy, "CrtdDt", strCrtdDtTime)
                                FnAssignToDS(DsBy, "CrtdBy", strCrtdBy)
                                FnAssignToDS(DsBy, "Reject", "N")
                                ' History flag for the insert: "Y" here, "N" in the pending
                                ' branch.
                                StrHist = "Y"


                                StrDALRet = objDAL.Fn_DEP_sInsDDCUpLoad(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, DsBy, StrErrMsg), StrHist, AllowOverride, strOPRTN)

                                If StrDALRet(0) <> "-1" Then
                                    lclRetVal = "0"
                                End If


                            Else

                                ' Pending save: the row is written with SendToEdit Y and Approve
                                ' N. The same copy is then serialized as the change XML and queued
                                ' under strScrMnVal, where a later A or R call finds it.
                                DsBy = DsRtn.Copy

                                FnAssignToDS(DsBy, "LstApprvdDt", "", "Dep_tDDCUpLoad")
                                FnAssignToDS(DsBy, "LstApprvdBy", "", "Dep_tDDCUpLoad")
                                FnAssignToDS(DsBy, "SendToEdit", "Y", "Dep_tDDCUpLoad")
                                FnAssignToDS(DsBy, "Approve", "N", "Dep_tDDCUpLoad")
                                FnAssignToDS(DsBy, "CrtdDt", strCrtdDtTime, "Dep_tDDCUpLoad")
                                FnAssignToDS(DsBy, "CrtdBy", strCrtdBy, "Dep_tDDCUpLoad")
                                FnAssignToDS(DsBy, "Reject", "N", "Dep_tDDCUpLoad")
                                StrHist = "N"
                                StrDALRet = objDAL.Fn_DEP_sInsDDCUpLoad(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, DsBy, StrErrMsg), StrHist, AllowOverride, strOPRTN)
                                If StrDALRet(0) <> "-1" Then
                                    lclRetVal = "0"
                                End If

                                strScrChangXML = objTDll.FnDSToXML(DsBy)
                                StrRet = objuna.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strCrtdBy, strCrtdDtTime, strScrChangXML)
                                If StrRet(0) <> "-1" Then
                                    lclRetVal = "0"
                                End If
                            End If
                        Else
                            ' A failed upload leaves nothing to save. Its message is added after
                            ' this inner If, from FTPArray(1).
                            lclRetVal = "0"
                        End If
                        ' For GC the saved draft under HDU_PK_ID is removed as part of a save that has
                        ' succeeded so far. A result other than "-1" there fails the whole save.
                        If strOPRTN = "GC" And lclRetVal = "-1" Then
                            StrRet = objdraft.FnDeleteDraft(strUnqID, strPKID)
                            If StrRet(0) <> "-1" Then
                                lclRetVal = "0"
                            End If
                        End If
                        ' Runs only when the save and any draft removal went through. The path is
                        ' rebuilt under FTPDBFilePath with the same bare name. A post result of
                        ' "0" or "1" fails the save with V209 or V228; any other result leaves
                        ' lclRetVal at "-1".
                        If lclRetVal = "-1" Then
                            fs = New System.IO.FileInfo(StrFileName)
                            StrFileName = System.Configuration.ConfigurationSettings.AppSettings.Get("FTPDBFilePath") & FnBranchFolder(StrBrID) & "\Upload\" + fs.Name
                            StrDALRet = objDAL.Fn_DEP_sInsDDCDataPost(strUnqID, StrFileName, strBusnsDt, StrSLNo, strOPRTN, StrDDCID, StrBrID, strCrtdBy)
                            If StrDALRet(0) = "0" Then
                                lclRetVal = "0"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V209", "VALIDATION", objTDll.FNReadResource("V209", strlang, "MSG"), "")
                                StrRet(0) = "0"
                            ElseIf StrDALRet(0) = "1" Then
                                lclRetVal = "0"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V228", "VALIDATION", objTDll.FNReadResource("V228", strlang, "MSG"), "")
                                StrRet(0) = "0"
                            End If
                        End If
                    End If


                    ' Sets the messages and decides commit or rollback only for a good upload. A
                    ' failed upload goes to the Else, which reports the FTP code.
                    If FTPArray(0) = "-1" Then
                        If lclRetVal = "-1" Then
                            ' StrApprove "0" means the auto-approve branch ran, so P020 is
                            ' reported. The pending save reports P006.
                            If StrApprove = "0" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objTDll.FNReadResource("P020", strlang, "MSG"), "")

                                StrRet(0) = "-1"

                            Else
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                                StrRet(0) = "-1"
                            End If
                        Else
                            StrRet(0) = "0"
                        End If


                        ' Commit is the one path where everything written in this transaction,
                        ' including queue and draft changes, is kept.
                        If lclRetVal = "-1" Then

                            objTxn.FuncCommitTransaction(strUnqID)
                            strtxnflag = "N"
                        Else
                            ' On failure, everything in the transaction is undone, and a fresh
                            ' transaction is opened only to write a log row for the file.
                            objTxn.FuncRollbackTransaction(strUnqID)
                            tranmode2 = objTxn.FuncBeginTransaction(strUnqID, 4096)
                            ' The log row uses StrFileName as it stands here. That is the
                            ' FTPDDCPath name unless the data post ran, in which case it is the
                            ' FTPDBFilePath name.
                            StrDALRet = objDAL.Fn_DEP_sInsLogFile(strUnqID, StrFileName, strBusnsDt, StrSLNo, strOPRTN, StrDDCID, StrBrID, strCrtdBy)
                            ' If the log write fails, it is rolled back as well and the earlier
                            ' messages stand. If it succeeds, the message list is reset so that
                            ' V227 is the only message, and the log row is committed.
                            If StrDALRet(0) <> "-1" Then
                                lclRetVal = "0"
                                StrRet(0) = "0"
                                objTxn.FuncRollbackTransaction(strUnqID)
                            Else
                                StrErrMsg = "<ERRMSG></ERRMSG>"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V227", "VALIDATION", objTDll.FNReadResource("V227", strlang, "MSG"), "")
                                objTxn.FuncCommitTransaction(strUnqID)
                                strtxnflag = "N"

                            End If

                        End If


                    Else
                        ' On a failed upload, FTPArray(1) serves as both the message code and the
                        ' resource key for its text.
                        FTPStatus = FTPArray(1)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, FTPStatus, "VALIDATION", objTDll.FNReadResource(FTPStatus, strlang, "MSG"), "")
                        StrRet(0) = "0"

                    End If


                ' Same shape as NC/GC, with four differences. Validation uses Ds instead of DsRtn.
                ' Business validation gets no caption, time or user. An auto-approved change
                ' updates the row instead of inserting it. There is no draft removal.
                Case "MC"
                    Dim SubXML As String
                    Dim StrMainTagXML As String


                    SubXML = strXml.Replace("&lt;", "<")
                    SubXML = SubXML.Replace("&gt;", ">")
                    SubXML = SubXML.Replace("&amp;gt;", ">")
                    SubXML = SubXML.Replace("&amp;lt;", "<")
                    StrMainTagXML = "<MAINTAG>" & SubXML & "</MAINTAG>"
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    StrBLRet = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, Ds, StrErrMsg))
                    If StrBLRet(0) = "0" Then
                        Return StrBLRet
                    End If


                    strLclRet = objBRVld.FnBrValidation(StrMnuId, StrMainTagXML, strOPRTN, strUnqID, strlang, AllowOverride, "", "", "", "", "")

                    If strLclRet(0) = "0" Then
                        StrErrMsg = strLclRet(1)
                    Else
                        StrFileName = DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("FileName")
                        fs = New System.IO.FileInfo(StrFileName)
                        StrFileName = System.Configuration.ConfigurationSettings.AppSettings.Get("FTPDDCPath") & FnBranchFolder(StrBrID) & "\Upload\" + fs.Name
                        FTPArray = objFTP.UploadFile(StrFileName, StrBrID)

                        If FTPArray(0) = "-1" Then
                            tranmode2 = objTxn.FuncBeginTransaction(strUnqID, 4096)
                            strtxnflag = "Y"
                            StrAppRet = objuna.FnChkApprv(strUnqID, StrMnuId)

                            ' Auto-approve: the stored row is updated from Ds with the
                            ' last-modified user and time, using strDBstatus Y and strDocum N.
                            If StrAppRet(0) = "0" Then
                                strDBstatus = "Y"
                                strDocum = "N"

                                DsBy = Ds.Copy
                                FnAssignToDS(DsBy, "LSTMODDT", strCrtdDtTime, "Dep_tDDCUpLoad")
                                FnAssignToDS(DsBy, "LSTMODBY", strCrtdBy, "Dep_tDDCUpLoad")
                                strLclRet = objDAL.FN_DEP_sUPDDDCUpLoad(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, DsBy, StrErrMsg), AllowOverride, strDBstatus, strDocum, strOPRTN, "")
                                If strLclRet(0) <> "-1" Then
                                    lclRetVal = "0"
                                End If
                            Else
                                ' The result of this lookup is checked below: "0" leads to a new
                                ' queue entry, and any other value updates the entry under the
                                ' same key.
                                StrUnRet = objuna.FnFetchFrmUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                                ' Here DsRtn itself receives the LSTMOD columns when they are
                                ' missing, so they also appear in the response XML.
                                FnAssignToDS(DsRtn, "LSTMODDT", strCrtdDtTime, "Dep_tDDCUpLoad")
                                FnAssignToDS(DsRtn, "LSTMODBY", strCrtdBy, "Dep_tDDCUpLoad")
                                strScrChangXML = objTDll.FnDSToXML(DsRtn)
                                ' The stored file is marked pending also when a rejected change is
                                ' taken in again.
                                StrHist = "Y"
                                StrHist = "N"
                                strLclRet = objDAL.Fn_DEP_sInsDDCUpLoad(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg), StrHist, AllowOverride, strOPRTN)
                                If strLclRet(0) <> "-1" Then
                                    lclRetVal = "0"
                                End If
                                If StrUnRet(0) = "0" Then
                                    StrUnRet = objuna.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strCrtdBy, strCrtdDtTime, strScrChangXML)
                                    If StrUnRet(0) <> "-1" Then
                                        lclRetVal = "0"
                                    End If
                                Else
                                    strDBstatus = "N"
                                    StrUnRet = objuna.FnUpdateUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strScrChangXML, strCrtdBy, strCrtdDtTime)
                                    If StrUnRet(0) <> "-1" Then
                                        lclRetVal = "0"
                                    End If
                                End If
                            End If
                        Else
                            lclRetVal = "0"
                        End If

                        ' Runs the same data post and the same V209/V228 handling as NC/GC, with
                        ' the path rebuilt under FTPDBFilePath.
                        If lclRetVal = "-1" Then

                            fs = New System.IO.FileInfo(StrFileName)
                            StrFileName = System.Configuration.ConfigurationSettings.AppSettings.Get("FTPDBFilePath") & FnBranchFolder(StrBrID) & "\Upload\" + fs.Name
                            StrDALRet = objDAL.Fn_DEP_sInsDDCDataPost(strUnqID, StrFileName, strBusnsDt, StrSLNo, strOPRTN, StrDDCID, StrBrID, strCrtdBy)
                            If StrDALRet(0) = "0" Then
                                lclRetVal = "0"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V209", "VALIDATION", objTDll.FNReadResource("V209", strlang, "MSG"), "")
                                StrRet(0) = "0"
                            ElseIf StrDALRet(0) = "1" Then
                                lclRetVal = "0"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V228", "VALIDATION", objTDll.FNReadResource("V228", strlang, "MSG"), "")
                                StrRet(0) = "0"
                            End If
                        End If

                    End If
                    ' Success is always reported as P001 here. There is no auto-approve variant of
                    ' the message as in NC/GC.
                    If FTPArray(0) = "-1" Then
                        If lclRetVal = "-1" Then

                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, Ds, StrErrMsg)

                            StrRet(0) = "-1"

                        Else
                            StrRet(0) = "0"
                        End If
                        If lclRetVal = "-1" Then
                            objTxn.FuncCommitTransaction(strUnqID)
                            strtxnflag = "N"
                        Else
                            ' Same recovery as NC/GC: roll back, then write a log row in a new
                            ' transaction, and commit it only when it succeeds with V227 as the
                            ' only message.
                            objTxn.FuncRollbackTransaction(strUnqID)
                            tranmode2 = objTxn.FuncBeginTransaction(strUnqID, 4096)
                            StrDALRet = objDAL.Fn_DEP_sInsLogFile(strUnqID, StrFileName, strBusnsDt, StrSLNo, strOPRTN, StrDDCID, StrBrID, strCrtdBy)
                            If StrDALRet(0) <> "-1" Then
                                lclRetVal = "0"
                                StrRet(0) = "0"
                                objTxn.FuncRollbackTransaction(strUnqID)
                            Else
                                StrErrMsg = "<ERRMSG></ERRMSG>"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V227", "VALIDATION", objTDll.FNReadResource("V227", strlang, "MSG"), "")
                                objTxn.FuncCommitTransaction(strUnqID)
                                strtxnflag = "N"
                            End If

                        End If


                    Else
                        FTPStatus = FTPArray(1)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, FTPStatus, "VALIDATION", objTDll.FNReadResource(FTPStatus, strlang, "MSG"), "")
                        StrRet(0) = "0"

                    End If

                ' NF and GF save nothing. They return "-1" with the XML rebuilt after the Select.
                Case "NF"
                    StrRet(0) = "-1"

                Case "GF"
                    StrRet(0) = "-1"

                ' Approves the queued change under strScrMnVal. A FnApprove result of "1" goes on
                ' to apply the change. Results "2" to "5" each map to a message code and end in
                ' rollback.
                Case "A"
                    Dim strStatus As String
                    ' This local StrAppRet hides the field of the same name inside this Case.
                    Dim StrAppRet(2) As String

                    ReDim StrAppRet(2)
                    Dim DsBind As DataSet
                    Dim ds1 As DataSet
                    Dim DsCust As DataSet
                    Dim intk As Integer
                    strPKID = Ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    tranmode2 = objTxn.FuncBeginTransaction(strUnqID, 4096)
                    strtxnflag = "Y"

                    StrAppRet = objuna.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strCrtdBy, strCrtdDtTime)
                    If StrAppRet(0) = "1" Then
                        ' StrAppRet(1) is XML whose first row holds the stored screen XML in
                        ' column 0 and further values in the remaining columns.
                        ds1 = objTDll.FnXMLToDS(StrAppRet(1), "")
                        DsCust = objTDll.FnXMLToDS(ds1.Tables(0).Rows(0)(0), "")
                        DsBind = DsCust.Copy
                        ' With four columns, intk runs 1 to 3, so column 0, the screen XML, is
                        ' skipped. Each value is written into Dep_tDDCUpLoad under its column
                        ' name. FnAssignToDSApp overwrites existing columns but skips empty
                        ' values, so an empty cell leaves the stored value in place.
                        For intk = 1 To ds1.Tables(0).Columns.Count - 1
                            FnAssignToDSApp(DsBind, ds1.Tables(0).Columns(intk).ToString, ds1.Tables(0).Rows(0)(intk), "Dep_tDDCUpLoad")
                        Next
                        objDAL.ScrXmlSchema = _ScrXmlSchema
                        strDBstatus = "N"
                        strDocum = "Y"
                        FnAssignToDSApp(DsBind, "SendToEdit", "N", "Dep_tDDCUpLoad")
                        FnAssignToDSApp(DsBind, "Reject", "N", "Dep_tDDCUpLoad")
                        ' The file name comes from the stored copy, not the submitted XML, and is
                        ' only rebuilt under FTPDBFilePath. No FTP upload happens on approval.
                        StrFileName = DsBind.Tables("Dep_tDDCUpLoad").Rows(0)("FileName")
                        fs = New System.IO.FileInfo(StrFileName)
                        StrFileName = System.Configuration.ConfigurationSettings.AppSettings.Get("FTPDBFilePath") & FnBranchFolder(StrBrID) & "\Upload\" + fs.Name
                        ' Updates the row with strDBstatus N and strDocum Y, and passes the
                        ' caption, which the save paths do not.
                        StrDALRet = objDAL.FN_DEP_sUPDDDCUpLoad(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, DsBind, StrErrMsg), AllowOverride, strDBstatus, strDocum, strOPRTN, _ScrXmlCaption)

                        If StrDALRet(0) <> "-1" Then
                            lclRetVal = "0"
                        End If
                        ' A failed update returns at once with the DAL message. strtxnflag is
                        ' cleared after the rollback, so the Finally block only closes the
                        ' connection.
                        If lclRetVal = "0" Then

                            StrErrMsg = StrDALRet(1)
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg)
                            objTxn.FuncRollbackTransaction(strUnqID)
                            strtxnflag = "N"
                            StrRet(0) = "0"
                            Return StrRet

                        End If
                        ' The update went through by this point, so the queue entry is deleted. If
                        ' the delete fails, lclRetVal becomes "0" and the whole approval rolls
                        ' back.
                        If StrDALRet(0) = "-1" Then
                            StrUnRet = objuna.FnDeleteUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                            If StrUnRet(0) <> "-1" Then
                                lclRetVal = "0"
                            End If


                        End If

                        ' Posts with StrBrID, StrDDCID, StrSLNo and strBusnsDt from the submitted
                        ' XML, and with the path built from the stored file name.
                        StrDALRet = objDAL.Fn_DEP_sInsDDCDataPost(strUnqID, StrFileName, strBusnsDt, StrSLNo, strOPRTN, StrDDCID, StrBrID, strCrtdBy)

                        ' A post that did not return "-1" adds V025, with the FileName caption as
                        ' its parameter.
                        If StrDALRet(0) <> "-1" Then
                            lclRetVal = "0"
                            StrtblNm = "Dep_tDDCUpLoad"
                            StrFldNm = "FileName"
                            StrMsgParam = objXMLMsg.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                            tmpval = objTDll.FNReadResource("V025", strlang, "MSG")
                            TmpQuestion = objXMLMsg.FnAssgnMsgParam(StrMsgParam, tmpval)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V025", "VALIDATION", TmpQuestion, "")

                            strLclRet(1) = StrErrMsg
                            StrRet(0) = "0"
                        End If
                        ' P003 goes with commit and E001 with rollback. Either way, the code is
                        ' appended after this If chain.
                        If lclRetVal = "-1" Then
                            strStatus = "P003"
                            StrRet(0) = "-1"
                        Else
                            strStatus = "E001"
                            StrRet(1) = "-1"
                        End If
                    ElseIf StrAppRet(0) = "2" Then
                        strStatus = "P014"
                        lclRetVal = "0"
                    ElseIf StrAppRet(0) = "3" Then
                        strStatus = "P007"
                        lclRetVal = "0"
                    ElseIf StrAppRet(0) = "4" Then
                        strStatus = "V040"
                        lclRetVal = "0"
                    ElseIf StrAppRet(0) = "5" Then
                        strStatus = "P008"
                        lclRetVal = "0"
                    End If
                    ' Every A outcome appends exactly one status message before the
                    ' commit-or-rollback step.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strStatus, "Process", objTDll.FNReadResource(strStatus, strlang, "MSG"), "")
                    If lclRetVal = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                        strtxnflag = "N"
                        StrRet(0) = "-1"
                    Else

                        objTxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                        StrRet(0) = "0"
                    End If
                Case "R"
                    Dim strStatus As String
                    Dim StrAppRet(2) As String

                    tranmode2 = objTxn.FuncBeginTransaction(strUnqID, 4096)
                    strtxnflag = "Y"
                    ' A reject is refused as an approval is. Otherwise the queue entry is rejected and
                    ' the stored file only marked rejected: its values, file name and collections stay
                    ' as they were, so an approved file stays approved and a new one is never posted.
                    StrAppRet = objuna.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strCrtdBy, strCrtdDtTime)
                    If StrAppRet(0) = "1" Then
                        ' FnReject runs only after FnApprove returns "1", and the row is marked
                        ' rejected only when FnReject returns "-1". P004 needs both.
                        StrAppRet = objuna.FnReject(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                        If StrAppRet(0) = "-1" Then StrAppRet = objDAL.Fn_DEP_sDDCUpLoad_REJ(strUnqID, StrBrID, StrDDCID, StrSLNo, strBusnsDt)
                        strStatus = If(StrAppRet(0) = "-1", "P004", "E001")
                    ElseIf StrAppRet(0) = "2" Then
                        strStatus = "P014"
                    ElseIf StrAppRet(0) = "3" Then
                        strStatus = "P007"
                    ElseIf StrAppRet(0) = "4" Then
                        strStatus = "V040"
                    Else
                        strStatus = "P008"
                    End If
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strStatus, "Process", objTDll.FNReadResource(strStatus, strlang, "MSG"), "")
                    ' Only P004 commits. Every other status rolls back the whole transaction, the
                    ' FnApprove call included.
                    If strStatus = "P004" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                        StrRet(0) = "-1"
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                        StrRet(0) = "0"
                    End If
                    strtxnflag = "N"

            End Select

            ' Every case that gets here, NF and GF included, returns DsRtn and the collected
            ' messages as XML. The early returns skip this step.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg)
            Return StrRet

        Catch ex As Exception
            Throw

        Finally
            ' Rolls back only a transaction left open by an exception, since each normal path
            ' clears the flag. The connection is always closed.
            If strtxnflag = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            objTxn.FuncCloseConnection(strUnqID)

        End Try

    End Function
    ''' <summary>
    ''' Loads the screen for N (next serial), M (queued change), G, U (queue entry by primary key),
    ''' H (history) or V (stored row). No transaction is opened. Each branch that loads a row also
    ''' fills in the branch and DDC display names, and most of them fill in the record status.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try

            Dim dsStatus As DataSet
            Dim DsDDCUpload As DataSet
            Dim DsPrdtDef As DataSet
            Dim DsUnProd As DataSet
            Dim DsTemp As DataSet
            Dim DsHis As DataSet
            Dim dstab As DataTable
            Dim strLclUpload As String
            Dim StrCollTypId(2) As String

            DsPrdtDef = New DataSet
            ' Preset so that cases which change nothing, such as G, and validation results other
            ' than "0", return "-1".
            StrRet(0) = "-1"
            FnAssgnEvToStr(strXml, ColnEntVar, Ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, DsRtn, StrErrMsg, _ScrXmlSchema)
            strPKID = DsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            StrBrID = DsRtn.Tables(0).Rows(0)("BrID")
            StrDDCID = DsRtn.Tables(0).Rows(0)("DDCID")
            strUserID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strLogDt = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strScrMnVal = DsRtn.Tables(0).Rows(0)("BrID") + "|" + DsRtn.Tables(0).Rows(0)("DDCID") + "|" + DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("SLNo") + "|" + DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("BusnsDt")
            StrSLNo = DsRtn.Tables(0).Rows(0)("SLNo")
            strTblName = DsRtn.Tables(0).TableName
            StrDispFld = DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("DDCID")

            tranmode1 = objTxn.FuncCreateConnection(strUnqID, StrConn)

            Select Case strOPRTN
                Case "N"

                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    StrBLRet = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg))
                    If StrBLRet(0) = "0" Then
                        StrRet(0) = StrBLRet(0)
                        StrRet(1) = StrBLRet(1)
                        Return StrRet
                    ElseIf StrBLRet(0) = "-1" Then

                        ' Next serial for the branch, the DDC and the evBusnsDt business date. A
                        ' stored value of 4 gives 5. A result of "0", or a failed lookup, gives 1.
                        StrDALRet = objDAL.Fn_DEP_sFetchDDCSlNo(strUnqID, StrBrID, StrDDCID, strBusnsDt)
                        If StrDALRet(0) = "-1" Then
                            If StrDALRet(1) = "0" Then
                                DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("SLNo") = "1"
                            Else
                                DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("SLNo") = CInt(StrDALRet(1)) + 1
                            End If
                        Else
                            DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("SLNo") = "1"
                        End If

                        ' Display names: the returned columns BrName and DDCName are renamed to
                        ' DBrID and DDDCID, added to DsRtn if absent, and copied from row 0. The
                        ' same block recurs in M, U, H and V.
                        StrCollTypId = objDAL.Fn_DEP_sUpLoadDesc(strUnqID, StrBrID, StrDDCID)
                        If StrCollTypId(0) = "-1" Then
                            DsPrdtDef = objTDll.FnXMLToDS(StrCollTypId(1), "")
                            ' The returned table is renamed so that it can be addressed by the
                            ' same name as the screen table.
                            DsPrdtDef.Tables(0).TableName = "Dep_tDDCUpLoad"
                            DsPrdtDef.Tables("Dep_tDDCUpLoad").Columns("BrName").ColumnName = "DBrID"
                            DsPrdtDef.Tables("Dep_tDDCUpLoad").Columns("DDCName").ColumnName = "DDDCID"
                            If Not DsRtn.Tables("Dep_tDDCUpLoad").Columns.Contains("DBrID") Then
                                DsRtn.Tables("Dep_tDDCUpLoad").Columns.Add("DBrID")
                            End If
                            If Not DsRtn.Tables("Dep_tDDCUpLoad").Columns.Contains("DDDCID") Then
                                DsRtn.Tables("Dep_tDDCUpLoad").Columns.Add("DDDCID")
                            End If

                            DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("DBrID") = DsPrdtDef.Tables("Dep_tDDCUpLoad").Rows(0)("DBrID")
                            DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("DDDCID") = DsPrdtDef.Tables("Dep_tDDCUpLoad").Rows(0)("DDDCID")

                        End If
                        StrRet(0) = "-1"
                    End If

                Case "M"
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    StrBLRet = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg))

                    ' Validation failure returns "0" with the BL message. A hit in FnChkExists
                    ' returns "1", so the caller can tell the two apart.
                    If StrBLRet(0) = "0" Then
                        strLclRet(1) = StrBLRet(1)
                        strLclRet(0) = "0"
                        Return strLclRet
                    ElseIf StrBLRet(0) = "-1" Then

                        strLclRet = objBL.FnChkExists(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg))
                        If strLclRet(0) = "0" Then
                            strLclRet(1) = strLclRet(1)
                            strLclRet(0) = "1"
                            Return strLclRet
                        ElseIf strLclRet(0) = "-1" Then
                            ' Queue lookup: "6" stops with P010, "0" stops with V038, and any
                            ' other result loads the queued copy.
                            strLclRet = objuna.FnFetchFrmUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                            If strLclRet(0) = "6" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objTDll.FNReadResource("P010", strlang, "MSG"), "")
                                StrRet(0) = "0"
                            ElseIf strLclRet(0) <> "0" Then


                                DsTemp = objTDll.FnXMLToDS(strLclRet(1), "")
                                ' The queued screen XML in the first cell replaces DsRtn entirely.
                                ' StrBrID, StrDDCID and StrSLNo still hold the submitted values
                                ' for the status and name lookups below.
                                DsRtn = objTDll.FnXMLToDS(DsTemp.Tables(0).Rows(0)(0), "")
                                ObjTHEMEPROCBS.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                                ' A status read that does not return "-1" leaves the
                                ' modified-status entity variables as FnReturnRecStatusEnt set
                                ' them.
                                StrDALRet = objDAL.FnFetchRecStatus(strUnqID, StrBrID, StrDDCID, StrSLNo, strBusnsDt)
                                If StrDALRet(0) = "-1" Then
                                    dsStatus = objTDll.FnXMLToDS(StrDALRet(1), "")
                                    objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStatus.Tables(0).Rows(0)("SendToEdit"))
                                    objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStatus.Tables(0).Rows(0)("LstModBy"))
                                    objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStatus.Tables(0).Rows(0)("LstModDt"))
                                End If
                                StrRet(0) = "-1"
                                StrCollTypId = objDAL.Fn_DEP_sUpLoadDesc(strUnqID, StrBrID, StrDDCID)
                                If StrCollTypId(0) = "-1" Then
                                    DsPrdtDef = objTDll.FnXMLToDS(StrCollTypId(1), "")
                                    DsPrdtDef.Tables(0).TableName = "Dep_tDDCUpLoad"
                                    DsPrdtDef.Tables("Dep_tDDCUpLoad").Columns("BrName").ColumnName = "DBrID"
                                    DsPrdtDef.Tables("Dep_tDDCUpLoad").Columns("DDCName").ColumnName = "DDDCID"
                                    If Not DsRtn.Tables("Dep_tDDCUpLoad").Columns.Contains("DBrID") Then
                                        DsRtn.Tables("Dep_tDDCUpLoad").Columns.Add("DBrID")
                                    End If
                                    If Not DsRtn.Tables("Dep_tDDCUpLoad").Columns.Contains("DDDCID") Then
                                        DsRtn.Tables("Dep_tDDCUpLoad").Columns.Add("DDDCID")
                                    End If

                                    DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("DBrID") = DsPrdtDef.Tables("Dep_tDDCUpLoad").Rows(0)("DBrID")
                                    DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("DDDCID") = DsPrdtDef.Tables("Dep_tDDCUpLoad").Rows(0)("DDDCID")

                                End If
                            Else
                                StrRet(0) = "0"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATION", objTDll.FNReadResource("V038", strlang, "MSG"), "")
                            End If
                        End If
                    End If
                Case "G"
                    StrRet(0) = "-1"
                Case "U"
                    DsUnProd = New DataSet
                    ' Takes the queue entry by HDU_PK_ID rather than by strScrMnVal. The key is
                    ' written back into the loaded copy, and the branch, DDC and serial are then
                    ' re-read from that copy.
                    strLclRet = objuna.FnGETUnAuth(strUnqID, strPKID)
                    DsUnProd = objTDll.FnXMLToDS(strLclRet(1), "")

                    DsRtn = objTDll.FnXMLToDS(DsUnProd.Tables(0).Rows(0)(0), "")
                    DsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    ObjTHEMEPROCBS.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                    StrBrID = DsRtn.Tables(0).Rows(0)("BrID")
                    StrDDCID = DsRtn.Tables(0).Rows(0)("DDCID")
                    StrSLNo = DsRtn.Tables(0).Rows(0)("SLNo")
                    ' The business date comes from the entity variable, not from the loaded row.
                    strBusnsDt = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                    dsStatus = New DataSet
                    StrDALRet = objDAL.FnFetchRecStatus(strUnqID, StrBrID, StrDDCID, StrSLNo, strBusnsDt)
                    If StrDALRet(0) = "-1" Then
                        dsStatus = objTDll.FnXMLToDS(StrDALRet(1), "")
                        objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStatus.Tables(0).Rows(0)("SendToEdit"))
                        objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStatus.Tables(0).Rows(0)("LstModBy"))
                        objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStatus.Tables(0).Rows(0)("LstModDt"))
                    End If
                    StrRet(0) = "-1"
                    StrCollTypId = objDAL.Fn_DEP_sUpLoadDesc(strUnqID, StrBrID, StrDDCID)
                    If StrCollTypId(0) = "-1" Then
                        DsPrdtDef = objTDll.FnXMLToDS(StrCollTypId(1), "")
                        DsPrdtDef.Tables(0).TableName = "Dep_tDDCUpLoad"
                        DsPrdtDef.Tables("Dep_tDDCUpLoad").Columns("BrName").ColumnName = "DBrID"
                        DsPrdtDef.Tables("Dep_tDDCUpLoad").Columns("DDCName").ColumnName = "DDDCID"
                        If Not DsRtn.Tables("Dep_tDDCUpLoad").Columns.Contains("DBrID") Then
                            DsRtn.Tables("Dep_tDDCUpLoad").Columns.Add("DBrID")
                        End If
                        If Not DsRtn.Tables("Dep_tDDCUpLoad").Columns.Contains("DDDCID") Then
                            DsRtn.Tables("Dep_tDDCUpLoad").Columns.Add("DDDCID")
                        End If

                        DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("DBrID") = DsPrdtDef.Tables("Dep_tDDCUpLoad").Rows(0)("DBrID")
                        DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("DDDCID") = DsPrdtDef.Tables("Dep_tDDCUpLoad").Rows(0)("DDDCID")

                    End If
                Case "H"
                    ' When the history call returns no tables, DsRtn stays as parsed and the
                    ' result is still "-1".
                    DsHis = objDAL.FN_DEP_sSelDDCUpLoad_H(strUnqID, strPKID)
                    If DsHis.Tables.Count > 0 Then
                        ' A DataTable can belong to only one DataSet, so the parsed table is
                        ' removed and a copy of the history table is added in its place.
                        dstab = DsHis.Tables("Dep_tDDCUpLoad").Copy
                        DsRtn.Tables.Remove("Dep_tDDCUpLoad")
                        DsRtn.Tables.Add(dstab)
                        StrBrID = DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("BrID")
                        StrDDCID = DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("DDCID")
                        StrSLNo = DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("SLNo")
                        strBusnsDt = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                        ObjTHEMEPROCBS.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")
                        dsStatus = New DataSet
                        StrDALRet = objDAL.FnFetchRecStatus(strUnqID, StrBrID, StrDDCID, StrSLNo, strBusnsDt)
                        If StrDALRet(0) = "-1" Then
                            dsStatus = objTDll.FnXMLToDS(StrDALRet(1), "")
                            objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStatus.Tables(0).Rows(0)("SendToEdit"))
                            objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStatus.Tables(0).Rows(0)("LstModBy"))
                            objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStatus.Tables(0).Rows(0)("LstModDt"))
                        End If
                        StrRet(0) = "-1"

                        StrCollTypId = objDAL.Fn_DEP_sUpLoadDesc(strUnqID, StrBrID, StrDDCID)
                        If StrCollTypId(0) = "-1" Then
                            DsPrdtDef = objTDll.FnXMLToDS(StrCollTypId(1), "")
                            DsPrdtDef.Tables(0).TableName = "Dep_tDDCUpLoad"
                            DsPrdtDef.Tables("Dep_tDDCUpLoad").Columns("BrName").ColumnName = "DBrID"
                            DsPrdtDef.Tables("Dep_tDDCUpLoad").Columns("DDCName").ColumnName = "DDDCID"
                            If Not DsRtn.Tables("Dep_tDDCUpLoad").Columns.Contains("DBrID") Then
                                DsRtn.Tables("Dep_tDDCUpLoad").Columns.Add("DBrID")
                            End If
                            If Not DsRtn.Tables("Dep_tDDCUpLoad").Columns.Contains("DDDCID") Then
                                DsRtn.Tables("Dep_tDDCUpLoad").Columns.Add("DDDCID")
                            End If

                            DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("DBrID") = DsPrdtDef.Tables("Dep_tDDCUpLoad").Rows(0)("DBrID")
                            DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("DDDCID") = DsPrdtDef.Tables("Dep_tDDCUpLoad").Rows(0)("DDDCID")

                        End If
                    End If


                Case "V"

                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' Validation uses Ds here. As in M, a "0" from FnChkExists returns "1".
                    StrBLRet = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, Ds, StrErrMsg))
                    If StrBLRet(0) = "0" Then
                        strLclRet(0) = StrBLRet(0)
                        strLclRet(1) = StrBLRet(1)
                        Return StrBLRet
                    ElseIf StrBLRet(0) = "-1" Then
                        strLclRet = objBL.FnChkExists(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, Ds, StrErrMsg))
                        If strLclRet(0) = "0" Then
                            strLclRet(1) = strLclRet(1)
                            strLclRet(0) = "1"
                            Return strLclRet

                        End If

                        ' Reads the stored row. When no tables come back, the response carries
                        ' P019 and status "0".
                        strLclUpload = objDAL.Fn_DEP_sSelDDCUpLoadDetl(strUnqID, StrBrID, StrDDCID, StrSLNo, strBusnsDt)
                        DsDDCUpload = objTDll.FnXMLToDS(strLclUpload, "")
                        If DsDDCUpload.Tables.Count > 0 Then
                            dstab = DsDDCUpload.Tables("Dep_tDDCUpLoad").Copy
                            DsRtn.Tables.Remove("Dep_tDDCUpLoad")
                            DsRtn.Tables.Add(dstab)

                            StrBrID = DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("BrID")
                            StrDDCID = DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("DDCID")
                            StrSLNo = DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("SLNo")
                            strBusnsDt = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                            ObjTHEMEPROCBS.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")
                            dsStatus = New DataSet
                            StrDALRet = objDAL.FnFetchRecStatus(strUnqID, StrBrID, StrDDCID, StrSLNo, strBusnsDt)
                            If StrDALRet(0) = "-1" Then
                                dsStatus = objTDll.FnXMLToDS(StrDALRet(1), "")
                                objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStatus.Tables(0).Rows(0)("SendToEdit"))
                                objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStatus.Tables(0).Rows(0)("LstModBy"))
                                objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStatus.Tables(0).Rows(0)("LstModDt"))
                            End If
                            StrRet(0) = "-1"

                            StrCollTypId = objDAL.Fn_DEP_sUpLoadDesc(strUnqID, StrBrID, StrDDCID)
                            If StrCollTypId(0) = "-1" Then
                                DsPrdtDef = objTDll.FnXMLToDS(StrCollTypId(1), "")
                                DsPrdtDef.Tables(0).TableName = "Dep_tDDCUpLoad"
                                DsPrdtDef.Tables("Dep_tDDCUpLoad").Columns("BrName").ColumnName = "DBrID"
                                DsPrdtDef.Tables("Dep_tDDCUpLoad").Columns("DDCName").ColumnName = "DDDCID"
                                If Not DsRtn.Tables("Dep_tDDCUpLoad").Columns.Contains("DBrID") Then
                                    DsRtn.Tables("Dep_tDDCUpLoad").Columns.Add("DBrID")
                                End If
                                If Not DsRtn.Tables("Dep_tDDCUpLoad").Columns.Contains("DDDCID") Then
                                    DsRtn.Tables("Dep_tDDCUpLoad").Columns.Add("DDDCID")
                                End If

                                DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("DBrID") = DsPrdtDef.Tables("Dep_tDDCUpLoad").Rows(0)("DBrID")
                                DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("DDDCID") = DsPrdtDef.Tables("Dep_tDDCUpLoad").Rows(0)("DDDCID")

                            End If
                        Else
                            StrRet(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                        End If

                    End If

            End Select

            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' Only the connection needs closing, because no branch of this method begins a
            ' transaction.
            objTxn.FuncCloseConnection(strUnqID)

        End Try

    End Function

    ''' <summary>
    ''' Deletes a stored upload for operation D. Queued changes under strScrMnVal are removed first,
    ''' then the row, all in one transaction. Any other operation tag changes nothing; the
    ''' transaction is rolled back in Finally and "-1" is returned.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' This local flag hides the field. It is True while the transaction is open, so the
        ' Finally block rolls back when an exception hits or when the tag is not D.
        Dim tranmode1 As Boolean
        Try

            Dim lclRetVal As String

            StrRet(0) = "-1"
            strLclRet(0) = "-1"
            lclRetVal = "-1"
            FnAssgnEvToStr(strXml, ColnEntVar, DsObj)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, DsRtn, StrErrMsg, _ScrXmlSchema)
            strScrMnVal = DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("BrID") + "|" + DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("DDCID") + "|" + DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("SLNo") + "|" + DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("BusnsDt")
            strTblName = DsRtn.Tables("Dep_tDDCUpLoad").TableName

            StrBrID = DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("BrID")
            StrDDCID = DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("DDCID")
            StrDispFld = DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("DDCID")
            strBusnsDt = DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("BusnsDt")
            StrSLNo = DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("SLNo")

            objTxn.FuncCreateConnection(strUnqID, StrConn)
            objTxn.FuncBeginTransaction(strUnqID, 4096)
            tranmode1 = True
            Select Case strOPRTN
                Case "D"
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' Validation here receives the raw strXml rather than a reserialized dataset.
                    strLclRet = objBL.FnKeyvaldtn(strUnqID, strXml)

                    If strLclRet(0) = "-1" Then
                        strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                        If strLclRet(0) <> "-1" Then
                            lclRetVal = "0"
                        End If

                        ' The row is deleted only when the queue cleanup returned "-1". Otherwise
                        ' lclRetVal is "0" and the cleanup result becomes the returned status.
                        If strLclRet(0) = "-1" Then

                            strLclRet = objDAL.Fn_DEP_sDDCUpLoad_DEL(strUnqID, StrBrID, StrDDCID, StrSLNo, strBusnsDt, strlang)
                            If strLclRet(0) <> "-1" Then
                                lclRetVal = "0"
                            End If

                            ' Success adds P002. A failed delete returns the DAL message with
                            ' status "0".
                            If strLclRet(0) = "-1" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                                strLclRet(1) = StrErrMsg

                            Else
                                StrErrMsg = strLclRet(1)

                                strLclRet(0) = "0"
                            End If
                        End If
                    Else
                        ' When key validation does not return "-1", the delete still runs if this
                        ' check returns "-1". Any other value becomes the returned status, nothing
                        ' is deleted, and the unchanged transaction commits.
                        strLclRet(0) = objDAL.Fn_DEP_sDDCUpLoad_Sedit_chk(strUnqID, StrBrID, StrDDCID, StrSLNo, strBusnsDt, strlang)
                        If strLclRet(0) = "-1" Then
                            strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                            If strLclRet(0) <> "-1" Then
                                lclRetVal = "0"
                            End If

                            If strLclRet(0) = "-1" Then

                                strLclRet = objDAL.Fn_DEP_sDDCUpLoad_DEL(strUnqID, StrBrID, StrDDCID, StrSLNo, strBusnsDt, strlang)
                                If strLclRet(0) <> "-1" Then
                                    lclRetVal = "0"
                                End If

                                If strLclRet(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                                    strLclRet(1) = StrErrMsg

                                Else
                                    StrErrMsg = strLclRet(1)

                                    strLclRet(0) = "0"
                                End If
                            End If

                        End If

                    End If


                    ' Either outcome clears tranmode1, so the Finally block does not roll back a
                    ' second time.
                    If lclRetVal = "-1" Then

                        objTxn.FuncCommitTransaction(strUnqID)
                        tranmode1 = False

                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                        tranmode1 = False

                    End If


            End Select
            ' The response XML is built for every tag, including those that did nothing.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg)

            StrRet(1) = strLclRet(1)
            StrRet(0) = strLclRet(0)

            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            If tranmode1 = True Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Sets evTASKNAME to one of two task names from the IsParent value in row 0 of the first
    ''' table, and returns "-1" with the XML. With no declared return type, the result is an Object
    ''' holding StrRet.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)


        objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, Ds, StrErrMsg, _ScrXmlSchema)
        If Ds.Tables(0).Rows(0)("IsParent") = True Then
            objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevel D")
        Else
            objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevelEn")
        End If
        StrRet(0) = "-1"
        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, Ds, StrErrMsg)
        Return StrRet

    End Function
    ''' <summary>
    ''' Parses strXML into the shared ColnEntVar and the given DataSet, then copies into fields the
    ''' entity values every Fn method relies on.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, StrErrMsg, _ScrXmlSchema)

            StrMnuId = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strBusnsDt = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strCurrID = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            ' User U1, menu M9 and date-time "T 1" give U1M9T1. Spaces are removed, so the key is
            ' one token.
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")

        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Sets one column on every row of the named table, adding it as a String column if missing.
    ''' Unlike FnAssignToDS, it overwrites existing columns. An empty value leaves the rows as they
    ''' are, but the column is still added. The default "0" is looked up as a table name, not as an
    ''' index.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblName As String = "0")

        Dim ColExists As Boolean = False
        Try


            ' These For variables hide the class fields i and j, which stay untouched.
            For i As Integer = 0 To DSet.Tables(StrTblName).Columns.Count - 1
                If DSet.Tables(StrTblName).Columns(i).ColumnName = strItmName Then
                    ColExists = True
                    Exit For
                End If
            Next
            If Not ColExists Then
                DSet.Tables(StrTblName).Columns.Add(strItmName, Type.GetType("System.String"))
            End If
            For j As Integer = 0 To DSet.Tables(StrTblName).Rows.Count - 1
                If Not strItmVal = "" Then
                    DSet.Tables(StrTblName).Rows(j)(strItmName) = strItmVal.ToString()
                End If
            Next
            Exit Function
        Catch
            Throw
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Adds a String column and fills every row with ItmVal, but only when the column is missing;
    ''' if the column exists, nothing is written. For example, if the dataset already holds Approve
    ''' as N, setting Approve to Y leaves N. An empty ItmVal adds the column with no values.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "Dep_tDDCUpLoad")
        Try


            If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))
                For intCount As Integer = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If Not (ItmVal = "") Then
                        DSet.Tables(TblNumber).Rows(intCount)(ItmName) = ItmVal.ToString()
                    End If

                Next
            End If


        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Returns BrID unchanged, for use as one folder level in the upload paths. Path.GetFileName
    ''' drops everything up to the last separator, so any value containing a separator differs from
    ''' its own file name. 01 passes, while ..\01 and a/b throw, as do . and .. on their own.
    ''' </summary>
    Private Function FnBranchFolder(ByVal BrID As String) As String
        If BrID <> Path.GetFileName(BrID) OrElse BrID = ".." OrElse BrID = "." Then
            Throw New ArgumentException("Invalid branch folder name.", "BrID")
        End If
        Return BrID
    End Function
End Class
End Namespace
