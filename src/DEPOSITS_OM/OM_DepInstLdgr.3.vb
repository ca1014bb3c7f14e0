' Validates a deposit instrument ledger request, picks a report from the auto-close opening and
' closing modes, fills the report's parameters and writes the rendered report location back into
' the request data. Fnprint drives the flow: it parses the request into the shared dsDep dataset
' and ColnEntVar, runs business-rule validation, then resolves each report parameter from dsDep
' (through FnGetFldValues), the entity collection, an XML payload or a literal value. The two BO
' helpers turn appropriation and penalty XML into an ITEMDET dataset, which FnInitBODS shapes from
' the operation's configured GL heads before the framing routines fill it. Results travel as a
' two-slot string array whose first slot is "-1" to continue or "0" with a message.
Imports System.Math

Imports System.Security.Cryptography

Imports THEMEPROCBSFRW
Imports THEMEPROCBS

Imports DAL_LOANS.FRW.CREDITS_DAL
Imports DAL_LOANS.OM_LOAN


Namespace DEPOSITS_OM
Partial Public Class OM_DepInstLdgr

#Region "Cash Instr Reversal"

    ''' <summary>
    ''' Returns the status array: slot 0 is "-1" on success or "0" on failure, and slot 1 is dsDep
    ''' serialized with the report URL and any messages. AllowOverride only reaches the
    ''' business-rule validator. The connection is opened only when strBsnsXML is non-empty, and the
    ''' Finally block closes it on every exit.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
        Try
            ' arrstr starts at "-1", so when strBsnsXML is empty all work is skipped and the
            ' caller gets "-1" with dsDep simply re-serialized.
            Dim arrstr(2), arrCols(3), CbRTParams(2) As String
            Dim strAppPath As String
            Dim dsRdRepay, dsdepbdy As New DataSet
            Dim dsdumy As New DataSet
            Dim origAppXml, BOXml As String
            Dim Authstring As String = ""
            arrstr(0) = "-1"
            ' Fills dsDep and ColnEntVar from the request, and every later lookup in this method
            ' reads from them.
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, StrErrMsg, XMLSchema)

            '############### Data Empty validations ############################################
            If strBsnsXML <> "" Then
                ' BOXml is an element-format copy of the business XML. It becomes the value of "X"
                ' section parameters for voucher reports, while the DEPDISP path uses Authstring
                ' instead.
                dsdepbdy = objTdll.FnXMLToDS(strBsnsXML, "")
                BOXml = objTdll.FnXMLInEltFrmt(dsdepbdy)
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)

                Dim dsDepAutoclose As New DataSet
                Dim autosb As String

                ' An empty BOXML leaves dsDepAutoclose with no tables, so autosb becomes "0" and
                ' the whole mode-based report selection below is skipped.
                If dsDep.Tables("TBLCONTROL").Rows(0)("BOXML") <> "" Then
                    dsDepAutoclose = objTdll.FnXMLToDS(dsDep.Tables("TBLCONTROL").Rows(0)("BOXML"), "")
                End If

                ' AndAlso protects the row access when there is no table. The three row tests use
                ' And, so all three are evaluated and need row 0 with all three columns. SB is
                ' taken only for AutoCr "Y", AOprtnID "320" and Purpose "Auto". Otherwise the
                ' Integer 0 is stored as the string "0".
                If dsDepAutoclose.Tables.Count > 0 AndAlso (dsDepAutoclose.Tables(0).Rows(0)("AutoCr") = "Y" And dsDepAutoclose.Tables(0).Rows(0)("AOprtnID") = "320" And dsDepAutoclose.Tables(0).Rows(0)("Purpose") = "Auto") Then
                    autosb = dsDepAutoclose.Tables(0).Rows(0)("SB")
                Else
                    autosb = 0
                End If
                'CPU20171216

                arrCols(0) = "-1"
                ScrXmlCaption = ScrXmlCaption
                ' Undoes one and two levels of escaping before validation. For example,
                ' "&lt;Acct&gt;" becomes "<Acct>". "&amp;lt;" does not contain "&lt;", so
                ' double-escaped forms survive the first two replacements and are turned into "<"
                ' and ">" by the last two.
                origAppXml = strXML.Replace("&lt;", "<")
                origAppXml = origAppXml.Replace("&gt;", ">")
                origAppXml = origAppXml.Replace("&amp;gt;", ">")
                origAppXml = origAppXml.Replace("&amp;lt;", "<")
                ' The wrapper gives the possibly multi-element request fragment a single root for
                ' the validator.
                origAppXml = "<MAINTAG>" & origAppXml & "</MAINTAG>"
                ' The validator puts "-1" in slot 0 to continue. On failure, slot 1 carries the
                ' message text that the final Else copies into StrErrMsg.
                arrstr = objBRVld.FnBrValidation(strMnuId, origAppXml, strOperation, strUniqueID, strLang, AllowOverride, ScrXmlCaption, strLogDt, strUserID, Authstring, "")

                'UserLocal Validation
                If arrstr(0) = "-1" Then

                    ' ClosingMode stays Nothing when the auto-close data has only one row. VB
                    ' compares Nothing as an empty string, so with OpenMode "TTFR" and no second
                    ' row the "<> TCSH" branch still picks VCH_Dep.
                    Dim ClosingMode, OpenMode, Status As String

                    ' Without an auto-close table, StrRptCode keeps whatever value it already
                    ' held, and the check after this block decides the outcome.
                    If dsDepAutoclose.Tables.Count > 0 Then

                        ' Row 0 supplies the opening mode and row 1, when present, the closing
                        ' mode.
                        OpenMode = dsDepAutoclose.Tables(0).Rows(0)("Option")

                        If dsDepAutoclose.Tables(0).Rows.Count > 1 Then
                            ClosingMode = dsDepAutoclose.Tables(0).Rows(1)("Option")
                        End If

                        'DR Account
                        Dim DrAcct As String
                        DrAcct = dsDepAutoclose.Tables(0).Rows(0)("DTXTAOprtnID")
                        Status = dsDepAutoclose.Tables(0).Rows(0)("Purpose")


                        ' Any TTFR, TCHK or TDFT opening whose closing mode is not TCSH, and any
                        ' BTFR, BDFT or BCHK opening, yields VCH_Dep. Trace: opening "TCHK" with
                        ' closing "TCSH" fails every test and falls to DEPDISP, as does an unknown
                        ' opening mode.
                        If UCase(OpenMode) = "TTFR" And UCase(ClosingMode) = "TTFR" Then   'CHN20170919
                            StrRptCode = "VCH_Dep"

                        ElseIf UCase(OpenMode) = "TTFR" And UCase(ClosingMode) = "TCHK" Then
                            StrRptCode = "VCH_Dep"

                        ElseIf UCase(OpenMode) = "TTFR" And UCase(ClosingMode) = "TDFT" Then
                            StrRptCode = "VCH_Dep"

                        ElseIf (UCase(OpenMode) = "TTFR" And UCase(ClosingMode) <> "TCSH") Or (UCase(OpenMode) = "TCHK" And UCase(ClosingMode) <> "TCSH") Or (UCase(OpenMode) = "TDFT" And UCase(ClosingMode) <> "TCSH") Then
                            StrRptCode = "VCH_Dep"
                        ElseIf UCase(OpenMode) = "BTFR" Or UCase(OpenMode) = "BDFT" Or UCase(OpenMode) = "BCHK" Then
                            StrRptCode = "VCH_Dep"
                        Else
                            ' On the DEPDISP path the method returns from inside when the
                            ' parameter metadata is found. If the lookup fails it falls through to
                            ' the StrRptCode test below, which then reports V245 because the code
                            ' is DEPDISP.
                            StrRptCode = "DEPDISP"
                            arrstr = objReports.FnGetParamByOrder(strUniqueID, StrRptCode)

                            ' dsdumy starts as an empty DataSet, so with an empty ActualApp the
                            ' Authstring XML holds only the table added below.
                            If dsDep.Tables("TBLCONTROL").Rows(0)("ActualApp") <> "" Then
                                dsdumy = objTdll.FnXMLToDS(dsDep.Tables("TBLCONTROL").Rows(0)("ActualApp"), "")
                            End If

                            Dim Busdt, InsGroup, Oprid As String
                            ' The first header row supplies business date, instrument group and
                            ' operation. These go into a one-row table appended to the approval
                            ' data so the report receives them alongside it.
                            Busdt = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("BusnDt")
                            InsGroup = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("InsGrpID")
                            Oprid = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("OprID")

                            Dim dt1Busdte As DataTable

                            ''##########################################################################################################################
                            dt1Busdte = New DataTable
                            dt1Busdte.Columns.Add(New System.Data.DataColumn("BusnsDate"))
                            dt1Busdte.Columns.Add(New System.Data.DataColumn("InsGrpID"))
                            dt1Busdte.Columns.Add(New System.Data.DataColumn("OprID"))
                            Dim dt1Busdter As DataRow
                            dt1Busdter = dt1Busdte.NewRow()

                            dt1Busdter("BusnsDate") = Busdt
                            dt1Busdter("InsGrpID") = InsGroup
                            dt1Busdter("OprID") = Oprid

                            dt1Busdte.Rows.Add(dt1Busdter)

                            dsdumy.Tables.Add(dt1Busdte)
                            Authstring = Authstring
                            Authstring = objTdll.FnDSToXML(dsdumy)
                            Authstring = objTdll.FnXMLInEltFrmt(dsdumy)
                            ' The same unescaping as for the request XML is applied, so that
                            ' Authstring parses back into a dataset.
                            Authstring = Authstring.Replace("&lt;", "<")
                            Authstring = Authstring.Replace("&gt;", ">")
                            Authstring = Authstring.Replace("&amp;gt;", ">")
                            Authstring = Authstring.Replace("&amp;lt;", "<")

                            ' ActualApp must contain an ApprRec table with at least one row. When
                            ' its GLHeadName is "MI", OSAmt is replaced by autosb: an auto-close
                            ' SB of "1500" gives OSAmt "1500", and otherwise it becomes "0".
                            dsRdRepay = objTdll.FnXMLToDS(Authstring, "")

                            If dsRdRepay.Tables("ApprRec").Rows(0)("GLHeadName") = "MI" Then
                                dsRdRepay.Tables("ApprRec").Rows(0)("OSAmt") = autosb
                            End If

                            ' Authstring is re-serialized after the OSAmt change and becomes the
                            ' value of every "X" section parameter of DEPDISP.
                            Authstring = objTdll.FnDSToXML(dsRdRepay)

                            '###################################################################################################################################
                            If arrstr(0) = "-1" Then

                                ' Slot 1 of the metadata result holds one row per report
                                ' parameter. The arrays are sized to that row count, so zero rows
                                ' give empty arrays and an empty parameter list.
                                dsdumy = objTdll.FnXMLToDS(arrstr(1), "")
                                Dim strParams(dsdumy.Tables(0).Rows.Count - 1), strFields(dsdumy.Tables(0).Rows.Count - 1) As String
                                Dim strParamSect As String
                                Dim Tbl_Names(dsdumy.Tables(0).Rows.Count - 1) As String
                                Dim RecCount As Integer
                                For RecCount = 0 To dsdumy.Tables(0).Rows.Count - 1
                                    strParams(RecCount) = dsdumy.Tables(0).Rows(RecCount)("ParameterName")
                                    Tbl_Names(RecCount) = dsdumy.Tables(0).Rows(RecCount)("ParamTblName")
                                    strFields(RecCount) = dsdumy.Tables(0).Rows(RecCount)("ParameterField")
                                    strParamSect = dsdumy.Tables(0).Rows(RecCount)("ParamSection")
                                    ' Each entry becomes "name=value". "D" reads the first row of
                                    ' the named dsDep table, "H" reads the entity collection, "X"
                                    ' takes the XML payload and "V" takes the literal ParamValue.
                                    ' Example: name "pBr", section "V", ParamValue "01" gives
                                    ' "pBr=01". Any other section code leaves just the name.
                                    If strParamSect = "D" Then
                                        strParams(RecCount) = strParams(RecCount) & "=" & FnGetFldValues(dsDep, Tbl_Names(RecCount), strFields(RecCount))
                                    ElseIf strParamSect = "H" Then
                                        strParams(RecCount) = strParams(RecCount) & "=" & objBnkSysGen.FnRtnEntColValue(ColnEntVar, strFields(RecCount))
                                    ElseIf strParamSect = "X" Then
                                        strParams(RecCount) = strParams(RecCount) & "=" & Authstring
                                    ElseIf strParamSect = "V" Then
                                        strParams(RecCount) = strParams(RecCount) & "=" & dsdumy.Tables(0).Rows(RecCount)("ParamValue")
                                    End If
                                Next

                                ' The connection is closed before rendering. The Finally block
                                ' closes it again on return.
                                objTxn.FuncCloseConnection(strUniqueID)
                                ' The location returned by ViewReport goes into TBLCONTROLDEF's
                                ' URL and is serialized into slot 1. Returning here skips the
                                ' shared serialization at the end.
                                strAppPath = objViewReport.ViewReport(strUniqueID, StrRptCode, strUserID, strParams, Nothing, Nothing)
                                arrstr(0) = "-1"
                                dsDep.Tables("TBLCONTROLDEF").Rows(0)("URL") = strAppPath
                                arrstr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                                Return arrstr
                            End If
                            '########################################################################################################################
                        End If
                    End If

                    ' Reached for voucher codes, and for DEPDISP only when its metadata lookup
                    ' failed.
                    If StrRptCode <> "DEPDISP" Then

                        arrstr = objReports.FnGetParamByOrder(strUniqueID, StrRptCode)
                        If arrstr(0) = "-1" Then

                            dsdumy = objTdll.FnXMLToDS(arrstr(1), "")
                            ' This is the same parameter loop as the DEPDISP path, except that "X"
                            ' parameters receive BOXml rather than Authstring.
                            Dim strParams(dsdumy.Tables(0).Rows.Count - 1), strFields(dsdumy.Tables(0).Rows.Count - 1) As String
                            Dim strParamSect As String
                            Dim Tbl_Names(dsdumy.Tables(0).Rows.Count - 1) As String
                            Dim RecCount As Integer
                            For RecCount = 0 To dsdumy.Tables(0).Rows.Count - 1
                                strParams(RecCount) = dsdumy.Tables(0).Rows(RecCount)("ParameterName")
                                Tbl_Names(RecCount) = dsdumy.Tables(0).Rows(RecCount)("ParamTblName")
                                strFields(RecCount) = dsdumy.Tables(0).Rows(RecCount)("ParameterField")
                                strParamSect = dsdumy.Tables(0).Rows(RecCount)("ParamSection")
                                If strParamSect = "D" Then
                                    strParams(RecCount) = strParams(RecCount) & "=" & FnGetFldValues(dsDep, Tbl_Names(RecCount), strFields(RecCount))
                                ElseIf strParamSect = "H" Then
                                    strParams(RecCount) = strParams(RecCount) & "=" & objBnkSysGen.FnRtnEntColValue(ColnEntVar, strFields(RecCount))
                                ElseIf strParamSect = "X" Then
                                    strParams(RecCount) = strParams(RecCount) & "=" & BOXml
                                ElseIf strParamSect = "V" Then
                                    strParams(RecCount) = strParams(RecCount) & "=" & dsdumy.Tables(0).Rows(RecCount)("ParamValue")
                                End If
                            Next

                            objTxn.FuncCloseConnection(strUniqueID)
                            strAppPath = objViewReport.ViewReport(strUniqueID, StrRptCode, strUserID, strParams, Nothing, Nothing)

                            arrstr(0) = "-1"
                            dsDep.Tables("TBLCONTROLDEF").Rows(0)("URL") = strAppPath
                            arrstr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                        Else
                            ' When a voucher report has no parameter metadata, the V002 message is
                            ' read from resources in strLang and appended.
                            arrstr(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTdll.FNReadResource("V002", strLang, "MSG"), "")
                            arrstr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                        End If
                    Else
                        arrstr(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V245", "Validation", objTdll.FNReadResource("V245", strLang, "MSG"), "")
                        arrstr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                    End If

                Else
                    ' The validator's own message becomes StrErrMsg, which the serialization after
                    ' the outer If then embeds.
                    arrstr(0) = "0"
                    StrErrMsg = arrstr(1)
                End If
            End If
            '############### Business Rule Validations ##########################################

            arrstr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)

            Return arrstr

        Catch ex As Exception
            ' Rethrowing keeps the original exception, and the Finally block still closes the
            ' connection.
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

    ''' <summary>
    ''' Tables are matched by exact name and only the first row is read. A blank or whitespace-only
    ''' value becomes the text "Null", so the parameter reads "name=Null". When no table matches,
    ''' the function returns Nothing and the parameter ends up as "name=".
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Try
            Dim RecCount As Integer
            Dim strContent
            For RecCount = 0 To Ds.Tables.Count - 1
                If Ds.Tables(RecCount).TableName = TableName Then
                    strContent = Ds.Tables(RecCount).Rows(0).Item(FieldName)
                    If Len(Trim(strContent)) = 0 Then strContent = "Null"
                    Return strContent
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Frames BO rows for the appropriation XML and returns them in attribute format, or "" when
    ''' nothing was framed. AppropXml is ByRef, so the caller receives the appropriation data as
    ''' framing left it.
    ''' </summary>
    Private Function FnBOforXsIntRev(ByVal strUnqID As String, ByVal DsOM As DataSet, ByRef AppropXml As String) As String
        Try
            Dim dsAppropDtls As New DataSet
            Dim dsBo As New DataSet
            Dim strXML As String = ""
            dsAppropDtls = objTdll.FnXMLToDS(AppropXml, "")
            ' Framing runs only when the first appropriation table has rows. Only then is
            ' AppropXml rewritten, in FnDSToXML format.
            If dsAppropDtls.Tables.Count <> 0 Then
                If dsAppropDtls.Tables(0).Rows.Count <> 0 Then
                    Call FnInitBODS(dsBo)
                    FnFrameBO(strUnqID, dsBo, dsAppropDtls, DsOM)
                    AppropXml = objTdll.FnDSToXML(dsAppropDtls)
                End If
            End If
            ' When framing was skipped, dsBo is still the empty DataSet created above, so the
            ' function returns "".
            If dsBo.Tables.Count <> 0 Then
                If dsBo.Tables(0).Rows.Count <> 0 Then
                    strXML = objTdll.FnXMLInAttrFrmt(dsBo)
                End If
            End If

            Return strXML

        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Frames BO rows from penalty amounts and appropriation details. It returns the BO XML in
    ''' attribute format, or "" when nothing was framed.
    ''' </summary>
    Private Function FnBOforRDPenalty(ByVal strUnqID As String, ByVal DsOM As DataSet, ByVal strPnlAmtXml As String, ByRef AppropXml As String) As String
        Try

            Dim dsPenal As New DataSet
            Dim dsAppropDtls As New DataSet
            Dim dsBo As New DataSet
            Dim strXML As String = ""
            dsPenal = objTdll.FnXMLToDS(strPnlAmtXml, "")
            dsAppropDtls = objTdll.FnXMLToDS(AppropXml, "")
            ' Both conditions are evaluated, because And does not short-circuit. Framing needs
            ' penalty rows and a non-empty AppropXml.
            If dsPenal.Tables.Count <> 0 And AppropXml <> "" Then
                If dsPenal.Tables(0).Rows.Count <> 0 Then
                    Call FnInitBODS(dsBo)
                    FnFrameRDPenalBO(strUnqID, dsBo, DsOM, dsPenal, dsAppropDtls)
                End If
            End If
            ' AppropXml is rewritten, in attribute format, only when BO rows were actually
            ' produced. Otherwise the caller keeps its original string.
            If dsBo.Tables.Count <> 0 Then
                If dsBo.Tables(0).Rows.Count <> 0 Then
                    strXML = objTdll.FnXMLInAttrFrmt(dsBo)
                    AppropXml = objTdll.FnXMLInAttrFrmt(dsAppropDtls)
                End If
            End If
            Return strXML

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Replaces dsCharge with a new dataset holding one ITEMDET table. The table has four key
    ''' columns, one column per GL head configured for stroprID, then the fixed transaction columns.
    ''' </summary>
    Private Function FnInitBODS(ByRef dsCharge As DataSet)
        Try
            Dim arrType(2) As String
            Dim dsrowcnt As Integer
            ' DsOprDet is a class-level field that is reset and refilled here, so later code
            ' reading it sees the GL heads of the current operation.
            DsOprDet = New DataSet
            Dim DColmns As DataColumnCollection
            dsCharge = New DataSet
            dsCharge.Tables.Add("ITEMDET")

            DColmns = dsCharge.Tables(0).Columns
            ' The XML in slot 1 must contain a table. With heads "H1" and "H2", the columns run
            ' HeadName, BrID, PrdID, AcctID, H1, H2, TxnAmount and so on.
            arrType = objDal.Func_SAM_sSelOprsOptions(strUniqueID, stroprID)
            DsOprDet = objTdll.FnXMLToDS(arrType(1), "")

            With DColmns
                .Add("HeadName", Type.GetType("System.String"))
                .Add("BrID", Type.GetType("System.String"))
                .Add("PrdID", Type.GetType("System.String"))
                .Add("AcctID", Type.GetType("System.String"))
                ' Column names must be unique. A GL head repeated, or equal to a fixed name such
                ' as "TxnAmount", makes DataColumnCollection.Add throw DuplicateNameException.
                For dsrowcnt = 0 To DsOprDet.Tables(0).Rows.Count - 1
                    .Add(DsOprDet.Tables(0).Rows(dsrowcnt)("GLHeadName"), Type.GetType("System.String"))
                Next
                .Add("TxnAmount", Type.GetType("System.String"))
                .Add("AOprtnID", Type.GetType("System.String"))
                .Add("TxnBranch", Type.GetType("System.String"))
                .Add("TxnProduct", Type.GetType("System.String"))
                .Add("TxnACNo", Type.GetType("System.String"))
                .Add("TxnJVNo", Type.GetType("System.String"))
                .Add("TxnChqNo", Type.GetType("System.String"))
                .Add("TxnChqDt", Type.GetType("System.String"))
                .Add("TxnChqSlNo", Type.GetType("System.String"))
                .Add("CBOChequeType", Type.GetType("System.String"))
                .Add("TXTMICRNO", Type.GetType("System.String"))
                .Add("TxnDraweeBnk", Type.GetType("System.String"))
                .Add("TxnDraweeBrn", Type.GetType("System.String"))
                .Add("TxnInFavour", Type.GetType("System.String"))
                .Add("GLType", Type.GetType("System.String"))
                .Add("GLHead", Type.GetType("System.String"))
                .Add("ValueDt", Type.GetType("System.String"))
                .Add("AvailDt", Type.GetType("System.String"))
                .Add("Narration", Type.GetType("System.String"))
                .Add("Option", Type.GetType("System.String"))
                .Add("PKID", Type.GetType("System.String"))
                .Add("IDHID", Type.GetType("System.String"))
                .Add("AutoCr", Type.GetType("System.String"))
                .Add("GLHeadGrp", Type.GetType("System.String"))
                .Add("VchType", Type.GetType("System.String"))
                .Add("HdrUnqID", Type.GetType("System.String"))
                .Add("InsGrpSlNo", Type.GetType("System.String"))
                .Add("IsIDH", Type.GetType("System.String"))
                .Add("GrdRecStatus", Type.GetType("System.String"))
                ' TokenNo is typed Int32, unlike every other column, which is String.
                .Add("TokenNo", Type.GetType("System.Int32"))            'CB20171220
                .Add("TmpVch", Type.GetType("System.String"))            '20190628
                .Add("Purpose", Type.GetType("System.String"))
                .Add("ChargeID", Type.GetType("System.String"))
                .Add("CyID", Type.GetType("System.String"))
                .Add("TxnID", Type.GetType("System.String"))
                .Add("FASTxnID", Type.GetType("System.String"))
                .Add("BRSID", Type.GetType("System.String"))
                .Add("OprID", Type.GetType("System.String"))
                .Add("DTXTAOprtnID", Type.GetType("System.String"))
                .Add("DLTXTTrnProduct", Type.GetType("System.String"))
                .Add("DLTXTTrnACNo", Type.GetType("System.String"))
                .Add("DLTXTTrnBranchName", Type.GetType("System.String"))
                .Add("AcctName", Type.GetType("System.String")) 'CHN20170101 >>

            End With

        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

End Class

#Region "Class Local Validations"

#End Region

End Namespace
