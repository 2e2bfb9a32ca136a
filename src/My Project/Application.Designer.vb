Option Strict On
Option Explicit On

Namespace My

    'La aplicación arranca con FormMain como formulario principal.
    Partial Friend Class MyApplication

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()>
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.WInHacha.FormMain
        End Sub
    End Class
End Namespace
