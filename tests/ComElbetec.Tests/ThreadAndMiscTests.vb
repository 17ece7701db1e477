Public Class ThreadAndMiscTests

    ''' <summary>Adds 1..Steps, reporting progress; Fail_At makes it throw at that step.</summary>
    Private Class Counter
        Inherits ThreadManagerWithProgress
        Public Steps, Fail_At As Integer, Total As Integer
        Public ReadOnly Events As New List(Of String), Finished As New ManualResetEvent(False)
        Public Sub New()
            AddHandler OnProgress, Sub(S, E) Note("progress " & E.Percent_Complete)
            AddHandler OnError, Sub(S, E) Note("error " & E.Exception.Message)
            AddHandler OnDone, Sub(S, E) Note("done", True)
            AddHandler OnCancelled, Sub(S, E) Note("cancelled", True)
        End Sub
        Private Sub Note(ByVal Text As String, Optional ByVal Last As Boolean = False)
            SyncLock Events
                Events.Add(Text)
            End SyncLock
            If Last Then Finished.Set()
        End Sub
        Public Function Go(Optional ByVal State As ThreadWithProgressState = Nothing) As Integer
            Return Start(If(State, New ThreadWithProgressState))
        End Function
        Protected Overrides Sub Worker()
            For I = 1 To Steps
                If I = Fail_At Then Throw New ApplicationException("step " & I)
                Total += I
                Raise_OnProgress(I, Steps)
            Next
        End Sub
    End Class

    Private Class Tagged_Args
        Inherits ThreadManagerWithProgress.OnProgressEventArgs
    End Class
    Private Class Tagged_State
        Inherits ThreadManagerWithProgress.ThreadWithProgressState
        Public Overrides Function CreateOnProgressEventArgs() As ThreadManagerWithProgress.OnProgressEventArgs
            Return New Tagged_Args
        End Function
    End Class

    <Fact>
    Public Sub ThreadManager_Runs_Workers_With_Progress_Errors_And_Cancel()
        Dim C As New Counter With {.Steps = 4}
        C.Go()
        Assert.True(C.Finished.WaitOne(10000))
        Assert.Equal({"progress 25", "progress 50", "progress 75", "progress 100", "done"}, C.Events)
        Assert.Equal(10, C.Total)

        Dim F As New Counter With {.Steps = 4, .Fail_At = 2}
        F.Go()
        Assert.True(F.Finished.WaitOne(10000))
        Assert.Equal({"progress 25", "error step 2", "done"}, F.Events)

        Dim K As New Counter With {.Steps = 1000000}
        AddHandler K.OnProgress, Sub(S, E) E.Request_Cancel = E.Percent_Complete >= 1
        K.Go()
        Assert.True(K.Finished.WaitOne(20000))
        Assert.Equal("cancelled", K.Events.Last())
        Assert.DoesNotContain("done", K.Events)
        Assert.Throws(Of ApplicationException)(Sub() K.Cancel(99))

        Dim P As New Counter With {.Steps = 1}
        Dim Tagged As Boolean
        AddHandler P.OnProgress, Sub(S, E) Tagged = TypeOf E Is Tagged_Args
        P.Go(New Tagged_State)
        Assert.True(P.Finished.WaitOne(10000))
        Assert.True(Tagged)                                         ' the state's own progress args
    End Sub

    <Fact>
    Public Sub Stopwatch_Takes_Out_Paused_Time()
        Dim SW As New Com.Elbetec.Stopwatch
        Assert.Throws(Of ApplicationException)(Function() SW.Elapsed)
        SW.Start()
        Thread.Sleep(100)
        SW.Stop()
        Thread.Sleep(300)
        SW.Continue()
        Thread.Sleep(100)
        Assert.StartsWith("run total time: 00:00:00.", SW.Total_In_Text("run", True))
        Assert.InRange(SW.Elapsed.TotalMilliseconds, 190, 350)
        Assert.InRange(SW.Paused_Time.TotalMilliseconds, 290, 450)
        Assert.Throws(Of ApplicationException)(Sub() SW.Stop())
        SW.Start()
        SW.Continue()
        Assert.Equal(TimeSpan.Zero, SW.Paused_Time)
        Assert.InRange(SW.Elapsed.TotalMilliseconds, 0, 100)
    End Sub

    <Fact>
    Public Sub SimpleMutex_Excludes_Other_Threads_Until_Released()
        Dim Name As String = "ComElbetecTests:" & Guid.NewGuid().ToString("N")
        Dim Other As Func(Of Boolean) = Function()
                                            Dim Got As Boolean
                                            Dim T As New Thread(Sub() Got = New SimpleMutex(Name).Aquire(50))
                                            T.Start() : T.Join()
                                            Return Got
                                        End Function
        Assert.True(SimpleMutex.Aquire(Name))
        Assert.True(SimpleMutex.Aquire(Name))
        Assert.False(Other())
        SimpleMutex.Release(Name)
        Assert.True(Other())

        Dim Abandoned As New Mutex(False, Name.Replace(":", "") & "a")
        Dim Owner As New Thread(Sub() Abandoned.WaitOne())          ' ends still holding it
        Owner.Start() : Owner.Join()
        Dim SM As New SimpleMutex(Name & "a")
        Assert.True(SM.Aquire(1000))
        SM.Release()
    End Sub

    <Fact>
    Public Sub Bounded_Values_Refuse_Values_Outside_And_Keep_The_Old_One()
        Dim I As New IntegerWithBounds With {.Minimum = 1, .Maximum = 10, .Label = "count"}
        I.Value = 10
        Assert.Equal("count '11' is greater than the maximum value allowed, '10'", Assert.Throws(Of ApplicationException)(Sub() I.Value = 11).Message)
        Assert.Equal(10, I.Value)
        Dim D As New DoubleWithBounds With {.Minimum = -1.5, .Maximum = 1.5}
        Dim Msg As String = ""
        Assert.False(D.Is_Valid(-2, Msg))
        Assert.Contains("less than the minimum", Msg)
        Assert.True(D.Is_Valid(1.5, Msg))
        Assert.Equal("", Msg)
        Dim T As New TimeSpanWithBounds With {.Maximum = TimeSpan.FromSeconds(5)}
        Assert.Throws(Of ApplicationException)(Sub() T.Value = TimeSpan.FromSeconds(6))
        T.Value = TimeSpan.FromSeconds(-6)
        Assert.Equal(-6, T.Value.TotalSeconds)
    End Sub

    <Fact>
    Public Sub ConsoleApp_Writes_Formatted_Lines_And_Warnings()
        Dim Out As New StringWriter, Err As New StringWriter
        Dim Old_Out = Console.Out, Old_Err = Console.Error
        Console.SetOut(Out) : Console.SetError(Err)
        Try
            ConsoleApp.WriteLine("{} + {} = {}", 1, 2, 3)
            ConsoleApp.CWarn("careful {}", "now")
        Finally
            Console.SetOut(Old_Out) : Console.SetError(Old_Err)
        End Try
        Assert.Equal("1 + 2 = 3" & Environment.NewLine, Out.ToString())
        Assert.Equal(ConsoleApp.Basename & ": careful now" & Environment.NewLine, Err.ToString())
    End Sub

    <Fact>
    Public Sub Reflection_Reports_Types_And_Assemblies()
        Dim TD As New TypeDebugger(New IntegerWithBounds With {.Label = "volts"}) With {.MemberTypes = MemberTypes.Field, .ObjectTypes = ObjectTypes.Instance}
        TD.Generate()
        Dim X = XDocument.Parse(TD.ToXMLString)
        Assert.Equal("Com.Elbetec.IntegerWithBounds", X.Root.Element("meta_data").Element("fullname").Value)
        Assert.Equal("volts", X.Descendants("member").Single(Function(M) M.Element("name").Value = "Label").Element("value").Value)
        Assert.Empty(X.Root.Element("methods").Elements())
        Dim TP As New TypeDebugger(New IntegerWithBounds With {.Value = 7}) With {.MemberTypes = MemberTypes.Field, .ObjectTypes = ObjectTypes.Instance, .VisibilityTypes = VisibilityTypes.Both}
        TP.Generate()                                                 ' a private field is read too
        Assert.Equal("7", XDocument.Parse(TP.ToXMLString).Descendants("member").Single(Function(M) M.Element("name").Value = "_Integer").Element("value").Value)
        Dim TI As New TypeDebugger(GetType(IDisposable))              ' an interface has no base type
        TI.Generate()
        Assert.Equal("", XDocument.Parse(TI.ToXMLString).Root.Element("meta_data").Element("base_type").Value)
        Assert.Matches("(?m)^ComElbetec\r?\n   Version: ", ReflectionUtilsOld.Loaded_Assemblies_Info())
    End Sub

End Class
