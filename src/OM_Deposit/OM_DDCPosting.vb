' Serves requests from a posting screen. Each public entry point parses the incoming XML through
' objXMLMsg into the ColnEntVar collection and a DataSet, works on that data, and re-serializes it
' with FuncSetXMLString. The result goes into slot 1 of a three-element string array whose slot 0
' carries a status, with "-1" marking the normal path. FnSetToDB first calls FnAssgnEvToStr to
' load header values into fields, then opens a connection keyed by strUnqID that its Finally block
' closes. For operation tag "E" it runs key validation and an existence check in BL_DDCPosting
' before inserting through ObjDal. All request state lives in instance fields shared by the
' methods.
Imports System.Data
Imports System.Web.HttpContext
Imports THEMEPROCBS.Deposits
Imports THEMEPROCBS.DAL_Deposits
Imports THEMEPROCBSFRW.FRW
Imports TTDataAccess.FRW
Imports THEMEPROCBS
Imports System.Security.Principal
Imports THEMEPROCBS.SAM
Imports System.Web.HttpServerUtility

Namespace OM_Deposit
Public Class OM_DDCPosting
#Region "Dclnrepattrs"
    Dim objDALFTP As New clsFTPConn
    Dim ObjTHEMEPROCBS As New THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS
    Dim objTDll As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
    Dim objTHEMEPROCBSGEN As New THEMEPROCBSGEN.clsTHEMEPROCBSGEN
    Dim objXMLMsg As New THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objSys As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
#End Region
    Dim passval As String
    ''' <summary>
    ''' Entity-variable collection passed to FuncGetXMLString on each request and then read or
    ''' changed through FnRtnEntColValue and FnChngEntColValues, with keys such as evBrId and
    ''' evOprtnTag.
    ''' </summary>
    Private ColnEntVar() As Collection
    Dim ds As DataSet
    Dim dsreturn As DataSet
    Dim mode As String
    Dim Dsparam As New DataSet
    Dim Returnval As String
    Dim strFetch As String
    Private strerrmsg As String
    Dim _ScrXmlSchema As String
    Dim StrRet(2) As String
    Dim StrLclRet(2) As String
    Dim colparam As Collection
    Dim _ScrXmlCaption As String

#Region "Dclnrprprts"

    Dim objBConfg As New THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim StrScrId As String
    Dim strUsrID As String
    Dim strLang As String
    Dim strOPRTN As String
    Dim strMnuID As String
    Dim strbusnsdt As String
    Dim strDtTime As String
    Dim strUnqID As String
    Dim StrOprBrId As String
    Dim strConn As String
    Dim dsRtn As New DataSet
    Dim dsobj As New DataSet
    Dim StrCommitFld As String
    Dim strTblName As String
    Dim StrDispFld As String
    Dim StrBrid As String
    Dim StrDDCNo As String
    Dim strScrMVal As String
    Dim strPkid As String
    Dim ObjDal As New DAL_Deposits.DAL_DDCPosting
    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean
    Dim strtxnflag As String
#End Region

    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property


    ''' <summary>
    ''' Fills defaults before the screen is shown: evBrId goes into TBLCONTROL.OprBrID and
    ''' Dep_tDDCUpLoad.BrID, and evBusnsDt into Dep_tDDCUpLoad.BusnsDt, before the data is
    ''' serialized back. The schema must yield both tables with at least one row, otherwise the
    ''' indexing throws and the exception is rethrown.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try
            ' XML To Dataset Conversion

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            dsRtn.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsRtn.Tables("Dep_tDDCUpLoad").Rows(0).Item("BrID") = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsRtn.Tables("Dep_tDDCUpLoad").Rows(0).Item("BusnsDt") = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet

        Catch ex As Exception
            Throw

        Finally

        End Try
    End Function
