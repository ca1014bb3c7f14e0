' Handles a deposit data-integrity screen: each public entry point parses the request XML into the
' entity-variable collection ColnEntVar and the DataSet dsOM, then builds a reply XML from them.
' The entry points that reach the database first build a key from user id, menu id and request
' date-time, then open a connection under that key. FnInitPage seeds the control row with defaults
' and an empty grid. FnSetToDB with operation tag "E" passes through FnView to FnFetchDIDDetl,
' which asks DAL_DataIntegrity for details and switches evTaskName to ShowGrid. Every call
' overwrites the shared fields, so calls on one instance must not overlap.
Imports System.data
Imports System.IO
Imports System.Xml
Imports THEMEPROCBS
Imports THEMEPROCBSFRW
Imports THEMEPROCBSFRW.FRW
Imports TTDataAccess.FRW
Imports THEMEPROCBS.DEPOSITS_DAL
Imports Reports.Reports_Gen

Namespace DEPOSITS_OM
Public Class OM_DataIntegrity
    ''' <summary>
    ''' dsOM holds the tables parsed from the most recent request, including TBLCONTROL, whose first
    ''' row carries the screen's control values; each entry point overwrites it.
    ''' </summary>
    Private dsOM, dsRes, dsAdds As DataSet
    ''' <summary>
    ''' ColnEntVar holds the ev* entity variables of the current request; FnRtnEntColValue reads
    ''' them, FnChngEntColValues rewrites evTaskName, and FuncSetXMLString serialises them back into
    ''' the reply.
    ''' </summary>
    Private ColnEntVar() As Collection
    Private strLang, StrMsgParam As String
    Private strCusID, strDDCNo As String
    ''' <summary>
    ''' Set to "Y" once a connection has been opened under strUnqID; catch blocks test it before
    ''' closing that connection.
    ''' </summary>
    Private strTxnFlg As String = "N"
    Private strKeyID, strScrMVal, strConn As String
    Private StrErrMsg As String
    Private XMLSchema, ScrCaptnSchema As String
    Private strScrID As String
    Private strUsrID As String
    Private strOPRTN As String
    Private strMnuID As String
    Private OprBrID As String
    Private strLogDt As String
    ''' <summary>
    ''' Connection key, e.g. user "U1", menu "M5" and date-time "T9" give "U1M5T9"; every objTxn
    ''' call for one request must use the same value.
    ''' </summary>
    Private strUnqID As String
    Private _ParentMnuId As String, _ParentScrId As String, _ParentXML As String
    Private stroprbrid As String
    Dim objAdds As New DAL_Address
    Dim objBSyGen As New THEMEPROCBSGEN.clsTHEMEPROCBSGEN
    Dim objDALBSy As New DAL_THEMEPROCBS.clsTHEMEPROCBS
    Dim objDAL As New DAL_DataIntegrity
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objXMLMsg As New TTXMLMessage.clsXMLMessage
    Dim objBConfg As New CBS_Config.CBS_Config
    Dim objseq As New TTSeqCreator.DAComCon_SeqCreator
    Dim objUnAuth As New TTUnAuthorized.TTUnAuthorized
    Dim objBnkSysGen As New THEMEPROCBSGEN.clsTHEMEPROCBSGEN
    Dim objTTDepr As New TTDeveloper.StrManip
    Dim objDrafts As New TTDraft.DAL_Draft

    ''' <summary>
    ''' XMLSchema is handed to every FuncGetXMLString call, so it must be set before any entry point
    ''' runs.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal value As String)
            XMLSchema = value
        End Set
    End Property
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
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property

    'Main Data Functions
    'this function is called by the various clients. based on the OprTag evTaskName tag is updated.
    'This tag is used the XSLT transformation. This way the same XML content is used for showing 
    'submenu list or the data content grid

    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As String = "false") As String()
        ' Only operation tag "N" fills a reply, in slot 1; any other tag returns the array with no
        ' slot set. Slot 0 is never set here.
        Try
            Dim arrSendMsg(2) As String

            'support screens. these may need to be changed accordingly
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strUnqID = strUsrID & strMnuID & strLogDt

            strConn = objBConfg.GetCnStr
            ' The connection is opened before the dispatch and closed after it under the same key.
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTxnFlg = "Y"

            ' Set before serialising, so the "N" reply renders without the data grid.
            objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "HideGrid")

            Select Case strOPRTN

                Case "N"
                    arrSendMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End Select

            objTxn.FuncCloseConnection(strUnqID)

            Return arrSendMsg

        Catch ex As Exception
            ' Closes only when the open step above was reached, since the key is built just before
            ' it.
            If strTxnFlg = "Y" Then
                objTxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        End Try
    End Function

    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        ' Only tag "E" produces a result, taken from FnView; with other tags the returned array
        ' stays empty.
        Try

            Dim arrRes(2) As String

            'support screens. these may need to be changed accordingly
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strUnqID = strUsrID & strMnuID & strLogDt

            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTxnFlg = "Y"


            Select Case strOPRTN

                Case "E"
                    arrRes = FnView(strUnqID, XMLStr)


            End Select
            objTxn.FuncCloseConnection(strUnqID)

            Return arrRes


        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As String = "false") As String()
        ' Returns status "-1" and the unchanged request XML without reading ColnEntVar or touching
        ' the database.
        Try

            Dim arrSendMsg(2) As String
            Dim arrMsg(2) As String

            arrSendMsg(0) = "-1"
            arrSendMsg(1) = XMLStr
            Return arrSendMsg
        Catch ex As Exception
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
                objTxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    'PARAMETER : Purpose - indicates the condition upon which the ListItems must be filled.
    'It is passed on to the procedure which retrieves data from the database.
    Public Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String) As String

        Try
            ' Starts from a new DataSet rather than the one left by an earlier call before the
            ' request is parsed into it.
            dsOM = New DataSet

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)


            Dim data As New Collection
            Dim datatype As New Collection

            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")

            strUnqID = strUsrID & strMnuID & strLogDt
            ' The two collections are filled in matching order, so menu id pairs with p_MnuID and
            ' branch id with p_BrID; changing the order of one needs the same change in the other.
            data.Add(objBSyGen.FnRtnEntColValue(ColnEntVar, "EVMNUID"))
            data.Add(objBSyGen.FnRtnEntColValue(ColnEntVar, "EVBRID"))
            datatype.Add("p_MnuID")
            datatype.Add("p_BrID")

            ' FuncInitComp is called on the DAL object before the list query.
            objDALBSy.FuncInitComp()
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, data, datatype)

            ' Unlike the other entry points, this returns a single XML string of the list DataSet,
            ' not a status array.
            Return objTTDepr.FnDSToXML(dsOM)
        Catch ex As Exception
            Throw
        End Try

    End Function
    'Private function
    Private Function FnView(ByVal strUnqID As String, ByVal XMLStr As String) As String()

        ' Parses XMLStr again and dispatches on strOPRTN, which the calling entry point has
        ' already set.
        Try
            Dim arrMsg(2) As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            Select Case strOPRTN
                Case "E"
                    arrMsg = FnFetchDIDDetl(strUnqID, XMLStr)


            End Select


            Return arrMsg

        Catch ex As Exception
            Throw
        End Try
    End Function
    'Private to this file
    Private Function FnFetchDIDDetl(ByVal strUnqID As String, ByVal XMLstr As String, Optional ByVal blnAllowOverride As String = "false") As String()
        Try
            Dim arrMsg(2) As String
            Dim arrSendMsg(2) As String
            Dim dsLst, dsDIDList As New DataSet

            Dim strAccNo As String
            Dim strPrdType, strFromDate, strAsOnDate As String

            Dim arrListSndMsg(2) As String

            Dim objLn As DAL_DataIntegrity = objDAL
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strAccNo = ""
            ' The three filter values come from the first TBLCONTROL row; if the table, row or
            ' column is missing, the exception propagates to the caller.
            strPrdType = CStr(dsOM.Tables("TBLCONTROL").Rows(0)("PrdType"))
            strFromDate = CStr(dsOM.Tables("TBLCONTROL").Rows(0)("FromDate"))
            strAsOnDate = CStr(dsOM.Tables("TBLCONTROL").Rows(0)("AsOnDate"))

            Select Case strOPRTN
                Case "E"

                    ' The branch comes from evBrId and the account number is passed as an empty
                    ' string.
                    arrListSndMsg = objDAL.FnDIDetails(strUnqID, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId"), strAccNo, strPrdType, strFromDate, strAsOnDate)

                    ' "-1" is this code's success status, the same value FnInitPage returns.
                    If arrListSndMsg(0) = "-1" Then
                        ' On success slot 1 of the DAL result holds the grid content, which is
                        ' stored in the DGrdDID column so it travels inside the reply XML.
                        dsOM.Tables("TBLCONTROL").Rows(0)("DGrdDID") = arrListSndMsg(1)
                        ' Switching evTaskName to ShowGrid makes the transformation render the
                        ' grid instead of hiding it.
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "ShowGrid")
                        arrMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        arrMsg(0) = "-1"

                    Else
                        ' On any other status the original request goes back unchanged, so the
                        ' screen keeps the user's input.
                        arrMsg(1) = XMLstr
                        arrMsg(0) = arrListSndMsg(0)
                    End If
            End Select

            ' The status in slot 0 is the data layer's status, so the caller can tell whether the
            ' grid was filled.
            Return arrMsg
        Catch ex As Exception
            Throw
        End Try
    End Function


    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal blnAllowOverride As String = "false") As String()
        Try
            ' Slot 1 of the reply is the request re-serialised; slot 0 is left unset.
            Dim arrSendMsg(2) As String


            ' XMLStr is parsed here. The reply is built from ColnEntVar and dsOM of this call,
            ' and Finally uses this call's strUnqID.
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strUnqID = strUsrID & strMnuID & strLogDt
            arrSendMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return arrSendMsg

        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    ''' <summary>
    ''' Prepares the first screen without opening a connection: it fills defaults in the control row
    ''' and hides the grid.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal blnAllowOverride As String = "false") As String()
        Try
            Dim arrSendMsg(2) As String
            dsOM = New DataSet

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)


            objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "HideGrid")
            ' The operating branch defaults to the request's branch and the from-date to the
            ' business date carried in evBusnsDt.
            dsOM.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("TBLCONTROL").Rows(0)("FromDate") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' Placeholder grid with one ITEMDET row whose Ledger, History, DayBookCnt, GL and
            ' Status attributes are all empty, so the grid has its columns before any fetch.
            dsOM.Tables("TBLCONTROL").Rows(0)("DGrdDID") = "<NewDataSet><ITEMDET Ledger=""" & """ History=""" & """ DayBookCnt=""" & """ GL=""" & """ Status=""" & """ /></NewDataSet>"
            ' Product type starts as "DEP"; FnFetchDIDDetl later reads it back as the PrdType
            ' filter.
            dsOM.Tables("TBLCONTROL").Rows(0)("PrdType") = "DEP"


            ' Status "-1" marks success, as in FnFetchDIDDetl.
            arrSendMsg(0) = "-1"
            'get the updated xml msg
            arrSendMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return arrSendMsg

        Catch ex As Exception
            Throw
        End Try

    End Function

End Class
End Namespace
