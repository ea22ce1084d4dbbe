Imports Npgsql
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.JK_Module_Optima
Imports Xunit

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The tests' database, and answers to the program's dialogs.</summary>
Public Module Pomocnik

    ''' <summary>Loads the stand-in database anew and forgets what the library kept of the last test.</summary>
    Public Sub Odtworz_Baze()
        Sql(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "optima.sql")))
        JK_Module_Optima.JK_OPT_Nieokreslony = Nothing
        Module_Form_Status.Form_Status_Opis?.Clear()
    End Sub

    Public Function Sql(polecenie As String) As Object
        Using polaczenie As New NpgsqlConnection(Configuration.ConfigurationManager.ConnectionStrings("Optima").ConnectionString), zapytanie As New NpgsqlCommand(polecenie, polaczenie)
            polaczenie.Open()
            Return zapytanie.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Logs in to the seeded company as JK_CDN_Logowanie_OPT does for the import.</summary>
    Public Sub Zaloguj()
        Assert.True(JK_CDN_Logowanie_OPT("KB", New ComboBox With {.Text = "Firma Demo"}, New CDNBase.ApplicationClass, JK_OPT_Login, False, Nothing, False))
    End Sub

    Public Function Log() As String
        Return Module_Form_Status.Form_Status_Opis.Text
    End Function

    ''' <summary>Once a window that fits opens, acts on it (the program waits in that window's ShowDialog).</summary>
    Public Sub Gdy_Otwarte(warunek As Func(Of Form, Boolean), akcja As Action(Of Form))
        Dim zegar As New Timer With {.Interval = 100}
        AddHandler zegar.Tick,
            Sub()
                Dim okno = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Visible AndAlso warunek(f))
                If okno IsNot Nothing Then
                    zegar.Stop()
                    akcja(okno)
                End If
            End Sub
        zegar.Start()
    End Sub

    ''' <summary>Answers Mono's "Open" file dialog with the path.</summary>
    Public Sub Wybierz_Plik(sciezka As String)
        Gdy_Otwarte(Function(f) f.Text = "Open",
            Sub(f)
                Kontrolki(f).OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = sciezka
                Kontrolki(f).OfType(Of Button).First(Function(b) b.Text = "Open").PerformClick()
            End Sub)
    End Sub

    Public Iterator Function Kontrolki(rodzic As Control) As IEnumerable(Of Control)
        For Each kontrolka As Control In rodzic.Controls
            Yield kontrolka
            For Each potomek In Kontrolki(kontrolka)
                Yield potomek
            Next
        Next
    End Function

    ''' <summary>An iPKO CSV file with the given data rows.</summary>
    Public Function Plik_iPKO(ParamArray wiersze As String()) As String
        Dim sciezka = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString & ".csv")
        IO.File.WriteAllLines(sciezka, {"""Data operacji"",""Data waluty"",""Typ transakcji"",""Kwota"",""Waluta"",""Saldo po transakcji"",""Opis transakcji"""}.Concat(wiersze))
        Return sciezka
    End Function

End Module
