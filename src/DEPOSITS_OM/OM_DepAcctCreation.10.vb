' Prints a deposit receipt or certificate for an account and sets which fields on the account
' screen are active for the current operation and product group. Fnprint reads the request XML
' into the shared dsOM and ColnEntVar fields and runs business-rule validation. It then allocates
' a receipt number, builds the "FDRcpt" report's parameters from the screen data and returns the
' report URL inside the response XML. FntaskgroupPB reads the shared strUnqID, strprid, strOPRTN
' and strgroupID fields, so those must be set before it runs. FnGetFldValues supplies values for
' the report parameters.
Imports THEMEPROCBSFRW
Imports THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage
Imports THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN
Imports THEMEPROCBSFRW.FRW.CBS_Config
Imports THEMEPROCBSFRW.FRW
Imports THEMEPROCBSFRW.FRW.CBS_Login
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBS.DEPOSITS_DAL.DAL_DepAcctCreation
Imports THEMEPROCBSFRW.OBJDAL
Imports TTDataAccess.FRW

Namespace DEPOSITS_OM
Partial Public Class OM_DepAcctCreation

    ''' <summary>
    ''' Returns a two-element string array: element 0 is a status ("-1" on the path that continues,
    ''' "0" or the validation code otherwise) and element 1 is the response XML built from dsOM and
    ''' StrErrMsg.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean) As Object
        Dim ResultArr(2) As String
        Dim RcptNoArr(3) As String
        Dim prntname(2) As String
        Dim strReport As String = ""
        Dim rsMulti As New DataSet
        Dim rsCom As New DataSet
        Dim rsComp As New DataSet
        Dim arrMessage(2) As String
        Dim arr_sUser(2) As String
        Dim strReceiptno As String
        Dim paramvalues() As String
        Dim paramtblname() As String
        Dim paramfldName() As String
        Dim strtranrefno As String
        Dim strBrid As String
        Dim sDocType As String = "certificate"

        Try
            ' Fills ColnEntVar and dsOM from the request; every later lookup of environment values
            ' and screen tables depends on this step.
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strBrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' Assumes DEP_tDepAcctMst holds at least one row; product and account ids come from
            ' its first row.
            strprid = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("PrdID")
            strAcctid = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("Acctid")
            ' The user, menu and timestamp together form the key that the connection and every DAL
            ' and report call share.
            strUnqID = strUsrID & strMnuID & strDatetime
            strConn = objBConfg.GetCnStr

            Dim str As String
            Dim REPORT_PARAM As String

            objTxn.FuncCreateConnection(strUnqID, strConn)

            str = "FDRcpt"

            ' The whole screen dataset is serialised once and passed to validation as the report
            ' parameter.
            REPORT_PARAM = objTTDepr.FnDSToXML(dsOM)
            RcptNoArr(0) = "-1"
            ' When an override is allowed, validation is skipped and the status is forced to "-1"
            ' so the receipt path runs.
            If (Not AllowOverride = "True") Then
                ResultArr = objbr.FnBrValidation(strMnuID, REPORT_PARAM, strOPRTN _
                                           , strUnqID, strLang, False _
                                          , "", "", "", "", "")
            Else
                ResultArr(0) = "-1"
            End If
            ' A status of 0 means validation returned a message, and the method returns before any
            ' receipt number is allocated.
            If ResultArr(0) = 0 Then

                ' InStr gives 0 when "V269" is absent, e.g. a message "…V269…" yields a positive
                ' position and takes the Else branch, which relabels ERROR entries as
                ' BRExceptions.
                Dim str1 As Integer = InStr(ResultArr(1), "V269", CompareMethod.Text)
                If str1 = "0" Then
                    StrErrMsg = ResultArr(1)

                    arrMessage = objDAL.FnUpdateParamDup(strUnqID, strBrid, sDocType, strReceiptno)

                    ResultArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                    Return ResultArr
                Else
                    StrErrMsg = ResultArr(1).Replace("ERROR", "BRExceptions")
                    ResultArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return ResultArr
                End If

            End If

            ' Reset to "-1" so a caller sees success unless the parameter lookup below fails.
            ResultArr(0) = "-1"
            arrMessage = objDAL.FnGetReceiptNo(strUnqID, strBrid, sDocType)
            Dim rsreceiptno As DataSet = objTTDepr.FnXMLToDS(arrMessage(1), "")

            ' The new receipt number is read from the first row's Column1 of the returned table
            ' and then recorded with FnSetReceiptNo before the receipt details are inserted.
            strReceiptno = rsreceiptno.Tables("Table").Rows(0)("Column1")
            arrMessage = objDAL.FnSetReceiptNo(strUnqID, strBrid, sDocType, strReceiptno)

            arrMessage = objDAL.FnInsertReceiptDet(strUnqID, strBrid, strprid, strAcctid, strReceiptno, strUsrID, strLogDt)
            ' Fetches the ordered parameter definitions for the "FDRcpt" report; the three arrays
            ' are sized to one slot per returned row.
            ResultArr = objReports.FnGetParamByOrder(strUnqID, str)
            Dim strParamSection As String
            If ResultArr(0) = "-1" Then
                rsMulti = objTTDepr.FnXMLToDS(ResultArr(1), "")
                ReDim paramvalues(rsMulti.Tables(0).Rows.Count - 1)
                ReDim paramfldName(rsMulti.Tables(0).Rows.Count - 1)
                ReDim paramtblname(rsMulti.Tables(0).Rows.Count - 1)

                For intCnt As Integer = 0 To rsMulti.Tables(0).Rows.Count - 1

                    paramvalues(intCnt) = rsMulti.Tables(0).Rows(intCnt).Item("ParameterName")
                    paramtblname(intCnt) = rsMulti.Tables(0).Rows(intCnt).Item("ParamTblName")
                    paramfldName(intCnt) = rsMulti.Tables(0).Rows(intCnt).Item("ParameterField")
                    strParamSection = rsMulti.Tables(0).Rows(intCnt).Item("ParamSection")
                    ' Each parameter becomes "Name=value". Section D takes the value from a dsOM
                    ' table field, H from the environment collection, X from strtranrefno, and V
                    ' from the row's fixed ParamValue. For example, name AcctNo in section D with
                    ' an empty field gives "AcctNo=Null". Rows with any other section code keep
                    ' only the bare name.
                    If strParamSection = "D" Then
                        paramvalues(intCnt) = paramvalues(intCnt) & "=" & FnGetFldValues(dsOM, paramtblname(intCnt), paramfldName(intCnt))
                    ElseIf strParamSection = "H" Then
                        paramvalues(intCnt) = paramvalues(intCnt) & "=" & objBSyGen.FnRtnEntColValue(ColnEntVar, paramfldName(intCnt))
                    ElseIf strParamSection = "X" Then
                        paramvalues(intCnt) = paramvalues(intCnt) & "=" & strtranrefno
                    ElseIf strParamSection = "V" Then
                        paramvalues(intCnt) = (paramvalues(intCnt) & "=") + rsMulti.Tables(0).Rows(intCnt).Item("ParamValue")

                    End If
                Next

                ' The connection is closed before the report is rendered, and closed again in
                ' Finally.
                arrMessage = objDAL.FnUpdateParamOrg(strUnqID, strBrid, sDocType, strReceiptno)
                objTxn.FuncCloseConnection(strUnqID)

                strReport = objViewReport.ViewReport(strUnqID, str, strUsrID, paramvalues, Nothing, Nothing)

                ResultArr(0) = "-1"
                ' The rendered report's location goes back to the client through the first row of
                ' TBLCONTROLDEF.
                dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("URL") = strReport

                ' Adds a P010 process message carrying the receipt number to any earlier message
                ' text.
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " & strReceiptno, "")
                ResultArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else

                ' Reached when the report parameters could not be read; returns status "0" with
                ' the V002 message in the user's language.
                ResultArr(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"), "")
                ResultArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If


            Return ResultArr
        Finally
            ' Runs on every exit, including the early returns after validation, so the connection
            ' opened for strUnqID is closed.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Scans the tables by name and reads FieldName from the first row of the first match. A DBNull
    ''' or whitespace-only value becomes the text "Null". When no table matches, the loop ends with
    ''' no Return and the function yields Nothing.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String

        Dim StrActValue As Object
        Dim NoOfTables As Integer
        Dim IntCnt As Integer
        Try
            For IntCnt = 0 To Ds.Tables.Count - 1
                If Ds.Tables(IntCnt).TableName = TableName Then
                    StrActValue = Ds.Tables(IntCnt).Rows(0)(FieldName)
                    If IsDBNull(StrActValue) OrElse Len(Trim(StrActValue)) = 0 Then
                        StrActValue = "Null"
                    End If
                    Return StrActValue
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Each FnTaskGroup call passes a control name and five y/n flags. The flags depend on the
    ''' operation code, the product group and product settings read through the DAL. Operation "V"
    ''' skips the first two blocks, but the maturity block still runs for it.
    ''' </summary>
    Public Function FntaskgroupPB(ByRef DsScreen As DataSet)
        Dim blnRtn As Boolean
        Dim arrOverrideVals(2) As String
        Dim arrChkDep(2) As String
        Dim RcptNoArr(2) As String
        Dim IntDevArr(2) As String
        Dim rsOver As New DataSet
        Dim arrMessage(2) As String
        Dim rsODAllowed As New DataSet
        Dim strSQL As String
        Dim strChk As String
        Dim ChkTypeArr() As String
        Dim strAllowed() As String
        Dim OverVals() As String
        Dim strallowod As String
        If Not strOPRTN = "V" Then
            If strgroupID = "FD" Or strgroupID = "RD" Then
                ' FD and RD products get a fixed flag set for the special account type combo.
                FnTaskGroup(DsScreen, "CBOSplAcctType", "n"c, "y"c, "n"c, "y"c, "y"c, Nothing, True)
            End If
            RcptNoArr = objDAL.FnGetDDCNo(strUnqID, strprid)
            arrMessage = objDAL.Fn_sSelOdAllowed(strUnqID, strprid)
            rsODAllowed = objTTDepr.FnXMLToDS(arrMessage(1), "")
            ' The product's IsODAllowed value from the first returned row decides which branch
            ' sets the DDC number and area code flags.
            strallowod = rsODAllowed.Tables(0).Rows(0).Item("IsODAllowed")

            ' RD, NOSB and SB products without overdraft get flags for DDC number and area code
            ' based on FnGetDDCNo's status. A status of "-1" takes the first pattern, and anything
            ' else takes the second.
            If (strgroupID = "RD" Or strgroupID = "NOSB" Or strgroupID = "SB") AndAlso (strallowod <> "Y") Then
                If RcptNoArr(0) = "-1" Then
                    FnTaskGroup(DsScreen, "TXTDDCNo", "y"c, "y"c, "n"c, "y"c, "n"c, Nothing, False)
                    FnTaskGroup(DsScreen, "TXTAreaCd", "y"c, "y"c, "n"c, "y"c, "n"c, Nothing, True)
                Else
                    FnTaskGroup(DsScreen, "TXTDDCNo", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, False)
                    FnTaskGroup(DsScreen, "TXTAreaCd", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                End If
            End If
            ' With overdraft allowed, only a "-1" DDC status changes the flags, and the fourth
            ' flag is "n" in that case.
            If strallowod = "Y" Then
                If RcptNoArr(0) = "-1" Then
                    FnTaskGroup(DsScreen, "TXTDDCNo", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, False)
                    FnTaskGroup(DsScreen, "TXTAreaCd", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                End If
            End If
            ' FD products can go through both the overdraft block and this one, so TXTDDCNo may
            ' get two FnTaskGroup calls in that order.
            If strgroupID = "FD" Then
                If RcptNoArr(0) = "-1" Then
                    FnTaskGroup(DsScreen, "TXTDDCNo", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                Else
                    FnTaskGroup(DsScreen, "TXTDDCNo", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                End If
            End If
            If strgroupID = "FD" Then
                FnTaskGroup(DsScreen, "CBOonMaturity", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
            End If
            FnTaskGroup(DsScreen, "TTDDepDt_TEXT", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
            ' Interest deviation and period override handling runs only when the operation is not
            ' "U" or "H".
            If Not strOPRTN = "U" And Not strOPRTN = "H" Then
                IntDevArr = objDAL.FnGetIntdev(strUnqID, strprid)
                ' A "-1" from FnGetIntdev sets the first flag to "y" for both interest deviation
                ' controls, and any other status sets it to "n".
                If IntDevArr(0) = "-1" Then
                    FnTaskGroup(DsScreen, "CBOIntDev", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(DsScreen, "TTNIntDevPerc", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                Else
                    FnTaskGroup(DsScreen, "CBOIntDev", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(DsScreen, "TTNIntDevPerc", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                End If
                If strgroupID = "FD" Or strgroupID = "RD" Then
                    IntDevArr = objDAL.FnCheckoverride(strUnqID, strprid)
                    If IntDevArr(0) = "-1" Then
                        rsOver = objTTDepr.FnXMLToDS(IntDevArr(1), "")
                        If rsOver.Tables(0).Rows.Count > 0 Then
                            ' If the product allows period override, the period fields get flags
                            ' y,y,n. Otherwise the product's LnPeriodMns and, for FD, LnPeriodDays
                            ' are copied into the screen row, and the third flag becomes "y". Only
                            ' FD has a days field.
                            If (rsOver.Tables(0).Rows(0)("PerdAllowOverride") = "Y") Then
                                FnTaskGroup(DsScreen, "TTNPerdMnth", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                                If strgroupID = "FD" Then
                                    FnTaskGroup(DsScreen, "TTNPerdDays", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                                End If
                            Else
                                DsScreen.Tables("DEP_tDepAcctMst").Rows(0).Item("PerdMnth") = rsOver.Tables(0).Rows(0).Item("LnPeriodMns")
                                If strgroupID = "FD" Then
                                    DsScreen.Tables("DEP_tDepAcctMst").Rows(0).Item("PerdDays") = rsOver.Tables(0).Rows(0).Item("LnPeriodDays")
                                End If
                                FnTaskGroup(DsScreen, "TTNPerdMnth", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                                If strgroupID = "FD" Then
                                    FnTaskGroup(DsScreen, "TTNPerdDays", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        If Not strOPRTN = "V" Then
            If strgroupID = "SB" Then

                FnTaskGroup(DsScreen, "CBOSettlemntPur", "y"c, "y"c, "n"c, "y"c, "n"c, Nothing, True)

            End If
        End If
        ' The maturity check applies to every group except SB and NOSB. A "-1" from
        ' FnChkMaturityReq sets the maturity label and button to y,y in non-view operations. Any
        ' other status uses view-specific labels for "V" and sets only the fourth flag elsewhere.
        If Not strgroupID = "SB" And Not strgroupID = "NOSB" Then
            IntDevArr = objDAL.FnChkMaturityReq(strUnqID, strprid)
            If IntDevArr(0) = "-1" Then
                If Not strOPRTN = "V" Then

                    FnTaskGroup(DsScreen, "LBLMatAmt", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(DsScreen, "BTNMaturityAmt", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                End If
            Else
                If strOPRTN = "V" Then

                    FnTaskGroup(DsScreen, "LVLBMatAmt", "y"c, "n"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(DsScreen, "VLBMatAmt", "y"c, "n"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(DsScreen, "VLBDepAmt", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                Else
                    FnTaskGroup(DsScreen, "LBLMatAmt", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(DsScreen, "BTNMaturityAmt", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(DsScreen, "LBLDepAmt", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                End If
            End If
        End If


    End Function
End Class
End Namespace
