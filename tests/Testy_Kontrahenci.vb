Imports Xunit
Imports JK_OPT_iPKO2KB.Module_OPT_LogowanieAutomatyczne

Public Class Testy_Kontrahenci

    <Fact>
    Public Sub Dodaj_KNT_z_poprawnym_NIP_zapisuje_kontrahenta_a_inaczej_wypelnia_nieokreslonego()
        Odtworz_Baze()
        Zaloguj()
        ' The name is 120 characters long, and it is expected back split into three parts of 50,
        ' 50 and 20 characters.
        Dim nazwa = New String("A"c, 50) & New String("B"c, 50) & New String("C"c, 20)

        ' Dashes and spaces are removed from the NIP, and the digits "5260001246" become both the
        ' NIP and the code (Akronim).
        Dim kontrahent = JK_OPT_Dodaj_KNT(False, False, "", "526-000-12 46", nazwa, "00-001", "Warszawa", "Prosta 1")

        Assert.Equal("5260001246", kontrahent.Akronim)
        Assert.Equal(String.Join("|", "5260001246", New String("A"c, 50), New String("B"c, 50), New String("C"c, 20), "Prosta 1", "00-001", "Warszawa"),
                     Sql("SELECT concat_ws('|', Knt_Nip, Knt_Nazwa1, Knt_Nazwa2, Knt_Nazwa3, Knt_Ulica, Knt_KodPocztowy, Knt_Miasto) FROM cdn.Kontrahenci WHERE Knt_Kod = '5260001246'"))

        ' A NIP that fails its check digit, no NIP, and a save that fails (the code is taken).
        For Each nip In {"1234567890", "", "5260001246"}
            ' Each failing call returns the unsaved "!NIEOKREŚLONY!" contractor, still carrying
            ' the given name and extra address line. The last NIP fails only because that code was
            ' saved above.
            kontrahent = JK_OPT_Dodaj_KNT(False, True, "Dodatkowe" & nip, nip, "Nazwa" & nip, "", "", "")
            Assert.Equal("!NIEOKREŚLONY!", kontrahent.Akronim)
            Assert.Equal("Nazwa" & nip, kontrahent.Nazwa1)
            Assert.Equal("Dodatkowe" & nip, kontrahent.Adres.Dodatkowe)
        Next
        Assert.Contains("Błędny NIP: 1234567890", Log())
        Assert.Contains("Błąd dodawania kontrahenta (brak NIP-u): Nazwa", Log())
        Assert.Contains("Błąd dodawania kontrahenta: Nazwa5260001246", Log())
        ' None of the three failing calls adds a row.
        Assert.Equal(2L, Sql("SELECT count(*) FROM cdn.Kontrahenci"))
    End Sub

End Class
