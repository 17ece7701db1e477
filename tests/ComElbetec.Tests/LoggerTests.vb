Public Class LoggerTests

    Private Class Holder
        Public Shared Log As New Logger ' made in the type initializer
        Public Inst As New Logger       ' made in the constructor
    End Class

    Private Shared Function Capture(ByVal Action As Action) As List(Of Logger.MessageEventArgs)
        Dim Seen As New List(Of Logger.MessageEventArgs)
        Dim Handler As Logger.MessageEventHandler = Sub(M) If M.Core_Msg.Contains("widget") Then SyncLock Seen : Seen.Add(M) : End SyncLock
        AddHandler Logger.Message, Handler
        Try
            Action()
        Finally
            RemoveHandler Logger.Message, Handler
        End Try
        Return Seen
    End Function

    <Fact>
    Public Sub Logs_By_Level_With_Placeholders_To_Listeners_And_File()
        Dim Logfile As String = Path.GetTempFileName()
        Logger.Logfile_Pathname = Logfile
        Logger.Enable_Logfile = True
        Logger.Global_Log_Level = LogLevel.INFO
        Dim Seen = Capture(Sub()
                               Dim Log As Logger = New Holder().Inst
                               Log.Debug("widget {} hidden", 1)
                               Log.Warn("widget {} of {,3}", 2, 7)
                               Log.Error(New ApplicationException("inner cause"), "widget failed")
                           End Sub)
        Logger.Enable_Logfile = False
        Logger.Global_Log_Level = LogLevel.DEBUG
        Assert.Equal({False, True, True}, Seen.Select(Function(M) M.Wrote))
        Assert.Equal({"DEBUG", "WARN", "ERROR"}, Seen.Select(Function(M) M.Level.ToString()))
        Dim Text As String = File.ReadAllText(Logfile)
        Assert.Matches("^\d{4}-\d\d-\d\d [\d:,]+ -+ new log session -+\r?\n", Text)
        Assert.DoesNotContain("hidden", Text)
        Assert.Contains(" WARN  ComElbetec.Tests.LoggerTests+Holder - widget 2 of   7" & Environment.NewLine, Text)
        Assert.Contains("ERROR ComElbetec.Tests.LoggerTests+Holder - exception: System.ApplicationException: inner cause", Text)
        File.Delete(Logfile)
    End Sub

    <Fact>
    Public Sub A_Logger_In_A_Shared_Field_Names_Its_Class()
        Assert.Contains("LoggerTests+Holder - x", Holder.Log.Format_Msg(LogLevel.INFO, "x"))
        Assert.Equal(GetType(LoggerTests), MiscUtils.Caller(1))
    End Sub

    <Fact>
    Public Sub Trace_Capture_Stops_When_Switched_Off()
        Dim Seen = Capture(Sub()
                               Logger.Capture_Trace = True
                               Trace.WriteLine("widget traced")
                               Logger.Capture_Trace = False
                               Trace.WriteLine("widget after")
                           End Sub)
        Assert.Equal({"widget traced"}, Seen.Select(Function(M) M.Core_Msg))
        Assert.Equal(LogLevel.INFO, Seen(0).Level)
    End Sub

    <Fact>
    Public Sub Old_Logfiles_Are_Rotated_On_Opening()
        Dim Dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        Logger.Logfile_Pathname = Path.Combine(Dir, "log.txt")
        Logger.Logfile_Old_Versions_To_Keep = 2
        Try
            For Each Session In {"first", "second", "third"}
                Logger.Enable_Logfile = True
                Logger.GInfo("session " & Session)
                Logger.Enable_Logfile = False
            Next
        Finally
            Logger.Logfile_Old_Versions_To_Keep = 0
        End Try
        Assert.Contains("session third", File.ReadAllText(Path.Combine(Dir, "log.txt")))
        Assert.Contains("session second", File.ReadAllText(Path.Combine(Dir, "log.0.txt")))
        Assert.Contains("session first", File.ReadAllText(Path.Combine(Dir, "log.1.txt")))
        Assert.Equal(3, Directory.GetFiles(Dir).Length)
        Directory.Delete(Dir, True)
    End Sub

End Class
