Namespace My

    'Starts the program with its form, as the project's application settings name it.
    Partial Friend Class MyApplication

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.GenerateFNISforModders.GenerateFNISModders
        End Sub
    End Class

End Namespace
