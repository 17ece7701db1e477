Imports System.Threading
Imports System.Xml.XPath

''' <summary>
''' Runs each job of the Com.Elbetec library on input from the command line, or, with "all",
''' on files it makes in a temporary folder. "ComElbetecExample help" lists the jobs.
''' </summary>
Module Program

    Private ReadOnly Usage As String = String.Join(Environment.NewLine, {
        "usage: ComElbetecExample <job> [input...]   or   ComElbetecExample all",
        "  log <logfile> <format> [args...]    levels, {} placeholders, listeners, log file",
        "  run <program> [args...]             CommandRunner: stdout, stderr, exit code",
        "  script <bash command line>          CommandRunner script mode through /bin/bash",
        "  timeout <seconds> <program> [args]  CommandRunner with a time limit",
        "  console [args...]                   ConsoleApp helpers",
        "  format <format> [args...]           StringUtils.Format with {}",
        "  random <chars> [word size]          StringUtils.Gen_Random",
        "  html <text>                         HTMLUtils",
        "  date <seconds>                      DateTimeUtils",
        "  data <csv file> <column> <value>    SimpleDataTable, DataUtils",
        "  file <path>                         FileUtils",
        "  xml <file> <xpath>                  XMLEasyNav, XmlEasyTextWriter",
        "  resource                            EasyResource (this program's greeting.txt)",
        "  search <query> <text>               SimpleTextSearcher",
        "  threads <workers> <steps>           ThreadManager, ThreadManagerWithProgress",
        "  stopwatch <milliseconds>            Stopwatch",
        "  mutex <name>                        SimpleMutex",
        "  bounds <min> <max> <value>          Integer/Double/TimeSpanWithBounds",
        "  url <url> [key=value...]            UrlBuilder, BetterUri, MailtoUri",
        "  macro <template> [name=value...]    StringMacro",
        "  typedebug <type name>               TypeDebugger (on a new instance)",
        "  assemblies                          ReflectionUtilsOld"})

    Function Main(ByVal Args() As String) As Integer
        If Args.Length = 0 OrElse Args(0) = "help" Then
            Console.WriteLine(Usage)
            Return If(Args.Length = 0, 1, 0)
        End If
        Try
            If Args(0) = "all" Then
                Run_All()
            Else
                Run_Job(Args(0), Args.Skip(1).ToArray())
            End If
            Return 0
        Catch ex As Exception
            ConsoleApp.CWarn("error: {}", MiscUtils.Concat_Exceptions(ex))
            Return 2
        End Try
    End Function

    ''' <summary>Every job once, on made files and sample input.</summary>
    Sub Run_All()
        Dim Dir As String = Path.Combine(Path.GetTempPath(), "ComElbetecExample")
        FileUtils.Create_Dir_If_Does_Not_Exist(Dir)
        Dim Csv As String = Path.Combine(Dir, "parts.csv")
        FileUtils.Write_To_File(Csv, "Part,Kind,Qty" & vbLf & "R1,resistor,10" & vbLf & "C1,capacitor,4" & vbLf & "R2,resistor,7" & vbLf)
        Dim Xml As String = Path.Combine(Dir, "board.xml")
        FileUtils.Write_To_File(Xml, "<board name='  demo   board '><chip id='1'>ADC</chip><chip id='2'>DAC</chip></board>")
        Dim Jobs As String()() = {
            ({"log", Path.Combine(Dir, "log.txt"), "{} of {} parts checked", "3", "4"}),
            ({"run", "/bin/ls", "-d", "/", "/no-such-dir"}),
            ({"script", "echo from bash; echo to stderr >&2; exit 3"}),
            ({"timeout", "1", "/bin/sleep", "5"}),
            ({"console", "a", "b c"}),
            ({"format", "{} + {} = {,4}|\tend", "2", "3", "5"}),
            ({"random", "20", "5"}),
            ({"html", "<b>Fish & ""Chips""</b>" & Environment.NewLine & "line two"}),
            ({"date", "93784"}),
            ({"data", Csv, "Kind", "resistor"}),
            ({"file", Csv}),
            ({"xml", Xml, "/board/chip"}),
            ({"resource"}),
            ({"search", "+adc ""data sheet"" -obsolete", "The ADC data  sheet and the DAC data sheet"}),
            ({"threads", "3", "4"}),
            ({"stopwatch", "200"}),
            ({"mutex", "ComElbetecExample"}),
            ({"bounds", "1", "10", "11"}),
            ({"url", "http://example.invalid/find?q=a+b%26c&page=2", "sort=name", "empty="}),
            ({"url", "mailto:a@example.invalid,b@example.invalid?subject=Hi+there&body=Line%201"}),
            ({"macro", "Dear @name@, your @item@ shipped.", "name=Ann", "item=board"}),
            ({"typedebug", "Com.Elbetec.IntegerWithBounds, ComElbetec"}),
            ({"assemblies"})}
        For Each Job In Jobs
            Console.WriteLine()
            Console.WriteLine("=== " & String.Join(" ", Job.Select(Function(A) If(A.Contains(" "), """" & A & """", A))))
            Try
                Run_Job(Job(0), Job.Skip(1).ToArray())
            Catch ex As Exception
                Console.WriteLine("error: " & MiscUtils.Concat_Exceptions(ex))
            End Try
        Next
    End Sub

    Sub Run_Job(ByVal Job As String, ByVal A() As String)
        Select Case Job
            Case "log" : Log_Job(A(0), A(1), A.Skip(2).ToArray())
            Case "run" : Run_Command(New CommandRunner, A(0), A.Skip(1).ToArray(), 0)
            Case "script"
                Dim CR As New CommandRunner With {.Run_Within = CommandRunner.RunWithin.Cygwin, .Cygwin_Bash_Path = "/bin/bash"}
                Run_Command(CR, String.Join(" ", A), New String() {}, 0)
            Case "timeout" : Run_Command(New CommandRunner, A(1), A.Skip(2).ToArray(), CDbl(A(0)))
            Case "console"
                ConsoleApp.Write_Console_To_Debug_Simulataneously = False
                ConsoleApp.WriteLine("program {} in {}", ConsoleApp.Basename, ConsoleApp.Program_Directory)
                ConsoleApp.WriteLine("arguments ({}): {}", ConsoleApp.Arguments.Length, ConsoleApp.Arguments_As_String)
                ConsoleApp.WriteLine("job input: [{}]", String.Join("] [", A))
                ConsoleApp.CWarn("a warning on stderr about {} input(s)", A.Length)
            Case "format"
                Console.WriteLine(StringUtils.Format(A(0), A.Skip(1).ToArray()))
                Console.WriteLine("{0} / {1}", StringUtils.Pluralize(A.Length - 1, "argument", True), StringUtils.MD5Sum(A(0)))
            Case "random"
                Console.WriteLine(StringUtils.Gen_Random(CInt(A(0)), If(A.Length > 1, CInt(A(1)), 0)))
            Case "html"
                Console.WriteLine("encoded:  " & HTMLUtils.Encode(A(0)))
                Console.WriteLine("as HTML:  " & HTMLUtils.Text_To_HTML(A(0)))
                Console.WriteLine("stripped: " & HTMLUtils.Strip_Markup(A(0)))
                Console.WriteLine("with attributes: " & HTMLUtils.Insert_Attributes(A(0), "b", "class='x'"))
            Case "date"
                Dim Span As TimeSpan = TimeSpan.FromSeconds(CDbl(A(0)))
                Console.WriteLine(DateTimeUtils.Timespan_To_Text(Span))
                Console.WriteLine(DateTimeUtils.Timespan_To_Text(Span, DateTimeUtils.TimespanToTextMode.CommaOnly))
                Console.WriteLine(DateTimeUtils.Timespan_To_Text2(Span, DateTimeUtils.TimeSpanFormat2.Compact))
                Console.WriteLine("month of {0:yyyy-MM-dd}: {1:yyyy-MM-dd} .. {2:yyyy-MM-dd}", Today, DateTimeUtils.First_Day_Of_Month(Today), DateTimeUtils.Last_Day_Of_Month(Today))
            Case "data" : Data_Job(A(0), A(1), A(2))
            Case "file"
                Console.WriteLine("{0}: name {1}, extension '{2}'", FileUtils.File_In_Directory(A(0)), FileUtils.Basename(Path.GetFileName(A(0))), FileUtils.Extension(A(0)))
                Console.WriteLine("{0} characters, md5 {1}", FileUtils.Slurp_Text_File(A(0)).Length, FileUtils.MD5Sum(A(0)))
                Dim Copy As String = FileUtils.Stream_To_Tmpfile(File.OpenRead(A(0)))
                Console.WriteLine("copied to a temp file with md5 {0}", FileUtils.MD5Sum(Copy))
                FileUtils.Delete_If_Exists(Copy)
            Case "xml"
                Dim Nav As New XMLEasyNav(New XPathDocument(A(0)).CreateNavigator())
                Console.WriteLine("{0} node(s) at {1}; first: '{2}'; root name: '{3}'", Nav.Count(A(1)), A(1), Nav.GetString(A(1)), Nav.GetString("/*/@name"))
                Dim SW As New StringWriter
                Using W As New XmlEasyTextWriter(SW)
                    W.WriteStartElement("summary")
                    W.WriteAttributeStrings("file", Path.GetFileName(A(0)), "nodes", Nav.Count(A(1)))
                    W.WriteElementString("first", "{} ({} chars)", Nav.GetString(A(1)), Nav.GetString(A(1)).Length)
                    W.WriteEndElement()
                End Using
                Console.WriteLine(SW.ToString())
            Case "resource"
                Console.Write(New EasyResource(GetType(Program)).Embed_String("greeting.txt", True))
            Case "search"
                Dim V = SimpleTextSearcher.Validate_Query(A(0))
                If Not V.Is_Valid Then Console.WriteLine("invalid query: " & V.Error_Msg) : Return
                Dim STS As New SimpleTextSearcher(A(0))
                Console.Write(STS.ToString())
                Console.Write(STS.Match(A(1)).ToString())
            Case "threads" : Threads_Job(CInt(A(0)), CInt(A(1)))
            Case "stopwatch"
                Dim SW As New Com.Elbetec.Stopwatch(True)
                Thread.Sleep(CInt(A(0)))
                SW.Stop()
                Console.WriteLine(SW.Elapsed_In_Text("sleep"))
            Case "mutex"
                Console.WriteLine("acquired '{0}': {1}", A(0), SimpleMutex.Aquire(A(0)))
                Dim Other As Boolean
                Dim T As New Thread(Sub() Other = New SimpleMutex(A(0)).Aquire(100))
                T.Start() : T.Join()
                Console.WriteLine("another thread acquires it while held: {0}", Other)
                SimpleMutex.Release(A(0))
                T = New Thread(Sub() Other = New SimpleMutex(A(0)).Aquire(100))
                T.Start() : T.Join()
                Console.WriteLine("another thread acquires it after release: {0}", Other)
            Case "bounds"
                Dim IB As New IntegerWithBounds With {.Minimum = CInt(A(0)), .Maximum = CInt(A(1)), .Label = "count"}
                Dim DB As New DoubleWithBounds With {.Minimum = CDbl(A(0)), .Maximum = CDbl(A(1)), .Label = "volts"}
                Dim TB As New TimeSpanWithBounds With {.Minimum = TimeSpan.FromSeconds(CDbl(A(0))), .Maximum = TimeSpan.FromSeconds(CDbl(A(1))), .Label = "delay"}
                Dim Msg As String = ""
                For Each Check In New Func(Of String)() {
                        Function() If(IB.Is_Valid(CInt(A(2)), Msg), "count ok", Msg),
                        Function() If(DB.Is_Valid(CDbl(A(2)), Msg), "volts ok", Msg),
                        Function() If(TB.Is_Valid(TimeSpan.FromSeconds(CDbl(A(2))), Msg), "delay ok", Msg)}
                    Console.WriteLine(Check())
                Next
            Case "url"
                If A(0).StartsWith("mailto:") Then
                    Dim M As New MailtoUri(A(0))
                    Console.WriteLine("to: {0}" & vbLf & "subject: {1}" & vbLf & "body: {2}", String.Join(" | ", M.To_Addresses_List), M.Subject, M.Body)
                    Return
                End If
                For Each Kvp As DictionaryEntry In BetterUri.Decode_Query_String(A(0), False, True)
                    Console.WriteLine("query {0} = '{1}'", Kvp.Key, Kvp.Value)
                Next
                Dim UB As New UrlBuilder(A(0))
                For Each KV In A.Skip(1)
                    UB.Add_Query(KV.Split("="c)(0), KV.Substring(KV.IndexOf("="c) + 1))
                Next
                Console.WriteLine("keys: {0}", String.Join(", ", UB.Get_Query_Keys().OrderBy(Function(K) K)))
                Console.WriteLine(UB.Url)
            Case "macro"
                Dim SM As New StringMacro(A(0))
                For Each KV In A.Skip(1)
                    SM.Replace(KV.Split("="c)(0), KV.Substring(KV.IndexOf("="c) + 1))
                Next
                Console.WriteLine(SM.Replaced)
            Case "typedebug"
                Dim TD As New TypeDebugger(Activator.CreateInstance(Type.GetType(A(0), True))) With {.MemberTypes = MemberTypes.Property Or MemberTypes.Field, .ObjectTypes = ObjectTypes.Instance}
                TD.Generate()
                Console.WriteLine(TD.ToXMLString)
            Case "assemblies" : Console.Write(ReflectionUtilsOld.Loaded_Assemblies_Info())
            Case Else : Throw New ApplicationException("unknown job '" & Job & "'; try help")
        End Select
    End Sub

    Sub Log_Job(ByVal Logfile As String, ByVal Fmt As String, ByVal Args() As String)
        Logger.Logfile_Pathname = Logfile
        Logger.Enable_Logfile = True
        Logger.Auto_Flush_Logfile = True
        Logger.Global_Log_Level = LogLevel.INFO
        Logger.Capture_Trace = True
        Dim Listener As Logger.MessageEventHandler = Sub(M) Console.WriteLine("listener: {0,-5} wrote={1} '{2}'", M.Level, M.Wrote, M.Core_Msg)
        AddHandler Logger.Message, Listener
        Dim Log As New Logger
        Log.Debug(Fmt, Args)
        Log.Info(Fmt, Args)
        Log.Warn("warning with {} argument(s)", Args.Length)
        Log.Error(New ApplicationException("disk full"), "could not save")
        Trace.WriteLine("a line written to Trace")
        RemoveHandler Logger.Message, Listener
        Logger.Capture_Trace = False
        Logger.Enable_Logfile = False
        Console.WriteLine("--- " & Logfile)
        Console.Write(FileUtils.Slurp_Text_File(Logfile))
    End Sub

    Sub Run_Command(ByVal CR As CommandRunner, ByVal Program As String, ByVal Args() As String, ByVal Limit_Seconds As Double)
        CR.Buffer_Output = True
        Dim Done As New ManualResetEvent(False)
        AddHandler CR.OnDone, Sub(S) Done.Set()
        AddHandler CR.OnCancelled, Sub(S) Done.Set()
        AddHandler CR.OnError, Sub(S, Ex) Done.Set()
        CR.Run(Program, Args, CommandRunner.RunMode.Background)
        If Not Done.WaitOne(If(Limit_Seconds > 0, CInt(Limit_Seconds * 1000), -1)) Then
            Console.WriteLine("time limit of {0} s reached: cancelling", Limit_Seconds)
            CR.Cancel()
            Done.WaitOne(5000)
        End If
        Console.WriteLine("status: {0}", CR.Status)
        If CR.Status = CommandRunner.CommandStatus.Completed Then Console.WriteLine("exit code: {0}", CR.Exit_Code)
        Console.Write("stdout:" & vbLf & StringUtils.Indent(CR.Stdout, "  | "))
        Console.WriteLine()
        Console.Write("stderr:" & vbLf & StringUtils.Indent(CR.Stderr, "  | "))
        Console.WriteLine()
    End Sub

    Sub Data_Job(ByVal Csv As String, ByVal Column As String, ByVal Value As String)
        Dim Lines = File.ReadAllLines(Csv).Where(Function(L) L.Trim() <> "").ToArray()
        Dim Table As New SimpleDataTable(Lines(0).Split(","c))
        For Each L In Lines.Skip(1)
            Table.Add_Row(CType(L.Split(","c), Object()))
        Next
        Dim Filter As String = DataUtils.Select_Equal(Column, Value)
        Dim Picked As DataTable = DataUtils.Clone_Table_Schema(Table)
        For Each Row As DataRow In Table.Select(Filter)
            Picked.Rows.Add(Row.ItemArray)
        Next
        Console.WriteLine("{0} of {1} rows where {2}:", Picked.Rows.Count, Table.Rows.Count, Filter)
        For Each Row As DataRow In Picked.Rows
            Console.WriteLine("  " & String.Join(", ", Row.ItemArray))
        Next
    End Sub

    ''' <summary>Sums 1..Steps on a worker thread.</summary>
    Private Class SumManager
        Inherits ThreadManager
        Public Steps As Integer, Results As New Concurrent.ConcurrentBag(Of Integer)
        Public Sub Go()
            Start(New ThreadState)
        End Sub
        Protected Overrides Sub Worker()
            Results.Add(Enumerable.Range(1, Steps).Sum())
        End Sub
    End Class

    Private Class StepManager
        Inherits ThreadManagerWithProgress
        Public Steps As Integer
        Public Sub Go()
            Start(New ThreadWithProgressState)
        End Sub
        Protected Overrides Sub Worker()
            For I = 1 To Steps
                Thread.Sleep(20)
                Raise_OnProgress(I, Steps)
            Next
        End Sub
    End Class

    Sub Threads_Job(ByVal Workers As Integer, ByVal Steps As Integer)
        Dim All_Done As New CountdownEvent(Workers)
        Dim Sums As New SumManager With {.Steps = Steps}
        AddHandler Sums.OnDone, Sub(S, E) All_Done.Signal()
        For I = 1 To Workers
            Sums.Go()
        Next
        All_Done.Wait()
        Console.WriteLine("{0} workers each summed 1..{1}: {2}", Workers, Steps, String.Join(", ", Sums.Results))
        Dim Progress As New StepManager With {.Steps = Steps}
        Dim Finished As New ManualResetEvent(False)
        AddHandler Progress.OnProgress, Sub(S, E) Console.WriteLine("progress {0}%", E.Percent_Complete)
        AddHandler Progress.OnDone, Sub(S, E) Finished.Set()
        Progress.Go()
        Finished.WaitOne()
        Console.WriteLine("progress worker done")
    End Sub

End Module
