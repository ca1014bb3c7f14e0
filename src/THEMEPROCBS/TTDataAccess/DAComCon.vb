Namespace TTDataAccess.FRW.TTDataAccess
''' <summary>
''' Connections and transactions of every request, held in one process-wide registry keyed by the
''' request's unique id. The OM, BL, DAL and framework objects of a request are each created on
''' their own and get only that id, so all of them find the same connection and transaction here.
''' Close and rollback may be repeated; a second begin on an open transaction does nothing.
''' </summary>
Public Class DAComCon

    ''' <summary>
    ''' Isolation levels under every name the screens use; the values are those of
    ''' System.Data.IsolationLevel, so callers may also pass 4096 or an IsolationLevel.
    ''' </summary>
    Public Enum UdtTransactionLevel
        UNSPECIFIED = -1
        ReadUncommitted = 256
        PDONOLOCK = 256
        ReadCommitted = 4096
        xReadCommitted = 4096
        TxLvl_ReadCommited = 4096
        DATranINI = 4096
        RepeatableRead = 65536
        UtlTxnRepeatableRead = 65536
        Serializable = 1048576
    End Enum

    Private Class ConEntry
        Public Con As MySqlConnection
        Public Txn As MySqlTransaction
        Public Timeout As Integer
    End Class

    Private Shared ReadOnly colnCon As New Dictionary(Of String, ConEntry)
    Private Shared ReadOnly colnTblCols As New Dictionary(Of String, DataTable)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Command timeout in seconds, copied into the registry entry by FuncCreateConnection.
    ''' </summary>
    Public Property CmdTimeout() As Integer = 30

    Public Function FuncCreateConnection(ByVal UnqID As String, ByVal strConn As String) As Boolean
        Dim Entry As ConEntry = FnEntry(UnqID)
        If Entry IsNot Nothing AndAlso Entry.Txn IsNot Nothing Then Return True

        FuncCloseConnection(UnqID)
        If strConn = "" Then strConn = New THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config().GetCnStr()
        Entry = New ConEntry With {.Con = New MySqlConnection(strConn), .Timeout = CmdTimeout}
        Entry.Con.Open()
        SyncLock colnCon
            colnCon(If(UnqID, "")) = Entry
        End SyncLock
        Return True
    End Function

    Public Function FuncBeginTransaction(ByVal UnqID As String, ByVal TxnLevel As UdtTransactionLevel) As Boolean
        Dim Entry As ConEntry = FnEntry(UnqID)
        If Entry Is Nothing Then
            FuncCreateConnection(UnqID, "")
            Entry = FnEntry(UnqID)
        End If
        If Entry.Txn IsNot Nothing Then Return True

        If TxnLevel = UdtTransactionLevel.UNSPECIFIED Then
            Entry.Txn = Entry.Con.BeginTransaction()
        Else
            Entry.Txn = Entry.Con.BeginTransaction(CType(TxnLevel, IsolationLevel))
        End If
        Return True
    End Function

    Public Function FuncCommitTransaction(ByVal UnqID As String) As Boolean
        Dim Entry As ConEntry = FnEntry(UnqID)
        If Entry Is Nothing OrElse Entry.Txn Is Nothing Then Return False
        Try
            Entry.Txn.Commit()
        Finally
            Entry.Txn.Dispose()
            Entry.Txn = Nothing
        End Try
        Return True
    End Function

    Public Function FuncRollbackTransaction(ByVal UnqID As String) As Boolean
        Dim Entry As ConEntry = FnEntry(UnqID)
        If Entry Is Nothing OrElse Entry.Txn Is Nothing Then Return False
        Try
            Entry.Txn.Rollback()
            Entry.Txn.Dispose()
        Catch
        End Try
        Entry.Txn = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Rolls back what is still open, closes and unregisters. Never throws.
    ''' </summary>
    Public Function FuncCloseConnection(ByVal UnqID As String) As Boolean
        Dim Entry As ConEntry = FnEntry(UnqID)
        If Entry Is Nothing Then Return False
        FuncRollbackTransaction(UnqID)
        SyncLock colnCon
            colnCon.Remove(If(UnqID, ""))
        End SyncLock
        Try
            Entry.Con.Dispose()
        Catch
        End Try
        Return True
    End Function

    Private Shared Function FnEntry(ByVal UnqID As String) As ConEntry
        Dim Entry As ConEntry = Nothing
        SyncLock colnCon
            colnCon.TryGetValue(If(UnqID, ""), Entry)
        End SyncLock
        Return Entry
    End Function

    ''' <summary>
    ''' Runs one command on the connection and transaction registered under UnqID, or on a
    ''' connection of its own when none is registered. Prms holds name and value pairs.
    ''' </summary>
    Private Shared Sub FnRun(ByVal UnqID As String, ByVal strSQL As String, ByVal Prms() As Object, ByVal Act As Action(Of MySqlCommand))
        Dim Entry As ConEntry = FnEntry(UnqID)
        Dim Con As MySqlConnection = Nothing
        Try
            If Entry Is Nothing Then
                Con = New MySqlConnection(New THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config().GetCnStr())
                Con.Open()
            End If
            Using Cmd As New MySqlCommand(strSQL, If(Con, Entry.Con))
                If Entry IsNot Nothing Then
                    Cmd.Transaction = Entry.Txn
                    Cmd.CommandTimeout = Entry.Timeout
                End If
                For Indx As Integer = 0 To Prms.Length - 2 Step 2
                    Cmd.Parameters.AddWithValue(CStr(Prms(Indx)), If(Prms(Indx + 1), DBNull.Value))
                Next
                Act(Cmd)
            End Using
        Finally
            If Con IsNot Nothing Then Con.Dispose()
        End Try
    End Sub

    Friend Shared Function FnGetDS(ByVal UnqID As String, ByVal strSQL As String, ByVal ParamArray Prms() As Object) As DataSet
        Dim ds As New DataSet()
        FnRun(UnqID, strSQL, Prms, Sub(Cmd)
                                       Using da As New MySqlDataAdapter(Cmd)
                                           da.Fill(ds)
                                       End Using
                                   End Sub)
        Return ds
    End Function

    Friend Shared Function FnExecute(ByVal UnqID As String, ByVal strSQL As String, ByVal ParamArray Prms() As Object) As Integer
        Dim Cnt As Integer
        FnRun(UnqID, strSQL, Prms, Sub(Cmd) Cnt = Cmd.ExecuteNonQuery())
        Return Cnt
    End Function

    Friend Shared Function FnScalar(ByVal UnqID As String, ByVal strSQL As String, ByVal ParamArray Prms() As Object) As Object
        Dim Val As Object = Nothing
        FnRun(UnqID, strSQL, Prms, Sub(Cmd) Val = Cmd.ExecuteScalar())
        Return If(IsDBNull(Val), Nothing, Val)
    End Function

    ''' <summary>
    ''' Name and data type of every column of a table, read once from information_schema.
    ''' </summary>
    Private Shared Function FnTblCols(ByVal UnqID As String, ByVal strTable As String) As DataTable
        Dim dt As DataTable = Nothing
        SyncLock colnTblCols
            If colnTblCols.TryGetValue(strTable, dt) Then Return dt
        End SyncLock
        dt = FnGetDS(UnqID, "SELECT COLUMN_NAME, DATA_TYPE FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = @t ORDER BY ORDINAL_POSITION", "@t", strTable).Tables(0)
        If dt.Rows.Count = 0 Then Throw New ArgumentException("No table " & strTable)
        SyncLock colnTblCols
            colnTblCols(strTable) = dt
        End SyncLock
        Return dt
    End Function

    ''' <summary>
    ''' A screen value as the column takes it: "" is NULL for every column that is not text, and
    ''' dates are read with CDate in the process culture (day first).
    ''' </summary>
    Private Shared Function FnDbVal(ByVal strType As String, ByVal Val As Object) As Object
        If Val Is Nothing OrElse IsDBNull(Val) Then Return DBNull.Value
        If strType.Contains("char") OrElse strType.Contains("text") Then Return Val
        If CStr(Val).Trim() = "" Then Return DBNull.Value
        If strType.Contains("date") OrElse strType = "timestamp" Then Return CDate(Val)
        Return Val
    End Function

    ''' <summary>
    ''' Inserts the columns of Row that the table also has and that hold a value.
    ''' </summary>
    Friend Shared Function FnInsRow(ByVal UnqID As String, ByVal strTable As String, ByVal Row As DataRow) As Integer
        Dim Cols As New List(Of String), Prms As New List(Of Object)
        For Each Col As DataRow In FnTblCols(UnqID, strTable).Rows
            Dim strCol As String = Col("COLUMN_NAME")
            If Row.Table.Columns.Contains(strCol) AndAlso Not IsDBNull(Row(strCol)) Then
                Cols.Add(strCol)
                Prms.Add("@p" & Cols.Count) : Prms.Add(FnDbVal(Col("DATA_TYPE"), Row(strCol)))
            End If
        Next
        Dim strSQL As String = "INSERT INTO " & strTable & " (`" & String.Join("`, `", Cols) & "`) VALUES (" &
            String.Join(", ", Enumerable.Range(1, Cols.Count).Select(Function(i) "@p" & i)) & ")"
        Return FnExecute(UnqID, strSQL, Prms.ToArray())
    End Function

    ''' <summary>
    ''' Updates, in the rows that match Row on KeyCols, every other column of Row that the table
    ''' also has.
    ''' </summary>
    Friend Shared Function FnUpdRow(ByVal UnqID As String, ByVal strTable As String, ByVal Row As DataRow, ByVal ParamArray KeyCols() As String) As Integer
        Dim Sets As New List(Of String), Wheres As New List(Of String), Prms As New List(Of Object)
        For Each Col As DataRow In FnTblCols(UnqID, strTable).Rows
            Dim strCol As String = Col("COLUMN_NAME")
            If Row.Table.Columns.Contains(strCol) Then
                Prms.Add("@p" & Prms.Count) : Prms.Add(FnDbVal(Col("DATA_TYPE"), Row(strCol)))
                If KeyCols.Contains(strCol, StringComparer.OrdinalIgnoreCase) Then
                    Wheres.Add("`" & strCol & "` = " & Prms(Prms.Count - 2))
                Else
                    Sets.Add("`" & strCol & "` = " & Prms(Prms.Count - 2))
                End If
            End If
        Next
        If Sets.Count = 0 OrElse Wheres.Count <> KeyCols.Length Then Return 0
        Return FnExecute(UnqID, "UPDATE " & strTable & " SET " & String.Join(", ", Sets) & " WHERE " & String.Join(" AND ", Wheres), Prms.ToArray())
    End Function

    ''' <summary>
    ''' Reply XML of a DAL or framework call: every column as text (dates day first), with the
    ''' schema inline, so that a column that is NULL in every row, or a table with no rows, still
    ''' reads back. NullAsText writes NULL as "".
    ''' </summary>
    Friend Shared Function FnRtnXML(ByVal ds As DataSet, Optional ByVal NullAsText As Boolean = False) As String
        Dim dsStr As New DataSet(ds.DataSetName)
        For Each dt As DataTable In ds.Tables
            Dim dtStr As DataTable = dsStr.Tables.Add(dt.TableName)
            For Each Col As DataColumn In dt.Columns
                dtStr.Columns.Add(Col.ColumnName, GetType(String))
            Next
            For Each Row As DataRow In dt.Rows
                dtStr.Rows.Add(Row.ItemArray.Select(Function(v) If(NullAsText AndAlso IsDBNull(v), "", If(TypeOf v Is Date, FnDtText(v), v))).ToArray())
            Next
        Next
        Dim sw As New StringWriter()
        dsStr.WriteXml(sw, XmlWriteMode.WriteSchema)
        Return sw.ToString()
    End Function

    Private Shared Function FnDtText(ByVal dtVal As Date) As String
        Return dtVal.ToString(If(dtVal.TimeOfDay.Ticks = 0, "dd-MM-yyyy", "dd-MM-yyyy HH:mm:ss"), Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The usual DAL result: "-1" when Tables(0) has a row, else "0"; (1) the reply XML.
    ''' </summary>
    Friend Shared Function FnRtnArr(ByVal ds As DataSet, Optional ByVal NullAsText As Boolean = False) As String()
        Dim RetArr(2) As String
        RetArr(0) = If(ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0, "-1", "0")
        RetArr(1) = FnRtnXML(ds, NullAsText)
        Return RetArr
    End Function

End Class
End Namespace
