Imports System.Configuration
Imports Npgsql

Public Module Module_JK_Tabele

    ''' <summary>The connection to Optima's database, set by Ustal_Connection.</summary>
    Public JK_Polaczenie As String

    ''' <summary>
    ''' Opens the connection to Optima's database from the setting "Optima" and sets the form's Tag
    ''' to True; when it fails it tells the user why and sets Tag to False.
    ''' </summary>
    Public Sub Ustal_Connection(_Form As Form, _Opcja As Boolean, _Moduly As String, _Opcja2 As Boolean)
        Try
            JK_Polaczenie = ConfigurationManager.ConnectionStrings("Optima").ConnectionString
            Using polaczenie As New NpgsqlConnection(JK_Polaczenie)
                polaczenie.Open()
            End Using
            _Form.Tag = True
        Catch ex As Exception
            JK_Komunikat(, 16, "Błąd połączenia", "Nie mogę połączyć się z bazą danych Optimy:||" & ex.Message)
            _Form.Tag = False
        End Try
    End Sub

    ''' <summary>SELECT _Kolumny FROM _Tabela WHERE _Warunek [ORDER BY _Sortowanie] on Optima's database.</summary>
    Public Function Tabela_Select(_Kolumny As String, _Tabela As String, _Warunek As String, _Sortowanie As String, _Opcja As Boolean, _Opcja2 As Integer) As DataTable
        Dim wynik As New DataTable
        Using adapter As New NpgsqlDataAdapter("SELECT " & _Kolumny & " FROM " & _Tabela & " WHERE " & _Warunek & If(_Sortowanie = "", "", " ORDER BY " & _Sortowanie), JK_Polaczenie)
            adapter.Fill(wynik)
        End Using
        Return wynik
    End Function

End Module

Public Module JK_Wielofirmowosc_Module

    ''' <summary>
    ''' Fills the form's ComboBox_Bazy_Wielofirmowosc with the companies of cdn.Bazy and selects the
    ''' one whose database the program is connected to.
    ''' </summary>
    Public Sub JK_OPT_Wielofirmowosc(_Form As Form, _Opcja As Boolean)
        Dim lista As ComboBox = _Form.Controls.Find("ComboBox_Bazy_Wielofirmowosc", True)(0)
        Dim baza = New NpgsqlConnectionStringBuilder(JK_Polaczenie).Database
        lista.Items.Clear()
        For Each firma As DataRow In Tabela_Select("Baz_Nazwa, Baz_NazwaBazy", "cdn.Bazy", "true", "Baz_Nazwa", False, 0).Rows
            lista.Items.Add(firma("Baz_Nazwa"))
            If firma("Baz_NazwaBazy") = baza Then lista.SelectedIndex = lista.Items.Count - 1
        Next
    End Sub

End Module

Public Module JK_Wczytaj_Pliki

    ''' <summary>
    ''' Reads the CSV file _Folder &amp; _Plik into a table whose columns the first line names (unnamed
    ''' ones get "KolumnaN"); a double-quoted field may hold the separator and doubled quotes, an empty
    ''' field is DBNull. The table keeps the rows that the filter expression _Filtr selects.
    ''' </summary>
    Public Function Wczytaj_plik_CSV(_Form As Form, _Folder As String, _Plik As String, _Separator As Char, _Opcja As String, _Filtr As String, _Opcja2 As Boolean, _Opcja3 As Boolean) As DataTable
        Dim tekst = IO.File.ReadAllText(_Folder & _Plik, Text.Encoding.Default)
        Dim wiersze As New List(Of List(Of String))
        Dim pola As New List(Of String)
        Dim pole As New Text.StringBuilder
        Dim w_cudzyslowie = False
        For i = 0 To tekst.Length - 1
            Dim znak = tekst(i)
            If w_cudzyslowie Then
                If znak <> """"c Then
                    pole.Append(znak)
                ElseIf i + 1 < tekst.Length AndAlso tekst(i + 1) = """"c Then
                    pole.Append(znak)
                    i += 1
                Else
                    w_cudzyslowie = False
                End If
            ElseIf znak = """"c Then
                w_cudzyslowie = True
            ElseIf znak = _Separator OrElse znak = vbLf Then
                pola.Add(pole.ToString)
                pole.Clear()
                If znak = vbLf Then
                    wiersze.Add(pola)
                    pola = New List(Of String)
                End If
            ElseIf znak <> vbCr Then
                pole.Append(znak)
            End If
        Next
        If pole.Length > 0 OrElse pola.Count > 0 Then
            pola.Add(pole.ToString)
            wiersze.Add(pola)
        End If

        Dim tabela As New DataTable
        For Each pola_wiersza In wiersze
            Do While tabela.Columns.Count < pola_wiersza.Count
                Dim nazwa = If(wiersze(0).Count > tabela.Columns.Count, wiersze(0)(tabela.Columns.Count).Trim, "")
                If nazwa = "" OrElse tabela.Columns.Contains(nazwa) Then nazwa = "Kolumna" & (tabela.Columns.Count + 1)
                tabela.Columns.Add(nazwa)
            Loop
            If pola_wiersza IsNot wiersze(0) Then tabela.Rows.Add(pola_wiersza.Select(Function(p) If(p = "", DBNull.Value, CObj(p))).ToArray)
        Next
        If _Filtr = "" Then Return tabela

        ' Rows that the filter leaves out are removed, so the rest keep the file's order.
        For Each wiersz In tabela.Rows.Cast(Of DataRow).Except(tabela.Select(_Filtr)).ToList()
            tabela.Rows.Remove(wiersz)
        Next
        Return tabela
    End Function

End Module
