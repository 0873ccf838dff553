' Stand-in for the Optima COM API, for local runs and tests: the members that the program and
' JK_Bibliotekax_4 call, on a PostgreSQL database (schema cdn, see schema.sql) reached through
' ODBC. A company is the ODBC data source of the same name. Each object is a row of its table:
' a property X of an object whose columns start with P is column P & X, a part (Adres, NumerNIP,
' Numerator) adds its own name, and a linked object is stored by its ID (P & X & "ID").
Imports System.Data
Imports System.Data.Odbc
Imports System.Reflection

Namespace CDNBase

    Public Class ApplicationClass
        ''' <summary>Opens the company's data source (the operator and password are not checked). Throws when it cannot be opened.</summary>
        Public Function Zaloguj(Operator_Optimy As String, Haslo As String, Firma As String) As Logowanie
            Dim Polaczenie As New OdbcConnection("DSN=" & Firma)
            Polaczenie.Open()
            Return New Logowanie With {.Polaczenie = Polaczenie}
        End Function
    End Class

    Public Class Logowanie
        Friend Polaczenie As OdbcConnection

        Public Function CreateSession() As Sesja
            Return New Sesja With {.Polaczenie = Polaczenie}
        End Function

        Public Sub Wyloguj()
            Polaczenie.Close()
        End Sub
    End Class

    Public Class Sesja
        Friend Polaczenie As OdbcConnection
        Friend Transakcja As OdbcTransaction
        Friend Nowe As New List(Of Obiekt)

        Private Shared ReadOnly Typy As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase) From {
            {"CDN.Kontrahenci", GetType(CDNHeal.Kontrahent)},
            {"CDN.DokumentyHaMag", GetType(CDNHlmn.IDokumentHaMag)},
            {"CDN.DefinicjeDokumentow", GetType(CDNHeal.DefinicjaDokumentuClass)},
            {"CDN.FormyPlatnosci", GetType(CDNHeal.FormaPlatnosci)},
            {"CDN.Waluty", GetType(CDNHeal.Waluta)},
            {"CDN.Towary", GetType(CDNTwrb1.Towar)},
            {"CDN.Kategorie", GetType(CDNHeal.Kategoria)},
            {"CDN.DefAtrybuty", GetType(CDNHeal.DefAtrybut)},
            {"CDN.Banki", GetType(CDNHeal.Bank)}}

        Public Function CreateObject(ProgId As String, Optional Parametr As Object = Nothing) As Object
            Dim Typ As Type = Typy(ProgId)
            ' A ProgId that is not in Typy throws KeyNotFoundException in this stub, while Optima
            ' itself serves many more object types.
            If Typ Is GetType(CDNHlmn.IDokumentHaMag) Then Return New CDNHlmn.DokumentyHaMag With {.Sesja = Me, .Typ = Typ}
            If Typ Is GetType(CDNTwrb1.Towar) Then Return New CDNTwrb1.Towary With {.Sesja = Me, .Typ = Typ}
            Return New ICollection With {.Sesja = Me, .Typ = Typ}
        End Function

        ''' <summary>Writes in one transaction every object that this session created.</summary>
        Public Sub Save()
            Transakcja = Polaczenie.BeginTransaction()
            Try
                For Each Obiekt_Nowy In Nowe
                    ' This stub only inserts the objects created through AddNew on a top-level
                    ' collection, together with their child collections. A loaded object whose
                    ' properties were changed is not written back, unlike Optima, whose Save also
                    ' stores changes to objects the session has read.
                    Obiekt_Nowy.Zapisz(Nothing)
                Next
                Transakcja.Commit()
                Nowe.Clear()
            Catch
                Transakcja.Rollback()
                Throw
            Finally
                Transakcja = Nothing
            End Try
        End Sub

        Friend Function Polecenie(Sql As String, Parametry As IEnumerable(Of Object)) As OdbcCommand
            Dim Komenda As New OdbcCommand(Sql, Polaczenie, Transakcja)
            For Each Wartosc In Parametry
                Komenda.Parameters.AddWithValue("p" & Komenda.Parameters.Count, If(Wartosc, DBNull.Value))
            Next
            Return Komenda
        End Function

        Friend Function Zapytanie(Sql As String, ParamArray Parametry As Object()) As DataTable
            Dim Wynik As New DataTable
            Using Adapter As New OdbcDataAdapter(Polecenie(Sql, Parametry))
                Adapter.Fill(Wynik)
            End Using
            Return Wynik
        End Function
    End Class

    ''' <summary>A table of the company, or the objects that belong to one object (Rodzic).</summary>
    Public Class ICollection
        Implements IEnumerable
        Friend Sesja As Sesja
        Friend Typ As Type
        Friend Rodzic As Obiekt
        Friend Lista As New List(Of Obiekt)

        ''' <summary>The first row that the filter (a WHERE clause) matches. Throws where none does.</summary>
        Public Function Item(Filtr As String) As Object
            Return Znajdz(Filtr)
        End Function

        Friend Function Znajdz(Filtr As String, ParamArray Parametry As Object()) As Obiekt
            Dim Wzor = Utworz()
            Dim Sql = "SELECT * FROM " & Wzor.Tabela & " WHERE (" & Filtr & ")"
            Dim Wartosci As New List(Of Object)(Parametry)
            If Rodzic IsNot Nothing Then
                Sql &= " AND " & Wzor.Kolumna_Rodzica(Rodzic) & " = ?"
                Wartosci.Add(Rodzic.ID)
            End If
            Dim Wiersze = Sesja.Zapytanie(Sql & " ORDER BY 1", Wartosci.ToArray).Rows
            If Wiersze.Count = 0 Then Throw New Exception("Nie znaleziono obiektu (" & Wzor.Tabela & "): " & Filtr)
            ' Loading fills only plain columns. Linked objects stay Nothing and child collections
            ' such as Atrybuty enumerate empty, unlike Optima, where a read object lists its
            ' stored attributes and lines.
            Wzor.Wczytaj(Wiersze(0))
            Return Wzor
        End Function

        Public Function AddNew() As Object
            Dim Nowy = Utworz()
            Lista.Add(Nowy)
            If Rodzic Is Nothing Then Sesja.Nowe.Add(Nowy)
            Nowy.Po_Utworzeniu()
            Return Nowy
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Lista.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Lista.GetEnumerator()
        End Function

        Private Function Utworz() As Obiekt
            Dim Nowy As Obiekt = Activator.CreateInstance(Typ)
            Nowy.Sesja = Sesja
            Return Nowy
        End Function
    End Class

    ''' <summary>A part of an object, stored in the object's own row (address, NIP, numerator).</summary>
    Public MustInherit Class Czesc
    End Class

    ''' <summary>One row of a table in schema cdn.</summary>
    Public MustInherit Class Obiekt
        Friend Sesja As Sesja
        Private ReadOnly Kolekcje As New List(Of ICollection)

        Public Property ID As Integer

        Friend MustOverride ReadOnly Property Tabela As String
        Friend MustOverride ReadOnly Property Prefiks As String

        Friend Function Kolumna_Rodzica(Rodzic As Obiekt) As String
            Return Prefiks & Rodzic.Prefiks.TrimEnd("_"c) & "ID"
        End Function

        ''' <summary>The objects of Typ that belong to this one, created once.</summary>
        Protected Function Kolekcja(Typ As Type) As ICollection
            Dim Wynik = Kolekcje.Find(Function(k) k.Typ Is Typ)
            If Wynik Is Nothing Then
                Wynik = New ICollection With {.Sesja = Sesja, .Typ = Typ, .Rodzic = Me}
                Kolekcje.Add(Wynik)
            End If
            Return Wynik
        End Function

        Friend Overridable Sub Po_Utworzeniu()
        End Sub

        Friend Sub Wczytaj(Wiersz As DataRow)
            ID = Wiersz(Prefiks & Prefiks.TrimEnd("_"c) & "ID")
            Kolumny(Me, Prefiks, Sub(Kolumna, Wlasciwosc, Cel)
                                     If Wiersz.Table.Columns.Contains(Kolumna) AndAlso Not IsDBNull(Wiersz(Kolumna)) AndAlso
                                         Not GetType(Obiekt).IsAssignableFrom(Wlasciwosc.PropertyType) Then
                                         Wlasciwosc.SetValue(Cel, Convert.ChangeType(Wiersz(Kolumna), Wlasciwosc.PropertyType))
                                     End If
                                 End Sub)
        End Sub

        Friend Overridable Sub Zapisz(Rodzic As Obiekt)
            Dim Nazwy As New List(Of String)
            Dim Wartosci As New List(Of Object)
            Kolumny(Me, Prefiks, Sub(Kolumna, Wlasciwosc, Cel)
                                     Dim Wartosc = Wlasciwosc.GetValue(Cel)
                                     Nazwy.Add(Kolumna)
                                     Wartosci.Add(If(TypeOf Wartosc Is Obiekt, CType(Wartosc, Obiekt).ID, Wartosc))
                                 End Sub)
            If Rodzic IsNot Nothing Then
                Nazwy.Add(Kolumna_Rodzica(Rodzic))
                Wartosci.Add(Rodzic.ID)
            End If
            Dim Sql = "INSERT INTO " & Tabela & " (" & String.Join(", ", Nazwy) & ") VALUES (" &
                      String.Join(", ", Nazwy.Select(Function(n) "?")) & ") RETURNING " & Prefiks & Prefiks.TrimEnd("_"c) & "ID"
            ID = Sesja.Polecenie(Sql, Wartosci).ExecuteScalar()
            For Each Kolekcja_Obiektu In Kolekcje
                For Each Element In Kolekcja_Obiektu.Lista
                    Element.Zapisz(Me)
                Next
            Next
        End Sub

        ''' <summary>Calls Akcja(column, property, owner) for each stored property.</summary>
        Private Shared Sub Kolumny(Cel As Object, Przedrostek As String, Akcja As Action(Of String, PropertyInfo, Object))
            For Each Wlasciwosc In Cel.GetType().GetProperties()
                Dim Typ = Wlasciwosc.PropertyType
                If Wlasciwosc.Name = "ID" OrElse Wlasciwosc.GetIndexParameters().Length > 0 Then Continue For
                If GetType(Czesc).IsAssignableFrom(Typ) Then
                    Kolumny(Wlasciwosc.GetValue(Cel), Przedrostek & Wlasciwosc.Name, Akcja)
                ElseIf Not Wlasciwosc.CanWrite Then
                    Continue For
                ElseIf GetType(Obiekt).IsAssignableFrom(Typ) Then
                    Akcja(Przedrostek & Wlasciwosc.Name & "ID", Wlasciwosc, Cel)
                ElseIf Typ.IsPrimitive OrElse Typ Is GetType(String) OrElse Typ Is GetType(Date) Then
                    Akcja(Przedrostek & Wlasciwosc.Name, Wlasciwosc, Cel)
                End If
            Next
        End Sub
    End Class

    ''' <summary>Address of a contractor or of a document's payer or recipient.</summary>
    Public Class Adres
        Inherits Czesc
        Public Property Ulica As String = ""
        Public Property NrDomu As String = ""
        Public Property NrLokalu As String = ""
        Public Property KodPocztowy As String = ""
        Public Property KodPocztowyZKreska As String = ""
        Public Property Miasto As String = ""
        Public Property Kraj As String = ""
        Public Property Dodatkowe As String = ""
    End Class

    Public Class NumerNIP
        Inherits Czesc
        Public Property NIPKraj As String = ""
        Public Property NipE As String = ""

        ''' <summary>1 for a valid number: for PL ten digits with the right check digit, elsewhere letters and digits.</summary>
        Public Function SprawdzNIP(Kraj As String, Numer As String) As Integer
            Numer = (Numer & "").Replace("-", "").Replace(" ", "")
            If (Kraj & "").Trim.ToUpper = "PL" OrElse (Kraj & "").Trim = "" Then
                If Not System.Text.RegularExpressions.Regex.IsMatch(Numer, "^\d{10}$") Then Return 0
                Dim Wagi = {6, 5, 7, 2, 3, 4, 5, 6, 7}
                Dim Suma = Enumerable.Range(0, 9).Sum(Function(i) Wagi(i) * Val(Numer(i)))
                Return If(Suma Mod 11 = Val(Numer(9)), 1, 0)
            End If
            Return If(System.Text.RegularExpressions.Regex.IsMatch(Numer, "^[0-9A-Za-z]+$"), 1, 0)
        End Function
    End Class

