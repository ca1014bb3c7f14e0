' Serves the deposit account creation screen. Each public entry point unpacks an XML request into
' the shared entity-value collection and dataset, reads the operation tag, and routes to view,
' confirm, draft, print or delete logic. It returns a three-slot string array whose second slot
' carries the response XML. The fetch path opens a keyed database connection around the view call.
' Deletion opens its own connection, runs its checks and the delete inside one read-committed
' transaction, and commits or rolls back from the status code the data layer returns. Request
' values live in instance fields that every entry point overwrites, so dispatched helpers can read
' them without parameters, and calls on one instance must not interleave.
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports THEMEPROCBSFRW.FRW
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.TTDraft
Imports THEMEPROCBS
Imports THEMEPROCBSFRW.FRW.TTXMLMessage

Namespace DEPOSITS_OM
    Partial Public Class OM_DepAcctCreation


        ''' <summary>
        ''' Backing store for ScrXmlCaption. It is separate from XMLSchema, which is passed to
        ''' FuncGetXMLString on every request parse.
        ''' </summary>
        Private _XMLSchema As String
        ''' <summary>
        ''' Request dataset filled by FuncGetXMLString on each entry point. Row 0 of DEP_tDepAcctMst
        ''' supplies branch, product and account, and the dataset is serialized back into the
        ''' response.
        ''' </summary>
        Private dsOM As DataSet

        ''' <summary>
        ''' Header values (screen, user, operation tag, menu, dates, language) parsed from the
        ''' request and looked up by name through FnRtnEntColValue.
        ''' </summary>
        Private ColnEntVar() As Collection
        Private strLang As String
        Private strTxnFlg As String = "N"
        Private strKeyID As String
        ''' <summary>
        ''' Pipe-joined key built in FnDeleteFrmDB. For example, branch B1, product P1 and account
        ''' A1 give "B1|P1|A1", which is written into TBLCONTROL.ScrMVal and passed to the delete
        ''' call.
        ''' </summary>
        Private strScrMVal As String
        Private strConn As String
        ''' <summary>
        ''' Accumulated message XML. FuncAppendMessage returns a new string that is stored back
        ''' here, and FuncSetXMLString embeds it in the response.
        ''' </summary>
        Private StrErrMsg As String
        Private XMLSchema As String
        Private strScrID As String
        Private strUsrID As String

        Private strOPRTN As String
        Private strMnuID As String
        Private strLogDt As String
        ''' <summary>
        ''' Key that names the connection and transaction inside objTxn: user, menu and date-time
        ''' concatenated, so user U1, menu M5 and time T give "U1M5T". Open, begin, commit, rollback
        ''' and close must all use the same value.
        ''' </summary>
        Private strUnqID As String
        Private dsAddress As DataSet
        Private dt As New DataTable
        Private dsparam As New DataSet
        Private strparam As String
        Private strprid As String
        Private strAccparam(2) As String
        Private strAcctid As String
        Private dtintR As New DataTable
        Private DsIntR As New DataSet
        Private StrIntRt As String
        Private StrIntRtd(2) As String
        Private strDatetime As String
        Private strXmladd As String
        Private dsCusAdds As DataSet = New DataSet
        Private strdelGrdDtls As String
        Private dsdelGrdDtls As DataSet = New DataSet
        Private dsIntRate As DataSet = New DataSet
        Private strerrmsg1 As String
        Private strScreenID As String
        Private StrMsg As String
        Private StrMsgParam As String
        Private Strappend As String
        Private DsVald As New DataSet
        Private strIntRate(2) As String
        Private HDNROI As String
        ''' <summary>
        ''' Serves as the row counter while child-record errors are reported in FnDeleteFrmDB.
        ''' </summary>
        Private IntVald As Integer
        Private stroprbrid As String
        Private RateofInterest As String
        Private dsgroup As DataSet


        Private strgroup(2) As String
        Private strgroupID As String
        Public Property ParentScrId As String


        Public Property ParentMnuId As String


        Public Property ParentXML As String


        Public Property ScrXmlCaption() As String
            Get
                Return _XMLSchema
            End Get
            Set(ByVal value As String)
                _XMLSchema = value
            End Set
        End Property

        ''' <summary>
        ''' Exposes the same field that FuncGetXMLString receives on every request parse.
        ''' </summary>
        Public Property ScrXmlSchema() As String
            Get
                Return XMLSchema
            End Get
            Set(ByVal value As String)
                XMLSchema = value
            End Set
        End Property
        Private dsflds As DataSet = New DataSet
        Private BrId As String
        Private PrdId As String
        Private AcctId As String
        Dim CBOINTTYPE As String

        Private strret1 As String
        Dim objAdds As New DAL_Address
        Dim objBSyGen As New THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN
        Private objDALBSy As New THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS
        Private objBL As New BL_FDAcctCreation
        Private objDAL As New DEPOSITS_DAL.DAL_DepAcctCreation
        Private objIRC As New THEMEPROCBS.clsIRC_IntRoutine

        ''' <summary>
        ''' Connection and transaction manager addressed by strUnqID. This single instance serves
        ''' every call made on this object.
        ''' </summary>
        Private objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objXMLMsg As New TTXMLMessage.clsXMLMessage
        Private objBConfg As New CBS_Config.CBS_Config
        Private objSeqGen As TTSeqCreator.DAComCon_SeqCreator = New TTSeqCreator.DAComCon_SeqCreator
        Private objUnAuth As New TTUnAuthorized.TTUnAuthorized
        Private objTTDepr As New StrManip
        Private objbr As New BRValidation.ClsBRValidation
        Private objDrafts As New DAL_Draft
        Private objparam As New THEMEPROCBS.clsintparam
        Private objViewReport As New THEMEPROCBS.OM_Reports.Report
        Private objReports As New THEMEPROCBS.DAL_Reports.DAL_ViewReport


        ''' <summary>
        ''' Read-side entry point for operation tags N, V, U, M, H and G. Any other tag returns the
        ''' array with every slot left Nothing.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As String = "false") As String()

            Try

                Dim RetVal(2) As String
                Dim strbrch As String


                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

                ' Row 0 of DEP_tDepAcctMst must exist; otherwise this throws before any connection
                ' is created. The product ID is kept in a field rather than a local.
                strbrch = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID")
                strprid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID")

                ' Must be built before the connection is opened because it names that connection.
                strUnqID = strUsrID & strMnuID & strDatetime

                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUnqID, strConn)
                Dim DtSetValues As New DataSet
                Dim rtnValues(2) As String
                Dim arrTxn1(2) As String
                Dim DsAcc As New DataSet
                Dim Dsint As New DataSet
                Dim DsParm As New DataSet
                Select Case strOPRTN
                    Case "N"
                        RetVal = FnView(strUnqID, XMLStr)

                    Case "V", "U", "M", "H", "G"
                        RetVal = FnView(strUnqID, XMLStr)
                        ' For modify, the control definition row is switched to DynTlBrChange
                        ' "D|Y" and DisableAll "N". Slot 1 is then rebuilt from dsOM, so this XML
                        ' replaces whatever FnView placed there.
                        If strOPRTN = "M" Then
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("DynTlBrChange") = "D|Y"
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("DisableAll") = "N"
                            RetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If

                End Select
                FnFetchFrmDB = RetVal
            Catch ex As Exception
                Throw ex
            Finally
                ' Also runs after the Catch rethrows, so the keyed connection is released on every
                ' exit path.
                objTxn.FuncCloseConnection(strUnqID)
            End Try

        End Function
        ''' <summary>
        ''' Write-side dispatcher. Confirm-type tags (NC, MC, A, GC, R) go to FnConfirm with the
        ''' override flag, draft tags NF and GF go to FnSetDraft, and P goes to Fnprint. No
        ''' connection is opened here, and an unmatched tag yields an array of Nothing.
        ''' </summary>
        Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

            Try

                Dim retval(2) As String

                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")


                Select Case strOPRTN
                    Case "NC", "MC", "A", "GC", "R"
                        retval = FnConfirm(XMLStr, AllowOverride)

                    Case "NF", "GF"
                        retval = FnSetDraft(XMLStr)
                    Case "P"
                        retval = Fnprint(XMLStr, AllowOverride)

                End Select
                FnSetToDB = retval
            Catch ex As Exception
                Throw

            End Try


        End Function

        ''' <summary>
        ''' Deletes the account inside one transaction. A "-1" in slot 0 from the data layer means
        ''' the delete went through and leads to a commit; any other value leads to a rollback. The
        ''' returned slot 0 is "-1" after a commit and "0" after a rollback, and slot 1 carries the
        ''' response XML with its messages.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As String = "false") As String()

            Dim bTxnInProgress As Boolean
            Dim retval(2) As String
            Dim RtnArray1(2) As String

            retval(0) = "-1"
            RtnArray1(0) = "-1"

            Try

                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

                strScrMVal = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID") + "|"
                strScrMVal = strScrMVal + dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID") + "|"
                strScrMVal = strScrMVal + dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID")

                strConn = objBConfg.GetCnStr

                strUnqID = strUsrID & strMnuID & strDatetime
                Dim strbrch As Object = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID")
                Dim strPRDID As Object = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID")
                Dim stracc As Object = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID")
                ' The request dataset is serialized and reloaded as a separate dataset. This lets
                ' TBLOMTASK be dropped and the control row be stamped without touching dsOM, which
                ' still builds the response.
                Dim XmlDoc As String = objTTDepr.FnDSToXML(dsOM)
                Dim ds3 As DataSet
                objTxn.FuncCreateConnection(strUnqID, strConn)
                ' bTxnInProgress is set straight after the begin so that Finally rolls back on an
                ' exception or on the early Exit Function.
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.TxLvl_ReadCommited)
                bTxnInProgress = True

                Dim ds2 As DataSet = New DataSet
                Dim InputDoc As String = "-1"
                Dim dsdep As DataSet = New DataSet
                dsdep = objTTDepr.FnXMLToDS(XmlDoc)
                dsdep.Tables.Remove("TBLOMTASK")
                dsdep.Tables("TBLCONTROL").Rows(0).Item("MnuID") = strMnuID
                dsdep.Tables("TBLCONTROL").Rows(0).Item("ScrMVal") = strScrMVal
                XmlDoc = objTTDepr.FnDSToXML(dsdep)
                ' This pre-check's "-1" result selects the path. With "-1", child records are
                ' checked before deleting. Both paths append P002 when the delete succeeds. On
                ' failure the first path keeps the data layer's own message text, while the second
                ' appends V573.
                InputDoc = objDAL.FnDepAcctMstAppChk(strUnqID, strbrch, strPRDID, stracc)
                If InputDoc = "-1" Then
                    retval = objDAL.FnDEPChkChildexist(strUnqID, strbrch, strPRDID, stracc)
                    ' A result other than "-1" means child records block the delete. Each row of
                    ' the returned table becomes a validation message: ERRORNO selects the
                    ' resource text in the user's language and VALUE fills its parameters. The
                    ' method then leaves early and Finally rolls back the open transaction. With
                    ' zero rows, slot 0 keeps the check's own value.
                    If retval(0) <> "-1" Then
                        ds3 = objTTDepr.FnXMLToDS(retval(1))
                        For IntVald = 0 To ds3.Tables(0).Rows.Count - 1
                            strerrmsg1 = objTTDepr.FNReadResource(ds3.Tables(0).Rows(IntVald).Item("ERRORNO"), strLang, "MSG")
                            Dim outstanding As String = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(ds3.Tables(0).Rows(IntVald).Item("VALUE"), strerrmsg1)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, ds3.Tables(0).Rows(IntVald).Item("ERRORNO"), "VALIDATION", outstanding)
                            retval(0) = "0"
                        Next
                        retval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        FnDeleteFrmDB = retval
                        Exit Function


                    End If
                    retval = objDAL.FnDelDepAcctMst(strUnqID, strMnuID, XmlDoc, strOPRTN, strbrch, strPRDID, stracc, strScrMVal, strLang)


                    If retval(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"))
                        retval(0) = "-1"
                        retval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                    Else
                        ' On failure, the data layer's slot 1 text replaces the accumulated
                        ' messages. Slot 0 keeps its value other than "-1", so the transaction is
                        ' rolled back below.
                        StrErrMsg = retval(1)
                        retval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                Else
                    retval = objDAL.FnDelDepAcctMst(strUnqID, strMnuID, XmlDoc, strOPRTN, strbrch, strPRDID, stracc, strScrMVal, strLang)


                    If retval(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"))
                        retval(0) = "-1"
                        retval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                    Else
                        ' On failure this path forces slot 0 to "0", which routes the transaction
                        ' to rollback.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V573", "validation", objTTDepr.FNReadResource("V573", strLang, "MSG"))
                        retval(0) = "0"
                        retval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If


                ' Commits only on "-1". Clearing bTxnInProgress afterward keeps Finally from
                ' rolling back a transaction that has already finished.
                If retval(0) = "-1" Then
                    objTxn.FuncCommitTransaction(strUnqID)
                    bTxnInProgress = False
                    RtnArray1(0) = "-1"

                Else
                    objTxn.FuncRollbackTransaction(strUnqID)
                    bTxnInProgress = False
                    RtnArray1(0) = "0"
                End If

                RtnArray1(1) = retval(1)
                FnDeleteFrmDB = RtnArray1

            Catch ex As Exception

                Throw

            Finally
                ' True only when an exception or the early exit skipped the commit or rollback
                ' above.
                If bTxnInProgress Then
                    objTxn.FuncRollbackTransaction(strUnqID)
                End If
                objTxn.FuncCloseConnection(strUnqID)
            End Try

        End Function


    End Class
End Namespace
