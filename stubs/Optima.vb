' Stand-in for Optima's COM objects (namespaces CDNBase, OP_KASBOLib, CDNPrac, CDNHeal): Optima
' itself cannot be had here. It holds only the types and members that the program and
' JK_Bibliotekax_4 call, and keeps its data in the database that the setting "Optima" of the
' program's App.config points at (stubs/optima.sql): a collection's Item(filter) runs the filter as
' SQL on the table behind it, AddNew makes an object that the session's Save inserts.
Imports System.Configuration
Imports System.Reflection
Imports Npgsql

Namespace CDNBase

    Public Class ApplicationClass

        ''' <summary>Logs the operator in to the company, when cdn.Operatorzy and cdn.Bazy hold them.</summary>
        Public Function Login(_Operator As String, _Haslo As String, _Firma As String) As Login
            Using polaczenie = Login.Polacz(), polecenie As New NpgsqlCommand("SELECT (SELECT count(*) FROM cdn.Operatorzy WHERE Ope_Kod = @operator AND Ope_Haslo = @haslo) * (SELECT count(*) FROM cdn.Bazy WHERE Baz_Nazwa = @firma)", polaczenie)
                polecenie.Parameters.AddWithValue("operator", _Operator)
                polecenie.Parameters.AddWithValue("haslo", _Haslo)
                polecenie.Parameters.AddWithValue("firma", _Firma)
                If CLng(polecenie.ExecuteScalar()) = 0 Then Throw New UnauthorizedAccessException("Nieprawidłowy operator, hasło lub firma (" & _Operator & ", " & _Firma & ").")
            End Using
            Return New Login
        End Function

    End Class

    Public Class Login

        Private _Wylogowany As Boolean

        Public Function CreateSession() As Sesja
            If _Wylogowany Then Throw New InvalidOperationException("Operator jest wylogowany.")
            Return New Sesja
        End Function

        Public Sub Logout()
            _Wylogowany = True
        End Sub

        Friend Shared Function Polacz() As NpgsqlConnection
            Dim polaczenie As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("Optima").ConnectionString)
            polaczenie.Open()
            Return polaczenie
        End Function

    End Class

    Public Class Sesja

        Friend ReadOnly Nowe As New List(Of Obiekt)

        Public Function CreateObject(_Nazwa As String) As Object
            Select Case _Nazwa
                Case "CDN.Rachunki" : Return New Kolekcja(Of OP_KASBOLib.RachunekClass)(Me)
                Case "CDN.RaportyKB" : Return New Kolekcja(Of OP_KASBOLib.RaportKBClass)(Me)
                Case "CDN.DefinicjeDokumentow" : Return New Kolekcja(Of DefinicjaDokumentu)(Me)
                Case "CDN.Kontrahenci" : Return New Kolekcja(Of CDNHeal.Kontrahent)(Me)
                Case "CDN.Pracownicy" : Return New Kolekcja(Of CDNPrac.Pracownik)(Me)
            End Select
            ' Only these five collection names are known to this stub, and any other name throws
            ' ArgumentException, whereas the real session can create many more object types.
            Throw New ArgumentException("Nieznany obiekt: " & _Nazwa)
        End Function

        ''' <summary>Inserts, in one transaction, every object that AddNew made in this session.</summary>
        Public Sub Save()
            ' Only objects that AddNew made are written here. This stub never saves changes to
            ' objects read through Item or enumeration, whereas the real session's Save also
            ' stores edits to objects it has loaded.
            Using polaczenie = Login.Polacz(), transakcja = polaczenie.BeginTransaction()
                For Each obiekt In Nowe
                    obiekt.Wstaw(polaczenie)
                Next
                transakcja.Commit()
            End Using
            Nowe.Clear()
        End Sub

    End Class

    ''' <summary>The column of the table that a property is kept in.</summary>
    <AttributeUsage(AttributeTargets.Property)>
    Public Class KolumnaAttribute
        Inherits Attribute
        Public ReadOnly Nazwa As String
        Public Sub New(_Nazwa As String)
            Nazwa = _Nazwa
        End Sub
    End Class

    ''' <summary>One row of a table; its properties marked with Kolumna are its columns.</summary>
    Public MustInherit Class Obiekt

        Friend Sesja As Sesja
        Friend Nadrzedny As Obiekt
        Friend Kolumna_Nadrzedna As String
        Friend ReadOnly Tabela As String
        Friend ReadOnly Klucz As String

        Protected Sub New(_Tabela As String, _Klucz As String)
            Tabela = _Tabela
            Klucz = _Klucz
        End Sub

        Public Property ID As Integer

        ''' <summary>Parts of the object whose properties are columns of the same row.</summary>
        Protected Overridable Function Czesci() As Object()
            Return New Object() {}
        End Function

        Private Iterator Function Kolumny() As IEnumerable(Of (Wlasciciel As Object, Wlasciwosc As PropertyInfo, Nazwa As String))
            For Each wlasciciel In New Object() {Me}.Concat(Czesci())
                For Each wlasciwosc In wlasciciel.GetType().GetProperties()
                    Dim kolumna = wlasciwosc.GetCustomAttribute(Of KolumnaAttribute)()
                    If kolumna IsNot Nothing Then Yield (wlasciciel, wlasciwosc, kolumna.Nazwa)
                Next
            Next
        End Function

        Friend Sub Wczytaj(_Wiersz As DataRow)
            ID = _Wiersz(Klucz)
            For Each kolumna In Kolumny()
                Dim wartosc = _Wiersz(kolumna.Nazwa)
                If Not IsDBNull(wartosc) Then kolumna.Wlasciwosc.SetValue(kolumna.Wlasciciel, Convert.ChangeType(wartosc, kolumna.Wlasciwosc.PropertyType))
            Next
        End Sub

        ''' <summary>Inserts the row with the columns that hold a value, then reads it back as the table filled it.</summary>
        Friend Sub Wstaw(_Polaczenie As NpgsqlConnection)
            Dim polecenie As New NpgsqlCommand With {.Connection = _Polaczenie}
            Dim nazwy As New List(Of String)
            If Nadrzedny IsNot Nothing Then
                nazwy.Add(Kolumna_Nadrzedna)
                polecenie.Parameters.AddWithValue("p0", Nadrzedny.ID)
            End If
            For Each kolumna In Kolumny()
                Dim wartosc = kolumna.Wlasciwosc.GetValue(kolumna.Wlasciciel)
                If wartosc IsNot Nothing Then
                    polecenie.Parameters.AddWithValue("p" & nazwy.Count, wartosc)
                    nazwy.Add(kolumna.Nazwa)
                End If
            Next
            polecenie.CommandText = "INSERT INTO " & Tabela & " (" & String.Join(", ", nazwy) & ") VALUES (" & String.Join(", ", nazwy.Select(Function(n, i) "@p" & i)) & ") RETURNING *"
            Dim wiersz As New DataTable
            Using adapter As New NpgsqlDataAdapter(polecenie)
                adapter.Fill(wiersz)
            End Using
            Wczytaj(wiersz.Rows(0))
        End Sub

    End Class

    ''' <summary>The rows of T's table, or of the part of it that belongs to one parent object.</summary>
    Public Class Kolekcja(Of T As {Obiekt, New})
        Implements IEnumerable

        Private ReadOnly _Sesja As Sesja
        Private ReadOnly _Nadrzedny As Obiekt
        Private ReadOnly _Kolumna_Nadrzedna As String

        Public Sub New(_Sesja As Sesja, Optional _Nadrzedny As Obiekt = Nothing, Optional _Kolumna_Nadrzedna As String = Nothing)
            Me._Sesja = _Sesja
            Me._Nadrzedny = _Nadrzedny
            Me._Kolumna_Nadrzedna = _Kolumna_Nadrzedna
        End Sub

        ''' <summary>The first row that the SQL filter selects; throws when none does.</summary>
        Public Function Item(_Filtr As String) As Object
            Dim obiekty = Wybierz(_Filtr)
            If obiekty.Count = 0 Then Throw New KeyNotFoundException("Nie znaleziono obiektu: " & _Filtr)
            Return obiekty(0)
        End Function

        Friend Function Pobierz(_ID As Integer) As T
            Return Wybierz(New T().Klucz & " = @id", _ID)(0)
        End Function

        Public Function AddNew() As Object
            Dim obiekt As New T With {.Sesja = _Sesja, .Nadrzedny = _Nadrzedny, .Kolumna_Nadrzedna = _Kolumna_Nadrzedna}
            _Sesja.Nowe.Add(obiekt)
            Return obiekt
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Wybierz("true").GetEnumerator()
        End Function

        Private Function Wybierz(_Filtr As String, Optional _ID As Integer = 0) As List(Of T)
            Dim wzor As New T
            Dim wiersze As New DataTable
            Using polaczenie = Login.Polacz(), polecenie As New NpgsqlCommand("SELECT * FROM " & wzor.Tabela & " WHERE (" & _Filtr & ")" & If(_Nadrzedny Is Nothing, "", " AND " & _Kolumna_Nadrzedna & " = @nadrzedny") & " ORDER BY " & wzor.Klucz, polaczenie), adapter As New NpgsqlDataAdapter(polecenie)
                polecenie.Parameters.AddWithValue("id", _ID)
                If _Nadrzedny IsNot Nothing Then polecenie.Parameters.AddWithValue("nadrzedny", _Nadrzedny.ID)
                adapter.Fill(wiersze)
            End Using
            Return wiersze.Rows.Cast(Of DataRow).Select(
                Function(wiersz)
                    Dim obiekt As New T With {.Sesja = _Sesja}
                    obiekt.Wczytaj(wiersz)
                    Return obiekt
                End Function).ToList()
        End Function

    End Class

    Public Class DefinicjaDokumentu
        Inherits Obiekt
        Public Sub New()
            MyBase.New("cdn.DokDefinicje", "DDf_DDfID")
        End Sub
        <Kolumna("DDf_Symbol")> Public Property Symbol As String
    End Class

