Namespace My
    Partial Friend Class MyApplication
        ''' <summary>
        ''' The update window is the main form: closing it ends the program.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerStepThroughAttribute()>
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.Zenvitor.AutoUpdater
        End Sub
    End Class
End Namespace
