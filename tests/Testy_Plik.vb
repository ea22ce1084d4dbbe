Imports Xunit
Imports JK_OPT_iPKO2KB
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.JK_Rejestry
Imports Pozycja = JK_Bibliotekax_4.Module_JK_MT940.JK_MT940_Wyciagi.JK_MT940_Wyciag.JK_MT940_Pozycja_Wyciagu

Public Class Testy_Plik

    <Fact>
    Public Sub Otworz_plik_zamienia_plik_iPKO_w_wyciag()
        Odtworz_Baze()
        ' The second row has an empty amount and is left out, so the button counts two documents
        ' and position 1 is the third row.
        Dim plik = Plik_iPKO(
            """2024-02-05"",""2024-02-05"",""Przelew z rachunku"",""-123.45"",""PLN"",""+1000.00"",""Rachunek odbiorcy: 11 1111-2222"",""Nazwa odbiorcy: Firma"",""Tytuł: FV 1""",
            """2024-02-06"",""2024-02-06"",""Opłata"","""",""PLN"","""",""Opłata""",
            """2024-02-07"",""2024-02-07"",""Przelew na rachunek"",""+1000.00"",""PLN"",""+2000.00"",""Rachunek nadawcy: 33 3333 4444""")
        Using okno As New Form1
            okno.Show()
            Wybierz_Plik(plik)
            okno.Button_Wczytaj.PerformClick()

            Assert.True(okno.Button_Zapisz.Enabled)
            Assert.Equal("Rozpocznij import, liczba dokumentów: 2", okno.Button_Zapisz.Text)
            ' The signed amount becomes a direction and a positive value: -123.45 gives Wyplata
            ' and 123.45.
            Dim pozycje = okno.__Wyciagi.Wyciagi.Single.Pozycje_Wyciagu
            Assert.Equal(Pozycja.Kierunek_Kwoty.Wyplata, pozycje(0).Kierunek)
            Assert.Equal(123.45, pozycje(0).Kwota)
            ' Only the digits of the account after "Rachunek odbiorcy:" are kept, so "11
            ' 1111-2222" becomes "1111112222".
            Assert.Equal("1111112222", pozycje(0).Rachunek_Klienta)
            Assert.Equal({"Rachunek odbiorcy: 11 1111-2222", "Nazwa odbiorcy: Firma", "Tytuł: FV 1"}, pozycje(0).Opisy_Pozycji)
            Assert.Equal(Pozycja.Kierunek_Kwoty.Wplata, pozycje(1).Kierunek)
            Assert.Equal("3333334444", pozycje(1).Rachunek_Klienta)
        End Using
    End Sub

    <Fact>
    Public Sub Tryb_folderu_daje_wyciag_z_kazdego_pliku_a_plik_z_bledem_zglasza()
        Odtworz_Baze()
        ' Form1 ends the remembered folder with "\", so the folder's name ends with one too.
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString & "\")
        IO.Directory.CreateDirectory(folder)
        IO.File.Move(Plik_iPKO("2024-02-05,2024-02-05,Przelew,-1.00,PLN,0,Opis"), IO.Path.Combine(folder, "a.csv"))
        ' b.csv has no Kwota column, so it raises the "Błąd" dialog. Only a.csv and c.csv give
        ' statements, which is the expected count of 2.
        IO.File.WriteAllText(IO.Path.Combine(folder, "b.csv"), "Data,Opis" & vbLf & "2024-02-05,Brak kolumny Kwota")
        IO.File.Move(Plik_iPKO("2024-02-06,2024-02-06,Przelew,+2.00,PLN,0,Opis"), IO.Path.Combine(folder, "c.csv"))
        ' The folder browser is confirmed with OK below, so the folder it returns is the one
        ' stored here.
        Rejestr_Zapisz("Ostatnio użyta ścieżka", folder, False)
        Dim zgloszono = False
        Using okno As New Form1
            okno.Show()
            ' Ticking CheckBox1 makes Wczytaj read every file in a folder rather than a single
            ' file.
            CType(okno.Controls("CheckBox1"), CheckBox).Checked = True
            Gdy_Otwarte(Function(f) f.Text = "Browse For Folder", Sub(f) Kontrolki(f).OfType(Of Button).First(Function(b) b.Text = "OK").PerformClick())
            Gdy_Otwarte(Function(f) f.Text = "Błąd", Sub(f)
                                                         zgloszono = True
                                                         f.Close()
                                                     End Sub)
            okno.Button_Wczytaj.PerformClick()

            Assert.True(zgloszono)
            Assert.Equal(2, okno.__Wyciagi.Wyciagi_Length)
        End Using
    End Sub

    <Fact>
    Public Sub Czytnik_CSV_dzieli_pola_w_cudzyslowach_i_zostawia_wiersze_filtra()
        Dim plik = IO.Path.GetTempFileName()
        ' The header has four names, two of them empty. The third row has five fields, so a fifth
        ' column is added, and unnamed columns are called KolumnaN by their position.
        IO.File.WriteAllLines(plik, {"A,Kwota,,", """x,y"",""1"",""powiedział """"tak"""""",", "b,,c,d,e"})

        ' The filter "not Kwota is null" drops the third row, whose Kwota is empty. This leaves
        ' only the quoted row, where "x,y" stays one field and doubled quotes become one.
        Dim tabela = JK_Wczytaj_Pliki.Wczytaj_plik_CSV(Nothing, "", plik, ","c, "", "not Kwota is null", False, True)

        Assert.Equal({"A", "Kwota", "Kolumna3", "Kolumna4", "Kolumna5"}, tabela.Columns.Cast(Of DataColumn).Select(Function(k) k.ColumnName))
        Dim wiersz = tabela.Rows.Cast(Of DataRow).Single
        Assert.Equal("x,y", wiersz(0))
        Assert.Equal("powiedział ""tak""", wiersz(2))
        Assert.True(IsDBNull(wiersz(3)))
    End Sub

End Class
