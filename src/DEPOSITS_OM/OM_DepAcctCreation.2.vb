' Handles server-side events from the deposit account creation screen. FnCallFrmUIEvent parses the
' posted screen XML into the class-level dsOM dataset and session fields, and opens a connection
' keyed by user, menu and timestamp. It then resolves the product's group ID (for example FD, RD,
' SB or NOSB) and dispatches on the control name. Each branch either sets control flags through
' FnTaskGroup, fills fields from customer, nominee or address lookups, computes a maturity amount,
' fetches interest rates, or queues a client script in evOMSplValue. Each return puts the
' serialised dsOM plus accumulated error text in element 1 and "-1" (success) or "0" (validation
' failure) in element 0.
Imports TTDataAccess
Imports System.Math
Namespace DEPOSITS_OM
Partial Public Class OM_DepAcctCreation

    ''' <summary>
    ''' Ctrl is the screen control that raised the event and EventName its event type. Only
    ''' BTNMaturityAmt, BTNintparam and BTNRateofInt also check EventName. The result is a two-slot
    ''' string array read by the caller as status and response XML.
    ''' </summary>
    Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal blnAllowOverride As String = "false") As String()
        Try
            Dim stragroup(2) As String
            Dim dsXml As DataSet = New DataSet
            Dim StrVal(2) As String
            Dim dsAddr As DataSet
            Dim dsMATAMT As DataSet
            Dim MaxMat As String
            Dim NomDtls_grdXmlSv As String
            Dim DtsValidn As DataSet = New DataSet
            Dim DtsCnvrt As DataSet = New DataSet
            Dim XMLAccount As String
            Dim XMLAcctInst As String
            Dim XMLINTParams As String
            Dim XMLIntParamVal As String
            Dim MatDt As String
            Dim DepAmt As String
            Dim InstlAmt As String
            Dim AcctType As String
            Dim BaseDt As String
            Dim BrId As String
            Dim AcctBrId As String
            Dim CusId As String
            Dim StrNomId As String

            ' Fills ColnEntVar, dsOM and strErrMsg from the posted XML. Every branch below reads
            ' and writes these shared class fields rather than local copies, so this call must
            ' come first.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strErrMsg, XMLSchema)
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            BaseDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

            ' Row 0 of DEP_tDepAcctMst must exist. Its product, branch and account IDs feed the
            ' group lookup, rate lookups and customer checks below.
            strprid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID")
            BrId = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID")
            strAcctid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' The unique ID joins user, menu and request timestamp. The same string keys the
            ' connection created next and is passed to every data-access call, so they all share
            ' that connection.
            strUnqID = strUsrID & strMnuID & strDatetime
            strConn = objBConfg.GetCnStr

            ' The connection must exist before FnGetGroupID and the other strUnqID-based calls.
            ' The Finally block closes it on every exit, including the early returns.
            objTxn.FuncCreateConnection(strUnqID, strConn)
            dsgroup = New DataSet
            strgroup = objDAL.FnGetGroupID(strUnqID, strScrID)
            ' "-1" in element 0 marks a successful lookup here, as in most calls below. If the
            ' lookup does not succeed, strgroupID is a class field and keeps whatever value it
            ' already held.
            If strgroup(0) = "-1" Then
                dsgroup = objTTDepr.FnXMLToDS(strgroup(1), "")
                strgroupID = dsgroup.Tables(0).Rows(0)("GroupID")
            End If
            ' Default status, so a control name that matches no branch still returns success with
            ' the unchanged dataset.
            StrVal(0) = "-1"
            If Ctrl = "CHKIfExists" Then
                ' VB's Or evaluates both sides. DEP_tApplntNomneeDetl therefore needs a row 0 even
                ' when IfExists is already "Y". The nominee ID fields get first flag "y" when
                ' either condition holds and "n" otherwise.
                If dsOM.Tables("TBLCONTROL").Rows(0)("IfExists") = "Y" Or dsOM.Tables("DEP_tApplntNomneeDetl").Rows(0)("IsMinor") = "Y" Then
                    Call FnTaskGroup(dsOM, "TXTNominID", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(dsOM, "TTFTXTNominID", "y", "y", "n", "n", "n", Nothing, True)
                    StrVal(0) = "-1"
                Else : Call FnTaskGroup(dsOM, "TXTNominID", "n", "y", "n", "n", "y", Nothing, True)
                    Call FnTaskGroup(dsOM, "TTFTXTNominID", "n", "y", "n", "n", "n", Nothing, True)
                    StrVal(0) = "-1"
                End If
                ' Guardian fields keep first flags "y","y" in both cases. Only the fourth flag
                ' changes, from "n" for a minor nominee to "y" otherwise.
                If dsOM.Tables("DEP_tApplntNomneeDetl").Rows(0)("IsMinor") = "Y" Then
                    Call FnTaskGroup(dsOM, "LTXTGN_NomineeGuardianDetails", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(dsOM, "TTDDOB_DEP_tApplntNomneeDetl_TEXT", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(dsOM, "TXTGuardBr_ID", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(dsOM, "TXTGuardID_DEP_tNominGuardnLnk", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(dsOM, "TXTRelnID", "y", "y", "n", "n", "n", Nothing, True)
                    StrVal(0) = "-1"

                Else
                    Call FnTaskGroup(dsOM, "LTXTGN_NomineeGuardianDetails", "y", "y", "n", "y", "n", Nothing, True)
                    Call FnTaskGroup(dsOM, "TTDDOB_DEP_tApplntNomneeDetl_TEXT", "y", "y", "n", "y", "n", Nothing, True)
                    Call FnTaskGroup(dsOM, "TXTGuardBr_ID", "y", "y", "n", "y", "n", Nothing, True)
                    Call FnTaskGroup(dsOM, "TXTGuardID_DEP_tNominGuardnLnk", "y", "y", "n", "y", "n", Nothing, True)
                    Call FnTaskGroup(dsOM, "TXTRelnID", "y", "y", "n", "y", "n", Nothing, True)
                    StrVal(0) = "-1"

                End If
                ' The on-maturity combo is handled only for the FD group. Its first and fifth
                ' flags follow AutoRenwl: "y"/"n" when renewal is on, "n"/"y" when off.
                If strgroupID = "FD" Then

                    If dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AutoRenwl") = "Y" Then
                        Call FnTaskGroup(dsOM, "CBOonMaturity", "y", "y", "n", "n", "n", Nothing, True)
                        StrVal(0) = "-1"
                    Else : Call FnTaskGroup(dsOM, "CBOonMaturity", "n", "y", "n", "n", "y", Nothing, True)
                        StrVal(0) = "-1"
                    End If
                End If


            ElseIf Ctrl = "btnHidden" Then
                StrVal(0) = "-1"

            ElseIf Ctrl = "CHKAcctLvlAddr" Then
                ' HDNAddr is always the inverse of AcctLvlAddr. For example, AcctLvlAddr "Y" gives
                ' HDNAddr "N", and any other value gives "Y".
                If dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AcctLvlAddr") = "Y" Then
                    dsOM.Tables("TBLCONTROL").Rows(0)("HDNAddr") = "N"
                    StrVal(0) = "-1"
                Else
                    dsOM.Tables("TBLCONTROL").Rows(0)("HDNAddr") = "Y"
                    StrVal(0) = "-1"
                End If
            ElseIf Ctrl = "CBOAccType" Then
                ' For FD and RD, changing the account type resets the special account type combo
                ' with flags "n","y","n","y","y".
                If strgroupID = "FD" Or strgroupID = "RD" Then
                    Call FnTaskGroup(dsOM, "CBOSplAcctType", "n", "y", "n", "y", "y", Nothing, True)
                End If
                ' A successful interest-deviation lookup for the product gives CBOIntDev and
                ' TTNIntDevPerc first flag "y". A failed one gives "n".
                stragroup = objDAL.FnGetIntdev(strUnqID, strprid)
                If stragroup(0) = "-1" Then
                    Call FnTaskGroup(dsOM, "CBOIntDev", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(dsOM, "TTNIntDevPerc", "y", "y", "n", "n", "n", Nothing, True)
                Else
                    Call FnTaskGroup(dsOM, "CBOIntDev", "n", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(dsOM, "TTNIntDevPerc", "n", "y", "n", "n", "n", Nothing, True)
                End If
                ' Account type is upper-cased before matching. MINACCT goes to the minor handler;
                ' SLF, JNTLY, EOS, FORS and ATOU go to FnAccttypeSelf; anything else goes to
                ' FnAccttypejointly. For example, "jntly" becomes JNTLY and takes the self path.
                Select Case UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType"))
                    Case "MINACCT"
                        Call FnAccttypeMinorAcct(dsOM, "N")
                        StrVal(0) = "-1"
                    Case Else
                        Select Case UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType"))
                            Case "SLF", "JNTLY", "EOS", "FORS", "ATOU"
                                Call FnAccttypeSelf(dsOM, "N")
                                StrVal(0) = "-1"
                            Case Else
                                Call FnAccttypejointly(dsOM, "N")
                                StrVal(0) = "-1"
                        End Select
                End Select
            ElseIf Ctrl = "CHKIsMinor" Then
                ' With IsMinor "Y", the DOB and guardian fields get first flags "y","y". Otherwise
                ' the DOB field gets "n","n" and the guardian fields get a trailing "y". The
                ' applicant detail and surname controls receive the same flags either way.
                If dsOM.Tables("DEP_tApplntNomneeDetl").Rows(0)("IsMinor") = "Y" Then
                    Call FnTaskGroup(dsOM, "TTDDOB_DEP_tApplntNomneeDetl_TEXT", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(dsOM, "TXTGuardBr_ID", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(dsOM, "TXTGuardID_DEP_tNominGuardnLnk", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(dsOM, "TXTRelnID", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(dsOM, "LTXTGN_MinorApplicantDetails", "y", "y", "n", "y", "n", Nothing, True)
                    Call FnTaskGroup(dsOM, "LBLMemLName", "y", "y", "y", "y", "n", Nothing, True)
                    Call FnTaskGroup(dsOM, "TXTGuardnReln", "y", "y", "n", "y", "n", Nothing, True)
                    StrVal(0) = "-1"

                Else
                    Call FnTaskGroup(dsOM, "TTDDOB_DEP_tApplntNomneeDetl_TEXT", "n", "n", "n", "y", "y", Nothing, True)
                    Call FnTaskGroup(dsOM, "TXTGuardBr_ID", "y", "y", "n", "y", "y", Nothing, True)
                    Call FnTaskGroup(dsOM, "TXTGuardID_DEP_tNominGuardnLnk", "y", "y", "n", "y", "y", Nothing, True)
                    Call FnTaskGroup(dsOM, "TXTRelnID", "y", "y", "n", "y", "y", Nothing, True)
                    Call FnTaskGroup(dsOM, "LTXTGN_MinorApplicantDetails", "y", "y", "n", "y", "n", Nothing, True)
                    Call FnTaskGroup(dsOM, "LTXTGN_NomineeGuardianDetails", "y", "y", "n", "y", "n", Nothing, True)
                    Call FnTaskGroup(dsOM, "LBLMemLName", "y", "y", "y", "y", "n", Nothing, True)
                    Call FnTaskGroup(dsOM, "TXTGuardnReln", "y", "y", "n", "y", "n", Nothing, True)
                    StrVal(0) = "-1"

                End If

            ElseIf Ctrl = "BTNMaturityAmt" And EventName = "ServerClick" Then
                Dim StrValidation(2) As String
                Dim dsinst As New DataSet
                Dim dsIntdsTABle As New DataSet
                Dim dsadd As DataSet
                strprid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID")
                ''---------Intially we store the dataset--and replacing instalmnt datatable
                DtsValidn = dsOM.Copy()
                DtsCnvrt = dsOM.Copy()
                NomDtls_grdXmlSv = DtsCnvrt.Tables("TBLCONTROL").Rows(0).Item("NominDtls_GrdXml")
                ' When the nominee grid XML is not empty, it is re-parsed without its NomAddr
                ' column and written back in attribute format. The nominee addresses then do not
                ' travel inside XMLAccount.
                If NomDtls_grdXmlSv <> "" Then
                    dsadd = objTTDepr.FnXMLToDS(NomDtls_grdXmlSv, "")
                    If dsadd.Tables(0).Columns.Contains("NomAddr") Then
                        dsadd.Tables(0).Columns.Remove("NomAddr")
                    End If
                    DtsCnvrt.Tables("TBLCONTROL").Rows(0).Item("NominDtls_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsadd)
                End If
                ' Serialising escapes markup held in cells. These replacements turn the
                ' single-escaped angle brackets and the double-escaped quote, angle bracket and
                ' line-break sequences back into raw characters, so the embedded XML reaches
                ' validation as nested elements.
                XMLAccount = Replace(Replace(Replace(Replace(Replace(objTTDepr.FnDSToXML(DtsCnvrt), "&lt;", "<"), "&gt;", ">"), "&amp;quot;", Chr(34)), "&amp;lt;", "<"), "&amp;gt;&amp;#xD;&amp;#xA;", ">")
                ' dsOM.Tables(0) is taken to be the account master table here and when MatAmt is
                ' written later.
                MatDt = dsOM.Tables(0).Rows(0).Item("MatDt")

                DepAmt = dsOM.Tables(0).Rows(0).Item("DepAmt")
                ''Replacing the installmnt into deposit amt and checks the matamt
                DtsValidn.Tables.Remove("CUS_tCusMst")
                DtsValidn.Tables.Remove("DEP_tApplntNomneeDetl")
                DtsValidn.Tables.Remove("DEP_tAcctNominLnk")
                DtsValidn.Tables.Remove("Dep_tAcctCharges")
                DtsValidn.Tables.Remove("TBLCONTROLDEF")
                DtsValidn.Tables.Remove("TBLOMTASK")
                DtsValidn.Tables.Remove("DEP_tAcctGuardLnk")
                DtsValidn.Tables.Remove("DEP_tNominGuardnLnk")

                ' The renames to ACCTINST (the first table) and later INTPARAMS give the
                ' calculator the table names it reads.
                DtsValidn.Tables(0).TableName = "ACCTINST"
                DtsValidn.Tables("TBLCONTROL").Columns.Remove("ApplnAddr")
                DtsValidn.Tables("TBLCONTROL").Columns.Remove("NominDtls_GrdXml")
                DtsValidn.Tables("TBLCONTROL").Columns.Remove("NominDtls_TotXml")
                DtsValidn.Tables("TBLCONTROL").Columns.Remove("NominDtls_DelRows")
                DtsValidn.Tables("TBLCONTROL").Columns.Remove("NominDtls_GridRecCnt")
                DtsValidn.Tables("TBLCONTROL").Columns.Remove("IfExists")
                DtsValidn.Tables("TBLCONTROL").Columns.Remove("NomAddrs")

                ' The first TBLCONTROL column is read as interest-parameter XML and parsed into
                ' dsinst, whose first row supplies IntRepayFreq and IntCalcType below. It is then
                ' reformatted as attributes and the inner content of its NewDataSet tag is kept.
                XMLINTParams = DtsValidn.Tables("TBLCONTROL").Rows(0).Item(0)
                dsinst = objTTDepr.FnXMLToDS(XMLINTParams, "")
                XMLINTParams = objTTDepr.FnXMLInAttrFrmt(dsinst)
                dsIntdsTABle = objTTDepr.FnXMLToDS(XMLINTParams, "")
                XMLIntParamVal = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(XMLINTParams, "NewDataSet")
                ' The param column is replaced by a NewDataSet column holding that inner XML.
                ' INTPARAMS then carries the parameters as nested markup once serialised.
                DtsValidn.Tables("TBLCONTROL").Columns.Remove("param")
                DtsValidn.Tables("TBLCONTROL").Columns.Add("NewDataSet")
                DtsValidn.Tables("TBLCONTROL").Rows(0).Item("NewDataSet") = XMLIntParamVal
                DtsValidn.Tables("TBLCONTROL").TableName = "INTPARAMS"
                InstlAmt = DtsValidn.Tables(0).Rows(0).Item("InstallAmt")
                AcctType = DtsValidn.Tables(0).Rows(0).Item("AccType")

                MatDt = DtsValidn.Tables(0).Rows(0).Item("MatDt")
                FntaskgroupPB(dsOM)
                ' FD group: the payout frequency decides between a full interest calculation and a
                ' plain branch validation.
                If strgroupID = "FD" Then
                    XMLAcctInst = objTTDepr.FnDSToXML(DtsValidn)
                    XMLAcctInst = Replace(XMLAcctInst, "&lt;", "<")
                    XMLAcctInst = Replace(XMLAcctInst, "&gt;", ">")
                    ' A one-time payout ("ONE") accumulates interest into the maturity amount.
                    If dsinst.Tables(0).Rows(0).Item("IntRepayFreq") = "ONE" Then
                        ' For product 4 or 77, calculation type DSS with one-time payout is
                        ' rejected with message V277 before any calculation runs.
                        If dsinst.Tables(0).Rows(0).Item("IntCalcType") = "DSS" And dsinst.Tables(0).Rows(0).Item("IntRepayFreq") = "ONE" And (strprid = "4" Or strprid = "77") Then
                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V277", "Validation", objTTDepr.FNReadResource("V277", strLang, "MSG"), "")
                            StrVal(1) = strErrMsg
                            StrVal(0) = "0"
                            StrVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strErrMsg)
                            FnCallFrmUIEvent = StrVal
                            Exit Function
                        End If
                        ' The business date is passed in both date positions after the maturity
                        ' date. The result holds either an INTEREST column or, in its first cell,
                        ' a message code.
                        dsMATAMT = objIRC.FnCalcMatAmt(strUnqID, XMLAcctInst, MatDt, BaseDt, BaseDt, strUsrID, "ONSCR")
                        If dsMATAMT.Tables(0).Columns.Contains("INTEREST") Then
                            MaxMat = dsMATAMT.Tables(0).Rows(0).Item("INTEREST")
                            ' Maturity is interest plus principal. For example, INTEREST 750.5
                            ' with DepAmt 10000 gives MatAmt 10750.5. CDbl parses both strings
                            ' using the current culture.
                            dsOM.Tables(0).Rows(0).Item("MatAmt") = CDbl(MaxMat) + CDbl(DepAmt)
                            StrVal(0) = "-1"
                        Else

                            ' On failure, the code in the first result cell is used both as the
                            ' message ID and as the resource key for its text.
                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, dsMATAMT.Tables(0).Rows(0).Item(0), "Validation", objTTDepr.FNReadResource(dsMATAMT.Tables(0).Rows(0).Item(0), strLang, "MSG"), "")
                            StrVal(1) = strErrMsg
                            StrVal(0) = "0"
                            StrVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strErrMsg)
                            FnCallFrmUIEvent = StrVal
                            Exit Function
                        End If
                    Else
                        ' For product 4 or 77, monthly payout with calculation type SMP is
                        ' rejected with V247.
                        If dsinst.Tables(0).Rows(0).Item("IntRepayFreq") = "MLY" And dsinst.Tables(0).Rows(0).Item("IntCalcType") = "SMP" And (strprid = "4" Or strprid = "77") Then
                            StrVal(0) = "0"
                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V247", "Validation", objTTDepr.FNReadResource("V247", strLang, "MSG"), "")
                            StrVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strErrMsg)
                            FnCallFrmUIEvent = StrVal
                            Exit Function
                        End If

                        ' Runs branch validation on the full unescaped account XML. A "0" in
                        ' element 0 means it failed, and element 1 then carries the error text
                        ' returned to the screen.
                        StrValidation = objbr.FnBrValidation(strMnuID, XMLAccount, "Btn", strUnqID, strLang, False, _XMLSchema, strLogDt, strUsrID, "SCR", stroprbrid)
                        If StrValidation(0) = 0 Then
                            strErrMsg = StrValidation(1)
                            StrVal(0) = "0"
                            StrVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strErrMsg)
                            FnCallFrmUIEvent = StrVal
                            Exit Function
                        End If
                        ' For FD without one-time payout, no interest is calculated. The maturity
                        ' amount is simply set equal to the deposit amount.
                        DepAmt = dsOM.Tables(0).Rows(0).Item("DepAmt")
                        dsOM.Tables(0).Rows(0).Item("MatAmt") = ""
                        dsOM.Tables(0).Rows(0).Item("MatAmt") = DepAmt

                        StrVal(0) = "-1"

                    End If


                Else


                    ' In the non-FD path, the copy's DepAmt becomes the installment so the
                    ' calculator works per installment. The total principal is installment times
                    ' PerdMnth; for example, 500 × 12 gives 6000.
                    InstlAmt = DtsValidn.Tables(0).Rows(0).Item("InstallAmt")
                    DtsValidn.Tables(0).Rows(0).Item("DepAmt") = InstlAmt
                    DepAmt = DtsValidn.Tables(0).Rows(0).Item("InstallAmt") * DtsValidn.Tables(0).Rows(0).Item("PerdMnth")

                    XMLAcctInst = objTTDepr.FnDSToXML(DtsValidn)
                    XMLAcctInst = Replace(XMLAcctInst, "&lt;", "<")
                    XMLAcctInst = Replace(XMLAcctInst, "&gt;", ">")

                    ' Same calculator call as the FD path, now on the installment-based copy.
                    dsMATAMT = objIRC.FnCalcMatAmt(strUnqID, XMLAcctInst, MatDt, BaseDt, BaseDt, strUsrID, "ONSCR")
                    If dsMATAMT.Tables(0).Columns.Contains("INTEREST") Then
                        MaxMat = dsMATAMT.Tables(0).Rows(0).Item("INTEREST")
                        dsOM.Tables(0).Rows(0).Item("MatAmt") = ""
                        ' MatAmt is interest plus the total principal. For example, INTEREST 420
                        ' with 6000 gives 6420. dsOM's DepAmt is then overwritten with 6000.
                        dsOM.Tables(0).Rows(0).Item("MatAmt") = CDbl(MaxMat) + CDbl(DepAmt)
                        dsOM.Tables(0).Rows(0).Item("DepAmt") = DepAmt

                        StrVal(0) = "-1"

                    Else

                        ' A calculator error is reported exactly as in the FD path, with the first
                        ' result cell serving as message code and resource key.
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, dsMATAMT.Tables(0).Rows(0).Item(0), "Validation", objTTDepr.FNReadResource(dsMATAMT.Tables(0).Rows(0).Item(0), strLang, "MSG"), "")
                        StrVal(1) = strErrMsg
                        StrVal(0) = "0"
                        StrVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strErrMsg)
                        FnCallFrmUIEvent = StrVal
                        Exit Function
                    End If

                End If

            ElseIf Ctrl = "CHKAutoRenwl" Then
                ' Same on-maturity toggle as in CHKIfExists, but applied to every group. It is
                ' preceded by the FD/RD reset of the special account type combo.
                If strgroupID = "FD" Or strgroupID = "RD" Then
                    Call FnTaskGroup(dsOM, "CBOSplAcctType", "n", "y", "n", "y", "y", Nothing, True)
                End If
                If dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AutoRenwl") = "Y" Then
                    Call FnTaskGroup(dsOM, "CBOonMaturity", "y", "y", "n", "n", "n", Nothing, True)
                    StrVal(0) = "-1"
                Else : Call FnTaskGroup(dsOM, "CBOonMaturity", "n", "y", "n", "n", "y", Nothing, True)
                    StrVal(0) = "-1"
                End If

            ElseIf Ctrl = "TXTGuardID_DEP_tAcctGuardLnk" Then
                strTxnFlg = "Y"
                objBL.ScrXmlSchema = XMLSchema
                objBL.ScrXmlCaption = _XMLSchema
                Call FntaskgroupPB(dsOM)
                ' An empty guardian ID returns success at once, without validation or lookup.
                If dsOM.Tables("DEP_tAcctGuardLnk").Rows(0)("GuardID_DEP_tAcctGuardLnk") = "" Then
                    StrVal(0) = "-1"
                    StrVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strErrMsg)
                    FnCallFrmUIEvent = StrVal
                    Exit Function
                End If

                ' The guardian ID is validated against the originally posted XML. StrVal is
                ' replaced by that call's result, so its element 1 becomes the error text on
                ' failure.
                StrVal = objBL.FnGuardIDValdn(strUnqID, XMLStr)
                If StrVal(0) = -1 Then
                    Dim StGuardBrId As String
                    Dim StrGurdID As String
                    StGuardBrId = dsOM.Tables("DEP_tAcctGuardLnk").Rows(0).Item("GuardBrID")
                    StrGurdID = dsOM.Tables("DEP_tAcctGuardLnk").Rows(0).Item("GuardID_DEP_tAcctGuardLnk")
                    ' On a successful lookup by guardian branch and ID, the customer's ApplntLName
                    ' becomes MemLName. FnChkDBNull handles a DBNull value.
                    StrVal = objDAL.FnSelFrmCustmr(strUnqID, StGuardBrId, StrGurdID)
                    If StrVal(0) = "-1" Then
                        dsXml = objTTDepr.FnXMLToDS(StrVal(1), "")
                        dsOM.Tables("CUS_tCusMst").Rows(0).Item("MemLName") = FnChkDBNull(dsXml.Tables(0).Rows(0).Item("ApplntLName"), "String")

                    End If


                Else
                    ' The validator's message moves into strErrMsg. Element 1 is then overwritten
                    ' by the final serialisation at the end of the function.
                    StrVal(0) = "0"
                    strErrMsg = StrVal(1)
                End If

            ElseIf Ctrl = "TXTCusID" Then
                strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                BrId = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID")
                strprid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID")
                AcctBrId = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctBrID")
                CusId = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("CusID")

                ' A blank account branch is rejected with V002. The AcctBrID caption from the
                ' screen schema is substituted into the message as its parameter.
                If AcctBrId = "" Then
                    StrMsgParam = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_XMLSchema, "DEP_tDepAcctMst", "AcctBrID")
                    strerrmsg1 = objTTDepr.FNReadResource("V002", strLang, "MSG")
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V002", "VALIDATION", THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1), "")
                    StrVal(0) = "0"
                    StrVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strErrMsg)
                    FnCallFrmUIEvent = StrVal
                    Exit Function
                End If
                Dim strgroup(2) As String

                objBL.ScrXmlSchema = XMLSchema
                objBL.ScrXmlCaption = _XMLSchema
                ' A blank customer ID returns success without any checks.
                If CusId = "" Then
                    StrVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strErrMsg)
                    StrVal(0) = "-1"
                    FnCallFrmUIEvent = StrVal
                    Exit Function
                End If
                ' For groups other than SB and NOSB, "-1" from FnchkCustomer is treated as a
                ' rejection (V150). This is the reverse of most calls here, where "-1" means
                ' success.
                If strgroupID <> "SB" And strgroupID <> "NOSB" Then


                    strgroup = objDAL.FnchkCustomer(strUnqID, AcctBrId, strprid, CusId)
                    If strgroup(0) = "-1" Then

                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V150", "VALIDATION", objTTDepr.FNReadResource("V150", strLang, "MSG"), "")
                        StrVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strErrMsg)
                        StrVal(0) = "0"
                        FnCallFrmUIEvent = StrVal
                        Exit Function
                    End If
                End If
                Call FntaskgroupPB(dsOM)
                ' Customer validation runs on the posted XML. Only a "-1" result continues to the
                ' lookups, and any other value returns "0" with its message.
                StrVal = objBL.FnCusIDValdn(strUnqID, XMLStr)


                If StrVal(0) = -1 Then
                    AcctType = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AccType")

                    ' The customer record fills applicant name, DOB, PAN and DAcctID (set to the
                    ' applicant name). The customer ID is also copied into the guardian link.
                    StrVal = objDAL.FnSelFrmCustmr(strUnqID, AcctBrId, CusId)

                    If StrVal(0) = "-1" Then
                        dsXml = objTTDepr.FnXMLToDS(StrVal(1), "")

                        ' Condition for auto population of applicant name and pan no
                        dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("ApplntLName") = FnChkDBNull(dsXml.Tables(0).Rows(0).Item("ApplntLName"), "String")
                        dsOM.Tables("CUS_tCusMst").Rows(0).Item("DOB_CUS_tCusMst") = FnChkDBNull(dsXml.Tables(0).Rows(0).Item("DOB"), "String")
                        dsOM.Tables("CUS_tCusMst").Rows(0).Item("PANNo") = FnChkDBNull(dsXml.Tables(0).Rows(0).Item("PANNo"), "String")
                        dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DAcctID") = FnChkDBNull(dsXml.Tables(0).Rows(0).Item("ApplntLName"), "String")
                        dsOM.Tables("DEP_tAcctGuardLnk").Rows(0).Item("GuardID_DEP_tAcctGuardLnk") = CusId

                    End If

                    If StrVal(0) = "0" Then
                        strErrMsg = StrVal(1)
                    End If
                    ' If addresses exist, the PURPOSE and ID columns are dropped. For JNTLY
                    ' accounts every row's STATUS is set to "I". The result is reshaped as
                    ' NewDataSet/ITEMDET, and the same XML is stored as both applicant and nominee
                    ' addresses.
                    StrVal = objAdds.FuncFetchAddDetail(strUnqID, CusId, "Cus", "")
                    If StrVal(0) = "-1" Then
                        dsaddr = New DataSet
                        dsaddr = objTTDepr.FnXMLToDS(StrVal(1), "")
                        dsaddr.Tables(0).Columns.Remove("PURPOSE")
                        dsaddr.Tables(0).Columns.Remove("ID")
                        If AcctType = "JNTLY" Then
                            For i As Integer = 0 To dsaddr.Tables(0).Rows.Count - 1
                                dsaddr.Tables(0).Rows(i).Item("STATUS") = "I"
                            Next
                        End If
                        dsaddr.Tables(0).TableName = "ITEMDET"
                        dsaddr.DataSetName = "NewDataSet"

                        dsOM.Tables("TBLCONTROL").Rows(0).Item("HDNAddr") = "Y"
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("ApplnAddr") = ""
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("ApplnAddr") = objTTDepr.FnXMLInAttrFrmt(dsaddr)
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("NomAddrs") = ""
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("NomAddrs") = objTTDepr.FnXMLInAttrFrmt(dsaddr)
                    Else
                        ' With no addresses, ApplnAddr is cleared and HDNAddr follows the same
                        ' inverse of AcctLvlAddr as the CHKAcctLvlAddr branch.
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("ApplnAddr") = ""
                        If dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctLvlAddr") = "Y" Then
                            dsOM.Tables("TBLCONTROL").Rows(0).Item("HDNAddr") = "N"
                        Else
                            dsOM.Tables("TBLCONTROL").Rows(0).Item("HDNAddr") = "Y"
                        End If
                        StrVal(0) = "-1"
                    End If

                Else
                    StrVal(0) = "0"
                    strErrMsg = StrVal(1)
                    StrVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strErrMsg)
                    FnCallFrmUIEvent = StrVal
                    Exit Function

                End If

                objTxn.FuncCloseConnection(strUnqID)

            ElseIf Ctrl = "TXTNominID" Then

                ' Under operation "U", the nominee lookup is skipped entirely and the dataset is
                ' returned unchanged.
                If strOPRTN = "U" Then
                    StrVal(0) = "-1"

                    StrVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strErrMsg)
                    FnCallFrmUIEvent = StrVal
                    Exit Function
                End If
                ' Under operation "M" with nominee addresses already present, the lookup is
                ' skipped so those addresses are not overwritten.
                If strOPRTN = "M" And dsOM.Tables("TBLCONTROL").Rows(0).Item("NomAddrs") <> "" Then
                    StrVal(0) = "-1"
                    StrVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strErrMsg)
                    FnCallFrmUIEvent = StrVal
                    Exit Function
                End If

                If dsOM.Tables("DEP_tApplntNomneeDetl").Rows(0).Item("NominID") = "" Then
                    StrVal(0) = "-1"
                    StrVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strErrMsg)
                    FnCallFrmUIEvent = StrVal
                    Exit Function
                End If
                FntaskgroupPB(dsOM)
                objBL.ScrXmlCaption = _XMLSchema
                objBL.ScrXmlSchema = XMLSchema
                ' A validated nominee ID fetches the nominee record, then copies title, initial
                ' and last name into the nominee detail row.
                StrVal = objBL.FnNomineeIDValdn(strUnqID, XMLStr)
                If StrVal(0) = -1 Then
                    StrNomId = dsOM.Tables("DEP_tApplntNomneeDetl").Rows(0).Item("NominID")
                    StrVal = objDAL.FnSelFrmNominee(strUnqID, StrNomId)
                    If StrVal(0) = "-1" Then
                        dsXml = objTTDepr.FnXMLToDS(StrVal(1), "")

                        dsOM.Tables("DEP_tApplntNomneeDetl").Rows(0).Item("NominID") = StrNomId
                        dsOM.Tables("DEP_tApplntNomneeDetl").Rows(0).Item("Title_DEP_tApplntNomneeDetl") = dsXml.Tables(0).Rows(0).Item("Title")
                        dsOM.Tables("DEP_tApplntNomneeDetl").Rows(0).Item("Initial_DEP_tApplntNomneeDetl") = dsXml.Tables(0).Rows(0).Item("initial")
                        dsOM.Tables("DEP_tApplntNomneeDetl").Rows(0).Item("ApplnLName") = dsXml.Tables(0).Rows(0).Item("ApplnLName")

                    End If
                    ' When nominee addresses are found, they are reshaped like the customer
                    ' addresses and stored in NomAddrs. The title, initial and name controls then
                    ' get first flag "n".
                    StrVal = objAdds.FuncFetchAddDetail(strUnqID, StrNomId, "NOM", "")
                    If StrVal(0) = "-1" Then
                        dsaddr = New DataSet
                        dsaddr = objTTDepr.FnXMLToDS(StrVal(1), "")
                        dsaddr.Tables(0).Columns.Remove("PURPOSE")
                        dsaddr.Tables(0).Columns.Remove("ID")
                        dsaddr.Tables(0).TableName = "ITEMDET"
                        dsaddr.DataSetName = "NewDataSet"
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("NomAddrs") = objTTDepr.FnXMLInAttrFrmt(dsaddr)
                        Call FnTaskGroup(dsOM, "CBOTitle_DEP_tApplntNomneeDetl", "n", "y", "n", "n", "n", Nothing, True)
                        Call FnTaskGroup(dsOM, "TXTInitial_DEP_tApplntNomneeDetl", "n", "y", "n", "n", "n", Nothing, True)
                        Call FnTaskGroup(dsOM, "TXTApplnLName", "n", "y", "n", "n", "n", Nothing, True)
                    Else : StrVal(0) = "-1"
                    End If
                End If
                ' A "0" left by the last lookup in this branch moves its message into strErrMsg
                ' for the response.
                If StrVal(0) = "0" Then
                    strErrMsg = StrVal(1)
                End If

            ElseIf Ctrl = "BTNintparam" And EventName = "ServerClick" Then
                FntaskgroupPB(dsOM)

                Dim strCallScript As String
                ' The script, with its angle brackets entity-escaped, opens the interest-parameter
                ' dialog seeded from the HDNparam field and writes the dialog result back to
                ' HDNparam.
                strCallScript = "&lt;script language='javascript'&gt;var objAdd=new Object(); var argobject=new Object();argobject.stroprtntag= ' + strmode + ' ; " & _
                    "argobject.str=document.getElementById('HDNparam').value; argobject.param='A'; objAdd=window.showModalDialog('/Includes/IntParam.aspx',argobject, " & _
                    "'dialogHeight:515px; dialogWidth:415px; edge:Sunken;directories=no;center: Yes;help: no;scrollbars=no; resizable: No; status: no;toolbar=no;menubar=no;location=no; modal=yes;titlebar=no;',function(objAdd) {" & _
                    "document.getElementById('HDNparam').value=objAdd.str;});&lt;/script&gt;"
                ' The script reaches the client through the evOMSplValue entity value, which is
                ' serialised with the response.
                objBSyGen.FnChngEntColValues(ColnEntVar, "evOMSplValue", strCallScript)
                StrVal(0) = "-1"
            ElseIf Ctrl = "BTNRateofInt" And EventName = "ServerClick" Then
                FntaskgroupPB(dsOM)
                ' Under operations other than "V", the product rate is looked up. SB/NOSB pass
                ' DepDt with zero period and amount; FD passes DepEffDt, months, days and amount;
                ' RD passes months only. Under "V", the account's own rate is read instead.
                If strOPRTN <> "V" Then
                    If strgroupID = "SB" Or strgroupID = "NOSB" Then
                        strIntRate = objparam.FnGetROI(strUnqID, strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepDt"), "0", "0", "0", "0", dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDev"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDevPerc"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PrdSplRateID"))
                    ElseIf strgroupID = "FD" Then
                        strIntRate = objparam.FnGetROI(strUnqID, strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepEffDt"), "0", dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PerdMnth"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PerdDays"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepAmt"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDev"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDevPerc"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PrdSplRateID"))
                    ElseIf strgroupID = "RD" Then
                        strIntRate = objparam.FnGetROI(strUnqID, strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepEffDt"), "0", dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PerdMnth"), "0", "0", dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDev"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDevPerc"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PrdSplRateID"))
                    End If
                Else

                    ' If the group is none of SB, NOSB, FD or RD, strIntRate is not assigned here
                    ' and keeps its previous value as a class field.
                    If strgroupID = "SB" Or strgroupID = "NOSB" Then

                        strIntRate = objparam.FnGetAcctROI(strUnqID, BrId, strprid, strAcctid, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepDt"))
                    ElseIf strgroupID = "FD" Then

                        strIntRate = objparam.FnGetAcctROI(strUnqID, BrId, strprid, strAcctid, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepEffDt"))
                    ElseIf strgroupID = "RD" Then

                        strIntRate = objparam.FnGetAcctROI(strUnqID, BrId, strprid, strAcctid, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepEffDt"))
                    End If
                End If


                ' On success, the rate XML is rewritten in attribute form and stored in
                ' TBLCONTROL's ROI column. A result with no tables, or a failed lookup, stores
                ' "0.00".
                If strIntRate(0) = -1 Then
                    dsIntRate = objTTDepr.FnXMLToDS(strIntRate(1), "")
                    HDNROI = objTTDepr.FnXMLInAttrFrmt(dsIntRate)
                    If dsIntRate.Tables.Count > 0 Then
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("ROI") = HDNROI

                    Else
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                    End If

                Else
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                End If
                Dim StrCallScript1 As String
                ' This script opens the rate dialog, passing the HDNROI field value as its
                ' argument, and is queued through evOMSplValue.
                StrCallScript1 = "&lt;script language='javascript'&gt;var objAdd=new Object(); var argobject=new Object();argobject.str=document.getElementById('HDNROI').value;" & _
                                "objAdd=window.showModalDialog('/Includes/UL_ROI.aspx',argobject, 'dialogHeight:325px; dialogWidth:700px; edge:Sunken;directories=no;center: Yes;help: no;scrollbars=no; resizable: No; status: no;toolbar=no;menubar=no;location=no; modal=yes;titlebar=no;');&lt;/script&gt;"

                objBSyGen.FnChngEntColValues(ColnEntVar, "evOMSplValue", StrCallScript1)
                StrVal(0) = "-1"


            End If
            ''------------end of the function---------------
            StrVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strErrMsg)
            FnCallFrmUIEvent = StrVal
        Catch
            ' Throw without an argument rethrows the original exception with its stack intact
            ' after the connection close is requested.
            objTxn.FuncCloseConnection(strUnqID)
            Throw
        Finally
            ' Runs on every exit, both the early returns and the normal end, so the connection
            ' keyed by strUnqID is released.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

End Class
End Namespace
