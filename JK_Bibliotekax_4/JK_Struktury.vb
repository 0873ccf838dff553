''' <summary>The documents, parties, addresses and attributes that a job passes along. -2147483647 means "not set".</summary>
Namespace JK_Struktury

    Public Enum StawkaVAT_Flaga_Enum
        ZW = 1
        VAT_Z_Numerycznej = 2
        PNP = 3
        brakFlaga_4 = 4
    End Enum

    Public Enum RodzajTransakcji_Enum
        Eksport_5 = 5
        Import_8 = 8
        Import_uslug_9 = 9
    End Enum

    ''' <summary>
    ''' Dokumenty_HA stays Nothing until the first AddNew creates the list, so a reader must check
    ''' for Nothing.
    ''' </summary>
    Public Class Dokumenty_HA_Class
        Public Dokumenty_HA As List(Of Dokument_HA_Class)

        Public Sub AddNew(Dokument As Dokument_HA_Class)
            If Dokumenty_HA Is Nothing Then Dokumenty_HA = New List(Of Dokument_HA_Class)
            Dokumenty_HA.Add(Dokument)
        End Sub
    End Class

    Public Class Dokument_HA_Class
        Public NumerIDObcegoDokumentu As String = ""
        Public NumerPelny As String = ""
        Public NumerObcyDokumentu As String = ""
        Public Data_Dokumentu As Date
        Public Data_Operacji As Date
        Public Data_Wystawienia As Date
        Public FormaPlat As String
        Public Waluta As String
        Public Opis As String = ""
        Public Platnik As New Podmiot
        Public Odbiorca As New Podmiot
        ''' <summary>
        ''' Atrybuty stays Nothing unless a caller assigns a list.
        ''' JK_OPT_Dodaj_Atrybuty_Do_Obiektu_HA then returns without doing anything.
        ''' </summary>
        Public Atrybuty As List(Of Atrybuty_Class.Atrybut)
        Public Pozycje As New List(Of Pozycja_HA)

        Public Sub DodajPozycje(Pozycja As Pozycja_HA)
            Pozycje.Add(Pozycja)
        End Sub

        Public Class Pozycja_HA
            Public TwrID As Integer
            Public KodTowaru As String = ""
            Public EAN As String
            Public Nazwa As String
            Public Opis As String
            Public JM As String
            Public Ilosc As Double
            Public CenaT As Double = -2147483647
            Public CenaWWD As Double = -2147483647
            Public Rabat As Double = -2147483647
            Public StawkaVAT As Double = -2147483647
            Public StawkaVAT_FLAGA As Integer = -2147483647
            Public KategoriaID As Integer = -2147483647
            Public KategoriaOpis As String
            ''' <summary>
            ''' This holder's own list is Nothing until DodajAtrybut is first called. Passing
            ''' Atrybuty.Atrybuty on for a line with no attributes therefore adds none.
            ''' </summary>
            Public Atrybuty As New Atrybuty_Class
        End Class
    End Class

    Public Class Podmiot
        Public Enum Finalny_Enum
            Firma = 0
            Paragon = 1
        End Enum

        Public Enum _PodmiotTyp
            Odbiorca_1 = 1
        End Enum

        ''' <summary>
        ''' -1 here, not the -2147483647 used on the line fields.
        ''' </summary>
        Public KntID As Integer = -1
        Public Kod As String
        Public Nazwa As String
        Public Nazwa1 As String
        Public Nazwa2 As String
        Public Nazwa3 As String
        Public Nip As String = ""
        ''' <summary>
        ''' Ustal_Eksport treats "" and "PL" alike as domestic (0), so a party with no country
        ''' letters counts as Polish.
        ''' </summary>
        Public Nip_Kraj As String = ""
        Public PESEL As String
        Public Finalny As Finalny_Enum
        Public PodmiotTyp As _PodmiotTyp = _PodmiotTyp.Odbiorca_1
        Public Adres As New Adresy_Class.Adres
        Public Atrybuty_Class As New Atrybuty_Class

        ''' <summary>Splits a name into Nazwa1..3 of at most 50 characters each, at spaces where it can.</summary>
        Public Sub Nazwa_rozbij_na_123(Tekst As String)
            ' A name of 50 characters or fewer ends up whole in Nazwa1, with Nazwa2 and Nazwa3 set
            ' to "".
            Nazwa = (Tekst & "").Trim
            Dim Czesci(2) As String
            Dim Reszta = Nazwa
            For i = 0 To 2
                Dim Dlugosc = Math.Min(50, Reszta.Length)
                ' LastIndexOf searches backwards from index Dlugosc inclusive, so the cut falls on
                ' the last space at or before position 50. For example, a 70-character name with
                ' its last such space at index 44 gives a 44-character first part and a
                ' 25-character second part, since the space itself is trimmed away. With no space,
                ' the cut falls at exactly 50 characters.
                If Dlugosc < Reszta.Length AndAlso i < 2 AndAlso Reszta.LastIndexOf(" "c, Dlugosc) > 0 Then Dlugosc = Reszta.LastIndexOf(" "c, Dlugosc)
                ' The third part takes whatever is left, so no text of the name is dropped.
                If i = 2 Then Dlugosc = Reszta.Length
                Czesci(i) = Reszta.Substring(0, Dlugosc).Trim
                ' Trimming the remainder removes the space that the cut landed on, so the next
                ' part never starts with a space.
                Reszta = Reszta.Substring(Dlugosc).Trim
            Next
            Nazwa1 = Czesci(0) : Nazwa2 = Czesci(1) : Nazwa3 = Czesci(2)
        End Sub

        ''' <summary>"DE 123-45" gives Nip_Kraj "DE" and Nip "12345"; a NIP with no letters keeps Nip_Kraj.</summary>
        Public Sub NIP_rozbij_na_NIP_i_kraj(Tekst As String)
            ' Hyphens and spaces are removed and letters are upper-cased first, so "de 123-45" is
            ' read the same way as "DE12345".
            Dim Czysty = (Tekst & "").Replace("-", "").Replace(" ", "").Trim.ToUpper
            ' The prefix is split off only when something follows it. A text of exactly two
            ' letters, such as "AT", becomes the whole Nip and leaves Nip_Kraj unchanged.
            ' Char.IsLetter accepts any letter, not only A to Z.
            If Czysty.Length > 2 AndAlso Char.IsLetter(Czysty(0)) AndAlso Char.IsLetter(Czysty(1)) Then
                Nip_Kraj = Czysty.Substring(0, 2)
                Czysty = Czysty.Substring(2)
            End If
            Nip = Czysty
        End Sub

        Public Function Nip_Pelny() As String
            ' Nip_Kraj "DE" with Nip "12345" gives "DE12345". With Nip_Kraj "" the result is the
            ' bare number.
            Return (Nip_Kraj & "").Trim & (Nip & "").Trim
        End Function
    End Class

    Public Class Adresy_Class
        Public Class Adres
            Public Enum _TypAdresu
                Biezacy_1 = 1
            End Enum

            Public Ulica As String
            Public NrDomu As String
            Public NrLokalu As String
            Public KodPocztowy As String
            Public Miasto As String
            Public Kraj As String
            Public Kraj_ISO As String
            Public Email As String
            Public Telefon As String
            Public AdresDodatkowy As String
            Public Gmina As String
            Public Powiat As String
            Public Poczta As String
            Public Wojewodztwo As String
            Public KontoBankowe As String
            Public TypAdresu As _TypAdresu = _TypAdresu.Biezacy_1
        End Class
    End Class

    Public Class Atrybuty_Class
        Public Class Atrybut
            Public Kod As String
            Public Wartosc As String
        End Class

        Public Atrybuty As List(Of Atrybut)

        Public Sub DodajAtrybut(Nowy As Atrybut)
            ' Atrybuty is created on the first DodajAtrybut, so a holder that never received an
            ' attribute keeps Nothing.
            If Atrybuty Is Nothing Then Atrybuty = New List(Of Atrybut)
            Atrybuty.Add(Nowy)
        End Sub
    End Class

End Namespace
