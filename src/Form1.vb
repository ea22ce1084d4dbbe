' Imports bank statement rows from CSV files and records them as bank register entries in Optima.
' Wczytaj_PLIK reads either one chosen file or every CSV file in a chosen folder. It builds one
' statement per file and collects them in __Wyciagi. Zapisz_PLIK logs in, passes each collected
' statement to JK_MT940_Zapisz_Wyciag_Do_Optimy, and logs out. Dodaj_Raporty takes one statement
' and, for each position, finds or creates the bank report covering its date, then adds a KP or KW
' record with a counterparty resolved from the account number. Loading must come before saving,
' and Dodaj_Raporty relies on the JK_OPT_Login set up by the login step.
Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports JK_Bibliotekax_4.JK_Module_Optima
Imports JK_Bibliotekax_4.Module_Form_Status
Imports JK_Bibliotekax_4.Module_JK_MT940
Imports JK_Bibliotekax_4.Module_Komunikat
Imports JK_Bibliotekax_4.Module_JK_Tabele
Imports JK_Bibliotekax_4.Module_JK_Licencja
Imports JK_Bibliotekax_4.JK_Wielofirmowosc_Module
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_Bibliotekax_4.JK_Funkcje_Graficzne
Imports OP_KASBOLib

Public Class Form1

    Public GenerujDokumenty_BLAD As Boolean = False
    Public JK_Progres As New JK_Bibliotekax_4.JK_Progress
    ''' <summary>
    ''' True while the form is still loading; Form1_Load sets it to False only after all its setup
    ''' steps are done.
    ''' </summary>
    Public _load As Boolean = True
    ''' <summary>
    ''' Statements collected by Wczytaj_PLIK and read by Zapisz_PLIK; each load replaces it, so
    ''' statements from an earlier selection are not saved again.
    ''' </summary>
    Public __Wyciagi As New JK_Bibliotekax_4.Module_JK_MT940.JK_MT940_Wyciagi

    Public Sub New()

        ' Wywołanie jest wymagane przez projektanta.
        InitializeComponent()
        ' Dodaj dowolną inicjację po wywołaniu elementu składowej InitializeComponent().
        JK_Module1.MyApp_Par_Dodatkowe.AddNew("Symbol okresu obrachunkowego", "2024")

        JK_Dodaj_Handler_MouseEnter_Leave(Me)

        ' These flags are set before Ustal_Connection so that the connection setup sees them.
        _Wspolpraca_Z_Optima = True
        _Sprawdzac_Wersje = False
        Ustal_Connection(Me, True, "KB;KP", True)

        ' End stops the whole application, not just this form, when Tag evaluates to False after
        ' the connection setup.
        If Tag = False Then
            End
        End If

    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        SS_Dolny.Visible = True
        SS_Gorny.Visible = True

        _Czy_Wersja_Demo = _Czy_Wersja_Demo
        _Licencja_WersjaNr = _Licencja_WersjaNr

        ' Stores a value built from the current time and passed twice through JK_Kr under the key
        ' "Parametry2".
        Rejestr_Zapisz("Parametry2", JK_Kr(JK_Kr(Now.ToString & 12345, True, ""), True, ""), False)
        JK_OPT_Wielofirmowosc(Me, False)

        ComboBox_Bazy_Wielofirmowosc.Enabled = False
        My.Application.DoEvents()
        ' Selects the first register option by default, so the combo never starts empty.
        ComboBox_Rejestr.SelectedIndex = 0

        _load = False
        TSL_Status.Visible = True
        TSL_Status.Text = ""

    End Sub

    ''' <summary>
    ''' Fills __Wyciagi from the chosen CSV input, one statement per file, and enables the import
    ''' button once a file has been read without an exception.
    ''' </summary>
    Private Sub Wczytaj_PLIK()

        Button_Zapisz.Text = "Rozpocznij import"
        Button_Zapisz.Enabled = False
        Dim pliki As String() = New String() {}

        ' Reuses the last folder stored under "Ostatnio użyta ścieżka" as the start location of
        ' both dialogs.
        Dim Sciezka_tekst As String = Rejestr_Odczytaj_DopiszJakNieMa("Ostatnio użyta ścieżka", "")
        Sciezka_tekst = IIf(Sciezka_tekst.Trim <> "", JK_LastChar(Sciezka_tekst.Trim, "\"), "")

        If CheckBox1.Checked = False Then
            OpenFileDialog1.InitialDirectory = Sciezka_tekst
            OpenFileDialog1.Filter = "Plik iPKO csv|*.csv|Wszystkie pliki |*.*"
            OpenFileDialog1.DefaultExt = "*.csv"
            OpenFileDialog1.FileName = "*.csv"

            If OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then

                ' Keeps only the folder by removing the file name from the full path, so a file at
                ' C:\dane\x.csv stores C:\dane\.
                Rejestr_Zapisz("Ostatnio użyta ścieżka", OpenFileDialog1.FileName.Replace(OpenFileDialog1.SafeFileName, ""), False)

                pliki = New String() {OpenFileDialog1.FileName}
            End If
        Else
            FolderBrowserDialog1.SelectedPath = Sciezka_tekst
            If FolderBrowserDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
                Rejestr_Zapisz("Ostatnio użyta ścieżka", FolderBrowserDialog1.SelectedPath.Trim, False)
                ' Only the chosen folder itself is searched, not its subfolders; if either dialog
                ' is cancelled, pliki stays empty and nothing is loaded.
                pliki = System.IO.Directory.GetFiles(FolderBrowserDialog1.SelectedPath, "*.csv")
            End If

        End If

        Me.Refresh()

        __Wyciagi = New JK_MT940_Wyciagi

        For Each __plik As String In pliki

            ' In folder mode the button text is not changed per file, because many files are read
            ' in a row.
            If CheckBox1.Checked = False Then
                Button_Zapisz.Text = "Rozpocznij import (" & Mid(__plik, InStrRev(__plik, "\") + 1) & ")"
            End If

            Try

                ' The folder part keeps its trailing backslash and the file name is passed
                ' separately, both split at the last backslash.
                Dim DT_Dokumenty As DataTable = JK_Wczytaj_Pliki.Wczytaj_plik_CSV(Me, Mid(__plik, 1, InStrRev(__plik, "\")), Mid(__plik, InStrRev(__plik, "\") + 1), ","c, "", "not Kwota is null", False, True)
                If DT_Dokumenty.Rows.Count > 0 Then
                    If CheckBox1.Checked = False Then
                        Button_Zapisz.Text = "Rozpocznij import, liczba dokumentów: " & DT_Dokumenty.Rows.Count
                    End If
                    Button_Zapisz.Refresh()
                    Button_Zapisz.Enabled = True
                Else
                    Button_Zapisz.Text = "Rozpocznij import"
                End If

                ' Each file gets its own statement, and no account number is set on it here.
                Dim _Wyciag As New JK_MT940_Wyciagi.JK_MT940_Wyciag
                For Each _R As DataRow In DT_Dokumenty.Rows

                    ' Rows with no amount are skipped, so they add no position.
                    If IsDBNull(_R("Kwota")) Then

                    Else
                        Dim POZ As JK_MT940_Wyciagi.JK_MT940_Wyciag.JK_MT940_Pozycja_Wyciagu = Nothing

                        POZ.Data_Ksiegowania = _R("Data operacji")
                        POZ.Data_Waluty = _R("Data waluty")
                        ' The sign becomes the direction: a leading minus means a payout, anything
                        ' else an inflow.
                        POZ.Kierunek = IIf(Mid(_R("Kwota"), 1, 1) = "-", JK_MT940_Wyciagi.JK_MT940_Wyciag.JK_MT940_Pozycja_Wyciagu.Kierunek_Kwoty.Wyplata, JK_MT940_Wyciagi.JK_MT940_Wyciag.JK_MT940_Pozycja_Wyciagu.Kierunek_Kwoty.Wplata)
                        POZ.Waluta = _R("Waluta")
                        ' The dot is replaced with a comma before CDbl, so the value parses under
                        ' a comma-decimal culture. For example, "-123.45" becomes "-123,45", which
                        ' gives 123.45 after Math.Abs.
                        POZ.Kwota = Math.Abs(CDbl(_R("Kwota").ToString.Replace(".", ",")))
                        POZ.Dodaj_Opis_Pozycji(_R("Opis transakcji") & "")
                        ' The extra checks count all columns, not the position of "Opis
                        ' transakcji". With 8 columns one following column is added to the
                        ' description; with 11 or more, all four are added.
                        If _R.Table.Columns.Count - 1 >= 7 Then
                            POZ.Dodaj_Opis_Pozycji(_R(_R.Table.Columns("Opis transakcji").Ordinal + 1) & "")
                        End If
                        If _R.Table.Columns.Count - 1 >= 8 Then
                            POZ.Dodaj_Opis_Pozycji(_R(_R.Table.Columns("Opis transakcji").Ordinal + 2) & "")
                        End If
                        If _R.Table.Columns.Count - 1 >= 9 Then
                            POZ.Dodaj_Opis_Pozycji(_R(_R.Table.Columns("Opis transakcji").Ordinal + 3) & "")
                        End If
                        If _R.Table.Columns.Count - 1 >= 10 Then
                            POZ.Dodaj_Opis_Pozycji(_R(_R.Table.Columns("Opis transakcji").Ordinal + 4) & "")
                        End If

                        ' Only the first description cell is searched, and the recipient label is
                        ' checked before the sender label. For example, "Rachunek odbiorcy: 12
                        ' 3456-78" is uppercased, the label is removed, and spaces and dashes are
                        ' dropped, leaving "12345678".
                        If InStr((_R("Opis transakcji") & "").ToString.ToUpper, "Rachunek odbiorcy:".ToUpper) > 0 Then
                            POZ.Rachunek_Klienta = (_R("Opis transakcji") & "").ToString.ToUpper.Replace("Rachunek odbiorcy:".ToUpper, "").Replace(" ", "").Replace("-", "").Trim
                        ElseIf InStr((_R("Opis transakcji") & "").ToString.ToUpper, "Rachunek nadawcy:".ToUpper) > 0 Then
                            POZ.Rachunek_Klienta = (_R("Opis transakcji") & "").ToString.ToUpper.Replace("Rachunek nadawcy:".ToUpper, "").Replace(" ", "").Replace("-", "").Trim
                        Else
                            oo()
                        End If

                        _Wyciag.Dodaj_Pozycje_Wyciagu(POZ)
                    End If

                Next
                ' The statement is added only if the whole file was read without an exception; a
                ' failing file shows its message at 157 and the loop moves on to the next file.
                __Wyciagi.DodajWyciag(_Wyciag)
                Button_Zapisz.Enabled = True
            Catch ex As Exception
                JK_Komunikat(, 20, "Błąd", ex.Message)
            End Try
        Next

    End Sub

    Private Sub Button_Wczytaj_Click(sender As System.Object, e As System.EventArgs) Handles Button_Wczytaj.Click
        Button_Zapisz.Text = "Rozpocznij import"
        Wczytaj_PLIK()
    End Sub

    Private Sub Button_Zapisz_Click(sender As System.Object, e As System.EventArgs) Handles Button_Zapisz.Click
        Zapisz_PLIK()
    End Sub

    ''' <summary>
    ''' The form stays disabled for the whole import; logout and re-enabling run even when the login
    ''' fails.
    ''' </summary>
    Private Sub Zapisz_PLIK()

        Me.Enabled = False

        ' Logs in to the company database chosen in ComboBox_Bazy_Wielofirmowosc; the statements
        ' are saved only if this login succeeds.
        If JK_CDN_Logowanie_OPT("KB", ComboBox_Bazy_Wielofirmowosc, New CDNBase.ApplicationClass, JK_OPT_Login, False, Nothing, False) Then

            Form_Status_Dodaj_Opis((IIf(_Czy_Wersja_Demo, "#C", "") & "Liczba wyciągów do przeniesienia: " & __Wyciagi.Wyciagi_Length) & IIf(_Czy_Wersja_Demo, " - wersja DEMO przenosi 1 wyciąg.", ""), False, "", False, False)

            For Each Wyciag As JK_MT940_Wyciagi.JK_MT940_Wyciag In __Wyciagi.Wyciagi
                JK_MT940_Zapisz_Wyciag_Do_Optimy(Me, Wyciag)
            Next

            ' Disabling the button after a save keeps the same statements from being sent twice; a
            ' new load enables it again.
            Button_Zapisz.Enabled = False

        End If

        Wylogowanie(Nothing, False)
        Application.DoEvents()

        Me.Enabled = True

    End Sub

    ''' <summary>
    ''' Writes one statement into Optima; each position goes into a bank report whose date range
    ''' covers its posting date.
    ''' </summary>
    Public Sub Dodaj_Raporty(ByVal pom_Wyciag As JK_MT940_Wyciagi.JK_MT940_Wyciag)

        If pom_Wyciag.Pozycje_Wyciagu_Length > 0 Then

            Form_Status_Dodaj_Opis((IIf(_Czy_Wersja_Demo, "#C", "") & "Liczba pozycji do przeniesienia: " & pom_Wyciag.Pozycje_Wyciagu_Length) & IIf(_Czy_Wersja_Demo, " - wersja DEMO przenosi 1 pozycję.", ""), False, "", False, False)
            Dim poz As Integer = 0
            Dim poz_ile As Integer = pom_Wyciag.Pozycje_Wyciagu_Length

            JK_OPT_Sesja = JK_OPT_Login.CreateSession

            Dim Rejestr_KB As RachunekClass
            Dim _RaportKB As RaportKBClass
            ' When the statement has no account number, the user must pick a register from the
            ' list; cancelling ends the method before the status text at 354 is cleared.
            If (pom_Wyciag.Numer_Rachunku & "").Replace(" ", "").Replace("-", "").Trim = "" Then
                Dim Rachunki = JK_OPT_Sesja.CreateObject("CDN.Rachunki")
                Dim tmp_Rachunek As RachunekClass
                Dim okno As New JK_Form_Wprowadz_Lista
                okno.ComboBox1.DropDownStyle = ComboBoxStyle.DropDownList
                okno.Label.Text = "Wskaż rejestr do którego wykonać import"
                okno.TopMost = True

                For Each tmp_Rachunek In Rachunki
                    ' Only registers whose Typ equals 2 are offered.
                    If tmp_Rachunek.Typ = 2 Then
                        okno.ComboBox1.Items.Add("[" & tmp_Rachunek.Akronim & "] " & tmp_Rachunek.RachunekNr)
                    End If
                Next
                If okno.ComboBox1.Items.Count > 0 Then okno.ComboBox1.SelectedIndex = 0

                If okno.ShowDialog = DialogResult.OK Then
                    pom_Wyciag.Numer_Rachunku = okno.ComboBox1.Text
                    okno.Dispose()
                    ' InStr finds the "] " after the acronym and Mid starts right after it, so
                    ' "[BANK] 12 3456" becomes " 12 3456" and then "123456".
                    pom_Wyciag.Numer_Rachunku = Mid(pom_Wyciag.Numer_Rachunku, InStr(pom_Wyciag.Numer_Rachunku, "] ") + 1).Replace(" ", "").Replace("-", "").Trim
                Else
                    okno.Dispose()
                    JK_Komunikat(, 17, , "||Nie wybrano rejestru, przerywam import wyciągu!")
                    Exit Sub
                End If
            End If

            For Each Pozycja As JK_MT940_Wyciagi.JK_MT940_Wyciag.JK_MT940_Pozycja_Wyciagu In pom_Wyciag.Pozycje_Wyciagu

                poz = poz + 1

                Try

                    Form_Status_Dodaj_Opis("(" & poz & " z " & poz_ile & " ) Generuję pozycję wyciągu (" & (pom_Wyciag.Numer_Rachunku & "").Replace(" ", "").Replace("-", "") & ") kwota: " & Pozycja.Kwota, False, "", False, False)
                    TSL_Status.Text = "(" & poz & " z " & poz_ile & " ) Generuję pozycję dla wyciągu (" & (pom_Wyciag.Numer_Rachunku & "").Replace(" ", "").Replace("-", "") & ")" & vbNewLine & " kwota: " & Pozycja.Kwota
                    My.Application.DoEvents()


                    ' Each position gets a fresh session, so the objects of one position are saved
                    ' apart from the next.
                    JK_OPT_Sesja = JK_OPT_Login.CreateSession

                    ' Both sides are compared without spaces and dashes, and single quotes are
                    ' doubled so the account text cannot break the filter.
                    Rejestr_KB = JK_OPT_Sesja.CreateObject("CDN.Rachunki").Item("replace(replace(BRa_RachunekNr,'-',''),' ','') = '" & pom_Wyciag.Numer_Rachunku.Replace(" ", "").Replace("-", "").Trim.Replace("'", "''") & "'")
                    Dim DefinicjaKP = JK_OPT_Sesja.CreateObject("CDN.DefinicjeDokumentow").Item("DDf_Symbol='KP'")
                    Dim DefinicjaKW = JK_OPT_Sesja.CreateObject("CDN.DefinicjeDokumentow").Item("DDf_Symbol='KW'")

                    Try

                        Dim _select = " BRp_BRaID = " & Rejestr_KB.ID
                        ' Dates are turned into yyyy-MM-dd text so that text comparison orders
                        ' them by date. A report matches when it opens on or before the posting
                        ' date and either closes on or after it or has no closing date.
                        _select = _select & " and ((convert(nvarchar(10), BRp_DataDok , 120) <= '" & Format(Pozycja.Data_Ksiegowania, "yyyy-MM-dd") & "' and convert(nvarchar(10), BRp_DataZam , 120) >= '" & Format(Pozycja.Data_Ksiegowania, "yyyy-MM-dd") & "') "
                        _select = _select & " or  (convert(nvarchar(10), BRp_DataDok , 120) <= '" & Format(Pozycja.Data_Ksiegowania, "yyyy-MM-dd") & "' and BRp_DataZam is null ) )"


                        Dim DT As DataTable = Tabela_Select("*", "cdn.BnkRaporty", _select, "", False, 0)
                        If DT.Rows.Count > 0 Then
                            ' When several reports match, the first row returned is used.
                            _RaportKB = JK_OPT_Sesja.CreateObject("CDN.RaportyKB").Item(" BRp_BRpID = " & DT.Rows(0)("BRp_BRpID"))
                        Else
                            ' A new report opens and closes on the posting date and is saved at
                            ' once, so that records can be attached to it.
                            _RaportKB = JK_OPT_Sesja.CreateObject("CDN.RaportyKB").AddNew
                            _RaportKB.Rachunek = Rejestr_KB
                            _RaportKB.DataOtw = Pozycja.Data_Ksiegowania
                            _RaportKB.NumerObcy = (pom_Wyciag.Numer_Wyciągu & "")
                            _RaportKB.DataZam = Pozycja.Data_Ksiegowania
                            _RaportKB.Zamkniety = 0
                            JK_OPT_Sesja.Save()
                        End If

                    Catch ex As Exception
                        ' If the lookup fails, a new report is created the same way as when none
                        ' is found.
                        _RaportKB = JK_OPT_Sesja.CreateObject("CDN.RaportyKB").AddNew
                        _RaportKB.Rachunek = Rejestr_KB
                        _RaportKB.DataOtw = Pozycja.Data_Ksiegowania
                        _RaportKB.NumerObcy = (pom_Wyciag.Numer_Wyciągu & "")
                        _RaportKB.DataZam = Pozycja.Data_Ksiegowania
                        _RaportKB.Zamkniety = 0
                        JK_OPT_Sesja.Save()
                    End Try

                    Try

                        Dim _Zapis As ZapisKB = _RaportKB.ZapisyKB.AddNew
                        _Zapis.Rachunek = _RaportKB.Rachunek
                        ' Inflows become KP records and payouts KW records.
                        _Zapis.DefinicjaDokumentu = IIf(Pozycja.Kierunek = JK_MT940_Wyciagi.JK_MT940_Wyciag.JK_MT940_Pozycja_Wyciagu.Kierunek_Kwoty.Wplata, DefinicjaKP, DefinicjaKW)
                        _Zapis.DataDok = Pozycja.Data_Ksiegowania

                        Dim Rachunek_Kontr As DataTable = Tabela_Select("SPL_PodmiotID, SPL_RachunekNr0", "CDN.SchematPlatnosci", "  ( SPL_RachunekNr0  = N'" & (Pozycja.Rachunek_Klienta & "").Trim.Replace("'", "''") & "')", "", False, 0)
                        ' The counterparty and the descriptions are set only when an account
                        ' number was found.
                        If (Pozycja.Rachunek_Klienta & "").Trim <> "" Then

                            Try
                                ' If no payment scheme matches, Rows(0) throws and the code falls
                                ' through to the employee lookup.
                                _Zapis.Podmiot = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_kntID = " & Rachunek_Kontr.Rows(0)("SPL_PodmiotID"))
                                _Zapis.RachunekNr = Rachunek_Kontr.Rows(0)("SPL_RachunekNr0")

                            Catch ex As Exception

                                Try
                                    ' The same subject ID is tried as an employment record; the
                                    ' employee's history entry with the end date 2999-12-31
                                    ' becomes the subject.
                                    Dim Prac As DataTable = Tabela_Select("PRE_PraId", "CDN.PracEtaty", "(PRE_PreId = " & Rachunek_Kontr.Rows(0)("SPL_PodmiotID") & ")", "", False, 0)
                                    Dim Pracownik As CDNPrac.Pracownik = JK_OPT_Sesja.CreateObject("CDN.Pracownicy").Item("Pra_PraId = " & Prac.Rows(0)("PRE_PraId"))

                                    Dim Podmiot As Object = Pracownik.Historia.Item("Pre_dataDo = '2999-12-31'")
                                    _Zapis.PodTypZrodla = 3
                                    _Zapis.Podmiot = Podmiot


                                Catch ex2 As Exception
                                    Form_Status_Dodaj_Opis("#PBrak podmiotu z rachunkiem: " & (Pozycja.Rachunek_Klienta & "").Trim & " zostanie użyty kontrahent !NIEOKREŚLONY!", False, "", False, False)
                                    ' When neither lookup works, the record gets the contractor
                                    ' with ID 1, as the status message reports.
                                    _Zapis.Podmiot = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_kntID = 1 ")
                                End Try

                            End Try

                            For Each opis_poz As String In Pozycja.Opisy_Pozycji
                                ' Each description part is appended on its own line.
                                _Zapis.Opis = _Zapis.Opis & opis_poz & vbNewLine
                            Next

                            oo()

                        End If

                        _Zapis.Kierunek = Pozycja.Kierunek
                        ' The amount is always positive here; the direction comes from Kierunek.
                        _Zapis.KwotaKierunkowa = Pozycja.Kwota


                        JK_OPT_Sesja.Save()
                    Catch ex As Exception
                        ' A failed record is only reported, and the loop goes on to the next
                        ' position.
                        If Not IsNothing(ex.InnerException) Then
                            Form_Status_Dodaj_Opis("#CBłąd generowania zapisu! " & vbNewLine & ex.Message & vbNewLine & ex.InnerException.Message, False, "", False, False)
                        Else
                            Form_Status_Dodaj_Opis("#CBłąd generowania zapisu! " & vbNewLine & ex.Message, False, "", False, False)
                        End If
                    End Try

                Catch ex As Exception
                    If Not IsNothing(ex.InnerException) Then
                        Form_Status_Dodaj_Opis("#CBłąd generowania raportu! " & vbNewLine & ex.Message & vbNewLine & ex.InnerException.Message, False, "", False, False)
                    Else
                        Form_Status_Dodaj_Opis("#CBłąd generowania raportu! " & vbNewLine & ex.Message, False, "", False, False)
                    End If
                    ' A failure outside the record step, such as finding the register or report,
                    ' stops the rest of the statement.
                    Exit For
                End Try

                ' The demo version stops after the first position.
                If _Czy_Wersja_Demo Then
                    Exit For
                End If

            Next
            If _Czy_Wersja_Demo Then
                Form_Status_Dodaj_Opis("#CWersja DEMO przenosi 1 pozycję.", False, "", False, False)
            End If

            My.Application.DoEvents()

        End If
        TSL_Status.Visible = True
        TSL_Status.Text = ""
    End Sub


End Class
