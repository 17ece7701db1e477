' Formats TimeSpans as text and DateTimes for file names and log lines, and gives month
' boundaries. Timespan_To_Text builds word parts for days, hours, minutes and seconds and joins
' them. Timespan_To_Text2 rewrites TimeSpan.ToString() output with regexes, driven by the
' TimeSpanFormat2 flags.
Imports System.Text.RegularExpressions

Public Class DateTimeUtils

    Public Enum TimespanToTextMode
        CommaPlusAnd
        CommaOnly
    End Enum

    Public Shared Function Timespan_To_Text(ByVal Timespan As TimeSpan, ByVal Mode As TimespanToTextMode) As String
        Dim Result = ""
        Dim Parts = New BetterArrayList()

        If Timespan.Days > 0 Then Parts.Add(StringUtils.Pluralize(Timespan.Days, "day", True))
        If Timespan.Hours > 0 Then Parts.Add(StringUtils.Pluralize(Timespan.Hours, "hour", True))
        If Timespan.Minutes > 0 Then Parts.Add(StringUtils.Pluralize(Timespan.Minutes, "minute", True))
        ' Seconds are added when they are nonzero or when nothing else was added. So a zero span,
        ' and any negative span, gives a single seconds part. Milliseconds are dropped.
        If Parts.Count = 0 OrElse Timespan.Seconds > 0 Then Parts.Add(StringUtils.Pluralize(Timespan.Seconds, "second", True))

        If Mode = TimespanToTextMode.CommaOnly Then
            Result = Parts.Join(", ")
        ElseIf Parts.Count = 1 Then
            Result = Parts(0).ToString
        Else
            ' For three parts A, B and C, Last=2 and the loop runs once, giving "A, B and C". For
            ' two parts, the loop does not run and the result is "A and B".
            Dim Last As Integer = Parts.Count - 1
            For I = 0 To Last - 2
                Result &= Parts(I).ToString & ", "
            Next

            Result &= Parts(Last - 1).ToString & " and " & Parts(Last).ToString
        End If

        Return Result
    End Function

    Public Shared Function Timespan_To_Text(ByVal Timespan As TimeSpan) As String
        Return Timespan_To_Text(Timespan, TimespanToTextMode.CommaPlusAnd)
    End Function

    Public Shared Function Timespan_To_Text2(ByVal timespan As TimeSpan) As String
        Return Timespan_To_Text2(timespan, TimeSpanFormat2.KeepZeroHours)
    End Function

    <Flags()> _
    Public Enum TimeSpanFormat2
        Compact = 0
        KeepFractionalSeconds = 1
        KeepZeroHours = 2
    End Enum
    Public Shared Function Timespan_To_Text2(ByVal timespan As TimeSpan, ByVal opts As TimeSpanFormat2) As String
        ' TimeSpan.ToString() gives [-]d.hh:mm:ss[.fffffff]. Only a leading day count is followed
        ' by '.', so only the day separator becomes '+'. For example, 1.02:03:04.5000000 becomes
        ' 1+02:03:04.5000000.
        Dim Result = Regex.Replace(timespan.ToString(), "^(-?)(\d+)\.", "$1$2+")
        If (opts And TimeSpanFormat2.KeepFractionalSeconds) = 0 Then
            ' Drops the trailing fraction, so 1+02:03:04.5000000 becomes 1+02:03:04.
            Result = Regex.Replace(Result, "\.\d+$", "")
        End If
        If (opts And TimeSpanFormat2.KeepZeroHours) = 0 Then
            ' Removes a 00 hour field after any day prefix, so 00:05:06 becomes 05:06 and
            ' 1+00:05:06 becomes 1+05:06.
            Result = Regex.Replace(Result, "^(-?\d+\+)?00:", "$1")
        End If
        Return Result
    End Function

    Public Shared Function Last_Day_Of_Month(ByVal Date_Time As DateTime) As DateTime
        ' DaysInMonth accounts for leap years, so February 2024 gives the 29th. The time of day is
        ' reset to midnight.
        Return New DateTime(Date_Time.Year, Date_Time.Month, DateTime.DaysInMonth(Date_Time.Year, Date_Time.Month))
    End Function

    Public Shared Function First_Day_Of_Month(ByVal Date_Time As DateTime) As DateTime
        Return New DateTime(Date_Time.Year, Date_Time.Month, 1)
    End Function

    'Return a date/time suitable for inclusion in a filename
    '(not useful for sorting, or practically anything else)
    Public Overloads Shared Function Timestamp_For_File(ByVal Date_Time As DateTime) As String
        ' Uses '.' and '-' instead of ':' and '/', and a 24-hour clock with milliseconds.
        Return Date_Time.ToString("yyyy.MM.dd-HH.mm.ss.fff")
    End Function

    'Return a date/time suitable for inclusion in a filename
    '(not useful for sorting, or practically anything else)
    Public Overloads Shared Function Timestamp_For_File() As String
        Return Timestamp_For_File(DateTime.Now)
    End Function

    Public Overloads Shared Function Timestamp_For_Log() As String
        Return Timestamp_For_Log(DateTime.Now)
    End Function

    Public Overloads Shared Function Timestamp_For_Log(ByVal date_time As DateTime) As String
        ' Uses a 24-hour clock with millisecond precision.
        Return date_time.ToString("yyyy-MM-dd HH:mm:ss.fff")
    End Function
End Class
