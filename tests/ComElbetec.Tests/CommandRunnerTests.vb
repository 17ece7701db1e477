Public Class CommandRunnerTests

    Private Shared ReadOnly NL As String = Environment.NewLine

    Private Shared Function Run(ByVal CR As CommandRunner, ByVal Command As String, ByVal Args As Object, Optional ByVal Limit_Ms As Integer = 30000) As CommandRunner
        CR.Buffer_Output = True
        Dim Done As New ManualResetEvent(False)
        AddHandler CR.OnDone, Sub(S) Done.Set()
        AddHandler CR.OnCancelled, Sub(S) Done.Set()
        CR.Run(Command, Args, CommandRunner.RunMode.Background)
        If Not Done.WaitOne(Limit_Ms) Then
            CR.Cancel()
            Done.WaitOne(10000)
        End If
        Return CR
    End Function

    <Fact>
    Public Sub Runs_A_Program_Capturing_Stdout_Stderr_And_Exit_Code()
        For I = 1 To 3 ' the pipes may close before the process is reaped
            Dim CR = Run(New CommandRunner, "/bin/ls", "-d / /no-such-dir")
            Assert.Equal(CommandRunner.CommandStatus.Completed, CR.Status)
            Assert.Equal(2, CR.Exit_Code)
            Assert.Equal("/" & NL, CR.Stdout)
            Assert.Contains("/no-such-dir", CR.Stderr)
        Next

        Dim Form As System.Windows.Forms.Form = Nothing, Ready As New ManualResetEvent(False), UI_Thread As Thread = Nothing, Line_Threads As New List(Of Thread)
        UI_Thread = New Thread(Sub()
                                   Form = New System.Windows.Forms.Form : Dim Handle = Form.Handle : Ready.Set()
                                   System.Windows.Forms.Application.Run()
                               End Sub)
        UI_Thread.IsBackground = True : UI_Thread.Start() : Ready.WaitOne()
        Dim On_Form As New CommandRunner With {.Any_Form = Form}
        AddHandler On_Form.OnStdout, Sub(S, L) Line_Threads.Add(Thread.CurrentThread)
        Run(On_Form, "/bin/echo", "hi")
        Form.Invoke(New Action(AddressOf System.Windows.Forms.Application.ExitThread))
        Assert.Equal({UI_Thread}, Line_Threads)                   ' output handlers run on the form's thread
    End Sub

    <Fact>
    Public Sub Script_Mode_Runs_The_Command_Through_Bash()
        Dim CR = Run(New CommandRunner With {.Run_Within = CommandRunner.RunWithin.Cygwin, .Cygwin_Bash_Path = "/bin/bash"}, "echo", "$((6*7)); exit 4")
        Assert.Equal(4, CR.Exit_Code)
        Assert.Equal("42" & NL, CR.Stdout)
    End Sub

    <Fact>
    Public Sub A_Time_Limit_Cancels_The_Command()
        Dim CR = Run(New CommandRunner, "/bin/sleep", "20", 500)
        Assert.Equal(CommandRunner.CommandStatus.Cancelled, CR.Status)
        Assert.InRange(CR.Elapsed.TotalSeconds, 0.4, 10)
        Assert.Throws(Of ApplicationException)(Function() CR.Exit_Code)
    End Sub

    <Fact>
    Public Sub Quotes_Each_Argument_And_Can_Merge_Stderr()
        Dim CR = Run(New CommandRunner With {.Redirect_Stderr_To_Stdout = True}, "/bin/sh", {"-c", "echo out; echo err >&2"})
        Assert.Equal({"err", "out"}, CR.Stdout.Split({NL}, StringSplitOptions.RemoveEmptyEntries).OrderBy(Function(L) L))
        Assert.Equal("", CR.Stderr)
        Dim Many = Run(New CommandRunner With {.Redirect_Stderr_To_Stdout = True}, "/bin/sh", {"-c", "for i in $(seq 1 20000); do echo o$i; echo e$i >&2; done"})
        Assert.Equal(40000, Many.Stdout.Split({NL}, StringSplitOptions.RemoveEmptyEntries).Distinct().Count())
        Assert.Throws(Of ApplicationException)(Sub() Call New CommandRunner().Run("/no/such/program", "", CommandRunner.RunMode.Background))
    End Sub

End Class
