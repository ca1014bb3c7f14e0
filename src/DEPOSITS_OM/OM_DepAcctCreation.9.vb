' Prepares deposit-account data for saving and sets screen control states for each account type.
' FnAssignAddsToDS turns an XML fragment into a table, stamps audit and approval columns according
' to an operation code, and appends a copy to the caller's DataSet. FnSetUnAuthorize files a
' record through objUnAuth, sometimes under a parent menu first. FnSetAutoNum, or FnGenID followed
' by FnSetID, reads a sequence value from objSeqGen and passes it back, with every reply parsed
' from XML by objTTDepr.FnXMLToDS. Several methods read class fields such as strUnqID, strMnuID,
' strOPRTN, strScrMVal, _ParentMnuId and _ParentXML rather than taking them as arguments.
Namespace DEPOSITS_OM
Partial Public Class OM_DepAcctCreation
    ''' <summary>
    ''' Builds one table from strAddsXml and adds it to dsAdds, choosing the stamped columns by
    ''' Oprtn: "NC" and "GC" set approval and creation fields, "MC" sets modification fields, and
    ''' "A" sets only PURPOSE, ID and SUBID. For any other Oprtn nothing is added and the method
    ''' ends quietly. No return value is assigned, so callers get Nothing and must read the result
    ''' from dsAdds.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByRef dsAdds As Data.DataSet, ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String, Optional ByVal strExists As String = "")
        Try
            Dim dsApp As Data.DataSet = New Data.DataSet
            Dim objApp As String() = New String(2) {}
            Dim dtApp As Data.DataTable = New Data.DataTable
            ' The table is always renamed ITEMDET, so dsAdds can hold only one table from this
            ' method; a second call on the same dsAdds makes Tables.Add throw
            ' DuplicateNameException. XML that parses to no table makes Tables(0) throw, and the
            ' Catch rethrows it.
            dsApp = objTTDepr.FnXMLToDS(strAddsXml, "")
            dsApp.Tables(0).TableName = "ITEMDET"
            ' The NC/GC branch stamps through FnAssignToDS, while the MC and A branches use
            ' FnAssignToDSApp, which adds a missing column and skips empty values.
            If Oprtn = "NC" Or Oprtn = "GC" Then
                ' The approval check uses the class fields strUnqID and strMnuID, not the KeyFldID
                ' or SubID parameters.
                objApp = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                ' A first element of "0" takes the auto-approved path, which records "Auto" as
                ' approver with APPROVE "Y". Any other code clears the approver fields, sets
                ' APPROVE "N" and SENDTOEDIT "Y", and leaves the record awaiting approval.
                If objApp(0) = "0" Then
                    FnAssignToDS(dsApp, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsApp, "LSTAPPRVDDT", AccessdDt)
                    FnAssignToDS(dsApp, "APPROVE", "Y")
                    FnAssignToDS(dsApp, "REJECT", "N")
                    FnAssignToDS(dsApp, "SENDTOEDIT", "N")
                    FnAssignToDS(dsApp, "CRTDBY", AccessdBy)
                    FnAssignToDS(dsApp, "CRTDDT", AccessdDt)
                    ' On the auto-approved path, PURPOSE and ID are filled only when the XML lacks
                    ' those columns, so values carried in the XML win. The other path overwrites
                    ' both unconditionally.
                    If dsApp.Tables("ITEMDET").Columns.Contains("PURPOSE") = False Then
                        FnAssignToDS(dsApp, "PURPOSE", Purp)
                    End If
                    If dsApp.Tables("ITEMDET").Columns.Contains("ID") = False Then
                        FnAssignToDS(dsApp, "ID", KeyFldID)
                    End If
                    FnAssignToDS(dsApp, "SUBID", SubID)
                    ' This tests the class field strOPRTN rather than the Oprtn parameter, so a
                    ' "GC" call still flags rows when the field holds "NC". Each row's STATUS
                    ' becomes "I", which needs a STATUS column in the XML; otherwise Item throws
                    ' ArgumentException.
                    If strExists = "N" AndAlso strOPRTN = "NC" Then
                        For icol As Integer = 0 To dsApp.Tables(0).Rows.Count - 1
                            dsApp.Tables(0).Rows(icol).Item("STATUS") = "I"
                        Next
                    End If
                    ' A DataTable can belong to only one DataSet, and dsApp.Tables(0) already
                    ' belongs to dsApp. Adding a copy avoids the ArgumentException that adding the
                    ' original would raise.
                    dtApp = dsApp.Tables(0).Copy
                    dsAdds.Tables.Add(dtApp)
                    Exit Function
                Else
                    ' Empty strings are passed for the approver and REJECT fields so they exist
                    ' but carry no approval.
                    FnAssignToDS(dsApp, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsApp, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsApp, "APPROVE", "N")
                    FnAssignToDS(dsApp, "REJECT", "")
                    FnAssignToDS(dsApp, "SENDTOEDIT", "Y")
                    FnAssignToDS(dsApp, "CRTDBY", AccessdBy)
                    FnAssignToDS(dsApp, "CRTDDT", AccessdDt)
                    FnAssignToDS(dsApp, "PURPOSE", Purp)
                    FnAssignToDS(dsApp, "ID", KeyFldID)
                    FnAssignToDS(dsApp, "SUBID", SubID)
                    If strExists = "N" AndAlso strOPRTN = "NC" Then
                        For icol As Integer = 0 To dsApp.Tables(0).Rows.Count - 1
                            dsApp.Tables(0).Rows(icol).Item("STATUS") = "I"
                        Next
                    End If
                    dtApp = dsApp.Tables(0).Copy
                    dsAdds.Tables.Add(dtApp)
                    Exit Function
                End If
            ElseIf Oprtn = "MC" Then
                ' Only the modification fields go through FnAssignToDS. The following calls also
                ' overwrite CRTDBY and CRTDDT with the modifying user and date, unless those
                ' values are empty.
                FnAssignToDS(dsApp, "LSTMODBY", AccessdBy)
                FnAssignToDS(dsApp, "LSTMODDT", AccessdDt)
                FnAssignToDSApp(dsApp, "PURPOSE", Purp)
                FnAssignToDSApp(dsApp, "ID", KeyFldID)
                FnAssignToDSApp(dsApp, "SUBID", SubID)
                FnAssignToDSApp(dsApp, "CRTDBY", AccessdBy)
                FnAssignToDSApp(dsApp, "CRTDDT", AccessdDt)
                If Purp = "DepCus" Then
                    ' Rows(0) assumes the parsed XML has at least one row; an empty table throws
                    ' here for the "DepCus" purpose.
                    If dsApp.Tables(0).Rows(0).Item("STATUS") = "I" Then
                        FnAssignToDSApp(dsApp, "PURPOSE", Purp)
                        FnAssignToDSApp(dsApp, "ID", KeyFldID)
                        FnAssignToDSApp(dsApp, "SUBID", SubID)
                    End If
                Else
                    If strExists = "N" Then
                        For icol As Integer = 0 To dsApp.Tables(0).Rows.Count - 1
                            If dsApp.Tables(0).Rows(icol).Item("STATUS") = "I" Then
                            End If
                        Next
                    End If
                End If
                dtApp = dsApp.Tables(0).Copy
                dsAdds.Tables.Add(dtApp)
                Exit Function
            ElseIf Oprtn = "A" Then
                FnAssignToDSApp(dsApp, "PURPOSE", Purp)
                FnAssignToDSApp(dsApp, "ID", KeyFldID)
                FnAssignToDSApp(dsApp, "SUBID", SubID)
                dtApp = dsApp.Tables(0).Copy
                dsAdds.Tables.Add(dtApp)
            End If
        Catch
            ' The bare Throw rethrows the original exception with its stack trace, so callers see
            ' the failing inner call.
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns a trimmed value with every line break removed, using StrType to choose the
    ''' replacement for DBNull. StrType is compared in upper case, so "string" and "STRING" match.
    ''' Example: strValue "  12" &amp; vbCrLf &amp; "34 " with StrType "Int32" becomes "  1234 "
    ''' after the replaces and "1234" after Trim.
    ''' </summary>
    Public Function FnChkDBNull(ByVal strValue As Object, ByVal StrType As Object)
        Try
            Dim TypStr As String = UCase(Trim(StrType))
            Select Case TypStr
                Case UCase("String")
                    ' A DBNull String becomes "", and a DBNull of the four numeric types becomes
                    ' 0, which the later Replace turns into "0". A DBNull with any other StrType
                    ' reaches Replace unchanged, and Visual Basic's conversion of DBNull to String
                    ' throws InvalidCastException.
                    If IsDBNull(strValue) = True Then strValue = ""
                Case UCase("Int16"), UCase("Int32"), UCase("Int64"), UCase("Double")
                    If IsDBNull(strValue) = True Then strValue = 0
            End Select
            ' The three passes strip every CR and LF anywhere in the value, not only at the ends,
            ' so multi-line text is joined without separators.
            strValue = Replace(strValue, vbCrLf, "")
            strValue = Replace(strValue, vbCr, "")
            strValue = Replace(strValue, vbLf, "")
            Return Trim(strValue)
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Files Xmlstr in the unauthorized-record store for UnqID and strMnuID through objUnAuth, and
    ''' returns objUnAuth's result array. After any insert, a first element other than "-1" is
    ''' rewritten to "0", so callers can treat "0" as success. For example, an insert that answers
    ''' "3" is reported as "0".
    ''' </summary>
    Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "", Optional ByVal stroprbrid As String = "", Optional ByVal strdesc As String = "") As String()
        Try
            Dim objRes As String() = New String(2) {}
            Dim objMod As String() = New String(2) {}
            With objUnAuth
                ' FuncInitComp is called before any fetch, insert or update on objUnAuth.
                .FuncInitComp()
                If Oprtn = "MC" Then
                    ' For "MC", a fetch under strMnuID answering "0" leads to an insert, and any
                    ' other answer leads to FnUpdateUnAuth, whose array is returned without
                    ' normalisation.
                    objMod = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, stroprbrid)
                    If objMod(0) = "0" Then
                        ' When a parent menu is set, the parent is fetched first. A fetch
                        ' answering "0" leads to an insert of _ParentXML under _ParentMnuId; the
                        ' child Xmlstr is inserted under strMnuID only if that parent insert
                        ' answers "-1". Any other parent-insert result is reported as "0" without
                        ' inserting the child.
                        If _ParentMnuId <> "" Then
                            objMod = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, stroprbrid)
                            If objMod(0) = "0" Then
                                objMod = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, stroprbrid, strdesc, ModBy, ModDt, _ParentXML)
                                If objMod(0) = "-1" Then
                                    objMod = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, stroprbrid, strdesc, ModBy, ModDt, Xmlstr)
                                    If objMod(0) <> "-1" Then
                                        objMod(0) = "0"
                                    End If
                                Else
                                    objMod(0) = "0"
                                End If
                            Else
                                objMod = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, stroprbrid, strdesc, ModBy, ModDt, Xmlstr)
                                If objMod(0) <> "-1" Then
                                    objMod(0) = "0"
                                End If
                            End If
                        Else
                            objMod = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, stroprbrid, strdesc, ModBy, ModDt, Xmlstr)
                            If objMod(0) <> "-1" Then
                                objMod(0) = "0"
                            End If
                        End If
                    Else
                        objMod = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, stroprbrid, strdesc, Xmlstr, ModBy, ModDt)
                    End If
                Else
                    ' Operations other than "MC" follow the same parent-then-child insert rules
                    ' but never fetch under strMnuID and never update.
                    If _ParentMnuId <> "" Then
                        objMod = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, stroprbrid)
                        If objMod(0) = "0" Then
                            objMod = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, stroprbrid, strdesc, ModBy, ModDt, _ParentXML)
                            If objMod(0) = "-1" Then
                                objMod = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, stroprbrid, strdesc, ModBy, ModDt, Xmlstr)
                                If objMod(0) <> "-1" Then
                                    objMod(0) = "0"
                                End If
                            Else
                                objMod(0) = "0"
                            End If
                        Else
                            objMod = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, stroprbrid, strdesc, ModBy, ModDt, Xmlstr)
                            If objMod(0) <> "-1" Then
                                objMod(0) = "0"
                            End If
                        End If
                    Else
                        objMod = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, stroprbrid, strdesc, ModBy, ModDt, Xmlstr)
                        If objMod(0) <> "-1" Then
                            objMod(0) = "0"
                        End If
                    End If
                End If
            End With
            Return objMod
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Gets the next sequence value, passes it straight back through SetNextValue, and returns the
    ''' value that results. The parameter strUnqID hides the class field of the same name inside
    ''' this method. When GetNextValue's XML yields no table or no row, the function ends without a
    ''' Return and gives Nothing.
    ''' </summary>
    Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As Object
        Try
            Dim objIDSet As New Data.DataSet
            Dim dslocal As New Data.DataSet
            Dim strTermCatID As String
            With objSeqGen
                objIDSet = objTTDepr.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If objIDSet.Tables.Count > 0 Then
                    If objIDSet.Tables(0).Rows.Count > 0 Then
                        ' The value is read from the "Value" column of the first row of
                        ' GetNextValue's parsed reply.
                        strTermCatID = objIDSet.Tables(0).Rows(0).Item("Value")
                        dslocal = objTTDepr.FnXMLToDS(.SetNextValue(strUnqID, strTermCatID, strPurpose, "", strBrID), "")
                        ' Example: GetNextValue gives "105". If SetNextValue replies Changed "0",
                        ' "105" is returned; if it replies Changed "1" with Value "106", "106" is
                        ' returned instead. The reply must contain a row, or Rows(0) throws.
                        If dslocal.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            strTermCatID = dslocal.Tables(0).Rows(0).Item("Value")
                        End If
                        Return strTermCatID
                    End If
                End If
            End With
        Catch
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Performs only the read half of FnSetAutoNum and returns the first row's Value without
    ''' calling SetNextValue. FnSetID is the matching second step, which lets a caller act between
    ''' reading and passing the value back. With no table or row in the reply, Nothing is returned.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        Try
            Dim objIDSet As New Data.DataSet
            Dim dslocal As New Data.DataSet
            Dim strTermCatID As String
            With objSeqGen
                objIDSet = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID), "")
                If objIDSet.Tables.Count > 0 Then
                    If objIDSet.Tables(0).Rows.Count > 0 Then
                        strTermCatID = objIDSet.Tables(0).Rows(0).Item("Value")
                        Return strTermCatID
                    End If
                End If
            End With
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Passes strCurVal, usually obtained from FnGenID, to SetNextValue. Returns the service's
    ''' Value when the reply's Changed is not "0", and strCurVal unchanged otherwise. Example:
    ''' strCurVal "42" with reply Changed "0" returns "42". The reply must have a table and a row,
    ''' or Tables(0) or Rows(0) throws.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        Try
            Dim objIDSet As New Data.DataSet
            Dim dslocal As New Data.DataSet
            Dim strTermCatID As String
            With objSeqGen
                dslocal = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
                If dslocal.Tables(0).Rows(0).Item("Changed") <> "0" Then
                    strTermCatID = dslocal.Tables(0).Rows(0).Item("Value")
                Else
                    strTermCatID = strCurVal
                End If
                Return strTermCatID
            End With
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Sets strItmName on every row of the first table, adding it as a String column when no column
    ''' has exactly that name. Names are compared with =, so under the default binary comparison
    ''' "SubID" does not match "SUBID".
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As Data.DataSet, ByVal strItmName As String, ByVal strItmVal As String)
        Dim blnRes As Boolean = False
        Dim i As Integer = 0
        Try
            For i = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(i).ColumnName = strItmName Then
                    blnRes = True
                    Exit For
                End If
            Next
            If blnRes = False Then
                DSet.Tables(0).Columns.Add(strItmName, System.Type.GetType("System.String"))
            End If
            For i = 0 To DSet.Tables(0).Rows.Count - 1
                ' An empty or Nothing value leaves existing cells as they are. Example: two rows,
                ' no SUBID column and value "" give a new SUBID column that is DBNull in both
                ' rows.
                If strItmVal = "" Then
                Else
                    DSet.Tables(0).Rows(i).Item(strItmName) = strItmVal.ToString
                End If
            Next
        Catch
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Applies a fixed list of FnTaskGroup settings for the self account type, using the argument
    ''' order given in the comment below. Most nominee and guardian controls get "y" for
    ''' AutoPostBack and Enabled and "n" for the sixth argument.
    ''' </summary>
    Function FnAccttypeSelf(ByRef DsOM As Data.DataSet, Optional ByVal Enabled As String = "N")
        Try
            'FnTaskGroup(DsOM,CtrlName.ID,AutoPostBack, Enabled,Visible, selected,ParentChkBox,ControllID,Render)
            FnTaskGroup(DsOM, "LCHKIsMinor", "y", "y", "n", "n", "n", vbNullString, True)                                                                    'ISMINOR
            FnTaskGroup(DsOM, "LCHKIfExists", "y", "y", "n", "n", "n", vbNullString, True)                                                                   'IFExists
            FnTaskGroup(DsOM, "LTXTGN_NomineeGuardianDetails", "n", "n", "n", "y", "n", vbNullString, True)                                                   'GN_NomineeGuardianDetails
            FnTaskGroup(DsOM, "TXTAcctBrID", "y", "y", "n", "n", "n", vbNullString, True)                                                                    'txtAcctBrId
            FnTaskGroup(DsOM, "TXTCusID", "y", "y", "n", "n", "n", vbNullString, True)                                                                        'TXTCusID
            FnTaskGroup(DsOM, "LBLDOB_CUS_tCusMst", "y", "y", "y", "n", "n", vbNullString, True)                                                              'DOB_CUS_tCusMst
            FnTaskGroup(DsOM, "IMGAppSign", "y", "y", "n", "n", "n", vbNullString, True)                                                                      'IMGAppSign
            FnTaskGroup(DsOM, "LBLPanNo", "y", "y", "y", "n", "n", vbNullString, True)                                                                        'PanNo
            FnTaskGroup(DsOM, "LTXTGN_MinorApplicantDetails", "y", "y", "n", "y", "n", vbNullString, True)                                                    'GN_MinorApplicantDetails
            FnTaskGroup(DsOM, "LBLMemLName", "y", "y", "y", "y", "n", vbNullString, True)                                                                     'LBLMemLName
            FnTaskGroup(DsOM, "TXTGuardnReln", "y", "y", "n", "y", "n", vbNullString, True)                                                                   'TXTGuardnReln
            FnTaskGroup(DsOM, "CHKIsMinor", "y", "y", "n", "n", "n", vbNullString, True)
            FnTaskGroup(DsOM, "TXTGuardBr_ID", "y", "y", "n", "y", "n", vbNullString, True)                                                                   'TXTGuardBr_ID
            FnTaskGroup(DsOM, "TXTGuardID_DEP_tNominGuardnLnk", "y", "y", "n", "y", "n", vbNullString, True)                                                  'TXTGuardID_DEP_tNominGuardnLnk
            FnTaskGroup(DsOM, "TXTRelnID", "y", "y", "n", "y", "n", vbNullString, True)                                                                       'TXTRelnID
            FnTaskGroup(DsOM, "TXTNomin_BrID", "y", "y", "n", "n", "n", vbNullString, True)                                                                   'TXTNomin_BrID
            FnTaskGroup(DsOM, "CHKIfExists", "y", "y", "n", "n", "n", vbNullString, True)                                                                     'CHKIfExists
            FnTaskGroup(DsOM, "TTDDOB_DEP_tApplntNomneeDetl_TEXT", "y", "y", "n", "y", "n", vbNullString, True)                                               'TTDDOB_DEP_tApplntNomneeDetl_TEXT
            FnTaskGroup(DsOM, "TXTNominID", "n", "y", "n", "n", "n", vbNullString, True)                                                                      'TXTNominID
            FnTaskGroup(DsOM, "TTFTXTNominID", "n", "y", "n", "n", "n", vbNullString, True)                                                                   'TTFTXTNominID
            FnTaskGroup(DsOM, "TXTNominReln", "y", "y", "n", "n", "n", vbNullString, True)                                                                    'TXTNominReln
            FnTaskGroup(DsOM, "ADDNomAddrs", "y", "y", "n", "n", "n", vbNullString, True)                                                                     'ADDNomAddrs
            FnTaskGroup(DsOM, "btnAddToGRDNominDtls", "y", "y", "n", "n", "n", vbNullString, True)                                                            'btnAddToGRDNominDtls
            FnTaskGroup(DsOM, "DivGRDNominDtls", "y", "y", "n", "n", "n", vbNullString, True)                                                                 'DivGRDNominDtls
            FnTaskGroup(DsOM, "CBOTitle_DEP_tApplntNomneeDetl", "y", "y", "n", "n", "n", vbNullString, True)                                                  'CBOTitle_DEP_tApplntNomneeDetl
            FnTaskGroup(DsOM, "TXTInitial_DEP_tApplntNomneeDetl", "y", "y", "n", "n", "n", vbNullString, True)                                                'TXTInitial_DEP_tApplntNomneeDetl
            FnTaskGroup(DsOM, "TXTApplnLName", "y", "y", "n", "n", "n", vbNullString, True)                                                                   'TXTApplnLName
            FnTaskGroup(DsOM, "LTXTGN_NomineeDetails", "y", "y", "n", "n", "n", vbNullString, True)                                                           'GN_NomineeDetails
            ' Reads AccType from the first row of DEP_tDepAcctMst, so that table must exist and
            ' hold a row, or the lookup throws. UCase makes the "SLF" test case-insensitive; only
            ' the sixth argument for TTNNoofAllowPersn differs between the two cases.
            Select Case UCase(DsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AccType"))
                Case "SLF"
                    FnTaskGroup(DsOM, "TTNNoofAllowPersn", "y", "y", "n", "y", "n", vbNullString, True)
                Case Else
                    FnTaskGroup(DsOM, "TTNNoofAllowPersn", "y", "y", "n", "n", "n", vbNullString, True)                                                           'N_NomineeDetails
            End Select
        Catch
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Applies the minor-account settings in the same argument order as FnAccttypeSelf. The nominee
    ''' controls from CHKIfExists through LTXTGN_NomineeDetails get "n" for AutoPostBack and Enabled
    ''' and "y" for the sixth argument, the reverse of the self settings. AccType is not read here.
    ''' </summary>
    Function FnAccttypeMinorAcct(ByRef DsOM As Data.DataSet, Optional ByVal Enabled As String = "N")
        Try
            FnTaskGroup(DsOM, "LBLPanNo", "y", "y", "y", "y", "n", vbNullString, True)                                                                        'PanNo
            FnTaskGroup(DsOM, "CBOSplAcctType", "y", "y", "n", "y", "n", vbNullString, True)
            FnTaskGroup(DsOM, "IMGAppSign", "y", "y", "n", "y", "n", vbNullString, True)
            FnTaskGroup(DsOM, "LTXTGN_NomineeGuardianDetails", "n", "n", "n", "y", "n", vbNullString, True)                                                   'GN_NomineeGuardianDetails
            FnTaskGroup(DsOM, "TXTNomin_BrID", "y", "y", "n", "y", "n", vbNullString, True)                                                                   'TXTNomin_BrID
            FnTaskGroup(DsOM, "CHKIsMinor", "y", "y", "n", "y", "n", vbNullString, True)
            FnTaskGroup(DsOM, "TXTGuardBr_ID", "y", "y", "n", "y", "n", vbNullString, True)                                                                   'TXTGuardBr_ID
            FnTaskGroup(DsOM, "TXTGuardID_DEP_tNominGuardnLnk", "y", "y", "n", "y", "n", vbNullString, True)                                                  'TXTGuardID_DEP_tNominGuardnLnk
            FnTaskGroup(DsOM, "TXTRelnID", "y", "y", "n", "y", "n", vbNullString, True)                                                                       'TXTRelnID
            FnTaskGroup(DsOM, "CHKIfExists", "n", "n", "n", "y", "n", vbNullString, True)                                                                     'CHKIfExists
            FnTaskGroup(DsOM, "TTDDOB_DEP_tApplntNomneeDetl_TEXT", "n", "n", "n", "y", "n", vbNullString, True)                                               'TTDDOB_DEP_tApplntNomneeDetl_TEXT
            FnTaskGroup(DsOM, "TXTNominID", "n", "n", "n", "y", "n", vbNullString, True)                                                                      'TXTNominID
            FnTaskGroup(DsOM, "TTFTXTNominID", "n", "n", "n", "y", "n", vbNullString, True)                                                                   'TTFTXTNominID
            FnTaskGroup(DsOM, "TXTNominReln", "n", "n", "n", "y", "n", vbNullString, True)                                                                    'TXTNominReln
            FnTaskGroup(DsOM, "ADDNomAddrs", "n", "n", "n", "y", "n", vbNullString, True)                                                                     'ADDNomAddrs
            FnTaskGroup(DsOM, "btnAddToGRDNominDtls", "n", "n", "n", "y", "n", vbNullString, True)                                                            'btnAddToGRDNominDtls
            FnTaskGroup(DsOM, "DivGRDNominDtls", "n", "n", "n", "y", "n", vbNullString, True)                                                                 'DivGRDNominDtls
            FnTaskGroup(DsOM, "CBOTitle_DEP_tApplntNomneeDetl", "n", "n", "n", "y", "n", vbNullString, True)                                                  'CBOTitle_DEP_tApplntNomneeDetl
            FnTaskGroup(DsOM, "TXTInitial_DEP_tApplntNomneeDetl", "n", "n", "n", "y", "n", vbNullString, True)                                                'TXTInitial_DEP_tApplntNomneeDetl
            FnTaskGroup(DsOM, "TXTApplnLName", "n", "n", "n", "y", "n", vbNullString, True)                                                                   'TXTApplnLName
            FnTaskGroup(DsOM, "LTXTGN_NomineeDetails", "n", "n", "n", "y", "n", vbNullString, True)                                                           'GN_NomineeDetails
            FnTaskGroup(DsOM, "TTNNoofAllowPersn", "y", "y", "n", "y", "n", vbNullString, True)                                                               'N_NomineeDetails
            FnTaskGroup(DsOM, "LTXTGN_NomineeDetails", "n", "n", "n", "y", "n", vbNullString, True)                                                           'GN_NomineeDetails
            ' CHKAcctLvlAddr is set here but not in the self or joint lists.
            FnTaskGroup(DsOM, "CHKAcctLvlAddr", "y", "y", "n", "n", "n", vbNullString, True)                                                                  'AcctLvlAddrl
            FnTaskGroup(DsOM, "LTXTGN_MinorApplicantDetails", "y", "y", "n", "n", "n", vbNullString, True)                                                    'GN_MinorApplicantDetails
            FnTaskGroup(DsOM, "LBLMemLName", "y", "y", "y", "n", "n", vbNullString, True)                                                                     'LBLMemLName
            FnTaskGroup(DsOM, "TXTGuardnReln", "y", "y", "n", "n", "n", vbNullString, True)                                                                   'TXTGuardnReln
        Catch
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Applies the joint-account settings in the same argument order as FnAccttypeSelf. The nominee
    ''' controls match the minor-account values, while LBLDOB_CUS_tCusMst, LBLPanNo and IMGAppSign
    ''' get the self-account values. Like FnAccttypeMinorAcct, it does not depend on DsOM's data.
    ''' </summary>
    Function FnAccttypejointly(ByRef DsOM As Data.DataSet, Optional ByVal Enabled As String = "N")
        Try
            'FnTaskGroup(DsOM,CtrlName.ID,AutoPostBack, Enabled,Visible, selected,ParentChkBox,ControllID,Render) 
            FnTaskGroup(DsOM, "LTXTGN_MinorApplicantDetails", "y", "y", "n", "y", "n", vbNullString, True)                                                    'GN_MinorApplicantDetails
            FnTaskGroup(DsOM, "LBLMemLName", "y", "y", "y", "y", "n", vbNullString, True)                                                                     'LBLMemLName
            FnTaskGroup(DsOM, "TXTGuardnReln", "y", "y", "n", "y", "n", vbNullString, True)                                                                   'TXTGuardnReln
            FnTaskGroup(DsOM, "TXTNomin_BrID", "y", "y", "n", "y", "n", vbNullString, True)                                                                   'TXTNomin_BrID
            FnTaskGroup(DsOM, "CHKIsMinor", "y", "y", "n", "y", "n", vbNullString, True)
            FnTaskGroup(DsOM, "TXTGuardID_DEP_tNominGuardnLnk", "y", "y", "n", "y", "n", vbNullString, True)                                                  'TXTGuardID_DEP_tNominGuardnLnk
            FnTaskGroup(DsOM, "TXTRelnID", "y", "y", "n", "y", "n", vbNullString, True)                                                                       'TXTRelnID
            FnTaskGroup(DsOM, "CHKIfExists", "n", "n", "n", "y", "n", vbNullString, True)                                                                     'CHKIfExists
            FnTaskGroup(DsOM, "TTDDOB_DEP_tApplntNomneeDetl_TEXT", "n", "n", "n", "y", "n", vbNullString, True)                                               'TTDDOB_DEP_tApplntNomneeDetl_TEXT
            FnTaskGroup(DsOM, "TXTNominID", "n", "n", "n", "y", "n", vbNullString, True)                                                                      'TXTNominID
            FnTaskGroup(DsOM, "TTFTXTNominID", "n", "n", "n", "y", "n", vbNullString, True)                                                                   'TTFTXTNominID
            FnTaskGroup(DsOM, "TXTNominReln", "n", "n", "n", "y", "n", vbNullString, True)                                                                    'TXTNominReln
            FnTaskGroup(DsOM, "ADDNomAddrs", "n", "n", "n", "y", "n", vbNullString, True)                                                                     'ADDNomAddrs
            FnTaskGroup(DsOM, "btnAddToGRDNominDtls", "n", "n", "n", "y", "n", vbNullString, True)                                                            'btnAddToGRDNominDtls
            FnTaskGroup(DsOM, "DivGRDNominDtls", "n", "n", "n", "y", "n", vbNullString, True)                                                                 'DivGRDNominDtls
            FnTaskGroup(DsOM, "CBOTitle_DEP_tApplntNomneeDetl", "n", "n", "n", "y", "n", vbNullString, True)                                                  'CBOTitle_DEP_tApplntNomneeDetl
            FnTaskGroup(DsOM, "TXTInitial_DEP_tApplntNomneeDetl", "n", "n", "n", "y", "n", vbNullString, True)                                                'TXTInitial_DEP_tApplntNomneeDetl
            FnTaskGroup(DsOM, "TXTApplnLName", "n", "n", "n", "y", "n", vbNullString, True)                                                                   'TXTApplnLName
            FnTaskGroup(DsOM, "LTXTGN_NomineeDetails", "n", "n", "n", "y", "n", vbNullString, True)                                                           'lblGN_NomineeDetails
            FnTaskGroup(DsOM, "TXTGuardBr_ID", "y", "y", "n", "y", "n", vbNullString, True)
            FnTaskGroup(DsOM, "LTXTGN_NomineeGuardianDetails", "n", "n", "n", "y", "n", vbNullString, True)                                                   'GN_NomineeGuardianDetails
            FnTaskGroup(DsOM, "LTXTGN_NomineeDetails", "n", "n", "n", "y", "n", vbNullString, True)
            FnTaskGroup(DsOM, "LBLDOB_CUS_tCusMst", "y", "y", "y", "n", "n", vbNullString, True)                                                              'DOB_CUS_tCusMst
            FnTaskGroup(DsOM, "LBLPanNo", "y", "y", "y", "n", "n", vbNullString, True)                                                                        'PanNo
            FnTaskGroup(DsOM, "IMGAppSign", "y", "y", "n", "n", "n", vbNullString, True)
        Catch
            Throw
        Finally
        End Try
    End Function

End Class
End Namespace