End Namespace

Namespace CDNHeal

    Public Class IKontrahent
        Inherits CDNBase.Obiekt
        Friend Overrides ReadOnly Property Tabela As String = "cdn.Kontrahenci"
        Friend Overrides ReadOnly Property Prefiks As String = "Knt_"
        Public Property Akronim As String = ""
        Public Property Nazwa1 As String = ""
        Public Property Nazwa2 As String = ""
        Public Property Nazwa3 As String = ""
        Public Property Telefon As String = ""
        Public Property Email As String = ""
        Public Property Export As Integer
        Public Property Finalny As Integer
        Public ReadOnly Property Adres As New CDNBase.Adres
        Public ReadOnly Property NumerNIP As New CDNBase.NumerNIP

        ''' <summary>The two-letter code of the address country.</summary>
        Public ReadOnly Property KrajISO As String
            Get
                Return If(Adres.Kraj.Trim.Length = 2, Adres.Kraj.Trim.ToUpper, "")
            End Get
        End Property

        Public ReadOnly Property Atrybuty As CDNBase.ICollection
            Get
                Return Kolekcja(GetType(CDNHlmn.Atrybut))
            End Get
        End Property

        Public ReadOnly Property SchematyPlatnosci As CDNBase.ICollection
            Get
                Return Kolekcja(GetType(SchematPlatnosci))
            End Get
        End Property
    End Class

    Public Class Kontrahent
        Inherits IKontrahent
    End Class

    Public Class SchematPlatnosci
        Inherits CDNBase.Obiekt
        Friend Overrides ReadOnly Property Tabela As String = "cdn.SchematyPlatnosci"
        Friend Overrides ReadOnly Property Prefiks As String = "SPL_"
        Public Property RachunekNr As String
        Public Property Bank As Bank
    End Class

    Public Class DefinicjaDokumentuClass
        Inherits CDNBase.Obiekt
        Friend Overrides ReadOnly Property Tabela As String = "cdn.DokDefinicje"
        Friend Overrides ReadOnly Property Prefiks As String = "DDf_"
        Public Property Symbol As String
    End Class

    Public Class FormaPlatnosci
        Inherits CDNBase.Obiekt
        Friend Overrides ReadOnly Property Tabela As String = "cdn.FormyPlatnosci"
        Friend Overrides ReadOnly Property Prefiks As String = "FPl_"
        Public Property Nazwa As String
    End Class

    Public Class Waluta
        Inherits CDNBase.Obiekt
        Friend Overrides ReadOnly Property Tabela As String = "cdn.Waluty"
        Friend Overrides ReadOnly Property Prefiks As String = "WNa_"
        Public Property Symbol As String = ""
    End Class

    Public Class Kategoria
        Inherits CDNBase.Obiekt
        Friend Overrides ReadOnly Property Tabela As String = "cdn.Kategorie"
        Friend Overrides ReadOnly Property Prefiks As String = "Kat_"
        Public Property Kod As String
    End Class

    Public Class DefAtrybut
        Inherits CDNBase.Obiekt
        Friend Overrides ReadOnly Property Tabela As String = "cdn.DefAtrybuty"
        Friend Overrides ReadOnly Property Prefiks As String = "DeA_"
        Public Property Kod As String
        Public Property Typ As Integer
    End Class

    Public Class Bank
        Inherits CDNBase.Obiekt
        Friend Overrides ReadOnly Property Tabela As String = "cdn.Banki"
        Friend Overrides ReadOnly Property Prefiks As String = "BNa_"
        Public Property Akronim As String
    End Class

End Namespace

Namespace OP_KASBOLib

    Public Class Numerator
        Inherits CDNBase.Czesc
        Public Property DefinicjaDokumentu As CDNHeal.DefinicjaDokumentuClass
    End Class

End Namespace

Namespace CDNHlmn

    Public Class DokumentyHaMag
        Inherits CDNBase.ICollection
    End Class

    ''' <summary>A trade or warehouse document (CDN.TraNag) with its lines and attributes.</summary>
    Public Class IDokumentHaMag
        Inherits CDNBase.Obiekt
        Friend Overrides ReadOnly Property Tabela As String = "cdn.TraNag"
        Friend Overrides ReadOnly Property Prefiks As String = "TrN_"
        Private _Podmiot As CDNHeal.IKontrahent
        Private _Odbiorca As CDNHeal.IKontrahent

        Public Property Rodzaj As Integer
        Public Property TypDokumentu As Integer
        Public Property NumerObcy As String = ""
        Public Property NumerPelny As String = ""
        Public Property DataSprzedazy As Date = Today
        Public Property DataDok As Date = Today
        Public Property DataWys As Date = Today
        Public Property Bufor As Integer = 1
        Public Property Export As Integer
        Public Property RozliczamPodatekWOSS As Integer
        Public Property TypNB As Integer
        Public Property eSklepZrodlo As Integer
        Public Property Uwagi As String = ""
        Public Property Waluta As CDNHeal.Waluta
        Public Property FormaPlatnosci As CDNHeal.FormaPlatnosci
        Public ReadOnly Property Numerator As New OP_KASBOLib.Numerator
        Public Property PodNazwa1 As String = ""
        Public Property PodNazwa2 As String = ""
        Public Property PodNazwa3 As String = ""
        Public Property PodNipKraj As String = ""
        Public ReadOnly Property PodAdres As New CDNBase.Adres
        Public ReadOnly Property PodNumerNIP As New CDNBase.NumerNIP
        Public Property OdbNazwa1 As String = ""
        Public Property OdbNazwa2 As String = ""
        Public Property OdbNazwa3 As String = ""
        Public Property OdbNipKraj As String = ""
        Public Property OdbNipE As String = ""
        Public Property OdbTelefon As String = ""
        Public Property OdbEmail As String = ""
        Public ReadOnly Property OdbAdres As New CDNBase.Adres

        Friend Overrides Sub Po_Utworzeniu()
            Waluta = New CDNBase.ICollection With {.Sesja = Sesja, .Typ = GetType(CDNHeal.Waluta)}.Znajdz("WNa_Symbol = ?", "PLN")
        End Sub

        ''' <summary>Setting it copies the contractor's names and address to the header.</summary>
        Public Property Podmiot As CDNHeal.IKontrahent
            Get
                Return _Podmiot
            End Get
            Set(value As CDNHeal.IKontrahent)
                _Podmiot = value
                PodNazwa1 = value.Nazwa1 : PodNazwa2 = value.Nazwa2 : PodNazwa3 = value.Nazwa3
                Kopiuj_Adres(value.Adres, PodAdres)
            End Set
        End Property

        Public Property Odbiorca As CDNHeal.IKontrahent
            Get
                Return _Odbiorca
            End Get
            Set(value As CDNHeal.IKontrahent)
                _Odbiorca = value
                OdbNazwa1 = value.Nazwa1 : OdbNazwa2 = value.Nazwa2 : OdbNazwa3 = value.Nazwa3
                Kopiuj_Adres(value.Adres, OdbAdres)
            End Set
        End Property

        Public ReadOnly Property Platnik As CDNHeal.IKontrahent
            Get
                Return _Podmiot
            End Get
        End Property

        Public ReadOnly Property Elementy As CDNBase.ICollection
            Get
                Return Kolekcja(GetType(ElementHaMag))
            End Get
        End Property

        Public ReadOnly Property Atrybuty As CDNBase.ICollection
            Get
                Return Kolekcja(GetType(Atrybut))
            End Get
        End Property

        Private Shared Sub Kopiuj_Adres(Z As CDNBase.Adres, Do_Adresu As CDNBase.Adres)
            Do_Adresu.Ulica = Z.Ulica : Do_Adresu.NrDomu = Z.NrDomu : Do_Adresu.NrLokalu = Z.NrLokalu
            Do_Adresu.KodPocztowy = Z.KodPocztowyZKreska : Do_Adresu.Miasto = Z.Miasto : Do_Adresu.Kraj = Z.Kraj
        End Sub

        ''' <summary>Numbers the document SYMBOL/n/yyyy from its definition, then writes it.</summary>
        Friend Overrides Sub Zapisz(Rodzic As CDNBase.Obiekt)
            Dim Wzor = Numerator.DefinicjaDokumentu.Symbol & "/%/" & DataDok.Year
            Dim Ile = Sesja.Zapytanie("SELECT COUNT(*) FROM cdn.TraNag WHERE TrN_NumerPelny LIKE ?", Wzor).Rows(0)(0)
            NumerPelny = Numerator.DefinicjaDokumentu.Symbol & "/" & (Ile + 1) & "/" & DataDok.Year
            MyBase.Zapisz(Rodzic)
        End Sub
    End Class

    ''' <summary>A document line (CDN.TraElem).</summary>
    Public Class ElementHaMag
        Inherits CDNBase.Obiekt
        Friend Overrides ReadOnly Property Tabela As String = "cdn.TraElem"
        Friend Overrides ReadOnly Property Prefiks As String = "TrE_"
        Private _TowarID As Integer
        Private _Towar As CDNTwrb1.Towar

        Public Property Lp As Integer
        Public Property IloscJM As Double
        Public Property Stawka As Double
        Public Property Flaga As Integer
        Public Property JM As String = ""
        Public Property Cena0 As Double
        Public Property Cena0WD As Double
        Public Property Rabat As Double
        Public Property CenaT As Double
        Public Property CenaWWD As Double
        Public Property TowarNazwa As String = ""
        Public Property TowarOpis As String = ""
        Public Property Kategoria As CDNHeal.Kategoria
        Public Property KategoriaOpis As String = ""

        ''' <summary>Setting it takes the product's rate, flag, unit and name.</summary>
        Public Property TowarID As Integer
            Get
                Return _TowarID
            End Get
            Set(value As Integer)
                _TowarID = value
                _Towar = New CDNBase.ICollection With {.Sesja = Sesja, .Typ = GetType(CDNTwrb1.Towar)}.Znajdz("Twr_TwrID = ?", value)
                Stawka = _Towar.Stawka : Flaga = _Towar.Flaga : JM = _Towar.JM : TowarNazwa = _Towar.Nazwa
            End Set
        End Property

        Public ReadOnly Property Towar As CDNTwrb1.Towar
            Get
                Return _Towar
            End Get
        End Property

        Public ReadOnly Property Atrybuty As CDNBase.ICollection
            Get
                Return Kolekcja(GetType(Atrybut))
            End Get
        End Property

        Public Sub UstawNazweTowaru(Nazwa As String)
            TowarNazwa = Nazwa
        End Sub
    End Class

    ''' <summary>An attribute of a document, a line or a contractor (CDN.DokAtrybuty).</summary>
    Public Class Atrybut
        Inherits CDNBase.Obiekt
        Friend Overrides ReadOnly Property Tabela As String = "cdn.DokAtrybuty"
        Friend Overrides ReadOnly Property Prefiks As String = "DAt_"
        Public Property DeAID As Integer
        Public Property Kod As String = ""
        Public Property Wartosc As String = ""
    End Class

End Namespace

Namespace CDNTwrb1

    Public Class Towary
        Inherits CDNBase.ICollection
    End Class

    Public Class Towar
        Inherits CDNBase.Obiekt
        Friend Overrides ReadOnly Property Tabela As String = "cdn.Towary"
        Friend Overrides ReadOnly Property Prefiks As String = "Twr_"
        Public Property Kod As String
        Public Property Nazwa As String = ""
        Public Property EAN As String
        Public Property Stawka As Double
        Public Property Flaga As Integer
        Public Property JM As String = ""

        ''' <summary>The product's VAT rates by country (TwV_KodKraju).</summary>
        Public ReadOnly Property StawkiVAT As CDNBase.ICollection
            Get
                Return Kolekcja(GetType(StawkaVAT))
            End Get
        End Property
    End Class

    Public Class StawkaVAT
        Inherits CDNBase.Obiekt
        Friend Overrides ReadOnly Property Tabela As String = "cdn.TwrStawkiVAT"
        Friend Overrides ReadOnly Property Prefiks As String = "TwV_"
        Public Property KodKraju As String
        Public Property Stawka As Double
        Public Property Flaga As Integer
    End Class

End Namespace
