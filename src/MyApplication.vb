Namespace My

    ' The start: Form1 is the main form.
    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = New Global.JK_OPT_iPKO2KB.Form1
        End Sub

    End Class

End Namespace
