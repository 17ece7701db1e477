Imports System.Threading

''' <summary>
''' A version of Random which automatically provides a seed and logs the seed value.
''' </summary>
Friend Class AutoSeedRandom
    Inherits System.Random

    Private Shared Log As New Logger

    Public Sub New()
        MyBase.New(GenSeed())
    End Sub

    Public Shared Function GenSeed() As Integer
        Dim Seed As Long
        ' create a pretty-well unique seed
        Seed = 100000L * Thread.CurrentThread.GetHashCode()
        Seed += Environment.TickCount ' some old-school voodoo
        Seed = Seed And DateTime.Now.Ticks
        Log.Debug("Random number seed={}", Seed)
        ' Masking with &H7FFFFFFF keeps the low 31 bits, so the seed is never negative.
        Return CInt(Seed And &H7FFFFFFFL)
    End Function

    ''' <summary>
    ''' A random byte, 0 to 255.
    ''' </summary>
    Public Function NextByte() As Byte
        Return CByte(Me.Next(0, 256))
    End Function

End Class
