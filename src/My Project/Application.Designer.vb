Namespace My

    Partial Friend Class MyApplication

        <Global.System.Diagnostics.DebuggerStepThrough()>
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.ArchaeologyDig.Form1
        End Sub

    End Class

End Namespace
