''' <summary>
''' Holds bank statements as nested lists: a JK_MT940_Wyciagi collects statements, each
''' JK_MT940_Wyciag collects its positions, and each position keeps its dates, direction, currency,
''' amount, client account and description lines. Callers fill them through the Dodaj methods or the
''' public lists.
''' </summary>
Public Module Module_JK_MT940

    ''' <summary>Bank statements, each with its positions.</summary>
    Public Class JK_MT940_Wyciagi

        Public Wyciagi As New List(Of JK_MT940_Wyciag)

        Public ReadOnly Property Wyciagi_Length As Integer
            Get
                Return Wyciagi.Count
            End Get
        End Property

        Public Sub DodajWyciag(_Wyciag As JK_MT940_Wyciag)
            Wyciagi.Add(_Wyciag)
        End Sub

        Public Class JK_MT940_Wyciag

            Public Numer_Rachunku As String
            Public Numer_Wyciągu As String
            Public Pozycje_Wyciagu As New List(Of JK_MT940_Pozycja_Wyciagu)

            Public ReadOnly Property Pozycje_Wyciagu_Length As Integer
                Get
                    Return Pozycje_Wyciagu.Count
                End Get
            End Property

            Public Sub Dodaj_Pozycje_Wyciagu(_Pozycja As JK_MT940_Pozycja_Wyciagu)
                Pozycje_Wyciagu.Add(_Pozycja)
            End Sub

            ''' <summary>
            ''' A structure, so Dodaj_Pozycje_Wyciagu stores a copy: descriptions added to the
            ''' original afterwards reach the stored copy only if Opisy_Pozycji already existed when
            ''' it was added.
            ''' </summary>
            Public Structure JK_MT940_Pozycja_Wyciagu

                ''' <summary>As Optima's entries have it: 1 a receipt, -1 a payment.</summary>
                Public Enum Kierunek_Kwoty
                    Wplata = 1
                    Wyplata = -1
                End Enum

                Public Data_Ksiegowania As Date
                Public Data_Waluty As Date
                Public Kierunek As Kierunek_Kwoty
                Public Waluta As String
                Public Kwota As Double
                Public Rachunek_Klienta As String
                Public Opisy_Pozycji As List(Of String)

                Public Sub Dodaj_Opis_Pozycji(_Opis As String)
                    ' A position with no descriptions keeps Opisy_Pozycji as Nothing, not an empty
                    ' list.
                    If Opisy_Pozycji Is Nothing Then Opisy_Pozycji = New List(Of String)
                    Opisy_Pozycji.Add(_Opis)
                End Sub

            End Structure

        End Class

    End Class

End Module
