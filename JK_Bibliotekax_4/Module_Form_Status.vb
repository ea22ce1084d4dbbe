Public Module Module_Form_Status

    ''' <summary>The status window and its log.</summary>
    Public Form_Status As Form
    Public Form_Status_Opis As RichTextBox

    ''' <summary>
    ''' Adds the text as a line to the status window, showing the window when hidden. A leading #C,
    ''' #Z, #P or #N colours the line red, green, orange or blue and is not shown; "|" breaks the line.
    ''' </summary>
    Public Sub Form_Status_Dodaj_Opis(_Opis As String, _Opcja As Boolean, _Opcja2 As String, _Opcja3 As Boolean, _Opcja4 As Boolean)
        If Form_Status Is Nothing OrElse Form_Status.IsDisposed Then
            Form_Status_Opis = New RichTextBox With {.Dock = DockStyle.Fill, .ReadOnly = True}
            Form_Status = New Form With {.Text = "Status", .Size = New Size(600, 400)}
            Form_Status.Controls.Add(Form_Status_Opis)
        End If
        If Not Form_Status.Visible Then Form_Status.Show()

        Dim kolor = Color.Black
        Select Case Left(_Opis, 2)
            Case "#C" : kolor = Color.Red
            Case "#Z" : kolor = Color.Green
            Case "#P" : kolor = Color.Orange
            Case "#N" : kolor = Color.Blue
        End Select
        If kolor <> Color.Black Then _Opis = Mid(_Opis, 3)
        Form_Status_Opis.SelectionStart = Form_Status_Opis.TextLength
        Form_Status_Opis.SelectionColor = kolor
        Form_Status_Opis.SelectedText = _Opis.Replace("|", vbNewLine) & vbNewLine
    End Sub

End Module
