''' <summary>The job "Generuj dokumenty RO": Importuj_Dane, then Generuj_Dokumenty_RO into the company DEMO.</summary>
Public Class Testy_Generowania

    <Fact>
    Sub Zapisuje_RO_w_Optimie_i_pomija_je_przy_drugim_uruchomieniu()
        ' Bufor "Nie" is what makes TrN_Bufor 0 on every header below.
        Ustaw_Parametry(Bufor:="Nie")
        Wczytaj()
        Okno().BT_Generuj.PerformClick()

        Dim Naglowki = Zapytanie("SELECT TrN_TrNID, TrN_NumerObcy, TrN_NumerString, TrN_Bufor, TrN_Export, TrN_RozliczamPodatekWOSS, Knt_Kod, TrN_Uwagi, TrN_DataWys, TrN_DataDok" &
                                 " FROM cdn.TraNag JOIN cdn.Kontrahenci ON Knt_KntID = TrN_PodmiotID ORDER BY TrN_TrNID").Rows
        Assert.Equal({"1001", "1002", "1003", "1004"}, Naglowki.Cast(Of DataRow).Select(Function(w) w("TrN_NumerObcy")))
        Assert.Equal({"RO/1/2026", "RO/2/2026", "RO/3/2026", "RO/4/2026"}, Naglowki.Cast(Of DataRow).Select(Function(w) w("TrN_NumerString")))
        Assert.All(Naglowki.Cast(Of DataRow), Sub(w) Assert.Equal(0, w("TrN_Bufor")))
        ' Payers end up under a code, the undefined contractor, or the full NIP. Only the German
        ' one gets export 10 and OSS settlement.
        Assert.Equal({"ABC", "!NIEOKREŚLONY!", "PL7740001454", "DE811569869"}, Naglowki.Cast(Of DataRow).Select(Function(w) w("Knt_Kod")))
        Assert.Equal({0, 0, 0, 10}, Naglowki.Cast(Of DataRow).Select(Function(w) w("TrN_Export")))
        Assert.Equal(1, Naglowki(3)("TrN_RozliczamPodatekWOSS"))
        Assert.Equal(10.0, (Naglowki(0)("TrN_DataWys") - Naglowki(0)("TrN_DataDok")).TotalDays)
        Assert.StartsWith("Aplikacja: ", Naglowki(0)("TrN_Uwagi"))
        Assert.Equal(10, Zapytanie("SELECT Knt_Export FROM cdn.Kontrahenci WHERE Knt_Kod = 'DE811569869'").Rows(0)(0))

        Dim Pozycje = Zapytanie("SELECT TrE_TrNID, Twr_Kod, TrE_IloscJM, TrE_CenaT, TrE_Stawka, TrE_Flaga FROM cdn.TraElem" &
                                " JOIN cdn.Towary ON Twr_TwrID = TrE_TowarID ORDER BY TrE_TrEID").Rows.Cast(Of DataRow)
        ' Joins Twr_Kod, TrE_IloscJM, TrE_CenaT, TrE_Stawka and TrE_Flaga in the current culture,
        ' so the expected decimal commas need a culture that writes them.
        Dim Opis = Function(w As DataRow) String.Join(" ", w.ItemArray.Skip(1))
        Assert.Equal({"KUBEK-01 2 29,99 23 2", "HERBATA-02 2,5 12,5 8 2", "Kurier 1 14,99 23 2"},
                     Pozycje.Where(Function(w) w(0) = Naglowki(0)(0)).Select(Opis))
        Assert.Equal({"USLUGA-05 1 100 0 3", "KURS-06 1 250 0 1"}, Pozycje.Where(Function(w) w(0) = Naglowki(2)(0)).Take(2).Select(Opis))
        Assert.Equal({"SOK-07 4 7,99 7 2", "Kurier 1 29,99 19 2"}, Pozycje.Where(Function(w) w(0) = Naglowki(3)(0)).Select(Opis))

        Assert.Equal(4, Zapytanie("SELECT COUNT(DISTINCT DAt_TrNID) FROM cdn.DokAtrybuty WHERE DAt_Kod = 'Aplikacja' AND DAt_WartoscTxt LIKE '% [v. %]'").Rows(0)(0))
        Assert.Contains("nie znalazłem towaru: BRAK-99 (5909999999999) ; Przerywam import dokumentu!", Log)
        Assert.Contains("Koniec importu.", Log)

        ' Ustaw_Parametry also clears the log, so the skip message comes from the second run
        ' alone.
        Ustaw_Parametry()
        Wczytaj()
        Okno().BT_Generuj.PerformClick()
        Assert.Contains("Pominięto 4 zamówienia.", Log)
        Assert.Equal(4, Zapytanie("SELECT COUNT(*) FROM cdn.TraNag").Rows(0)(0))

        ' Orders of 2025 with no payer NIP: the first has no ID and a payer code, the second a number
        ' other than its ID and nothing to find or create the payer by.
        Ustaw_Parametry(Zakladaj_Kontrahenta:="Tak")
        ' Two hand-built orders replace the loaded ones. The expected " ABC" and "E-2" show
        ' TrN_NumerObcy taking NumerIDObcegoDokumentu, not NumerObcyDokumentu.
        _Dokumenty_HA = New Dokumenty_HA_Class
        For Each Id In {"", "E-2"}
            Dim Dokument As New Dokument_HA_Class With {.NumerIDObcegoDokumentu = Id, .NumerObcyDokumentu = "Z" & Id,
                .Data_Dokumentu = #1/5/2025#, .Data_Operacji = #1/5/2025#, .Data_Wystawienia = #1/5/2025#}
            If Id = "" Then Dokument.Platnik.Kod = "ABC" : Dokument.Odbiorca.Adres.Email = "odbiorca@example.com"
            Dokument.DodajPozycje(New Dokument_HA_Class.Pozycja_HA With {.KodTowaru = "KUBEK-01", .Ilosc = 1, .CenaT = 10, .CenaWWD = 10})
            _Dokumenty_HA.AddNew(Dokument)
        Next
        Okno().BT_Generuj.PerformClick()
        ' The first payer is found by code ABC. The second, with neither code nor NIP, gets the
        ' undefined contractor even with creation switched on.
        Assert.Equal({" ABC", "E-2 !NIEOKREŚLONY!"}, Zapytanie("SELECT TrN_NumerObcy, Knt_Kod FROM cdn.TraNag JOIN cdn.Kontrahenci" &
                     " ON Knt_KntID = TrN_PodmiotID WHERE TrN_NumerString LIKE 'RO/%/2025' ORDER BY TrN_TrNID").Rows.Cast(Of DataRow).Select(Function(w) w(0) & " " & w(1)))
        Ustaw_Parametry(Zakladaj_Kontrahenta:="Tak")
        Okno().BT_Generuj.PerformClick()
        ' Generating the same two orders again counts only one as skipped.
        Assert.Contains("Pominięto 1 zamówienia.", Log)
        Ustaw_Parametry()
    End Sub

    <Fact>
    Sub Firma_bez_zrodla_danych_konczy_sie_bledem()
        Ustaw_Parametry()
        ' Loading orders first lets generation reach the login. A company with no data source
        ' makes it fail, return False and log the company's name.
        Wczytaj()
        Dim Firmy As New ComboBox
        Firmy.Items.Add("BRAK")
        Firmy.SelectedIndex = 0
        Assert.False(Generuj_Dokumenty_RO(Firmy, Okno()))
        Assert.Contains("Błąd logowania do Optimy (firma: BRAK)!", Log)
    End Sub

End Class
