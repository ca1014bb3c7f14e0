Imports THEMEPROCBSFRW.FRW
Imports TTDataAccess.FRW.TTDataAccess

''' <summary>
''' The framework rules that every screen rests on.
''' </summary>
Public Class FrameworkTests

    Private ReadOnly objXMLMsg As New TTXMLMessage.clsXMLMessage
    Private ReadOnly objGen As New THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN
    Private ReadOnly objUnAuth As New TTUnAuthorized.TTUnAuthorized
    Private ReadOnly objTxn As New DAComCon

    <Fact>
    Public Sub Request_ParsesAndRoundTrips()
        ' FuncGetXMLString fills these three ByRef outputs, which are read after the call.
        Dim Coln() As Collection = Nothing, ds As DataSet = Nothing, ErrMsg As String = Nothing
        ' The row value "x<y" carries a markup character, so the round trip shows it is escaped on
        ' the way out and restored on the way in.
        objXMLMsg.FuncGetXMLString(Xml("NC", "SLB01", "MAKER", "T", "A=x<y;B="), Coln, ds, ErrMsg)
        ' The entity name is written here in a different case from the lookup below and from the
        ' reply's tag, so names are matched ignoring case and the reply uses its own spelling.
        objGen.FnChngEntColValues(Coln, "EVOPRTNTAG", "MC")
        ' The value already holds escaped text and is read back as "<script>", so one level of
        ' escaping is undone across the round trip.
        objGen.FnChngEntColValues(Coln, "evOMSplValue", "&lt;script&gt;")
        ' The reply is built from the parsed collections and dataset, plus ErrMsg with one message
        ' appended; the type "Process" comes back upper-cased.
        Dim Reply As String = objXMLMsg.FuncSetXMLString(Coln, ds, objXMLMsg.FuncAppendMessage(ErrMsg, "P001", "Process", "Saved"))

        Dim Coln2() As Collection = Nothing, ds2 As DataSet = Nothing, ErrMsg2 As String = Nothing
        objXMLMsg.FuncGetXMLString(Reply, Coln2, ds2, ErrMsg2)
        ' Besides the values, the reply's dataset is named DETAIL and keeps the request's table
        ' name T.
        Assert.Equal({"MC", "<script>", "x<y", "DETAIL", "T"}, {objGen.FnRtnEntColValue(Coln2, "evOprtnTag"), objGen.FnRtnEntColValue(Coln2, "evomsplvalue"),
                     CStr(ds2.Tables(0).Rows(0)("A")), ds2.DataSetName, ds2.Tables(0).TableName})
        Assert.Contains("<evOprtnTag>MC</evOprtnTag>", Reply)
        Assert.Equal("<ERRMSG><MSG><MSGID>P001</MSGID><MSGTYPE>PROCESS</MSGTYPE><MSGTEXT>Saved</MSGTEXT><MSGPARAM></MSGPARAM></MSG></ERRMSG>", ErrMsg2)
    End Sub

    <Fact>
    Public Sub Request_WithSchema_HasDeclaredColumnsWithoutEntity_KeepsVariables()
        Dim Schema As String = "<xs:schema id='DETAIL' xmlns:xs='http://www.w3.org/2001/XMLSchema' xmlns:msdata='urn:schemas-microsoft-com:xml-msdata'>" &
            "<xs:element name='DETAIL' msdata:IsDataSet='true'><xs:complexType><xs:choice maxOccurs='unbounded'><xs:element name='T'><xs:complexType><xs:sequence>" &
            "<xs:element name='A' type='xs:string' minOccurs='0'/><xs:element name='Declared' type='xs:string' minOccurs='0'/></xs:sequence></xs:complexType></xs:element>" &
            "</xs:choice></xs:complexType></xs:element></xs:schema>"
        Dim Coln() As Collection = Nothing, ds As DataSet = Nothing, ErrMsg As String = Nothing
        objXMLMsg.FuncGetXMLString(Xml("N", "SLB01", "MAKER", "T", "A=1;Extra=2"), Coln, ds, ErrMsg, Schema)
        ' The schema declares Declared but the request does not send it, so the column exists and
        ' is null.
        Assert.True(IsDBNull(ds.Tables("T").Rows(0)("Declared")))
        ' Extra is not in the schema, yet it is kept with its value.
        Assert.Equal("2", ds.Tables("T").Rows(0)("Extra"))

        objXMLMsg.FuncGetXMLString("<NewDataSet><T><A>3</A></T></NewDataSet>", Coln, ds, ErrMsg, "not a schema")
        ' Coln still yields the menu ID from the previous call, so a message with no entity
        ' section leaves the caller's collections as they were; ErrMsg becomes an empty ERRMSG
        ' element.
        Assert.Equal({"SLB01", "3", "<ERRMSG></ERRMSG>"}, {objGen.FnRtnEntColValue(Coln, "evMnuId"), CStr(ds.Tables(0).Rows(0)("A")), ErrMsg})
    End Sub

    <Fact>
    Public Sub Messages_FillPlaceholdersAndWrapPlainText()
        ' Parameters are split on "|", and each "|" in the template takes the next parameter in
        ' order.
        Assert.Equal("SlabID shown, SlabID saved", TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("SlabID|SlabID", "| shown, | saved"))
        ' With one parameter and two markers, the second marker becomes empty, which leaves the
        ' trailing space.
        Assert.Equal("AuthID is : 12 ", TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("AuthID", "| is : 12 |"))
        ' A template without markers gets the parameter put in front, followed by a space.
        Assert.Equal("Amount must be set", TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("Amount", "must be set"))
        ' Plain text given as the message is wrapped as an ERROR message with an empty ID and
        ' escaped text; splitting on the closing DETAIL tag and removing the closing OMXML tag
        ' leaves only the ERRMSG part.
        Assert.Equal("<ERRMSG><MSG><MSGID></MSGID><MSGTYPE>ERROR</MSGTYPE><MSGTEXT>a &lt; b</MSGTEXT><MSGPARAM></MSGPARAM></MSG></ERRMSG>",
                     objXMLMsg.FuncSetXMLString(Nothing, Nothing, "a < b").Split({"</DETAIL>"}, StringSplitOptions.None)(1).Replace("</OMXML>", ""))
        Assert.Equal("| is invalid or not found", New TTDeveloper.StrManip().FNReadResource("V002", "fr-FR", "MSG"))
        ' An unknown message ID is returned unchanged.
        Assert.Equal("NOSUCHID", New TTDeveloper.StrManip().FNReadResource("NOSUCHID", "en-US", "MSG"))
    End Sub

    <Fact>
    Public Sub Queue_EntryLockedByApproval_FetchGivesSix()
        objUnAuth.FnInsertUnAuth("q1", "TQ01", "K1", "001", "", "MAKER", "", "<DETAIL/>")
        objTxn.FuncCreateConnection("q2", "")
        ' The approval runs inside a transaction on "q2" that is never committed, so it holds the
        ' entry while the fetch on "q3" runs.
        objTxn.FuncBeginTransaction("q2", DAComCon.UdtTransactionLevel.ReadCommitted)
        Try
            Assert.Equal("1", objUnAuth.FnApprove("q2", "TQ01", "K1", "001", "CHECKER", "")(0))
            ' A fetch on another connection while "q2" holds the entry returns "6" instead of the
            ' entry.
            Assert.Equal("6", objUnAuth.FnFetchFrmUnAuth("q3", "TQ01", "K1", "001")(0))
        Finally
            ' Closing in Finally releases the entry even when an assertion fails; the close does
            ' not commit.
            objTxn.FuncCloseConnection("q2")
        End Try
        ' The uncommitted approval was discarded with the connection, so the entry can be fetched
        ' again.
        Assert.Equal("-1", objUnAuth.FnFetchFrmUnAuth("q3", "TQ01", "K1", "001")(0))
        ' Array elements are evaluated left to right, so the delete runs first and the approval
        ' then finds no entry and returns "2".
        Assert.Equal({"-1", "2"}, {objUnAuth.FnDelUnAuthRecs("q3", "TQ01", "K1", "en-US")(0), objUnAuth.FnApprove("q3", "TQ01", "K1", "001", "CHECKER", "")(0)})
    End Sub

    <Fact>
    Public Sub Transaction_RolledBackOrClosed_LeavesNothing()
        objTxn.FuncCreateConnection("t1", "")
        ' This call begins with a raw integer level rather than a named member, and then begins
        ' again on the same connection; the test expects neither call to stop the run.
        objTxn.FuncBeginTransaction("t1", 4096)
        objTxn.FuncBeginTransaction("t1", DAComCon.UdtTransactionLevel.Serializable)
        objUnAuth.FnInsertUnAuth("t1", "TT01", "K1", "001", "", "MAKER", "", "<DETAIL/>")
        objTxn.FuncRollbackTransaction("t1")
        objTxn.FuncRollbackTransaction("t1")
        objTxn.FuncBeginTransaction("t1", DAComCon.UdtTransactionLevel.ReadCommitted)
        objUnAuth.FnInsertUnAuth("t1", "TT01", "K2", "001", "", "MAKER", "", "<DETAIL/>")
        objTxn.FuncCloseConnection("t1")
        objTxn.FuncCloseConnection("t1")
        ' Neither insert remains: the first was rolled back, and the second was dropped when the
        ' connection closed without a commit; COUNT(*) comes back as a Long.
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM FRW_tUnAuth WHERE MnuID = 'TT01'"))
    End Sub

    <Fact>
    Public Sub Draft_RoundTrips()
        Dim objDraft As New TTDraft.DAL_Draft
        Dim DraftID As String = objDraft.FnInsertDraft("d1", "TD01", "K1", "001", "first", "<DETAIL><T><A>1</A></T></DETAIL>", "MAKER", "")(1)
        Assert.Equal("-1", objDraft.FnUpdateDraft("d1", DraftID, "second", "<DETAIL><T><A>2</A></T></DETAIL>", "MAKER", "")(0))
        ' The draft comes back as dataset XML whose first cell holds the stored screen data, which
        ' is parsed a second time.
        Dim Draft As DataSet = New TTDeveloper.StrManip().FnXMLToDS(objDraft.FnGetDraft("d1", DraftID)(1))
        Assert.Equal("2", New TTDeveloper.StrManip().FnXMLToDS(Draft.Tables(0).Rows(0)(0)).Tables("T").Rows(0)("A"))
        ' The second delete finds nothing and returns "0".
        Assert.Equal({"-1", "0"}, {objDraft.FnDeleteDraft("d1", DraftID)(0), objDraft.FnDeleteDraft("d1", DraftID)(0)})
        Dim Gone() As String = objDraft.FnGetDraft("d1", DraftID)
        ' A missing draft gives "0" and a dataset with a table but no rows.
        Assert.Equal({"0", "0"}, {Gone(0), CStr(New TTDeveloper.StrManip().FnXMLToDS(Gone(1)).Tables(0).Rows.Count)})
    End Sub

    <Fact>
    Public Sub BusinessRules_RefuseUnlessOverridden()
        ' Rule 1 applies to any operation ("*") with severity W when A is over 10; rule 2 applies
        ' only to NC, with severity E, when A is negative.
        Scalar("REPLACE INTO FRW_tBRRule (MnuID, Oprtn, RuleNo, SqlText, CtrlTable, CtrlField, MsgID, Severity) VALUES " &
               "('TB01', '*', 1, 'SELECT @A > 10', 'T', 'A', 'V002', 'W'), ('TB01', 'NC', 2, 'SELECT @A < 0', 'T', 'A', 'V002', 'E')")
        Dim objBR As New THEMEPROCBS.BRValidation.ClsBRValidation
        ' A=11 trips rule 1; with False it is refused with "0" and V002, whose "|" is filled with
        ' the field name A.
        Dim Refused() As String = objBR.FnBrValidation("TB01", Xml("NC", "TB01", "MAKER", "T", "A=11"), "NC", "b1", "en-US", False)
        Assert.Equal({"0", "V002", "A is invalid or not found"}, {Refused(0), Msgs(Refused(1)), Val(Refused(1), "MSGTEXT")})
        ' Passing True lets the W-severity rule through.
        Assert.Equal("-1", objBR.FnBrValidation("TB01", Xml("NC", "TB01", "MAKER", "T", "A=11"), "NC", "b1", "en-US", True)(0))
        ' A=-1 trips rule 2, whose severity E still refuses even when True is passed.
        Assert.Equal("0", objBR.FnBrValidation("TB01", Xml("NC", "TB01", "MAKER", "T", "A=-1"), "NC", "b1", "en-US", True)(0))
    End Sub

End Class
