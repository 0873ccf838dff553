Imports JK_Bibliotekax_4.JK_Struktury

''' <summary>Login to an Optima company and the work shared by the programs that write to it.</summary>
Public Module JK_Module_Optima

    Public JK_OPT_Login As CDNBase.Logowanie
    Public JK_OPT_Sesja As CDNBase.Sesja
    Public JK_OPT_Firma As String = ""

    Public Enum JK_OPT_Dodaj_Atrybut_Do_Obiektu_HA_Enum_TypObiektu
        Dokument_0 = 0
        Pozycja_1 = 1
    End Enum

    ''' <summary>
    ''' Logs in to the company chosen in the ComboBox, with the operator and password from the
    ''' settings. Reports a failure and returns False.
    ''' </summary>
    Public Function JK_CDN_Logowanie_OPT(Moduly As String, CB_Firmy As ComboBox, Aplikacja As CDNBase.ApplicationClass,
                                         ByRef Login As CDNBase.Logowanie, Czy_Komunikat_Sukcesu As Boolean,
                                         Forma As Object, Czy_Odswiezyc As Boolean) As Boolean
        Dim Firma = (CB_Firmy.Text & "").Trim
        Try
            If Firma = "" Then Throw New Exception("nie wybrano firmy.")
            Login = Aplikacja.Zaloguj(Rejestr_Odczytaj("Operator Optimy").ToString, Rejestr_Odczytaj("Hasło operatora Optimy").ToString, Firma)
            JK_OPT_Firma = Firma
            If Czy_Komunikat_Sukcesu Then Form_Status_Dodaj_Opis("#NZalogowano do firmy: " & Firma & " (moduły: " & Moduly & ")")
            If Czy_Odswiezyc Then Application.DoEvents()
            Return True
        Catch ex As Exception
            _Bledy_Obsluga_Komunikatow_Catch("#CBłąd logowania do Optimy (firma: " & Firma & ")!", ex, _Tlo.Czerwone, _Ikona.Blad)
            If TypeOf Forma Is Form_Pusta Then TSL_Status_Ustaw_IkoneTekst(Forma, Nothing, "Błąd logowania do Optimy!")
            Return False
        End Try
    End Function

    Public Sub Wylogowanie(Forma As Object, Czy_Komunikat As Boolean)
        If JK_OPT_Login IsNot Nothing Then JK_OPT_Login.Wyloguj()
        JK_OPT_Login = Nothing
        JK_OPT_Sesja = Nothing
        If Czy_Komunikat Then Form_Status_Dodaj_Opis("Wylogowano z Optimy.")
    End Sub

    ''' <summary>6 for a NIP country other than PL, 10 when that country is in the EU, else 0.</summary>
    Public Function Ustal_Eksport(_Podmiot As Podmiot) As Integer
        Dim Kraj = (_Podmiot.Nip_Kraj & "").Trim
        If Kraj = "" Or Kraj = "PL" Then Return 0
        Dim Nazwa = JK_NIP.JK_Oddaj_Kraj_UE_Nazwa(Kraj)
        Return If(Nazwa.Trim <> "" And Nazwa.Trim <> "PL", 10, 6)
    End Function

    ''' <summary>
    ''' Adds each attribute to the document or line through its definition (DeA_Typ = 2). With
    ''' Dzielic, a value over 1024 (document) or 100 (line) characters becomes several attributes.
    ''' For a document, the setting "Dopisuj atrybuty dokumentu również do Opisu dokumentu" = Tak
    ''' also appends "kod: wartość" to Uwagi.
    ''' </summary>
    Public Sub JK_OPT_Dodaj_Atrybuty_Do_Obiektu_HA(Obiekt As Object, Typ As JK_OPT_Dodaj_Atrybut_Do_Obiektu_HA_Enum_TypObiektu,
                                                   Dzielic As Boolean, Atrybuty As List(Of Atrybuty_Class.Atrybut),
                                                   Forma As Form_Pusta, Czy_Aktualizowac As Boolean)
        If Atrybuty Is Nothing Then Return
        Dim Dlugosc = If(Typ = JK_OPT_Dodaj_Atrybut_Do_Obiektu_HA_Enum_TypObiektu.Dokument_0, 1024, 100)
        Dim Do_Opisu = Typ = JK_OPT_Dodaj_Atrybut_Do_Obiektu_HA_Enum_TypObiektu.Dokument_0 AndAlso
            Rejestr_Odczytaj("Dopisuj atrybuty dokumentu również do Opisu dokumentu <Tak/Nie>").ToString.Trim.ToUpper = "TAK"
        For Each Atrybut In Atrybuty
            Try
                TSL_Status_Ustaw_IkoneTekst(Forma, Nothing, "dodaję atrybut: " & Atrybut.Kod)
                Dim Definicja = JK_OPT_Sesja.CreateObject("CDN.DefAtrybuty").Item(" DeA_Typ = 2 and DeA_Kod = '" & Replace(Atrybut.Kod, "'", "''") & "'")
                Dim Wartosc = If(Atrybut.Wartosc, "")
                Dim Czesci As New List(Of String)
                Do
                    Dim Ile = If(Dzielic, Math.Min(Dlugosc, Wartosc.Length), Wartosc.Length)
                    Czesci.Add(Wartosc.Substring(0, Ile))
                    Wartosc = Wartosc.Substring(Ile)
                Loop While Wartosc <> ""
                For Each Czesc In Czesci
                    Dim Nowy As Object = Nothing
                    If Czy_Aktualizowac Then
                        For Each Istniejacy In Obiekt.Atrybuty
                            If Istniejacy.Kod = Atrybut.Kod Then Nowy = Istniejacy
                        Next
                    End If
                    If Nowy Is Nothing Then Nowy = Obiekt.Atrybuty.AddNew()
                    Nowy.DeAID = Definicja.ID
                    Nowy.Kod = Atrybut.Kod
                    Nowy.Wartosc = Czesc
                Next
                If Do_Opisu Then Obiekt.Uwagi = Obiekt.Uwagi & If(Obiekt.Uwagi & "" <> "", vbCrLf, "") & Atrybut.Kod & ": " & Atrybut.Wartosc
            Catch ex As Exception
                _Bledy_Obsluga_Komunikatow_Catch("#CBłąd dodawania atrybutu: " & Atrybut.Kod, ex)
            End Try
        Next
    End Sub

End Module
