Public Module JK_Module_Optima

    Public _Wspolpraca_Z_Optima As Boolean
    Public JK_OPT_Login As CDNBase.Login
    Public JK_OPT_Sesja As CDNBase.Sesja
    ''' <summary>The shared !NIEOKREŚLONY! contractor, once loaded.</summary>
    Public JK_OPT_Nieokreslony As Object

    ''' <summary>
    ''' Logs in to the company selected in _Firma with the operator and password of the settings
    ''' store and hands the login back in _Login; when it fails it writes why to the status window.
    ''' </summary>
    Public Function JK_CDN_Logowanie_OPT(_Modul As String, _Firma As ComboBox, _Aplikacja As CDNBase.ApplicationClass, ByRef _Login As CDNBase.Login, _Opcja As Boolean, _Opcja2 As Object, _Opcja3 As Boolean) As Boolean
        Try
            _Login = _Aplikacja.Login(Rejestr_Odczytaj_DopiszJakNieMa("Operator", "ADMIN"), Rejestr_Odczytaj_DopiszJakNieMa("Hasło", ""), _Firma.Text)
            Form_Status_Dodaj_Opis("#ZZalogowano do firmy: " & _Firma.Text, False, "", False, False)
            Return True
        Catch ex As Exception
            Form_Status_Dodaj_Opis("#CBłąd logowania do Optimy!|" & ex.Message, False, "", False, False)
            Return False
        End Try
    End Function

    ''' <summary>Ends the session and the login.</summary>
    Public Sub Wylogowanie(_Opcja As Object, _Opcja2 As Boolean)
        JK_OPT_Sesja = Nothing
        If JK_OPT_Login IsNot Nothing Then JK_OPT_Login.Logout()
        JK_OPT_Login = Nothing
    End Sub

End Module
