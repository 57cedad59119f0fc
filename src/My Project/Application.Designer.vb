Namespace My

    ' The start: the hidden form frmStart is the main form; its Load starts the add-on.
    Partial Friend Class MyApplication

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.B1_EDI_AddOn.frmStart
        End Sub

    End Class

End Namespace