#Region "Function SetToDB"

    ''' <summary>
    ''' Only operation tag "E" does any work. Any other tag leaves the Select, and the function
    ''' returns Nothing after the Finally block has closed the connection.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
        Dim ObjBL As New BL_Deposits.BL_DDCPosting
        Dim StrRtn(2), StrLocRet(2) As String

        Try
            ' Reset on every call to the commit-allowed value; it becomes "0" once the insert
            ' reports anything other than "-1".
            StrCommitFld = "-1"

            ' Must run before FuncCreateConnection and the Select, since it sets strUnqID,
            ' strConn, strOPRTN and strLang from the XML header.
            FnAssgnEvToStr(strXml, ColnEntVar, dsobj)

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            StrBrid = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evBrId")

            mode = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

            ' The parsed XML needs a TBLCONTROLDEF row with an HDU_PK_ID column, otherwise this
            ' line throws before any connection is opened.
            strPkid = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            objDATxn.CmdTimeout = "1800"
            ' The connection is registered under strUnqID; the BL and DAL calls below receive the
            ' same key, and the Finally block closes it by that key.
            objDATxn.FuncCreateConnection(strUnqID, strConn)

            Select Case strOPRTN
                Case "E"


                    ObjBL.ScrXmlSchema = _ScrXmlSchema
                    ObjBL.ScrXmlCaption = _ScrXmlCaption
                    ' Key validation gets the re-serialized XML. A status of "0" is returned to
                    ' the caller unchanged, skipping the existence check and the insert.
                    StrRtn = ObjBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))
                    If StrRtn(0) = "0" Then
                        Return StrRtn
                    End If
                    ' The existence check decides the path: "0" is returned with its status turned
                    ' into "1", and "-1" leads to the insert. Any other status skips both and
                    ' falls through to the serialization below.
                    StrLclRet = ObjBL.FnChkExists(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))
                    If StrLclRet(0) = "0" Then
                        StrLclRet(1) = StrLclRet(1)
                        StrLclRet(0) = "1"
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "-1" Then

                        ' The DAL receives the raw request XML, not the re-serialized dsRtn.
                        StrLclRet = ObjDal.FuncDep_DDCIns(strUnqID, strXml)

                        ' A Nothing result is reported as E014. A new array is made so slot 1 can
                        ' hold the message, while slot 0 stays Nothing.
                        If StrLclRet Is Nothing Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E014", "ERROR", objTDll.FNReadResource("E014", strLang, "MSG"), "")
                            StrLclRet = New String(2) {}
                            StrLclRet(1) = strerrmsg

                        Else

                            ' DAL statuses map to messages as follows: "-1" gives P040, "0" gives
                            ' V199, "2" gives V226, and anything else gives E001. The first three
                            ' all leave "-1" in slot 0, so a result of "2" reaches the caller as
                            ' "-1" with V226 in the message list. An unlisted status such as "5"
                            ' is passed through unchanged.
                            If StrLclRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If


                            If StrLclRet(0) = "-1" Then
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P040", "PROCESS", objTDll.FNReadResource("P040", strLang, "MSG"), "")
                                StrLclRet(1) = strerrmsg
                                StrLclRet(0) = "-1"

                            ElseIf StrLclRet(0) = "0" Then
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V199", "VALIDATION", objTDll.FNReadResource("V199", strLang, "MSG"), "")
                                StrLclRet(1) = strerrmsg
                                StrLclRet(0) = "-1"

                            ElseIf StrLclRet(0) = "2" Then
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V226", "VALIDATION", objTDll.FNReadResource("V226", strLang, "MSG"), "")
                                StrLclRet(1) = strerrmsg
                                StrLclRet(0) = "-1"

                            Else
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strLang, "MSG"), "")
                                StrLclRet(1) = strerrmsg

                            End If

                        End If

                        If StrCommitFld = "-1" Then

                            strtxnflag = "N"
                        Else

                            strtxnflag = "N"
                        End If

                    End If

                    ' Slot 1 is overwritten here, so the messages reach the caller inside the XML
                    ' built from dsRtn and strerrmsg rather than as the bare strings set above.
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrLclRet

                Case Else

            End Select
        Catch ex As Exception
            Throw
        Finally

            ' Runs on every exit, including the early returns of validation results.
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region
#Region "FetchFromDB"
    ''' <summary>
    ''' Parses the request and reads the tag and evBrId, then returns the StrLclRet field as it
    ''' stands. The caller therefore receives whatever array the last FnSetToDB call on this
    ''' instance left there.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            colparam = New Collection
            Dim StrTag As String

            Dim StrRtnArr(3) As String
            Dim StrBrID As String
            Dim StrLocRet(2) As String

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            StrTag = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrBrID = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evBrId")

            Return StrLclRet

        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function
#End Region
#Region "DeleteFrmDB"
    Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Has no declared return type, so it returns Object. The value is the shared StrRet array
    ''' holding "-1" and the XML that carries the new evTASKNAME.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
        'For the control TopLevel D if the node was parent and dblnodeclick called we show deposits other wise if leaf ,gld,cin then show the entity page


        If ds.Tables(0).Rows(0).Item("IsParent") = True Then

            objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevel D")

        Else

            objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevelEn")

        End If

        StrRet(0) = "-1"
        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
        Return StrRet

    End Function

    ''' <summary>
    ''' Reads the header values from the first row of the first table in dsXml into fields that
    ''' FnSetToDB relies on. strUnqID joins user, screen and date-time and strips every space:
    ''' evUsrId "AB", evScrId "X1" and evDateTime "10 20" give "ABX11020". This key names the
    ''' connection for the whole request.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Dim dsXml As New DataSet
        Try
            objXMLMsg.FuncGetXMLString(strXML, dsXml, DS, strerrmsg)
            StrScrId = dsXml.Tables(0).Rows(0).Item("evScrId")
            strUsrID = dsXml.Tables(0).Rows(0).Item("evUsrId")
            strLang = dsXml.Tables(0).Rows(0).Item("evUsrBrwLang")
            strOPRTN = dsXml.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = dsXml.Tables(0).Rows(0).Item("evMnuId")
            strbusnsdt = dsXml.Tables(0).Rows(0).Item("evBusnsDt")
            strDtTime = dsXml.Tables(0).Rows(0).Item("evDateTime")
            strUnqID = strUsrID & StrScrId & strDtTime
            strUnqID = Replace(strUnqID, " ", "")
            StrOprBrId = dsXml.Tables(0).Rows(0).Item("evBrId")
            strConn = objBConfg.GetCnStr

        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
End Class
End Namespace
