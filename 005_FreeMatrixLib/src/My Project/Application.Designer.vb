Option Strict Off
Option Explicit On

Namespace My
    ' The SDK build does not read Application.myapp, so the main form is set here.
    Partial Friend Class MyApplication
        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.Free.MatrixLib.mnFrm.DefInstance
        End Sub
    End Class
End Namespace
