''' <summary>The job "Wczytaj zamówienia": Importuj_Dane against the ERLI stand-in.</summary>
Public Class Testy_Importu

    ''' <summary>
    ''' The raw search over the whole month returns ids 1005 and 1006 as well, so the import itself
    ''' leaves those two out while keeping the other five in ascending id order.
    ''' </summary>
    <Fact>
    Sub Wczytuje_gotowe_zamowienia_z_zakresu_wersji_demo()
        Ustaw_Parametry()
        Dim Dokumenty = Wczytaj()
        Assert.Equal({"1001", "1002", "1003", "1004", "1007"}, Dokumenty.Keys.ToArray)
        Assert.Contains("dane sklepu: NIP: 5252248481 nazwa: Sklep Żółta Łódź Sp. z o.o.", Log)
        Assert.Contains("Wersja DEMO importuje dokumenty od: 2026-11-01 do: 2026-11-10", Log)
        Assert.Contains("Wczytano dane z API (dokumentów: 5).", Log)
        ' A full page is followed by the next one, from the last id on.
        Dim Wszystkie = Newtonsoft.Json.Linq.JArray.Parse(Get_orders_search(#11/1/2026#, #11/30/2026#, 2))
        ' With a page size of 2, the seven ids span four requests (2+2+2+1), so this checks that
        ' the pages are joined in order, with no id repeated or lost.
        Assert.Equal({"1001", "1002", "1003", "1004", "1005", "1006", "1007"}, Wszystkie.Select(Function(z) CStr(z("id"))))
    End Sub

    <Fact>
    Sub Platnik_i_odbiorca_firmy_oraz_osoby_prywatnej()
        Ustaw_Parametry()
        Dim Dokumenty = Wczytaj()
        Dim Firma = Dokumenty("1001")
        Assert.Equal(Podmiot.Finalny_Enum.Firma, Firma.Platnik.Finalny)
        Assert.Equal("5261040828", Firma.Platnik.Nip)
        ' A company payer's name is the company name followed by the buyer's name.
        Assert.Equal("Firma ABC Sp. z o.o. Anna Nowak", Firma.Platnik.Nazwa1)
        Assert.Equal({"Marszałkowska", "10", "4", "00-001", "Warszawa", "PL"},
                     {Firma.Platnik.Adres.Ulica, Firma.Platnik.Adres.NrDomu, Firma.Platnik.Adres.NrLokalu,
                      Firma.Platnik.Adres.KodPocztowy, Firma.Platnik.Adres.Miasto, Firma.Platnik.Adres.Kraj})
        Assert.Equal("Firma ABC Sp. z o.o. Anna Nowak", Firma.Odbiorca.Nazwa)
        Assert.Equal("anna.nowak@example.com", Firma.Odbiorca.Adres.Email)
        ' The e-mail goes only to the recipient's address, not to the company payer's address.
        Assert.Null(Firma.Platnik.Adres.Email)
        ' Compared in UTC, so the check holds whatever the machine's time zone is.
        Assert.Equal(#11/2/2026 10:10:00 AM#, Firma.Data_Dokumentu.ToUniversalTime)

        Dim Prywatny = Dokumenty("1002")
        ' A buyer without a tax number becomes a receipt (Paragon) payer with an empty, not
        ' missing, NIP.
        Assert.Equal(Podmiot.Finalny_Enum.Paragon, Prywatny.Platnik.Finalny)
        Assert.Equal("", Prywatny.Platnik.Nip)
        Assert.Equal("Jan Kowalski", Prywatny.Platnik.Nazwa1)
        Assert.Equal("Jan Kowalski", Prywatny.Odbiorca.Nazwa1)
        Assert.Equal("jan.kowalski@example.com", Prywatny.Platnik.Adres.Email)
        ' A missing flat number stays Nothing rather than an empty string.
        Assert.Null(Prywatny.Odbiorca.Adres.NrLokalu)
        Assert.Equal("+48600300400", Prywatny.Platnik.Adres.Telefon)

        Dim Niemiecka = Dokumenty("1004")
        ' A foreign tax number is split into its country prefix and the bare number.
        Assert.Equal({"DE", "811569869", "DE"}, {Niemiecka.Platnik.Nip_Kraj, Niemiecka.Platnik.Nip, Niemiecka.Platnik.Adres.Kraj})
    End Sub

    <Fact>
    Sub Pozycje_ze_stawkami_VAT_i_dostawa()
        Ustaw_Parametry()
        Dim Dokumenty = Wczytaj()
        Dim Pozycje = Dokumenty("1001").Pozycje
        Assert.Equal(3, Pozycje.Count)
        Assert.Equal({"KUBEK-01", "5901234560011"}, {Pozycje(0).KodTowaru, Pozycje(0).EAN})
        Assert.Equal({2, 29.99, 29.99, 23}, {Pozycje(0).Ilosc, Pozycje(0).CenaT, Pozycje(0).CenaWWD, Pozycje(0).StawkaVAT})
        Assert.Equal(StawkaVAT_Flaga_Enum.VAT_Z_Numerycznej, CType(Pozycje(0).StawkaVAT_FLAGA, StawkaVAT_Flaga_Enum))
        ' Quantities may be fractional, here 2.5.
        Assert.Equal({2.5, 12.5, 8}, {Pozycje(1).Ilosc, Pozycje(1).CenaT, Pozycje(1).StawkaVAT})
        Assert.Equal({"Kurier"}, {Pozycje(2).KodTowaru})
        ' Delivery is appended as the last item, coded "Kurier", with quantity 1 and the delivery
        ' price.
        Assert.Equal({1, 14.99, -2147483647}, {Pozycje(2).Ilosc, Pozycje(2).CenaT, Pozycje(2).StawkaVAT})

        Dim Bez_Dostawy = Dokumenty("1002").Pozycje
        ' Order 1002 yields only its two goods lines, and no delivery line is added.
        Assert.Equal({5.0, 0.0}, Bez_Dostawy.Select(Function(p) p.StawkaVAT))

        Dim Zwolnione = Dokumenty("1003").Pozycje
        ' Exempt and not-taxed lines carry their kind in the flag, and the numeric rate is 0,
        ' unlike order 1001 where the flag says the rate comes from the number.
        Assert.Equal({StawkaVAT_Flaga_Enum.PNP, StawkaVAT_Flaga_Enum.ZW}, {Zwolnione(0).StawkaVAT_FLAGA, Zwolnione(1).StawkaVAT_FLAGA})
        Assert.Equal({0.0, 0.0}, {Zwolnione(0).StawkaVAT, Zwolnione(1).StawkaVAT})
    End Sub

    <Fact>
    Sub Forma_platnosci_z_API_albo_domyslna()
        Ustaw_Parametry()
        Assert.Equal({"przelew", "przelew"}, {Wczytaj()("1001").FormaPlat, Wczytaj()("1002").FormaPlat})
        ' With this setting the payment form read from the API replaces the default "przelew".
        Ustaw_Parametry(Tylko_Domyslna_Platnosc:="Nie")
        Dim Dokumenty = Wczytaj()
        Assert.Equal({"karta", "pobranie", "przelew"}, {Dokumenty("1001").FormaPlat, Dokumenty("1002").FormaPlat, Dokumenty("1003").FormaPlat})
    End Sub

    <Fact>
    Sub Zly_klucz_zglaszany_w_oknie_statusu()
        Ustaw_Parametry(Klucz:="zly-klucz")
        ' The click runs the whole load through the form, so the error reaches the status log.
        Okno().BT_Wczytaj.PerformClick()
        Assert.Contains("Błąd pobierania danych sklepu", Log)
        Assert.Contains("401", Log)
        ' The failure stops the load at the shop-data step, before orders are read.
        Assert.DoesNotContain("Błąd wczytywania zamówień!", Log)
    End Sub

End Class
