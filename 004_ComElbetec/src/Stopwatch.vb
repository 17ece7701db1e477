''' <summary>
''' Times wall-clock intervals with Now, leaving out any gaps spent stopped. Start records the start
''' and clears paused time. Stop records the end. Continue resumes and adds the gap since the last
''' Stop to the paused total, so Elapsed is the end (or Now while running) minus the start minus
''' paused time. Elapsed throws until Start or Continue has run once, while ToString returns an
''' empty string in that case. The text helpers format Elapsed, and Total_In_Text can stop and
''' restart the watch around that reading.
''' </summary>
Public Class Stopwatch : Implements IDisposable

    Private _Start_Time As Date
    Public ReadOnly Property Start_Time As Date
        Get
            Return _Start_Time
        End Get
    End Property

    Private _Is_Running As Boolean
    Public ReadOnly Property Is_Running As Boolean
        Get
            Return _Is_Running
        End Get
    End Property

    Private _End_Time As Date
    Public ReadOnly Property End_Time As Date
        Get
            Return _End_Time
        End Get
    End Property

    ''' <summary>
    ''' True once Start has run, either directly or through Continue or Reset; nothing in the class
    ''' sets it back to False.
    ''' </summary>
    Private Ran_Once As Boolean

    Private _Paused_Time As New System.TimeSpan(0)
    Public ReadOnly Property Paused_Time As TimeSpan
        Get
            Return _Paused_Time
        End Get
    End Property

    Public ReadOnly Property Elapsed As TimeSpan
        Get
            If Not Ran_Once Then Throw New System.ApplicationException( _
                "attempt to get elapsed time on a stopwatch that was never started")

            If Is_Running Then
                ' Example: started at 0 s, stopped at 10 s, continued at 15 s and read at 20 s
                ' gives 20 - 0 - 5 = 15 s.
                Return Now - Start_Time - Paused_Time
                
            Else
                Return End_Time - Start_Time - Paused_Time
            End If
        End Get
    End Property

    Public Sub New()

    End Sub

    Public Sub New(ByVal Auto_Start As Boolean)
        If Auto_Start Then Start()
    End Sub

    Public Sub Start()
        Ran_Once = True
        _Start_Time = Now
        _Paused_Time = New System.TimeSpan(0)
        _End_Time = Nothing
        _Is_Running = True
    End Sub

    Public Sub [Continue]()
        If Not Ran_Once Then
            Start()
        Else
            ' Only a stopped watch accumulates a gap; calling Continue while it is running leaves
            ' paused time unchanged.
            If Not Is_Running Then _Paused_Time += Now - _End_Time
            _End_Time = Nothing
            _Is_Running = True
        End If
    End Sub

    Public Sub [Stop]()
        If Not Is_Running Then Throw New System.ApplicationException( _
            "attempt to stop a stopwatch is not running")
        _End_Time = Now
        _Is_Running = False
    End Sub

    Public Sub Reset()
        _End_Time = Nothing
        Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _End_Time = Nothing
        _Start_Time = Nothing
    End Sub

    Public Overrides Function ToString() As String
        If Not Ran_Once Then
            Return ""
        Else
            Return Elapsed.ToString()
        End If
    End Function

    ' What appears before "elapsed time"
    '
    Public Function Elapsed_In_Text( _
            Optional ByVal What As String = "" _
        ) As String

        Dim Msg As String = ""
        If What <> "" Then Msg &= What & " "
        Msg &= "elapsed time: " & Elapsed.ToString()
        Return Msg
    End Function

    ' What appears before "total time"
    '
    Public Function Total_In_Text( _
            Optional ByVal What As String = "", _
            Optional ByVal Auto_Stop As Boolean = False, _
            Optional ByVal Auto_Restart As Boolean = False _
        ) As String

        Dim Msg As String = ""
        ' Stop throws if the watch is not running, so Auto_Stop needs a running watch;
        ' Auto_Restart then begins a fresh interval with zero paused time.
        If Auto_Stop Then [Stop]()

        If What <> "" Then Msg &= What & " "
        Msg &= "total time: " & Elapsed.ToString()

        If Auto_Restart Then Start()
        Return Msg
    End Function
End Class