End Namespace

Namespace OP_KASBOLib

    Public Class RachunekClass
        Inherits CDNBase.Obiekt
        Public Sub New()
            MyBase.New("cdn.BnkRachunki", "BRa_BRaID")
        End Sub
        <CDNBase.Kolumna("BRa_Akronim")> Public Property Akronim As String
        <CDNBase.Kolumna("BRa_RachunekNr")> Public Property RachunekNr As String
        <CDNBase.Kolumna("BRa_Typ")> Public Property Typ As Integer
    End Class

    Public Class RaportKBClass
        Inherits CDNBase.Obiekt
        Public Sub New()
            MyBase.New("cdn.BnkRaporty", "BRp_BRpID")
        End Sub
        <CDNBase.Kolumna("BRp_BRaID")> Public Property RachunekID As Integer
        <CDNBase.Kolumna("BRp_DataDok")> Public Property DataOtw As Date
        <CDNBase.Kolumna("BRp_DataZam")> Public Property DataZam As Date
        <CDNBase.Kolumna("BRp_NumerObcy")> Public Property NumerObcy As String
        <CDNBase.Kolumna("BRp_Zamkniety")> Public Property Zamkniety As Integer
        ''' <summary>Given by the table at saving.</summary>
        <CDNBase.Kolumna("BRp_NumerPelny")> Public Property NumerPelny As String

        Public Property Rachunek As RachunekClass
            Get
                Return New CDNBase.Kolekcja(Of RachunekClass)(Sesja).Pobierz(RachunekID)
            End Get
            Set(value As RachunekClass)
                RachunekID = value.ID
            End Set
        End Property

        Public ReadOnly Property ZapisyKB As CDNBase.Kolekcja(Of ZapisKB)
            Get
                Return New CDNBase.Kolekcja(Of ZapisKB)(Sesja, Me, "BZp_BRpID")
            End Get
        End Property
    End Class

    ''' <summary>An entry of a bank report; Podmiot is a contractor or an employment row.</summary>
    Public Class ZapisKB
        Inherits CDNBase.Obiekt
        Public Sub New()
            MyBase.New("cdn.BnkZapisy", "BZp_BZpID")
        End Sub
        Private _Rachunek As RachunekClass
        Private _Definicja As Object
        Private _Podmiot As Object
        <CDNBase.Kolumna("BZp_BRaID")> Public Property RachunekID As Integer
        <CDNBase.Kolumna("BZp_DDfID")> Public Property DefinicjaID As Integer
        <CDNBase.Kolumna("BZp_PodmiotID")> Public Property PodmiotID As Integer
        <CDNBase.Kolumna("BZp_PodmiotTyp")> Public Property PodTypZrodla As Integer = 1
        <CDNBase.Kolumna("BZp_DataDok")> Public Property DataDok As Date
        <CDNBase.Kolumna("BZp_RachunekNr")> Public Property RachunekNr As String
        <CDNBase.Kolumna("BZp_Opis")> Public Property Opis As String
        <CDNBase.Kolumna("BZp_Kierunek")> Public Property Kierunek As Integer
        <CDNBase.Kolumna("BZp_Kwota")> Public Property KwotaKierunkowa As Decimal

        Public Property Rachunek As RachunekClass
            Get
                Return _Rachunek
            End Get
            Set(value As RachunekClass)
                _Rachunek = value
                RachunekID = value.ID
            End Set
        End Property

        Public Property DefinicjaDokumentu As Object
            Get
                Return _Definicja
            End Get
            Set(value As Object)
                _Definicja = value
                DefinicjaID = value.ID
            End Set
        End Property

        Public Property Podmiot As Object
            Get
                Return _Podmiot
            End Get
            Set(value As Object)
                _Podmiot = value
                PodmiotID = value.ID
            End Set
        End Property
    End Class

