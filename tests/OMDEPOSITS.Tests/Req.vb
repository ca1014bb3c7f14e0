Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports MySqlConnector

''' <summary>
''' Builds screen requests as the UI sends them, reads replies, and reads the database.
''' Tests run one at a time, with dates read day first (hi-IN), as in the example program.
''' </summary>
Public Module Req

    Private intCall As Integer

    ''' <summary>
    ''' A request: the entity variables, then table Table with Fields ("Name=Value;…"), TBLCONTROLDEF
    ''' with HDU_PK_ID, TBLCONTROL with Ctrl fields (or Ctrl itself when it is XML), an empty TBLOMTASK
    ''' and any Extra tables (XML). evScrId is Scr, else the menu.
    ''' </summary>
    Public Function Xml(ByVal Tag As String, ByVal Mnu As String, ByVal Usr As String, ByVal Table As String, ByVal Fields As String,
                        Optional ByVal Hdu As String = "", Optional ByVal Ctrl As String = "OprBrID=", Optional ByVal Extra As String = "", Optional ByVal Scr As String = Nothing) As String
        CultureInfo.CurrentCulture = New CultureInfo("hi-IN")
        intCall += 1
        Return "<OMXML><ENTITY><evMnuId>" & Mnu & "</evMnuId><evScrId>" & If(Scr, Mnu) & "</evScrId><evUsrId>" & Usr & "</evUsrId><evOprtnTag>" & Tag &
            "</evOprtnTag><evDateTime>15-12-2026 10:00:00." & intCall.ToString("000") & "</evDateTime><evLogDt>15-12-2026</evLogDt>" &
            "<evBusnsDt>15-12-2026</evBusnsDt><evUsrBrwLang>en-US</evUsrBrwLang><evBrId>001</evBrId><evBrCyId>INR</evBrCyId></ENTITY><DETAIL>" &
            Tbl(Table, Fields) & Tbl("TBLCONTROLDEF", "HDU_PK_ID=" & Hdu) & If(Ctrl.StartsWith("<"), Ctrl, Tbl("TBLCONTROL", Ctrl)) &
            Tbl("TBLOMTASK", "CTLID=;ENABLE=;VISIBLE=;READONLY=;ROWHIDE=;CLEARCTL=;FOCUSTOCTRL=") & Extra & "</DETAIL><ERRMSG></ERRMSG></OMXML>"
    End Function

    ''' <summary>
    ''' One table row from "Name=Value;…" (values are escaped).
    ''' </summary>
    Public Function Tbl(ByVal Table As String, ByVal Fields As String) As String
        Return New XElement(Table, Fields.Split(";"c).Where(Function(f) f <> "").Select(
            Function(f) New XElement(f.Split("="c)(0), f.Substring(f.IndexOf("="c) + 1)))).ToString(SaveOptions.DisableFormatting)
    End Function

    ''' <summary>
    ''' The ids of the reply's messages, space-separated.
    ''' </summary>
    Public Function Msgs(ByVal Reply As String) As String
        Return String.Join(" ", XElement.Parse(Reply).Descendants("MSGID").Select(Function(e) e.Value))
    End Function

    ''' <summary>
    ''' The value of the first element Name in the reply (an entity variable or a field), or Nothing.
    ''' </summary>
    Public Function Val(ByVal Reply As String, ByVal Name As String) As String
        Return XElement.Parse(Reply).Descendants(Name).Select(Function(e) e.Value).FirstOrDefault()
    End Function

    ''' <summary>
    ''' The repository's examples folder, found upwards from the test binaries.
    ''' </summary>
    Public Function ExamplesDir() As String
        Dim strDir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(strDir, "examples"))
            strDir = Path.GetDirectoryName(strDir.TrimEnd("/"c, "\"c))
        Loop
        Return Path.Combine(strDir, "examples")
    End Function

    ''' <summary>
    ''' The text of a file of the examples folder (e.g. a screen's setup.sql).
    ''' </summary>
    Public Function Example(ByVal RelPath As String) As String
        Return File.ReadAllText(Path.Combine(ExamplesDir(), RelPath))
    End Function

    ''' <summary>
    ''' Runs Job while another connection holds the queue entry of menu Mnu and key Key locked, as a
    ''' checker's approval does.
    ''' </summary>
    Public Function WhileLocked(ByVal Mnu As String, ByVal Key As String, ByVal Job As Func(Of String())) As String()
        Using Con As New MySqlConnection(ConfigurationManager.ConnectionStrings("THEMEPROCBS").ConnectionString)
            Con.Open()
            Using Txn As MySqlTransaction = Con.BeginTransaction(), Cmd As New MySqlCommand("SELECT UnAuthID FROM FRW_tUnAuth WHERE MnuID = @p0 AND ScrMVal = @p1 FOR UPDATE", Con, Txn)
                Cmd.Parameters.AddWithValue("@p0", Mnu)
                Cmd.Parameters.AddWithValue("@p1", Key)
                Assert.NotNull(Cmd.ExecuteScalar())
                Return Job()
            End Using
        End Using
    End Function

    Public Function Scalar(ByVal Sql As String, ByVal ParamArray Prms() As Object) As Object
        Using Con As New MySqlConnection(ConfigurationManager.ConnectionStrings("THEMEPROCBS").ConnectionString)
            Con.Open()
            Using Cmd As New MySqlCommand(Sql, Con)
                For Indx As Integer = 0 To Prms.Length - 1
                    Cmd.Parameters.AddWithValue("@p" & Indx, Prms(Indx))
                Next
                Return Cmd.ExecuteScalar()
            End Using
        End Using
    End Function

End Module
