Imports Xunit
Imports JK_OPT_iPKO2KB
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.JK_Module_Optima
Imports JK_Bibliotekax_4.JK_Rejestry
Imports Wyciag = JK_Bibliotekax_4.Module_JK_MT940.JK_MT940_Wyciagi.JK_MT940_Wyciag
Imports Pozycja = JK_Bibliotekax_4.Module_JK_MT940.JK_MT940_Wyciagi.JK_MT940_Wyciag.JK_MT940_Pozycja_Wyciagu

''' <summary>
''' Each test rebuilds the database first and checks the result through the rows read back by
''' Zapisy, so the tests do not depend on each other's data.
''' </summary>
Public Class Testy_Import

    ''' <summary>
    ''' Short names for the two directions, passed to Wyciag_Z_Pozycja.
    ''' </summary>
    Private Const Wplata = Pozycja.Kierunek_Kwoty.Wplata
    Private Const Wyplata = Pozycja.Kierunek_Kwoty.Wyplata

    ''' <summary>A statement of the seeded register with one position.</summary>
    Private Shared Function Wyciag_Z_Pozycja(data As String, kierunek As Pozycja.Kierunek_Kwoty, kwota As Double, rachunek_klienta As String, Optional rachunek As String = "12-1020-1026-0000-1502-0123-4567") As Wyciag
        ' Every field is set before the position is handed to the statement on the lines below.
        Dim pozycja As Pozycja = Nothing
        pozycja.Data_Ksiegowania = CDate(data)
        pozycja.Kierunek = kierunek
        pozycja.Kwota = kwota
        pozycja.Rachunek_Klienta = rachunek_klienta
        pozycja.Dodaj_Opis_Pozycji("Opis")
        ' An empty rachunek is passed by the refused-login test so that the register choice list
        ' comes up.
        Dim nowy As New Wyciag With {.Numer_Rachunku = rachunek}
        nowy.Dodaj_Pozycje_Wyciagu(pozycja)
        Return nowy
    End Function

    ''' <summary>Files the statements as Form1's import does: login, each statement, logout.</summary>
    Private Shared Sub Importuj(ParamArray wyciagi As Wyciag())
        ' The form is the owner handed to each save, and Using disposes it only after the logout.
        Using okno As New Form1
            Zaloguj()
            For Each kolejny In wyciagi
                ' All statements are saved in turn within one login session.
                Module_OPT_LogowanieAutomatyczne.JK_MT940_Zapisz_Wyciag_Do_Optimy(okno, kolejny)
            Next
            Wylogowanie(Nothing, False)
        End Using
    End Sub

    ''' <summary>
    ''' Joins every bank entry in BZp_BZpID order, separated by spaces, with each entry as
    ''' symbol:report:date:subject type:subject ID:direction:amount; for example
    ''' "KW:1:2024-02-05:1:1:-1:123.45" is a KW entry in report 1 for subject type 1, ID 1, going
    ''' out, for 123.45. An empty table is expected to read back as "".
    ''' </summary>
    Private Shared Function Zapisy() As String
        Return Sql("SELECT string_agg(concat_ws(':', DDf_Symbol, BZp_BRpID, to_char(BZp_DataDok, 'YYYY-MM-DD'), BZp_PodmiotTyp, BZp_PodmiotID, BZp_Kierunek, BZp_Kwota), ' ' ORDER BY BZp_BZpID) FROM cdn.BnkZapisy JOIN cdn.DokDefinicje ON DDf_DDfID = BZp_DDfID").ToString
    End Function

    <Fact>
    Public Sub Rozpocznij_import_zapisuje_pozycje_wyciagu_w_raporcie_KB()
        Odtworz_Baze()
        ' The first row is an outgoing -123.45, so it becomes a KW entry with direction -1 and
        ' amount 123.45. The second row is the incoming 5.00 that the demo version does not file.
        Dim plik = Plik_iPKO("""2024-02-05"",""2024-02-05"",""Przelew"",""-123.45"",""PLN"",""0"",""Rachunek odbiorcy: 99 9999"",""Tytuł: FV 1""",
                             """2024-02-06"",""2024-02-06"",""Przelew"",""+5.00"",""PLN"",""0"",""Rachunek nadawcy: 99 9999""")
        Using okno As New Form1
            okno.Show()
            Wybierz_Plik(plik)
            okno.Button_Wczytaj.PerformClick()
            ' The list form that opens during the save is confirmed with OK, so the save runs
            ' without user input.
            Gdy_Otwarte(Function(f) TypeOf f Is JK_Form_Wprowadz_Lista, Sub(f) CType(f, JK_Form_Wprowadz_Lista).Button_OK.PerformClick())
            okno.Button_Zapisz.PerformClick()

            ' After the save the form is usable again, and saving cannot be started a second time.
            Assert.True(okno.Enabled)
            Assert.False(okno.Button_Zapisz.Enabled)
        End Using
        ' The demo version files the first position of the statement.
        Assert.Equal("KW:1:2024-02-05:1:1:-1:123.45", Zapisy())
        ' Each description line of the file row ends with CRLF, including the last.
        Assert.Equal("Rachunek odbiorcy: 99 9999" & vbCrLf & "Tytuł: FV 1" & vbCrLf, Sql("SELECT BZp_Opis FROM cdn.BnkZapisy"))
        Assert.Equal("RKB/1/2024 2024-02-05 2024-02-05", Sql("SELECT BRp_NumerPelny || ' ' || to_char(BRp_DataDok, 'YYYY-MM-DD') || ' ' || to_char(BRp_DataZam, 'YYYY-MM-DD') FROM cdn.BnkRaporty"))
        Assert.Contains("Wersja DEMO przenosi 1 pozycję.", Log())
    End Sub

    <Fact>
    Public Sub Raport_jest_znaleziony_utworzony_albo_zamkniety()
        Odtworz_Baze()
        ' The two inserted reports get IDs 1 and 2: report 1 is closed and covers March, and
        ' report 2 is open from April 1 with no closing date.
        Sql("INSERT INTO cdn.BnkRaporty (BRp_BRaID, BRp_DataDok, BRp_DataZam, BRp_Zamkniety) VALUES (1, '2024-03-01', '2024-03-31', 1), (1, '2024-04-01', NULL, 0)")

        Importuj(Wyciag_Z_Pozycja("2024-02-05", Wplata, 1, ""), Wyciag_Z_Pozycja("2024-02-05", Wplata, 2, ""),
                 Wyciag_Z_Pozycja("2024-03-10", Wplata, 3, ""), Wyciag_Z_Pozycja("2024-04-15", Wplata, 4, ""))

        ' Trace: no report covers February 5, so report 3 is created and reused for the 2.00
        ' entry. March 10 falls in the closed report 1, so 3.00 is not filed and is logged. April
        ' 15 falls in the open report 2.
        Assert.Equal("KP:3:2024-02-05:1:1:1:1.00 KP:3:2024-02-05:1:1:1:2.00 KP:2:2024-04-15:1:1:1:4.00", Zapisy())
        Assert.Contains("Raport RKB/1/2024 jest ZAMKNIĘTY!", Log())
    End Sub

    <Fact>
    Public Sub Podmiotem_jest_kontrahent_pracownik_albo_nieokreslony_a_dokumentem_KP_albo_KW()
        Odtworz_Baze()
        ' The account "1111" belongs to subject type 1, ID 2 (ODBIORCA), and "2222" belongs to
        ' worker 1, who has two PracEtaty rows.
        Sql("INSERT INTO cdn.Kontrahenci (Knt_Kod) VALUES ('ODBIORCA'); INSERT INTO cdn.PracKod (Pra_Kod) VALUES ('P1');
             INSERT INTO cdn.PracEtaty (PRE_PraId, PRE_Kod, PRE_DataDo) VALUES (1, 'KOWALSKI', '2020-12-31'), (1, 'KOWALSKI', '2999-12-31');
             INSERT INTO cdn.SchematPlatnosci (SPL_PodmiotID, SPL_PodmiotTyp, SPL_RachunekNr0) VALUES (2, 1, '1111'), (1, 2, '2222')")

        Importuj(Wyciag_Z_Pozycja("2024-02-05", Wplata, 100, "1111"), Wyciag_Z_Pozycja("2024-02-05", Wyplata, 50, "2222"),
                 Wyciag_Z_Pozycja("2024-02-05", Wplata, 10, "9999"))

        ' The 50.00 payment goes to subject type 3 with ID 2, which is the second PracEtaty row,
        ' the one with the later PRE_DataDo. The unknown account "9999" falls back to subject type
        ' 1, ID 1, as in the other tests.
        Assert.Equal("KP:1:2024-02-05:1:2:1:100.00 KW:1:2024-02-05:3:2:-1:50.00 KP:1:2024-02-05:1:1:1:10.00", Zapisy())
        Assert.Contains("Rachunek pracownika KOWALSKI znaleziony.", Log())
    End Sub

    <Fact>
    Public Sub Odmowa_logowania_i_anulowany_wybor_rejestru_nie_zapisuja_niczego()
        Odtworz_Baze()
        ' A wrong password is stored only for this call, and Finally restores the empty one so
        ' that later logins still work.
        Rejestr_Zapisz("Hasło", "złe", False)
        Try
            Assert.False(JK_CDN_Logowanie_OPT("KB", New ComboBox With {.Text = "Firma Demo"}, New CDNBase.ApplicationClass, JK_OPT_Login, False, Nothing, False))
        Finally
            Rejestr_Zapisz("Hasło", "", False)
        End Try
        Assert.Contains("Błąd logowania do Optimy!", Log())

        Dim zgloszono = False
        ' The register list is cancelled, and the message box that follows is recorded and closed
        ' so the test cannot hang.
        Gdy_Otwarte(Function(f) TypeOf f Is JK_Form_Wprowadz_Lista, Sub(f) CType(f, JK_Form_Wprowadz_Lista).Button_Anuluj.PerformClick())
        Gdy_Otwarte(Function(f) f.GetType.Name = "MessageBoxForm",
            Sub(f)
                zgloszono = True
                f.Close()
            End Sub)
        Importuj(Wyciag_Z_Pozycja("2024-02-05", Wplata, 1, "", ""))

        Assert.True(zgloszono)
        Assert.Equal("", Zapisy())
    End Sub

    <Fact>
    Public Sub Starsza_forma_Dodaj_Raporty_zapisuje_pozycje()
        Odtworz_Baze()
        ' The older Dodaj_Raporty path must file an outgoing 7.00 for an unknown account just as
        ' the import does.
        Using okno As New Form1
            Zaloguj()
            okno.Dodaj_Raporty(Wyciag_Z_Pozycja("2024-02-05", Wyplata, 7, "9999"))
        End Using
        Assert.Equal("KW:1:2024-02-05:1:1:-1:7.00", Zapisy())
    End Sub

End Class
