''' <summary>
''' Records at compile time whether the Mono conditional-compilation symbol was defined.
''' </summary>
Public Class ThisAssembly
#If Mono Then
    Public Const Mono_Compiled As Boolean = True
#Else
    Public Const Mono_Compiled As Boolean = False
#End If
End Class
