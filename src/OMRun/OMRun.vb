Imports System.Globalization
Imports System.IO
Imports System.Threading

''' <summary>
''' Does the UI's part for one request: creates the OM class named first, sets the screen
''' properties given as options, calls the named entry point with the remaining arguments and
''' prints every slot of the reply.
'''   OMRun Class Method [Argument ...] [-schema File] [-caption File] [-parentmenu MnuID] [-parentxml File]
''' An argument @File passes that file's text. Dates read day first (culture hi-IN).
''' </summary>
Module OMRun

    Function Main(ByVal Args() As String) As Integer
        Thread.CurrentThread.CurrentCulture = New CultureInfo("hi-IN")
        If Args.Length < 2 Then
            Console.Error.WriteLine("OMRun Class Method [Argument ...] [-schema File] [-caption File] [-parentmenu MnuID] [-parentxml File]")
            Return 2
        End If

        Dim Props As New List(Of String()), CallArgs As New List(Of Object)
        Dim Indx As Integer = 2
        While Indx < Args.Length
            Select Case Args(Indx).ToLower()
                Case "-schema" : Props.Add({"ScrXmlSchema", FnText("@" & Args(Indx + 1))}) : Indx += 1
                Case "-caption" : Props.Add({"ScrXmlCaption", FnText("@" & Args(Indx + 1))}) : Indx += 1
                Case "-parentmenu" : Props.Add({"ParentMnuId", Args(Indx + 1)}) : Indx += 1
                Case "-parentxml" : Props.Add({"ParentXML", FnText("@" & Args(Indx + 1))}) : Indx += 1
                Case Else : CallArgs.Add(FnText(Args(Indx)))
            End Select
            Indx += 1
        End While

        Dim OMType As Type = Reflection.Assembly.Load("OMDEPOSITS").GetTypes().FirstOrDefault(
            Function(t) t.Name.Equals(Args(0), StringComparison.OrdinalIgnoreCase) OrElse t.FullName.Equals(Args(0), StringComparison.OrdinalIgnoreCase))
        If OMType Is Nothing Then
            Console.Error.WriteLine("No OM class " & Args(0))
            Return 2
        End If
        Dim OM As Object = Activator.CreateInstance(OMType)
        For Each Prop As String() In Props
            CallByName(OM, Prop(0), CallType.Let, Prop(1))
        Next

        Dim Reply As Object = CallByName(OM, Args(1), CallType.Method, CallArgs.ToArray())
        If TypeOf Reply Is String() Then
            Dim Slots() As String = Reply
            For Indx = 0 To Slots.Length - 1
                Console.WriteLine("[" & Indx & "] " & Slots(Indx))
            Next
        Else
            Console.WriteLine(Reply)
        End If
        Return 0
    End Function

    Private Function FnText(ByVal Arg As String) As String
        Return If(Arg.StartsWith("@"), File.ReadAllText(Arg.Substring(1)), Arg)
    End Function

End Module
