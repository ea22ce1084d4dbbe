Imports System.Security.Cryptography

Public Module Module_JK_Funkcje

    ''' <summary>Called where there is nothing to do.</summary>
    Public Sub oo()
    End Sub

    ''' <summary>The text, ending in _Znak (appended when it is missing).</summary>
    Public Function JK_LastChar(_Tekst As String, _Znak As String) As String
        Return If(_Tekst.EndsWith(_Znak), _Tekst, _Tekst & _Znak)
    End Function

    ''' <summary>Encrypts the text (AES, with a key made from _Klucz) as Base64; only the encrypting direction is here.</summary>
    Public Function JK_Kr(_Tekst As String, _Szyfruj As Boolean, _Klucz As String) As String
        If Not _Szyfruj Then Throw New NotSupportedException()
        Using aes = System.Security.Cryptography.Aes.Create(), sha = SHA256.Create()
            aes.Key = sha.ComputeHash(Text.Encoding.UTF8.GetBytes(_Klucz))
            Dim dane = Text.Encoding.UTF8.GetBytes(_Tekst)
            Using szyfrator = aes.CreateEncryptor()
                Return Convert.ToBase64String(aes.IV.Concat(szyfrator.TransformFinalBlock(dane, 0, dane.Length)).ToArray())
            End Using
        End Using
    End Function

End Module

Public Module JK_Module1

    ''' <summary>The program's extra parameters, by name.</summary>
    Public MyApp_Par_Dodatkowe As New JK_Parametry

    Public Class JK_Parametry
        Inherits Dictionary(Of String, String)

        Public Sub AddNew(_Nazwa As String, _Wartosc As String)
            Me(_Nazwa) = _Wartosc
        End Sub
    End Class

End Module

Public Module JK_Reduktor_Pamieci

    Public Sub JK_Redukuj_Pamiec()
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

End Module

Public Module JK_Funkcje_Graficzne

    ''' <summary>Highlights each button of the control while the mouse is over it.</summary>
    Public Sub JK_Dodaj_Handler_MouseEnter_Leave(_Kontrolka As Control)
        For Each kontrolka As Control In _Kontrolka.Controls
            If TypeOf kontrolka Is Button Then
                Dim przycisk = kontrolka, kolor = kontrolka.BackColor
                AddHandler przycisk.MouseEnter, Sub() przycisk.BackColor = Color.LightSteelBlue
                AddHandler przycisk.MouseLeave, Sub() przycisk.BackColor = kolor
            End If
            JK_Dodaj_Handler_MouseEnter_Leave(kontrolka)
        Next
    End Sub

End Module

Public Module JK_Rejestry

    ' The settings store: the per-user registry.
    Private Function Klucz() As Microsoft.Win32.RegistryKey
        Return Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\JK\" & Application.ProductName)
    End Function

    Public Sub Rejestr_Zapisz(_Nazwa As String, _Wartosc As String, _Opcja As Boolean)
        Using klucz_programu = Klucz()
            klucz_programu.SetValue(_Nazwa, _Wartosc)
        End Using
    End Sub

    ''' <summary>Reads the setting, writing _Domyslna first when it is missing.</summary>
    Public Function Rejestr_Odczytaj_DopiszJakNieMa(_Nazwa As String, _Domyslna As String) As String
        Using klucz_programu = Klucz()
            If klucz_programu.GetValue(_Nazwa) Is Nothing Then klucz_programu.SetValue(_Nazwa, _Domyslna)
            Return klucz_programu.GetValue(_Nazwa)
        End Using
    End Function

End Module

Public Module Module_JK_Licencja

    ' There is no licence here: the program runs as its demo version.
    Public _Czy_Wersja_Demo As Boolean = True
    Public _Licencja_WersjaNr As Integer
    Public _Sprawdzac_Wersje As Boolean

End Module

Public Module Module_Komunikat

    ''' <summary>The message window; "|" breaks a line.</summary>
    Public Function JK_Komunikat(Optional _Typ As Integer = 1, Optional _Ikona As Integer = 0, Optional _Tytul As String = "", Optional _Tresc As String = "") As DialogResult
        Return MessageBox.Show(_Tresc.Replace("|", vbNewLine), _Tytul)
    End Function

End Module
