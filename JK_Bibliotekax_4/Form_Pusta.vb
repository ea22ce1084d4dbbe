''' <summary>The library's blank form that the program's windows inherit: status strips at the top and bottom.</summary>
Public Class Form_Pusta
    Inherits Form

    Public SS_Gorny As New StatusStrip With {.Dock = DockStyle.Top}
    Public SS_Dolny As New StatusStrip
    Public TSL_Status As New ToolStripStatusLabel
    Public _Form_Opcje As New Control

    Public Sub New()
        SS_Dolny.Items.Add(TSL_Status)
        Controls.AddRange({_Form_Opcje, SS_Gorny, SS_Dolny})
    End Sub

End Class

''' <summary>Asks the user to pick one item of ComboBox1.</summary>
Public Class JK_Form_Wprowadz_Lista
    Inherits Form

    Public Label As New Label With {.Location = New Point(12, 12), .AutoSize = True}
    Public ComboBox1 As New ComboBox With {.Location = New Point(12, 36), .Width = 360}
    Public Button_OK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(216, 70)}
    Public Button_Anuluj As New Button With {.Text = "Anuluj", .DialogResult = DialogResult.Cancel, .Location = New Point(297, 70)}

    Public Sub New()
        ClientSize = New Size(384, 105)
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        AcceptButton = Button_OK
        CancelButton = Button_Anuluj
        Controls.AddRange({Label, ComboBox1, Button_OK, Button_Anuluj})
    End Sub

End Class

''' <summary>The program creates one and calls nothing on it.</summary>
Public Class JK_Progress
End Class