End Namespace

Namespace CDNHeal

    Public Class Kontrahent
        Inherits CDNBase.Obiekt
        Public Sub New()
            MyBase.New("cdn.Kontrahenci", "Knt_KntId")
        End Sub
        <CDNBase.Kolumna("Knt_Kod")> Public Property Akronim As String
        <CDNBase.Kolumna("Knt_Nip")> Public Property NipE As String
        <CDNBase.Kolumna("Knt_Finalny")> Public Property Finalny As Integer
        <CDNBase.Kolumna("Knt_Nazwa1")> Public Property Nazwa1 As String
        <CDNBase.Kolumna("Knt_Nazwa2")> Public Property Nazwa2 As String
        <CDNBase.Kolumna("Knt_Nazwa3")> Public Property Nazwa3 As String
        Public ReadOnly Property Adres As New Adres
        Public ReadOnly Property NumerNIP As New NumerNIP

        Protected Overrides Function Czesci() As Object()
            Return New Object() {Adres}
        End Function
    End Class

    Public Class Adres
        <CDNBase.Kolumna("Knt_Ulica")> Public Property Ulica As String
        <CDNBase.Kolumna("Knt_KodPocztowy")> Public Property KodPocztowyZKreska As String
        <CDNBase.Kolumna("Knt_Miasto")> Public Property Miasto As String
        <CDNBase.Kolumna("Knt_Dodatkowe")> Public Property Dodatkowe As String
    End Class

    Public Class NumerNIP
        ''' <summary>1 for a Polish NIP whose check digit fits its weighted sum, else 0.</summary>
        Public Function SprawdzNIP(_Prefiks As String, _NIP As String) As Integer
            Dim wagi = {6, 5, 7, 2, 3, 4, 5, 6, 7}
            If Not Text.RegularExpressions.Regex.IsMatch(_NIP, "^[0-9]{10}$") Then Return 0
            Dim suma = Enumerable.Range(0, 9).Sum(Function(i) wagi(i) * Val(_NIP(i)))
            Return If(suma Mod 11 = Val(_NIP(9)), 1, 0)
        End Function
    End Class

End Namespace

Namespace CDNPrac

    Public Class Pracownik
        Inherits CDNBase.Obiekt
        Public Sub New()
            MyBase.New("cdn.PracKod", "Pra_PraId")
        End Sub
        <CDNBase.Kolumna("Pra_Kod")> Public Property Akronim As String

        ''' <summary>The employee's employment rows.</summary>
        Public ReadOnly Property Historia As CDNBase.Kolekcja(Of Etat)
            Get
                Return New CDNBase.Kolekcja(Of Etat)(Sesja, Me, "PRE_PraId")
            End Get
        End Property
    End Class

    Public Class Etat
        Inherits CDNBase.Obiekt
        Public Sub New()
            MyBase.New("cdn.PracEtaty", "PRE_PreId")
        End Sub
        <CDNBase.Kolumna("PRE_Kod")> Public Property Akronim As String
        <CDNBase.Kolumna("PRE_DataDo")> Public Property DataDo As Date
    End Class

End Namespace
