Imports JK_Bibliotekax_4.JK_Module_Optima

''' <summary>The rules of JK_Bibliotekax_4 that the jobs rest on.</summary>
Public Class Testy_Biblioteki

    <Fact>
    Sub Okno_parametrow_zapisuje_wartosci_do_rejestru()
        Ustaw_Parametry()
        Dim Parametry As New Form_Parametry
        Parametry.Show()
        ' Rows are keyed by the parameter name in column 1. Column 0 holds the group and column 2
        ' the editable value. ToDictionary throws if two rows carry the same name.
        Dim Wiersze = Parametry.DGV_Parametry.Rows.Cast(Of DataGridViewRow).ToDictionary(Function(w) w.Cells(1).Value.ToString)
        Assert.Equal("API ERLI", Wiersze("klucz API").Cells(0).Value)
        Assert.Equal({"Tak", "Nie"}, CType(Wiersze("Czy zapisywać dokumenty do Bufora <Tak/Nie>").Cells(2), DataGridViewComboBoxCell).Items.Cast(Of String))
        Wiersze("klucz API").Cells(2).Value = "nowy-klucz"
        Wiersze("Czy zapisywać dokumenty do Bufora <Tak/Nie>").Cells(2).Value = "Nie"
        Parametry.BT_Zapisz.PerformClick()
        ' Only the two edited rows change; the address read back afterwards shows that saving
        ' keeps untouched values.
        Assert.Equal("nowy-klucz", Rejestr_Odczytaj("klucz API"))
        Assert.Equal("Nie", Rejestr_Odczytaj("Czy zapisywać dokumenty do Bufora <Tak/Nie>"))
        Assert.Equal(Environment.GetEnvironmentVariable("ERLI_ADRES"), Rejestr_Odczytaj("Adres API"))
        ' Puts the key and buffer setting back for the tests that follow.
        Ustaw_Parametry()
    End Sub

    <Fact>
    Sub NIP_i_nazwa_podmiotu_rozbijane()
        Dim Platnik As New Podmiot
        ' The letters are upper-cased into Nip_Kraj, dashes and spaces leave the digits, and
        ' Nip_Pelny joins both. A number with no letters leaves the country empty.
        Platnik.NIP_rozbij_na_NIP_i_kraj("de 811-569 869")
        Assert.Equal({"DE", "811569869", "DE811569869"}, {Platnik.Nip_Kraj, Platnik.Nip, Platnik.Nip_Pelny})
        Dim Krajowy As New Podmiot
        Krajowy.NIP_rozbij_na_NIP_i_kraj("526-104-08-28")
        Assert.Equal({"", "5261040828"}, {Krajowy.Nip_Kraj, Krajowy.Nip})

        Dim Nazwa = " Przedsiębiorstwo Produkcyjno Handlowo Usługowe Zielona Dolina Spółka z ograniczoną odpowiedzialnością Oddział w Płocku"
        ' The trimmed name stays whole in Nazwa and is cut at spaces into parts of 46, 35 and 35
        ' characters. Each part stops before the word that would take it to 54.
        Platnik.Nazwa_rozbij_na_123(Nazwa)
        Assert.Equal(Nazwa.Trim, Platnik.Nazwa)
        Assert.Equal("Przedsiębiorstwo Produkcyjno Handlowo Usługowe", Platnik.Nazwa1)
        Assert.Equal("Zielona Dolina Spółka z ograniczoną", Platnik.Nazwa2)
        Assert.Equal("odpowiedzialnością Oddział w Płocku", Platnik.Nazwa3)
    End Sub

    <Fact>
    Sub Kraje_i_procedura_eksportu()
        Assert.Equal({"DE", "DE", "", "CH"}, {JK_NIP.JK_Oddaj_Kraj_UE_ISO("Niemcy"), JK_NIP.JK_Oddaj_Kraj_UE_ISO("de"),
                                             JK_NIP.JK_Oddaj_Kraj_UE_ISO("Szwajcaria"), JK_NIP.JK_Oddaj_Kraj_ISO("SZWAJCARIA")})
        Assert.Equal({"Słowacja", ""}, {JK_NIP.JK_Oddaj_Kraj_UE_Nazwa("sk"), JK_NIP.JK_Oddaj_Kraj_UE_Nazwa("CH")})
        ' The export code follows the payer's country: empty or PL gives 0, SK gives 10, and CH,
        ' which the EU lookups reject, gives 6.
        Assert.Equal({0, 0, 10, 6}, {"", "PL", "SK", "CH"}.Select(Function(k) Ustal_Eksport(New Podmiot With {.Nip_Kraj = k})))
    End Sub

    <Fact>
    Sub Atrybuty_dzielone_wg_dlugosci_i_dopisywane_do_opisu()
        Ustaw_Parametry()
        ' The session made from this login is what CreateObject works on and what Wylogowanie
        ' closes at the end.
        Assert.True(JK_CDN_Logowanie_OPT("KB;HA", Okno().CB_Firmy, New CDNBase.ApplicationClass, JK_OPT_Login, False, Nothing, False))
        JK_OPT_Sesja = JK_OPT_Login.CreateSession
        Dim Dokument = JK_OPT_Sesja.CreateObject("CDN.DokumentyHaMag").AddNew()
        Dim Dlugi = New Atrybuty_Class.Atrybut With {.Kod = "Aplikacja", .Wartosc = New String("x"c, 2100)}
        JK_OPT_Dodaj_Atrybuty_Do_Obiektu_HA(Dokument, JK_OPT_Dodaj_Atrybut_Do_Obiektu_HA_Enum_TypObiektu.Dokument_0, True, New List(Of Atrybuty_Class.Atrybut) From {Dlugi}, Nothing, False)
        ' With splitting on, the 2100-character header value becomes 1024 + 1024 + 52, while Uwagi
        ' gets the code and the whole value.
        Assert.Equal({1024, 1024, 52}, CType(Dokument.Atrybuty, IEnumerable).Cast(Of Object).Select(Function(a) CStr(a.Wartosc).Length))
        Assert.Equal("Aplikacja: " & Dlugi.Wartosc, Dokument.Uwagi)

        Dim Pozycja = Dokument.Elementy.AddNew()
        JK_OPT_Dodaj_Atrybuty_Do_Obiektu_HA(Pozycja, JK_OPT_Dodaj_Atrybut_Do_Obiektu_HA_Enum_TypObiektu.Pozycja_1, True, New List(Of Atrybuty_Class.Atrybut) From {Dlugi}, Nothing, False)
        ' A position turns the same value into 21 pieces, so its pieces are shorter than a
        ' header's. With splitting off, only one attribute is made.
        Assert.Equal(21, Pozycja.Atrybuty.Count)
        Dim Bez_Dzielenia = JK_OPT_Sesja.CreateObject("CDN.DokumentyHaMag").AddNew()
        JK_OPT_Dodaj_Atrybuty_Do_Obiektu_HA(Bez_Dzielenia, JK_OPT_Dodaj_Atrybut_Do_Obiektu_HA_Enum_TypObiektu.Dokument_0, False, New List(Of Atrybuty_Class.Atrybut) From {Dlugi}, Nothing, False)
        Assert.Equal(1, Bez_Dzielenia.Atrybuty.Count)
        Wylogowanie(Nothing, False)
    End Sub

End Class
