Namespace THEMEPROCBSFRW.FRW.TTSeqCreator
''' <summary>
''' Number sequences in FRW_tSequence, one a purpose and branch (BrID '' for one shared by all
''' branches, used when the branch has none of its own). A value is Prefix, the number padded
''' with zeros to PadLen, and Suffix. GetNextValue only reads; SetNextValue takes a number, locking
''' the row in the caller's transaction.
''' </summary>
Public Class DAComCon_SeqCreator

    Public Function GetNextValue(ByVal UnqID As String, ByVal Purpose As String) As String
        Return GetNextValue(UnqID, Purpose, "", "", "")
    End Function

    Public Function GetNextValue(ByVal UnqID As String, ByVal Purpose As String, ByVal BrID As String) As String
        Return GetNextValue(UnqID, Purpose, "", "", BrID)
    End Function

    ''' <summary>
    ''' The next value (Value, ClientVal, ErrMsg); "" when the sequence is not defined or spent.
    ''' A Prefix or Suffix given here stands in for the stored one.
    ''' </summary>
    Public Function GetNextValue(ByVal UnqID As String, ByVal Purpose As String, ByVal Prefix As String, ByVal Suffix As String, ByVal BrID As String) As String
        Dim ds As DataSet = FnSeq(UnqID, Purpose, BrID, "")
        If ds.Tables(0).Rows.Count = 0 Then Return ""
        Dim Row As DataRow = ds.Tables(0).Rows(0)
        If Row("NextVal") > Row("MaxVal") Then Return ""
        If Prefix <> "" Then Row("Prefix") = Prefix
        If Suffix <> "" Then Row("Suffix") = Suffix
        Dim strVal As String = FnFormat(Row, Row("NextVal"))
        Return FnReply("Value", strVal, "ClientVal", strVal, "ErrMsg", "")
    End Function

    Public Function SetNextValue(ByVal UnqID As String, ByVal CurVal As String, ByVal Purpose As String) As String
        Return SetNextValue(UnqID, CurVal, Purpose, "", "")
    End Function

    ''' <summary>
    ''' Takes the next number: Changed "0" when it is CurVal, else "1" with the number taken in
    ''' Value.
    ''' </summary>
    Public Function SetNextValue(ByVal UnqID As String, ByVal CurVal As String, ByVal Purpose As String, ByVal ErrMsg As String, ByVal BrID As String) As String
        Dim ds As DataSet = FnSeq(UnqID, Purpose, BrID, " FOR UPDATE")
        If ds.Tables(0).Rows.Count = 0 Then Return ""
        Dim Row As DataRow = ds.Tables(0).Rows(0)
        DAComCon.FnExecute(UnqID, "UPDATE FRW_tSequence SET CurrVal = @val WHERE Purpose = @p AND BrID = @br", "@val", Row("NextVal"), "@p", Purpose, "@br", Row("BrID"))
        Dim strVal As String = FnFormat(Row, Row("NextVal"))
        Return FnReply("Changed", If(strVal = CurVal, "0", "1"), "Value", strVal)
    End Function

    ''' <summary>
    ''' The current value, or "" when the sequence is not defined.
    ''' </summary>
    Public Function GetCurrentValue(ByVal UnqID As String, ByVal Purpose As String, ByVal BrID As String) As String
        Dim ds As DataSet = FnSeq(UnqID, Purpose, BrID, "")
        If ds.Tables(0).Rows.Count = 0 Then Return ""
        Return FnReply("Value", FnFormat(ds.Tables(0).Rows(0), ds.Tables(0).Rows(0)("CurrVal")))
    End Function

    ''' <summary>
    ''' Defines a sequence: first number StartVal, step IncrBy, last MaxVal. Returns the rows made.
    ''' </summary>
    Public Function InitializeSeqProperties(ByVal UnqID As String, ByVal Purpose As String, ByVal StartVal As Long, ByVal IncrBy As Long, ByVal MaxVal As Long,
                                            ByVal Prefix As String, ByVal Suffix As String, ByVal Opt1 As String, ByVal Opt2 As String, ByVal BrID As String,
                                            ByVal PadLen As Integer, ByVal Opt3 As Integer) As Integer
        Return DAComCon.FnExecute(UnqID, "INSERT INTO FRW_tSequence (Purpose, BrID, CurrVal, StartVal, IncrBy, MaxVal, Prefix, Suffix, PadLen) VALUES (@p, @br, @cur, @start, @inc, @max, @pre, @suf, @pad)",
            "@p", Purpose, "@br", If(BrID, ""), "@cur", StartVal - IncrBy, "@start", StartVal, "@inc", IncrBy, "@max", MaxVal, "@pre", If(Prefix, ""), "@suf", If(Suffix, ""), "@pad", PadLen)
    End Function

    Private Function FnSeq(ByVal UnqID As String, ByVal Purpose As String, ByVal BrID As String, ByVal strLock As String) As DataSet
        Return DAComCon.FnGetDS(UnqID, "SELECT BrID, CurrVal, CurrVal + IncrBy AS NextVal, MaxVal, Prefix, Suffix, PadLen FROM FRW_tSequence " &
            "WHERE Purpose = @p AND BrID IN (@br, '') ORDER BY BrID = @br DESC LIMIT 1" & strLock, "@p", Purpose, "@br", If(BrID, ""))
    End Function

    Private Function FnFormat(ByVal Row As DataRow, ByVal Num As Object) As String
        Return Row("Prefix").ToString() & CStr(Num).PadLeft(CInt(Row("PadLen")), "0"c) & Row("Suffix").ToString()
    End Function

    ''' <summary>
    ''' One row of the given name and value pairs, as reply XML.
    ''' </summary>
    Private Function FnReply(ByVal ParamArray NameVals() As String) As String
        Dim ds As New DataSet()
        Dim dt As DataTable = ds.Tables.Add("Sequence")
        For Indx As Integer = 0 To NameVals.Length - 1 Step 2
            dt.Columns.Add(NameVals(Indx), GetType(String))
        Next
        dt.Rows.Add(Enumerable.Range(0, dt.Columns.Count).Select(Function(i) CObj(NameVals(2 * i + 1))).ToArray())
        Return DAComCon.FnRtnXML(ds)
    End Function

End Class
End Namespace
