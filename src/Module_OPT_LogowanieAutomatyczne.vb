' Writes parsed MT940 statement entries into cash/bank reports through the CDN COM objects, and
' supplies counterparties for such records. JK_MT940_Zapisz_Wyciag_Do_Optimy first makes sure the
' statement has an account number, asking the user to pick one if it is missing. For each entry it
' then finds or opens a report covering the booking date and adds a KP or KW record. The record's
' subject is found through the payer's account number in the payment schemes. JK_OPT_Dodaj_KNT
' creates and saves a new counterparty from a NIP, a name and an address, falling back to
' JK_OPT_Uzyj_KNT_Nieokreslony. That function reuses one cached placeholder counterparty kept in
' JK_Module_Optima. The shared JK_OPT_Sesja is replaced with a fresh session before each entry is
' written.
Option Strict Off
Option Explicit On

Imports JK_Bibliotekax_4

Public Module Module_OPT_LogowanieAutomatyczne

    Public _Acc_OObId As Integer = -1
    ''' <summary>
    ''' Returns the shared !NIEOKREŚLONY! counterparty. It is looked up only on the first call,
    ''' while JK_OPT_Nieokreslony is still Nothing; every later call gets the same cached object.
    ''' Each call overwrites that object's NIP, name and address, so a caller that holds it sees
    ''' only the latest caller's data. The function itself never saves, so the changes stay on the
    ''' in-memory object.
    ''' </summary>
    Public Function JK_OPT_Uzyj_KNT_Nieokreslony(ByVal _czy_Dodatkowe As Boolean, ByVal _Dodatkowe As String, ByVal _NIP As String, ByVal _Nazwa As String, ByVal _KodPocztowy As String, ByVal _Miasto As String, ByVal _Ulica As String) As Object
        If IsNothing(JK_Module_Optima.JK_OPT_Nieokreslony) = True Then
            Dim _Sesja = JK_Module_Optima.JK_OPT_Login.CreateSession
            Dim _Knt = _Sesja.CreateObject("CDN.Kontrahenci")
            JK_Module_Optima.JK_OPT_Nieokreslony = _Knt.Item("Knt_Kod='!NIEOKREŚLONY!'")
        End If
        Dim KNT As Object

        KNT = JK_Module_Optima.JK_OPT_Nieokreslony
        ' Spaces and dashes are stripped, so "123-456 78 90" becomes "1234567890".
        KNT.NipE = _NIP.Replace(" ", "").Replace("-", "").Trim
        ' The trimmed name is split into three 50-character parts. Mid returns "" when it starts
        ' past the end, so a 70-character name gives Nazwa1 = characters 1–50, Nazwa2 = 51–70 and
        ' an empty Nazwa3. Characters past 150 are dropped.
        KNT.Nazwa1 = Mid(_Nazwa.Trim, 1, 50)
        KNT.Nazwa2 = Mid(_Nazwa.Trim, 51, 50)
        KNT.Nazwa3 = Mid(_Nazwa.Trim, 101, 50)
        ' The address part not given is cleared, so no earlier entry's address stays beside it.
        If _czy_Dodatkowe = True Then
            KNT.Adres.Dodatkowe = _Dodatkowe.Trim
            KNT.Adres.Ulica = ""
            KNT.Adres.KodPocztowyZKreska = ""
            KNT.Adres.Miasto = ""
        Else
            KNT.Adres.Dodatkowe = ""
            KNT.Adres.Ulica = _Ulica.Trim
            KNT.Adres.KodPocztowyZKreska = _KodPocztowy.Trim
            KNT.Adres.Miasto = _Miasto.Trim
        End If

        Return KNT
    End Function
    ''' <summary>
    ''' Returns either a newly saved counterparty, reloaded by its code, or the shared placeholder.
    ''' The placeholder is used when _czy_Nieokreslony is set, when the NIP is empty after
    ''' stripping, when SprawdzNIP returns 0, or when any step inside the Try throws, including the
    ''' save.
    ''' </summary>
    Public Function JK_OPT_Dodaj_KNT(ByVal _czy_Nieokreslony As Boolean, ByVal _czy_Dodatkowe As Boolean, ByVal _Dodatkowe As String, ByVal _NIP As String, ByVal _Nazwa As String, ByVal _KodPocztowy As String, ByVal _Miasto As String, ByVal _Ulica As String) As Object


        Dim KNT As Object

        If _czy_Nieokreslony = True Then
            Module_Form_Status.Form_Status_Dodaj_Opis("#PUżyję kontrahenta: !NIEOKREŚLONY!", False, "", False, False)
            KNT = JK_OPT_Uzyj_KNT_Nieokreslony(_czy_Dodatkowe, _Dodatkowe, _NIP, _Nazwa, _KodPocztowy, _Miasto, _Ulica)

        Else
            ' Same stripping as in JK_OPT_Uzyj_KNT_Nieokreslony. A NIP made only of spaces and
            ' dashes becomes "" and goes to the no-NIP branch.
            Dim ___NIP As String = _NIP.Replace(" ", "").Replace("-", "").Trim
            If ___NIP <> "" Then
                Try
                    Dim _Sesja = JK_Module_Optima.JK_OPT_Login.CreateSession
                    Dim _Knt = _Sesja.CreateObject("CDN.Kontrahenci")

                    KNT = _Knt.addNew

                    Dim TestNIP As Object
                    ' SprawdzNIP is called on the fresh record's NumerNIP object with the stripped
                    ' NIP. A result of 0 is the only value that sends the entry to the
                    ' placeholder.
                    TestNIP = KNT.NumerNIP.SprawdzNIP("", ___NIP)
                    If TestNIP = 0 Then
                        Module_Form_Status.Form_Status_Dodaj_Opis("#PBłędny NIP: " & ___NIP & " !|Akronimem kontrahenta będzie: !NIEOKREŚLONY!", False, "", False, False)
                        ___NIP = ""
                        KNT = JK_OPT_Uzyj_KNT_Nieokreslony(_czy_Dodatkowe, _Dodatkowe, _NIP, _Nazwa, _KodPocztowy, _Miasto, _Ulica)
                        ' Jumps out of the Try to the label after it, skipping the field setup and
                        ' the save. The object made by addNew is then left unsaved.
                        GoTo Dalej_Pomin
                    End If

                    ' The stripped NIP becomes the counterparty code, and the reload below finds
                    ' the saved record by that code.
                    KNT.Akronim = ___NIP
                    KNT.NipE = ___NIP
                    KNT.Finalny = 0
                    KNT.Nazwa1 = Mid(_Nazwa.Trim, 1, 50)
                    KNT.Nazwa2 = Mid(_Nazwa.Trim, 51, 50)
                    KNT.Nazwa3 = Mid(_Nazwa.Trim, 101, 50)
                    ' Only the chosen address part is filled. This is a new record, so unlike the
                    ' placeholder there is no earlier address to clear.
                    If _czy_Dodatkowe = True Then
                        KNT.Adres.Dodatkowe = _Dodatkowe.Trim
                    Else
                        KNT.Adres.Ulica = _Ulica.Trim
                        KNT.Adres.KodPocztowyZKreska = _KodPocztowy.Trim
                        KNT.Adres.Miasto = _Miasto.Trim
                    End If
                    ' If the save fails, control goes to the Catch and the placeholder is returned
                    ' instead.
                    _Sesja.Save()

                    Module_Form_Status.Form_Status_Dodaj_Opis("#PDodano kontrahenta: " & _Nazwa.Trim & " , NIP: " & ___NIP, False, "", False, False)
                    ' Reloads the saved counterparty from a fresh collection by its code. Single
                    ' quotes are doubled for the SQL literal, so a code O'K is searched as 'O''K'.
                    KNT = _Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='" & Replace(KNT.Akronim, "'", "''") & "'")

                Catch ex As Exception
                    Module_Form_Status.Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta: " & _Nazwa.Trim & " , NIP: " & ___NIP & "|Użyję kontrahenta: " & "!NIEOKREŚLONY!", False, "", False, False)
                    KNT = JK_OPT_Uzyj_KNT_Nieokreslony(_czy_Dodatkowe, _Dodatkowe, _NIP, _Nazwa, _KodPocztowy, _Miasto, _Ulica)

                End Try

' Reached both through the GoTo and when the Try block completes normally.
Dalej_Pomin:
            Else
                Module_Form_Status.Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta (brak NIP-u): " & _Nazwa.Trim & "|Użyję kontrahenta: !NIEOKREŚLONY!", False, "", False, False)
                KNT = JK_OPT_Uzyj_KNT_Nieokreslony(_czy_Dodatkowe, _Dodatkowe, _NIP, _Nazwa, _KodPocztowy, _Miasto, _Ulica)
            End If

        End If

        Return KNT

    End Function
    ''' <summary>
    ''' Imports every entry of the statement, or only the first one in the demo version. A failure
    ''' in the report step or the record step is logged, and that entry is skipped. A failure
    ''' anywhere else in the loop is logged, and the import stops; entries saved before it stay
    ''' saved.
    ''' </summary>
    Public Sub JK_MT940_Zapisz_Wyciag_Do_Optimy(_Form As Form_Pusta, pom_Wyciag As Module_JK_MT940.JK_MT940_Wyciagi.JK_MT940_Wyciag)

        ' An empty statement skips all work, but the status label is still reset at the end.
        If pom_Wyciag.Pozycje_Wyciagu_Length > 0 Then 'mam jakieś pozycje które można wprowadzić

            Module_Form_Status.Form_Status_Dodaj_Opis(IIf(JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo = True, "#C", "") & "Liczba pozycji do przeniesienia: " & pom_Wyciag.Pozycje_Wyciagu_Length() & IIf(JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo = True, " - wersja DEMO przenosi 1 pozycję.", ""), False, "", False, False)
            Dim licznik_pozycji As Integer = 0
            Dim ilosc_pozycji As Integer = pom_Wyciag.Pozycje_Wyciagu_Length()

            JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Sesja = JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Login.CreateSession

            ' If(…, "") treats a Nothing account number like an empty one, so both cases open the
            ' register picker.
            If If(pom_Wyciag.Numer_Rachunku, "").Replace(" ", "").Replace("-", "").Trim = "" Then
                Dim _Rachunki As Object
                Dim _rachunek_Form_Wprowadz_Lista As JK_Bibliotekax_4.JK_Form_Wprowadz_Lista

                _Rachunki = JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Sesja.CreateObject("CDN.Rachunki")

                _rachunek_Form_Wprowadz_Lista = New JK_Bibliotekax_4.JK_Form_Wprowadz_Lista

                _rachunek_Form_Wprowadz_Lista.ComboBox1.DropDownStyle = ComboBoxStyle.DropDownList

                _rachunek_Form_Wprowadz_Lista.Label.Text = "Wskaż rejestr do którego wykonać import"
                _rachunek_Form_Wprowadz_Lista.TopMost = True
                For Each _Rachunek In _Rachunki
                    If _Rachunek.Typ = 2 Then
                        ' Items take the form "[acronym] number". The code after the dialog strips
                        ' the bracketed part back off.
                        _rachunek_Form_Wprowadz_Lista.ComboBox1.Items.Add("[" & _Rachunek.Akronim & "] " & _Rachunek.RachunekNr)
                    End If
                Next
                ' The first register is preselected when there is one. With an empty list, the
                ' combo text stays empty.
                If _rachunek_Form_Wprowadz_Lista.ComboBox1.Items.Count > 0 Then _rachunek_Form_Wprowadz_Lista.ComboBox1.SelectedIndex = 0
                If _rachunek_Form_Wprowadz_Lista.ShowDialog() = Windows.Forms.DialogResult.OK Then
                    pom_Wyciag.Numer_Rachunku = _rachunek_Form_Wprowadz_Lista.ComboBox1.Text
                    _rachunek_Form_Wprowadz_Lista.Dispose()
                    ' Keeps the text after "] ", then removes spaces and dashes. For "[BANK1] 12
                    ' 3456-78", "] " is found at position 7, so Mid starts at 8 and the result is
                    ' "12345678". Without "] ", InStr gives 0 and the whole text is kept.
                    pom_Wyciag.Numer_Rachunku = Mid(pom_Wyciag.Numer_Rachunku, InStr(pom_Wyciag.Numer_Rachunku, "] ") + 1).Replace(" ", "").Replace("-", "").Trim
                Else
                    _rachunek_Form_Wprowadz_Lista.Dispose()
                    ' Cancelling ends the import before any entry is written. This return also
                    ' skips the status-label reset at the end.
                    Module_Komunikat.JK_Komunikat(, 17, , "||Nie wybrano rejestru, przerywam import wyciągu!")

                    Exit Sub
                End If
            End If

            For Each pozycja_wyciagu As Module_JK_MT940.JK_MT940_Wyciagi.JK_MT940_Wyciag.JK_MT940_Pozycja_Wyciagu In pom_Wyciag.Pozycje_Wyciagu
                licznik_pozycji += 1
                Try
                    Module_Form_Status.Form_Status_Dodaj_Opis("(" & licznik_pozycji & " z " & ilosc_pozycji & " ) Generuję pozycję wyciągu (" & If(pom_Wyciag.Numer_Rachunku, "").Replace(" ", "").Replace("-", "") & ") data: " & Format(pozycja_wyciagu.Data_Ksiegowania, "yyyy-MM-dd") & " kwota: " & pozycja_wyciagu.Kwota, False, "", False, False)

                    _Form.TSL_Status.Text = "(" & licznik_pozycji & " z " & ilosc_pozycji & " ) Generuję pozycję dla wyciągu (" & If(pom_Wyciag.Numer_Rachunku, "").Replace(" ", "").Replace("-", "") & ")" & vbCrLf & " data: " & Format(pozycja_wyciagu.Data_Ksiegowania, "yyyy-MM-dd") & " kwota: " & pozycja_wyciagu.Kwota
                    Application.DoEvents()

                    ' Each entry gets a new session, which replaces the shared JK_OPT_Sesja. The
                    ' report, the record and their saves for that entry all go through it.
                    JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Sesja = JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Login.CreateSession

                    Dim _Raport As OP_KASBOLib.RaportKBClass
                    Dim _Rachunek As OP_KASBOLib.RachunekClass
                    ' Spaces and dashes are stripped on both sides of the comparison, so a stored
                    ' "12-34 56" matches the statement's "123456". An error here is outside the
                    ' inner Try blocks and ends the whole loop.
                    _Rachunek = JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Sesja.CreateObject("CDN.Rachunki").Item("replace(replace(BRa_RachunekNr,'-',''),' ','') = '" & pom_Wyciag.Numer_Rachunku.Replace(" ", "").Replace("-", "").Trim.Replace("'", "''") & "'")
                    JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#ZOdszukałem rejestr Kasowo/Bankowy.", False, "", False, False)


                    Dim _OK_Do_Raportu As Boolean = True
                    Try

                        ' Selects reports for this account whose period covers the booking date.
                        ' That is either DataDok ≤ date ≤ DataZam, or DataDok ≤ date with no
                        ' closing date. The dates are compared as yyyy-MM-dd text, produced by
                        ' style 120 cut to 10 characters, and such text sorts in date order.
                        Dim _select As String = "  BRp_BRaID = " & _Rachunek.ID
                        _select = _select & " and ((convert(nvarchar(10), BRp_DataDok , 120) <= '" & Format(pozycja_wyciagu.Data_Ksiegowania, "yyyy-MM-dd") & "' and convert(nvarchar(10), BRp_DataZam , 120) >= '" & Format(pozycja_wyciagu.Data_Ksiegowania, "yyyy-MM-dd") & "') "
                        _select = _select & " or  (convert(nvarchar(10), BRp_DataDok , 120) <= '" & Format(pozycja_wyciagu.Data_Ksiegowania, "yyyy-MM-dd") & "' and BRp_DataZam is null ) )"

                        Dim Istniejace_Raporty As DataTable = JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Select("*", "cdn.BnkRaporty", _select, "", False, 0)

                        ' When several reports match, only the first row returned is used.
                        If Istniejace_Raporty.Rows.Count > 0 Then

                            ' A closed report is not written to. The entry is logged and skipped,
                            ' and the flag stops the record step.
                            If Istniejace_Raporty.Rows(0).Item("BRp_Zamkniety") = 0 Then
                                _Raport = JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Sesja.CreateObject("CDN.RaportyKB").Item(" BRp_BRpID = " & Istniejace_Raporty.Rows(0).Item("BRp_BRpID"))
                            Else
                                JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CRaport " & Istniejace_Raporty.Rows(0).Item("BRp_NumerPelny") & " jest ZAMKNIĘTY! Przerywam import do tego raportu!", False, "", False, False)
                                _OK_Do_Raportu = False
                            End If


                        Else
                            ' The new report both opens and closes on the booking date. Later
                            ' entries with the same date then match it through the query above.
                            _Raport = JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Sesja.CreateObject("CDN.RaportyKB").AddNew
                            _Raport.Rachunek = _Rachunek
                            _Raport.DataOtw = pozycja_wyciagu.Data_Ksiegowania

                            _Raport.NumerObcy = If(pom_Wyciag.Numer_Wyciągu, "")

                            _Raport.DataZam = pozycja_wyciagu.Data_Ksiegowania
                            _Raport.Zamkniety = 0
                            ' Saved at once, before any record is added. The next entry's
                            ' Tabela_Select query reads the database and can therefore find this
                            ' report.
                            JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Sesja.Save()

                            JK_Bibliotekax_4.JK_Reduktor_Pamieci.JK_Redukuj_Pamiec()
                            JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#ZDodałem nowy raport (" & _Raport.NumerPelny & ")- data otwarcia / zamknięcia: " & Format(pozycja_wyciagu.Data_Ksiegowania, "yyyy-MM-dd"), False, "", False, False)

                        End If
                    Catch ex As Exception
                        ' Any failure while finding or creating the report skips only this entry's
                        ' record.
                        _OK_Do_Raportu = False
                        If IsNothing(ex.InnerException) = False Then
                            JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CBłąd generowania raportu! " & vbCrLf & ex.Message & vbCrLf & ex.InnerException.Message, False, "", False, False)
                        Else
                            JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CBłąd generowania raportu! " & vbCrLf & ex.Message, False, "", False, False)
                        End If

                    End Try

                    If _OK_Do_Raportu = True Then


                        Try
                            Dim pom_Definicja_Dokumentu_PLUS As Object
                            Dim pom_Definicja_Dokumentu_Minus As Object

                            ' Both definitions are fetched for every entry. The direction test
                            ' below picks one of them.
                            pom_Definicja_Dokumentu_PLUS = JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Sesja.CreateObject("CDN.DefinicjeDokumentow").Item("DDf_Symbol='KP'")
                            pom_Definicja_Dokumentu_Minus = JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Sesja.CreateObject("CDN.DefinicjeDokumentow").Item("DDf_Symbol='KW'")



                            Dim pom_Zapis_KB As OP_KASBOLib.ZapisKB
                            pom_Zapis_KB = _Raport.ZapisyKB.AddNew

                            pom_Zapis_KB.Rachunek = _Raport.Rachunek
                            ' A receipt takes the KP definition; every other direction takes KW.
                            pom_Zapis_KB.DefinicjaDokumentu = IIf(pozycja_wyciagu.Kierunek = Module_JK_MT940.JK_MT940_Wyciagi.JK_MT940_Wyciag.JK_MT940_Pozycja_Wyciagu.Kierunek_Kwoty.Wplata, pom_Definicja_Dokumentu_PLUS, pom_Definicja_Dokumentu_Minus)
                            pom_Zapis_KB.DataDok = Format(pozycja_wyciagu.Data_Ksiegowania, "yyyy-MM-dd")


                            JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("Data dokumentu: " & Format(pozycja_wyciagu.Data_Ksiegowania, "yyyy-MM-dd"), False, "", False, False)


                            ' The payer's account is compared exactly, with only a trim and quote
                            ' doubling. Spaces or dashes that differ from the stored
                            ' SPL_RachunekNr0 therefore give no match.
                            Dim Istniejace_Schematy As DataTable = JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Select("SPL_PodmiotID, SPL_PodmiotTyp, SPL_RachunekNr0", "CDN.SchematPlatnosci", "  ( SPL_RachunekNr0  = N'" & If(pozycja_wyciagu.Rachunek_Klienta, "").Trim.Replace("'", "''") & "')", "", False, 0)


                            If Istniejace_Schematy.Rows.Count > 0 Then
                                ' An empty payer account can still match schemes with an empty
                                ' number. This check sends that case to the placeholder.
                                If If(pozycja_wyciagu.Rachunek_Klienta, "").Trim <> "" Then
                                    JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#NSzukam rachunku (" & Istniejace_Schematy.Rows(0).Item("SPL_PodmiotTyp") & ") " & IIf(Istniejace_Schematy.Rows(0).Item("SPL_PodmiotTyp") = 1, "kontrahenta", "pracownika") & ":" & pozycja_wyciagu.Rachunek_Klienta, False, "", False, False)
                                    Try
                                        ' SPL_PodmiotTyp 1 is treated as a counterparty; any other
                                        ' value is handled as an employee.
                                        If Istniejace_Schematy.Rows(0).Item("SPL_PodmiotTyp") = 1 Then
                                            pom_Zapis_KB.Podmiot = JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_kntID = " & Istniejace_Schematy.Rows(0).Item("SPL_PodmiotID"))
                                            JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#ZRachunek kontrahenta " & pom_Zapis_KB.Podmiot.Akronim & " znaleziony.", False, "", False, False)
                                        Else
                                            Dim Pracownik_ID As DataTable
                                            Dim Pracownik As Object
                                            Dim Pracownik_Stawka As Object

                                            ' For an employee, SPL_PodmiotID is matched to
                                            ' PRE_PreId to get the PRE_PraId. If no row comes
                                            ' back, Rows(0) throws, and the Catch falls back to
                                            ' the placeholder.
                                            Pracownik_ID = JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Select("PRE_PraId", "CDN.PracEtaty", "(PRE_PreId = " & Istniejace_Schematy.Rows(0).Item("SPL_PodmiotID") & ") ", "", False, 0)

                                            Pracownik = JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Sesja.CreateObject("CDN.Pracownicy").Item("Pra_PraId = " & Pracownik_ID.Rows(0).Item("PRE_PraId"))

                                            ' The subject becomes the employee's history entry
                                            ' with the open-ended end date, not the employee
                                            ' object itself.
                                            Pracownik_Stawka = Pracownik.Historia.Item("Pre_dataDo = '2999-12-31'")
                                            pom_Zapis_KB.PodTypZrodla = 3
                                            pom_Zapis_KB.Podmiot = Pracownik_Stawka
                                            JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#ZRachunek pracownika " & pom_Zapis_KB.Podmiot.Akronim & " znaleziony.", False, "", False, False)
                                        End If
                                    Catch ex As Exception
                                        JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#PBrak podmiotu z rachunkiem: " & If(pozycja_wyciagu.Rachunek_Klienta, "").Trim & " zostanie użyty kontrahent !NIEOKREŚLONY!", False, "", False, False)
                                        ' Here and in the two branches below, the placeholder is
                                        ' loaded by Knt_kntID = 1. It is not the cached object
                                        ' used by JK_OPT_Uzyj_KNT_Nieokreslony.
                                        pom_Zapis_KB.Podmiot = JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_kntID = 1 ")

                                    End Try

                                Else
                                    JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#PNie podano rachunku kontrahenta! Zostanie użyty kontrahent !NIEOKREŚLONY!", False, "", False, False)
                                    pom_Zapis_KB.Podmiot = JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_kntID = 1 ")
                                End If
                            Else
                                JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#PNie znalazłem rachunku kontrahenta! Zostanie użyty kontrahent !NIEOKREŚLONY!", False, "", False, False)
                                pom_Zapis_KB.Podmiot = JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_kntID = 1 ")

                            End If
                            JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("Dodaję opis zapisu... ", False, "", False, False)
                            ' Each description line is appended with a CRLF after it, so lines a
                            ' and b give "a" CRLF "b" CRLF, ending with a trailing break.
                            For Each pozycja_Opisu As String In pozycja_wyciagu.Opisy_Pozycji
                                pom_Zapis_KB.Opis = pom_Zapis_KB.Opis & pozycja_Opisu & vbCrLf

                            Next

                            JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("Dodano opis zapisu.", False, "", False, False)
                            ' The direction and the amount are copied unchanged from the entry.
                            ' The direction also decided the KP/KW choice above.
                            pom_Zapis_KB.Kierunek = pozycja_wyciagu.Kierunek
                            pom_Zapis_KB.KwotaKierunkowa = pozycja_wyciagu.Kwota

                            JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("Kierunek kwoty: " & IIf(pozycja_wyciagu.Kierunek = Module_JK_MT940.JK_MT940_Wyciagi.JK_MT940_Wyciag.JK_MT940_Pozycja_Wyciagu.Kierunek_Kwoty.Wplata, "przychód", "rozchód") & " oraz kwoota: " & pozycja_wyciagu.Kwota, False, "", False, False)


                            ' One save per entry. If it fails, the error is logged as (1), and the
                            ' loop goes on to the next entry.
                            JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Sesja.Save()
                            JK_Bibliotekax_4.JK_Reduktor_Pamieci.JK_Redukuj_Pamiec()

                        Catch ex As Exception
                            If IsNothing(ex.InnerException) = False Then
                                JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu (1)! " & vbCrLf & ex.Message & vbCrLf & ex.InnerException.Message, False, "", False, False)
                            Else
                                JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu (1)! " & vbCrLf & ex.Message, False, "", False, False)
                            End If
                        End Try

                    End If ' czy otwierają raport.

                Catch ex As Exception

                    ' Reached for errors outside the two inner Try blocks, such as the account
                    ' lookup or the session creation. These end the whole import.
                    If IsNothing(ex.InnerException) = False Then
                        JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu (2)! " & vbCrLf & ex.Message & vbCrLf & ex.InnerException.Message, False, "", False, False)
                    Else
                        JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu (2)! " & vbCrLf & ex.Message, False, "", False, False)
                    End If

                    Exit For
                End Try
                ' Checked after the first entry whether or not it succeeded, so the demo version
                ' never goes past one entry.
                If JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo = True Then
                    JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CWersja DEMO przenosi 1 pozycję.", False, "", False, False)
                    Exit For
                End If
                JK_Bibliotekax_4.JK_Reduktor_Pamieci.JK_Redukuj_Pamiec()

            Next
            Application.DoEvents()

        End If
        ' Shows and clears the status label once the import ends or the statement is empty.
        _Form.TSL_Status.Visible = True
        _Form.TSL_Status.Text = ""

    End Sub

End Module
