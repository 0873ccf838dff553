' Imports orders into Optima as documents of type 308 from the records in _Dokumenty_HA, under
' settings that the settings sub registers and Generuj_Dokumenty_RO reads back.
' Generuj_Dokumenty_RO logs in, may first drop orders already imported through
' Kontrola_Duplikacji_RO_TrN_NumerObcy_Local, and then walks the records in order. Consecutive
' records with the same external ID share one document, whose header it builds itself;
' JK_OPT_Dodaj_Pozycje_HA adds each record's lines. Missing contractors are created through
' JK_OPT_Dodaj_KNT in a session of their own. The current document, the contractor collection and
' the shared session JK_OPT_Sesja are module state, replaced for each group and saved when the ID
' changes or the loop ends.
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.JK_Funkcje_Graficzne
Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_Bibliotekax_4.Module_Form_Status
Imports JK_Bibliotekax_4.JK_Struktury
Imports JK_Bibliotekax_4.JK_Module_Optima
Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports JK_Bibliotekax_4.JK_TreeView

Module GenerujDokumenty_RO
    ''' <summary>
    ''' Collection from the current group's session; Faktura is created by its AddNew, so each group
    ''' gets a new collection with its new session.
    ''' </summary>
    Public Faktury As CDNHlmn.DokumentyHaMag
    ''' <summary>
    ''' Document being filled for the current group. The header code and every
    ''' JK_OPT_Dodaj_Pozycje_HA call for that group write to it, and the save after the loop uses
    ''' whatever this holds last.
    ''' </summary>
    Public Faktura As CDNHlmn.IDokumentHaMag
    ''' <summary>
    ''' Contractor collection used for every payer and recipient lookup. It is recreated from
    ''' JK_OPT_Sesja after each new session and again after a contractor is created, right before
    ''' that contractor is looked up by akronim.
    ''' </summary>
    Public Kontrahenci As CDNBase.ICollection

    ''' <summary>
    ''' Payer found or created for the current group; when the recipient has no NIP and the same
    ''' Nazwa1 as the payer, it is also used as the recipient.
    ''' </summary>
    Public KontrahentPlatnik As CDNHeal.IKontrahent
    Public KontrahentOdbiorca As CDNHeal.IKontrahent
    Public Towary As CDNTwrb1.Towary
    Public Towar As CDNTwrb1.Towar

    ''' <summary>
    ''' Input records read by Generuj_Dokumenty_RO in list order; it must hold the records before
    ''' that call. Kontrola_Duplikacji_RO_TrN_NumerObcy_Local removes entries from it in place.
    ''' </summary>
    Public _Dokumenty_HA As Dokumenty_HA_Class

    ''' <summary>
    ''' The texts registered here are the keys that Generuj_Dokumenty_RO reads back with
    ''' Rejestr_Odczytaj. Each must stay identical character for character in both places, or
    ''' the read returns something other than the intended setting.
    ''' </summary>
    Sub MyApp_Par_Dodatkowe_dodaj_parametry_KNF_Generuj_Dokumenty_RO()

        ' Every Tak/Nie setting is read as trimmed, upper-cased text compared with "TAK", so any
        ' value other than Tak in some letter case counts as No.
        MyApp_Par_Dodatkowe.AddNew("Dopisuj atrybuty dokumentu również do Opisu dokumentu <Tak/Nie>", "Tak", "Wspólne", 6, {"Tak", "Nie"})


        MyApp_Par_Dodatkowe.AddNew("Zakładaj wiele atrybutów dokumentu jeżeli wartość jest dłuższa niż 1024 znaków <Tak/Nie>", "Tak", "Wspólne", 6, {"Tak", "Nie"})

        MyApp_Par_Dodatkowe.AddNew("Zakładaj wiele atrybutów pozycji jeżeli wartość jest dłuższa niż 100 znaków <Tak/Nie>", "Tak", "Wspólne", 6, {"Tak", "Nie"})

        MyApp_Par_Dodatkowe.AddNew("Czy kontrolować istnienie zamówienia (sprawdzenie: Nr.zamówienia) <Tak/Nie>", "Tak", "Wspólne", 6, {"Tak", "Nie"})

        MyApp_Par_Dodatkowe.AddNew("Czy zapisywać dokumenty do Bufora <Tak/Nie>", "Tak", "Wspólne", 6, {"Tak", "Nie"})


        MyApp_Par_Dodatkowe.AddNew("Waluta dokumentów", "PLN", "Nagłówek dokumentu")
        ' Used as Knt_Kod in several fallback lookups (no contractor created, recipient not found,
        ' no NIP and no forced creation). Those lookups throw when no contractor has this code,
        ' and the outer Catch of Generuj_Dokumenty_RO then ends the import.
        MyApp_Par_Dodatkowe.AddNew("Kod kontrahenta jednorazowego", "!NIEOKREŚLONY!", "Nagłówek dokumentu")
        ' The key text must stay exactly as written, spelling included, because the read in
        ' Generuj_Dokumenty_RO uses the same text.
        MyApp_Par_Dodatkowe.AddNew("Zawsze zakladaj brakującego Knotrahenta", "Nie", "Nagłówek dokumentu", 6, {"Tak", "Nie"})


        ' Read into an Integer and added in days to the record's Data_Wystawienia to give DataWys:
        ' with 10, a record issued on day N gets day N+10. A non-numeric value fails the
        ' conversion and the import ends in the outer Catch.
        MyApp_Par_Dodatkowe.AddNew("Na ile dni ustawić ważność rezerwacji zamówienia", "10", "Nagłówek dokumentu")
        ' Upper-cased on reading. It selects the active document definition by DDf_Symbol, and the
        ' duplicate check matches numbers that start with it and a slash, such as "RO/".
        MyApp_Par_Dodatkowe.AddNew("Symbol dokumentu RO", "RO", "Nagłówek dokumentu")
        ' Looked up by FPl_Nazwa among active payment forms when the file gives no form or only
        ' the default is allowed. No matching form makes that lookup throw, with no local Catch,
        ' so the import stops.
        MyApp_Par_Dodatkowe.AddNew("Domyślna forma płatności", "przelew", "Nagłówek dokumentu")
        MyApp_Par_Dodatkowe.AddNew("Używaj tylko domyślnej formy płatności", "Tak", "Nagłówek dokumentu", 6, {"Tak", "Nie"})
        ' Code of the document attribute that receives the assembly name and version. The
        ' duplicate check counts only documents that carry this attribute.
        MyApp_Par_Dodatkowe.AddNew("Kod atrybutu z nazwą aplikacji importującej", "Aplikacja", "Nagłówek dokumentu (atrybut)")


        ' When Tak, the document's payer name and address fields come from the file; the
        ' contractor record in Optima is not changed.
        MyApp_Par_Dodatkowe.AddNew("Czy napisywać dane Płatnika z Optimy informacją z pliku <Tak/Nie>", "Nie", "Dane płatnika", 6, {"Tak", "Nie"})

        MyApp_Par_Dodatkowe.AddNew("Czy napisywać dane Odbiorcy z Optimy informacją z pliku <Tak/Nie>", "Nie", "Dane odbiorcy", 6, {"Tak", "Nie"})

        MyApp_Par_Dodatkowe.AddNew("klucz API", "", "API ERLI")
        MyApp_Par_Dodatkowe.AddNew("Adres API", "https://erli.pl/svc/shop-api/", "API ERLI")
        MyApp_Par_Dodatkowe.AddNew("Firmy Optimy (oddzielone ;)", "DEMO", "Optima")
        MyApp_Par_Dodatkowe.AddNew("Operator Optimy", "ADMIN", "Optima")
        MyApp_Par_Dodatkowe.AddNew("Hasło operatora Optimy", "", "Optima")


    End Sub

    ''' <summary>
    ''' Saves JK_OPT_Sesja, which holds the current group's document. A failure is reported and
    ''' swallowed, so the caller goes on with the next group and still reads Faktura.NumerPelny for
    ''' its message. Status goes to Form1, not to the calling form.
    ''' </summary>
    Private Sub Zapis_Sesji()
        Try
            JK_Module_Optima.JK_OPT_Sesja.Save()
        Catch ex As Exception
            _Bledy_Obsluga_Komunikatow_Catch("#CBłąd! (Zapis_Sesji)", ex)
            Form1.TSL_Status.Text = "Błąd! (Zapis_Sesji)"
            Form1.TSL_Status_Ustaw_Ikone(My.Resources.Resources.Uwaga_24x24, True, False)
        End Try

    End Sub

    ''' <summary>
    ''' Removes from _Dokumenty_HA every order whose NumerIDObcegoDokumentu, trimmed, already
    ''' appears as TrN_NumerObcy on a document of type 308 with the given symbol prefix. The
    ''' match counts only on documents that carry the Atr_Aplikacja attribute with a value
    ''' starting with the application name. The comparison is exact and case-sensitive after
    ''' trimming.
    ''' </summary>
    Sub Kontrola_Duplikacji_RO_TrN_NumerObcy_Local(
                                                   Czy_Pomijac_Anulowane As Boolean,
                                                   ByRef _Dokumenty_HA As JK_Struktury.Dokumenty_HA_Class,
                                                   Symbol_Dokumentu As String,
                                                   Atr_Aplikacja As String,
                                                   Optional Forma_Wolajaca As Form_Pusta = Nothing,
                                                   Optional Aplikcja As String = ""
                                                  )
        ' Empty or blank means the running assembly's name; Generuj_Dokumenty_RO passes that name
        ' explicitly anyway.
        If Aplikcja.Trim = "" Then
            Aplikcja = My.Application.Info.AssemblyName
        End If

        Form_Status_Dodaj_Opis("#SStart kontroli duplikacji zamówień...")
        TSL_Status_Ustaw_IkoneTekst(Forma_Wolajaca, My.Resources.Resources.ICO_Szukaj_Formatka_16x16x32bit, "Start kontroli duplikacji zamówień...")

        Dim Ilosc_Usunietych As Integer = 0
        ' Query for the trimmed, distinct external numbers already stored. With the flag set, rows
        ' with TrN_Bufor = -1 are skipped. Quotes in the inputs are doubled for the SQL text. The
        ' application match is a prefix LIKE, so the attribute value written at import ("name [v.
        ' version]") matches for every version. Example: symbol "RO" gives "RO/%", which matches
        ' RO/15 but not PA/15.
        Dim Lista As DataTable = Module_JK_Tabele.Tabela_Select(
            " distinct ltrim(rtrim(TrN_NumerObcy)) as TrN_NumerObcy",
            "CDN.TraNag INNER JOIN CDN.DokAtrybuty ON CDN.TraNag.TrN_TrNID = CDN.DokAtrybuty.DAt_TrNId",
            IIf(Czy_Pomijac_Anulowane, "(TrN_Bufor <> -1) AND ", "") &
            " (LTRIM(RTRIM(TrN_NumerObcy)) <> '')" &
            " AND (TrN_NumerString LIKE '" & Replace(Symbol_Dokumentu, "'", "''") & "/%')" &
            " AND (TrN_TypDokumentu = 308) " &
            " AND (DAt_Kod = '" & Replace(Atr_Aplikacja, "'", "''") & "')" &
            " AND (DAt_WartoscTxt like '" & Replace(Aplikcja, "'", "''") & "%')",
            "", False, 0
        )
        ' The same trimmed values as in the SQL result, so the check below compares trimmed text
        ' on both sides.
        Dim Istniejace_RO_TrN_NumerObcy As New List(Of String)

        For Each Wiersz As DataRow In Lista.Rows
            Istniejace_RO_TrN_NumerObcy.Add(Wiersz("TrN_NumerObcy"))
        Next

        ' Walks from the last index down to 0, so RemoveAt never shifts a record that is still to
        ' be checked. Example: with 3 records, removing index 2 leaves indexes 1 and 0 untouched.
        ' Every record with a matching ID is removed, so all records of a multi-record order go
        ' together.
        For _Ktory_Dokument As Integer = _Dokumenty_HA.Dokumenty_HA.Count - 1 To 0 Step -1
            ' Appending "" turns a Nothing ID into an empty string before Trim. The match uses
            ' NumerIDObcegoDokumentu, while the log lines show NumerObcyDokumentu.
            If Istniejace_RO_TrN_NumerObcy.Contains((_Dokumenty_HA.Dokumenty_HA.Item(_Ktory_Dokument).NumerIDObcegoDokumentu & "").Trim) Then
                Ilosc_Usunietych = Ilosc_Usunietych + 1
                Form_Status_Dodaj_Opis("     pomijam nr. zamówienia: " & (_Dokumenty_HA.Dokumenty_HA.Item(_Ktory_Dokument).NumerObcyDokumentu & "").Trim)
                If Not IsNothing(Forma_Wolajaca) Then
                    Forma_Wolajaca.TSL_Status.Text = "pomijam  nr. zamówienia: " & vbCrLf & (_Dokumenty_HA.Dokumenty_HA.Item(_Ktory_Dokument).NumerObcyDokumentu & "").Trim
                End If

                _Dokumenty_HA.Dokumenty_HA.RemoveAt(_Ktory_Dokument)
            End If
        Next
        Form_Status_Dodaj_Opis("#SKoniec kontroli duplikacji zamówień. Pominięto " & Ilosc_Usunietych & " zamówienia.")
        TSL_Status_Ustaw_IkoneTekst(Forma_Wolajaca, My.Resources.Resources.Informacja, "Koniec kontroli duplikacji zamówień." & vbCrLf & "Pominięto " & Ilosc_Usunietych & " zamówienia.", True)

        ' Lets the form repaint the final status before the caller goes on.
        My.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Returns True only if login succeeds and the whole loop finishes without an exception. A
    ''' group left unsaved because a line failed does not change the result. Logout runs afterwards
    ''' on every path, and its errors are ignored.
    ''' </summary>
    Function Generuj_Dokumenty_RO(_ComboBox_Bazy_Wielofirmowosc As ComboBox, Optional Forma_Wolajaca As Form_Pusta = Nothing) As Boolean
        Generuj_Dokumenty_RO = False
        Try

            ' The record loop runs only when login succeeds; the combo box supplies the company
            ' choice. Otherwise only the error status is shown and the result stays False.
            If JK_Module_Optima.JK_CDN_Logowanie_OPT("KB;HA",
                                                     _ComboBox_Bazy_Wielofirmowosc,
                                                     New CDNBase.ApplicationClass,
                                                     JK_Module_Optima.JK_OPT_Login,
                                                     False,
                                                     Nothing,
                                                     False
                                                     ) Then
                ' Count of records processed so far; it becomes 1 on the first record. It drives
                ' the first-record test, the "n z Ile" progress text and the check for anything to
                ' save after the loop.
                Dim _Index As Integer = 0
                Dim _Biezacy_NumerIDObcegoDokumentu As String = ""

                ' Per-group flag. One failed line-add for any record of the group clears it, and
                ' the group is then not saved. It is set back to True whenever a new group starts.
                Dim Dodano_Wszystkie_Pozycje As Boolean = True
                ' All settings are read once, before the loop, so a change made during an import
                ' has no effect until the next run.
                Dim Czy_Bufor As Boolean = JK_Rejestry.Rejestr_Odczytaj("Czy zapisywać dokumenty do Bufora <Tak/Nie>").ToString().Trim.ToUpper = "TAK"
                Dim Kod_Kontrahenta_Jednorazowego As String = JK_Rejestry.Rejestr_Odczytaj("Kod kontrahenta jednorazowego").ToString().Trim

                Dim Zawsze_Zakladaj_BrakujacegoKnt As Boolean = JK_Rejestry.Rejestr_Odczytaj("Zawsze zakladaj brakującego Knotrahenta").ToString.Trim.ToUpper = "TAK"

                Dim Dopuszczac_Atrybuty_Dlugie_Lub_Ich_Wiele_Dokumentu As Boolean = JK_Rejestry.Rejestr_Odczytaj("Zakładaj wiele atrybutów dokumentu jeżeli wartość jest dłuższa niż 1024 znaków <Tak/Nie>").ToString.Trim.ToUpper = "TAK"
                Dim Dopuszczac_Atrybuty_Dlugie_Lub_Ich_Wiele_Pozycji As Boolean = JK_Rejestry.Rejestr_Odczytaj("Zakładaj wiele atrybutów pozycji jeżeli wartość jest dłuższa niż 100 znaków <Tak/Nie>").ToString.Trim.ToUpper = "TAK"

                ' Implicit String-to-Integer conversion; a non-numeric setting throws here, before
                ' any document is created.
                Dim Ilosc_dni_waznosci_Zamowienia As Integer = JK_Rejestry.Rejestr_Odczytaj("Na ile dni ustawić ważność rezerwacji zamówienia").ToString.Trim
                Dim Domyslna_forma_platnosci As String = JK_Rejestry.Rejestr_Odczytaj("Domyślna forma płatności").ToString.Trim
                Dim Dopus_Tylko_Domyslna_forma_platnosci As Boolean = JK_Rejestry.Rejestr_Odczytaj("Używaj tylko domyślnej formy płatności").ToString.Trim.ToUpper = "TAK"

                Dim Czy_Kontrolowac_Istnienie_Zamowienia As Boolean = JK_Rejestry.Rejestr_Odczytaj("Czy kontrolować istnienie zamówienia (sprawdzenie: Nr.zamówienia) <Tak/Nie>").ToString.Trim.ToUpper = "TAK"
                Dim RO_Symbol_dokumentu As String = JK_Rejestry.Rejestr_Odczytaj("Symbol dokumentu RO").ToString.Trim.ToUpper
                Dim Atr_Aplikacja As String = JK_Rejestry.Rejestr_Odczytaj("Kod atrybutu z nazwą aplikacji importującej").ToString.Trim

                Dim Opcja_Nadpisuj_Dane_Podmiotu_Platnik As Boolean = JK_Rejestry.Rejestr_Odczytaj("Czy napisywać dane Płatnika z Optimy informacją z pliku <Tak/Nie>").ToString.Trim.ToUpper = "TAK"
                Dim Opcja_Nadpisuj_Dane_Podmiotu_Odbiorca As Boolean = JK_Rejestry.Rejestr_Odczytaj("Czy napisywać dane Odbiorcy z Optimy informacją z pliku <Tak/Nie>").ToString.Trim.ToUpper = "TAK"

                ' First session, used only until the first group creates its own session; the
                ' duplicate check below works through SQL, not this session.
                JK_Module_Optima.JK_OPT_Sesja = JK_Module_Optima.JK_OPT_Login.CreateSession
                Kontrahenci = JK_Module_Optima.JK_OPT_Sesja.CreateObject("CDN.Kontrahenci", Nothing)
                If Czy_Kontrolowac_Istnienie_Zamowienia Then
                    ' Passes True, so documents with TrN_Bufor = -1 are not counted as existing,
                    ' and reports to Form1 whatever form the caller passed.
                    Kontrola_Duplikacji_RO_TrN_NumerObcy_Local(True, _Dokumenty_HA, RO_Symbol_dokumentu, Atr_Aplikacja, Form1, My.Application.Info.AssemblyName)
                End If
                ' Taken after the duplicate check, so the "n z Ile" progress counts only the
                ' records left to import.
                Dim Ile = _Dokumenty_HA.Dokumenty_HA.Count


                ' Consecutive records with the same NumerIDObcegoDokumentu are merged into one
                ' Optima document. The header is built for the first record and whenever the
                ' ID changes, and every record then adds its lines to the current Faktura. The
                ' same ID appearing again later, after a different one, opens a second
                ' document.
                For Each Dokument As Dokument_HA_Class In _Dokumenty_HA.Dokumenty_HA
                    _Index = _Index + 1

                    ' A change of ID first saves the previous group, then opens a new one. The
                    ' first record, whatever its ID, has no group before it to save and opens
                    ' the first header.
                    If _Index = 1 OrElse _Biezacy_NumerIDObcegoDokumentu <> Dokument.NumerIDObcegoDokumentu Then
                        ' A group is saved only if all its lines were added; otherwise its
                        ' document is left unsaved and the next group starts in a new session.
                        If _Index > 1 AndAlso
                            Not IsNothing(JK_Module_Optima.JK_OPT_Sesja) _
                            And Dodano_Wszystkie_Pozycje Then
                            Form_Status_Dodaj_Opis("Zapisuję dokument do bazy...")
                            TSL_Status_Ustaw_IkoneTekst(Forma_Wolajaca, My.Resources.Resources.Zapisz_do_Optimy_24x24, "Zapisuję dokument do bazy...")
                            My.Application.DoEvents()
                            ' Bufor is written only after all lines of the group were added,
                            ' because JK_OPT_Dodaj_Pozycje_HA adds lines only while the
                            ' document reports Bufor = 1. The value is 1 for the buffer and 0
                            ' for final saving.
                            Faktura.Bufor = IIf(Czy_Bufor, 1, 0)

                            Zapis_Sesji()

                            Form_Status_Dodaj_Opis("#NZapisano dokument: " & Faktura.NumerPelny)
                            TSL_Status_Ustaw_IkoneTekst(Forma_Wolajaca, My.Resources.Resources.ZAPISZ_OK, "Zapisano dokument: " & Faktura.NumerPelny)

                            My.Application.DoEvents()
                        End If
                        ' Reset before the new group's first line-add, so a failure in one group
                        ' never blocks the save of the next one.
                        Dodano_Wszystkie_Pozycje = True
                        JK_Redukuj_Pamiec()

                        _Biezacy_NumerIDObcegoDokumentu = Dokument.NumerIDObcegoDokumentu

                        ' Each group gets a new session and new collections from it, so the save
                        ' of one group only covers that group's document and the lookups made for
                        ' it.
                        JK_Module_Optima.JK_OPT_Sesja = JK_Module_Optima.JK_OPT_Login.CreateSession
                        Kontrahenci = JK_Module_Optima.JK_OPT_Sesja.CreateObject("CDN.Kontrahenci", Nothing)
                        Faktury = JK_Module_Optima.JK_OPT_Sesja.CreateObject("CDN.DokumentyHaMag", Nothing)
                        Faktura = Faktury.AddNew()
                        Form_Status_Dodaj_Opis("(" & _Index & " z " & Ile & ") Zakładam dokument do zamówienia: " & Dokument.NumerIDObcegoDokumentu & "...")
                        TSL_Status_Ustaw_IkoneTekst(Forma_Wolajaca, My.Resources.Resources.STOPY_16x16, "(" & _Index & " z " & Ile & ") Zakładam dokument do zamówienia: " & vbCrLf & Dokument.NumerIDObcegoDokumentu)
                        ' Type 308 is the same value the duplicate query filters on with
                        ' TrN_TypDokumentu = 308.
                        Faktura.Rodzaj = 308000
                        Faktura.TypDokumentu = 308

                        ' Storing the group ID as NumerObcy is what lets a later duplicate check
                        ' find this order as TrN_NumerObcy.
                        Faktura.NumerObcy = _Biezacy_NumerIDObcegoDokumentu

                        Faktura.DataSprzedazy = Dokument.Data_Operacji
                        Faktura.DataDok = Dokument.Data_Dokumentu
                        Faktura.DataWys = Dokument.Data_Wystawienia.AddDays(Ilosc_dni_waznosci_Zamowienia)

                        ' Picks the active definition with the configured symbol; if none exists,
                        ' Item throws and the outer Catch ends the import. Assigning it to the
                        ' numerator makes the document numbered under that symbol.
                        Dim DefDokumentu As CDNHeal.DefinicjaDokumentuClass = JK_Module_Optima.JK_OPT_Sesja.CreateObject("CDN.DefinicjeDokumentow").Item("DDf_Nieaktywna = 0 and DDf_Symbol='" & Replace(RO_Symbol_dokumentu, "'", "''") & "'")
                        Dim _Numerator As OP_KASBOLib.Numerator = Faktura.Numerator
                        _Numerator.DefinicjaDokumentu = DefDokumentu

                        'dalej, przed definiowaniem alternatywnych adresów podmiotów ustalam: 

                        'dla platnika
                        If (Dokument.Platnik.Nip_Kraj & "").Trim = "" And
                                (Dokument.Platnik.Adres.Kraj_ISO & "").Trim <> "" Then
                            'gdy brak Nip_Kraj, to sięgam do kraju elektronicznego (dwuliterowego) i on może być tzn. Slowacja
                            Dokument.Platnik.Nip_Kraj = (Dokument.Platnik.Adres.Kraj_ISO & "").Trim
                        ElseIf (Dokument.Platnik.Nip_Kraj & "").Trim = "" And
                               (Dokument.Platnik.Adres.Kraj & "").Trim <> "" Then
                            'gdy na samej górze brak także tego, to sięgam do pełnej nazwy kraju
                            Dokument.Platnik.Nip_Kraj = JK_NIP.JK_Oddaj_Kraj_ISO((Dokument.Platnik.Adres.Kraj & "").Trim)
                        End If


                        ' Payer lookup order for a payer with a NIP: by Knt_NipPelny, then by
                        ' Knt_Kod equal to the same full NIP text, and only then creation. The
                        ' second lookup finds contractors created earlier by JK_OPT_Dodaj_KNT,
                        ' which without the Kod option sets the akronim to that full NIP.
                        If Dokument.Platnik.Nip <> "" Then
                            'podmioty o uzupełnionym NIP-ie
                            'nie uzupełniaj Kodu dla tych podmiotów. 
                            'Dla segmantu podmioty końcowe będzie to robiony w oparciu o jego numer NIP i taka wartość trafi do kodu podmiotu. 
                            Dim Zalozony_Knt As CDNHeal.Kontrahent
                            Try
                                ' Item throws when nothing matches; the Catch is used as the "not
                                ' found" branch.
                                KontrahentPlatnik = Kontrahenci.Item("Knt_NipPelny = '" & Replace(Dokument.Platnik.Nip_Pelny(), "'", "''") & "'")
                                Faktura.Podmiot = KontrahentPlatnik
                            Catch ex As Exception
                                Form_Status_Dodaj_Opis_Debug("#CBłąd! " & ex.Message)
                                Try
                                    KontrahentPlatnik = Kontrahenci.Item("Knt_Kod = '" & Replace(Dokument.Platnik.Nip_Pelny(), "'", "''") & "'")
                                    Faktura.Podmiot = KontrahentPlatnik
                                Catch ex1 As Exception
                                    Form_Status_Dodaj_Opis_Debug("#CBłąd! " & ex1.Message)
                                    'brak kontrahenta - zakładam.
                                    Form_Status_Dodaj_Opis("#P     dodaję kontrahenta: " & Dokument.Platnik.Nip & " " & Dokument.Platnik.Nazwa1)
                                    TSL_Status_Ustaw_IkoneTekst(Forma_Wolajaca, My.Resources.Resources.Dodaj_Knt_24x24, "dodaję kontrahenta: " & Dokument.Platnik.Nip & vbNewLine & Dokument.Platnik.Nazwa1)
                                    ' False as the fourth argument makes the akronim the payer's
                                    ' full NIP. The fifth argument only changes the log text;
                                    ' either way a failed creation returns Nothing, and the next
                                    ' line falls back to the one-off contractor.
                                    Zalozony_Knt = JK_OPT_Dodaj_KNT(JK_Module_Optima.JK_OPT_Login, JK_Module_Optima.JK_OPT_Sesja, Dokument.Platnik, False, True)
                                    If IsNothing(Zalozony_Knt) Then Zalozony_Knt = Kontrahenci.Item(" Knt_Kod = '" & Replace(Kod_Kontrahenta_Jednorazowego, "'", "''") & "' ")
                                    ' The document takes the contractor's Export value; with 10 it
                                    ' also sets RozliczamPodatekWOSS. This value can be
                                    ' overwritten below from the payer's NIP country.
                                    Faktura.Export = Zalozony_Knt.Export
                                    If Zalozony_Knt.Export = 10 Then Faktura.RozliczamPodatekWOSS = 1

                                    ' JK_OPT_Dodaj_KNT saves in its own session; the contractor is
                                    ' looked up again by akronim from a new collection of this
                                    ' group's session before it becomes the document's Podmiot.
                                    Kontrahenci = JK_Module_Optima.JK_OPT_Sesja.CreateObject("CDN.Kontrahenci", Nothing)
                                    KontrahentPlatnik = Kontrahenci.Item(" Knt_Kod = '" & Replace(Zalozony_Knt.Akronim, "'", "''") & "' ")

                                    Faktura.Podmiot = KontrahentPlatnik
                                End Try

                            End Try
                        ElseIf Dokument.Platnik.Nip = "" And Zawsze_Zakladaj_BrakujacegoKnt Then
                            ' Without a Kod, the first 20 characters of an e-mail become the code:
                            ' the payer's e-mail first, else the recipient's. Example: a
                            ' 25-character e-mail gives a 20-character Kod. With no Kod and no
                            ' e-mail, JK_OPT_Dodaj_KNT returns Nothing unless a NIP exists.
                            If (Dokument.Platnik.Kod & "").Trim = "" And Dokument.Platnik.Adres.Email <> "" Then
                                Dokument.Platnik.Kod = Mid(Dokument.Platnik.Adres.Email, 1, 20)
                            ElseIf (Dokument.Platnik.Kod & "").Trim = "" And Dokument.Odbiorca.Adres.Email <> "" Then
                                Dokument.Platnik.Kod = Mid(Dokument.Odbiorca.Adres.Email, 1, 20)
                            End If

                            'Tylko podmoty, które nie mają Nip_u 
                            'Dla segmantu podmioty końcowe będzie to robiony w oparciu o jego numer NIP i taka wartość trafi do kodu podmiotu. 
                            Dim Zalozony_Knt As CDNHeal.Kontrahent
                            Try
                                ' Lookup by Knt_Kod only; a payer without a NIP is never searched
                                ' by name or e-mail.
                                KontrahentPlatnik = Kontrahenci.Item("Knt_Kod = '" & Replace(Dokument.Platnik.Kod, "'", "''") & "'")
                                Faktura.Podmiot = KontrahentPlatnik
                            Catch ex As Exception
                                Form_Status_Dodaj_Opis_Debug("#CBłąd! " & ex.Message)
                                'brak kontrahenta - zakładam.
                                Form_Status_Dodaj_Opis("#P     dodaję kontrahenta: " & Dokument.Platnik.Nip & " " & Dokument.Platnik.Nazwa1)
                                TSL_Status_Ustaw_IkoneTekst(Forma_Wolajaca, My.Resources.Resources.Dodaj_Knt_24x24, "dodaję kontrahenta: " & Dokument.Platnik.Nip & vbNewLine & Dokument.Platnik.Nazwa1)
                                ' With True as the fourth argument, JK_OPT_Dodaj_KNT uses
                                ' the payer's Kod as akronim and falls back to the full NIP.
                                ' When it creates no contractor, the one-off contractor is used.
                                Zalozony_Knt = JK_OPT_Dodaj_KNT(JK_Module_Optima.JK_OPT_Login, JK_Module_Optima.JK_OPT_Sesja, Dokument.Platnik, True, False)
                                If IsNothing(Zalozony_Knt) Then Zalozony_Knt = Kontrahenci.Item(" Knt_Kod = '" & Replace(Kod_Kontrahenta_Jednorazowego, "'", "''") & "' ")
                                Faktura.Export = Zalozony_Knt.Export
                                If Zalozony_Knt.Export = 10 Then Faktura.RozliczamPodatekWOSS = 1

                                Kontrahenci = JK_Module_Optima.JK_OPT_Sesja.CreateObject("CDN.Kontrahenci", Nothing)
                                KontrahentPlatnik = Kontrahenci.Item(" Knt_Kod = '" & Replace(Zalozony_Knt.Akronim, "'", "''") & "' ")

                                Faktura.Podmiot = KontrahentPlatnik
                            End Try

                        Else
                            ' Payer without a NIP while creation is not forced: the one-off
                            ' contractor is used as the payer.
                            KontrahentPlatnik = Kontrahenci.Item(" Knt_Kod = '" & Replace(Kod_Kontrahenta_Jednorazowego, "'", "''") & "' ")
                            Faktura.Podmiot = KontrahentPlatnik
                        End If
                        ' Only the document's copy of the payer data is overwritten; the
                        ' contractor record keeps its own values. If(x, "") turns a Nothing
                        ' address part into an empty string.
                        If Opcja_Nadpisuj_Dane_Podmiotu_Platnik Then
                            Faktura.PodNazwa1 = Dokument.Platnik.Nazwa1
                            Faktura.PodNazwa2 = Dokument.Platnik.Nazwa2
                            Faktura.PodNazwa3 = Dokument.Platnik.Nazwa3
                            Faktura.PodAdres.Kraj = If(Dokument.Platnik.Adres.Kraj, "")
                            Faktura.PodAdres.Miasto = If(Dokument.Platnik.Adres.Miasto, "")
                            Faktura.PodAdres.KodPocztowy = If(Dokument.Platnik.Adres.KodPocztowy, "")
                            Faktura.PodAdres.Ulica = If(Dokument.Platnik.Adres.Ulica, "")
                        End If

                        'nagłówek - PODMIOT NABYWCY
                        Dim _Transport_Kraj As String = ""

                        'gdy NIP-Kraj jest pusty i jednocześnie kraj Przeznaczenia wysyłki jest inny niż Polska, to: 
                        If (Dokument.Platnik.Nip_Kraj & "").Trim = "" _
                                And (Dokument.Platnik.Adres.Kraj & "").Trim <> "" _
                                And (Dokument.Platnik.Adres.Kraj & "").Trim.ToUpper <> "POLSKA" _
                                And (Dokument.Platnik.Adres.Kraj & "").Trim.ToUpper <> "PL" _
                        Then
                            ' A country longer than two characters is treated as a name and
                            ' converted to an ISO code directly. A two-character value is first
                            ' converted to a name by JK_Oddaj_Kraj_UE_Nazwa and then to ISO.
                            If (Dokument.Platnik.Adres.Kraj & "").Trim.Length > 2 Then
                                Dokument.Platnik.Nip_Kraj = JK_NIP.JK_Oddaj_Kraj_UE_ISO(Dokument.Platnik.Adres.Kraj.Trim.ToUpper)
                            Else
                                Dokument.Platnik.Nip_Kraj = JK_NIP.JK_Oddaj_Kraj_UE_ISO(JK_NIP.JK_Oddaj_Kraj_UE_Nazwa(Dokument.Platnik.Adres.Kraj.Trim.ToUpper))
                            End If
                        End If

                        ' A NIP country other than empty or "PL" sets Export to 6, and to 10 when
                        ' that country also yields a non-empty name other than "PL". This
                        ' overrides the Export taken from a newly created contractor above.
                        If (Dokument.Platnik.Nip_Kraj & "").Trim <> "" _
                            And (Dokument.Platnik.Nip_Kraj & "").Trim <> "PL" _
                        Then

                            Faktura.PodNipKraj = Dokument.Platnik.Nip_Kraj
                            Faktura.PodNumerNIP.NIPKraj = Dokument.Platnik.Nip_Kraj
                            Faktura.Export = 6
                            _Transport_Kraj = JK_NIP.JK_Oddaj_Kraj_UE_Nazwa(Dokument.Platnik.Nip_Kraj.Trim())
                            If _Transport_Kraj.Trim() <> "PL" And _Transport_Kraj.Trim() <> "" Then
                                Faktura.Export = 10 '(wolniy, jeżli procedura Eksport wyłączona)
                                Form_Status_Dodaj_Opis("   usatwiam procedurę OSS, kraj: " & _Transport_Kraj & " (" & Dokument.Platnik.Nip_Kraj.Trim() & ")")
                            End If
                        End If

                        ' The recipient is looked up by Knt_Nip with the bare NIP, not by the full
                        ' NIP the payer lookup uses. Any failure falls back to the one-off
                        ' contractor.
                        If Dokument.Odbiorca.Nip <> "" Then
                            Try
                                'wydaje mi się, że coś tu nie tak, ale zostawiam - może wyłącznie tak się da:
                                KontrahentOdbiorca = Kontrahenci.Item("Knt_Nip = '" & Replace(Dokument.Odbiorca.Nip, "'", "''") & "'")
                                Faktura.Odbiorca = KontrahentOdbiorca

                            Catch ex As Exception
                                KontrahentOdbiorca = Kontrahenci.Item(" Knt_Kod = '" & Replace(Kod_Kontrahenta_Jednorazowego, "'", "''") & "' ")
                                Faktura.Odbiorca = KontrahentOdbiorca
                            End Try
                        Else    ' To z Table CDN.Kontrahenci

                            ' The exact, case-sensitive Nazwa1 comparison decides the recipient:
                            ' equal names reuse the payer, different names get the one-off
                            ' contractor.
                            If Dokument.Platnik.Nazwa1 <> Dokument.Odbiorca.Nazwa1 Then
                                ' od 05.2021 (RO), od 04.2022 (PA) odbiorca nie będzie wystawiany za klienta sprzedającego
                                KontrahentOdbiorca = Kontrahenci.Item(" Knt_Kod = '" & Replace(Kod_Kontrahenta_Jednorazowego, "'", "''") & "' ")
                            Else
                                KontrahentOdbiorca = KontrahentPlatnik
                            End If
                            Faktura.Odbiorca = KontrahentOdbiorca
                        End If
                        If Opcja_Nadpisuj_Dane_Podmiotu_Odbiorca Then

                            Faktura.OdbNazwa1 = Dokument.Odbiorca.Nazwa1
                            Faktura.OdbNazwa2 = Dokument.Odbiorca.Nazwa2
                            Faktura.OdbNazwa3 = Dokument.Odbiorca.Nazwa3
                            Faktura.OdbAdres.Kraj = If(Dokument.Odbiorca.Adres.Kraj, "")
                            Faktura.OdbAdres.Miasto = If(Dokument.Odbiorca.Adres.Miasto, "")
                            Faktura.OdbAdres.KodPocztowy = If(Dokument.Odbiorca.Adres.KodPocztowy, "")
                            Faktura.OdbAdres.Ulica = If(Dokument.Odbiorca.Adres.Ulica, "")

                            Faktura.OdbNipE = If(Dokument.Odbiorca.Nip, "")

                            ' The recipient's NIP country is derived from the address country just
                            ' written; an empty result leaves OdbNipKraj unchanged.
                            Dim Kraj_Odbiorcy As String = JK_NIP.JK_Oddaj_Kraj_UE_ISO(Faktura.OdbAdres.Kraj)
                            If Kraj_Odbiorcy.Trim() <> "" _
                                Then Faktura.OdbNipKraj = Kraj_Odbiorcy.Trim()


                        End If
                        ' With Export 10, a recipient without a NIP country takes the payer's, so
                        ' both sides of the document carry a country.
                        If Faktura.Export = 10 And Faktura.OdbNipKraj = "" Then
                            Faktura.OdbNipKraj = Faktura.PodNipKraj
                        End If
                        ' Phone and e-mail come from the file whatever the override setting;
                        ' Nothing becomes "".
                        Faktura.OdbTelefon = If(Dokument.Odbiorca.Adres.Telefon, "")
                        Faktura.OdbEmail = If(Dokument.Odbiorca.Adres.Email, "")
                        Form_Status_Dodaj_Opis("#S     Wybrany odbiorca: [" & Faktura.Podmiot.Akronim & "] " & Faktura.Podmiot.Nazwa1)



                        'walutro transakcji
                        If IsNothing(Dokument.Waluta) Then
                        ElseIf Dokument.Waluta.Trim <> "PLN" And
                            Dokument.Waluta.Trim <> "" Then
                            ' Only a currency other than empty or "PLN" is looked up among updated
                            ' currencies. Nothing, empty or PLN keeps the document's default
                            ' currency. A symbol that is not found throws to the outer Catch.
                            Faktura.Waluta = JK_Module_Optima.JK_OPT_Sesja.CreateObject("CDN.Waluty").Item("WNa_Nieaktualizowana = 0 and WNa_Symbol='" & Replace(Dokument.Waluta, "'", "''") & "'")
                        End If

                        'do dodania, przez odpowiedniki:
                        If Not Dopus_Tylko_Domyslna_forma_platnosci AndAlso Not IsNothing(Dokument.FormaPlat) AndAlso Dokument.FormaPlat.Trim <> "" Then
                            Try
                                ' The file's payment form is used only when not restricted to the
                                ' default. When it is not found, the failure is only logged and
                                ' the document keeps the form it already had.
                                Faktura.FormaPlatnosci = JK_Module_Optima.JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_NieAktywny = 0 and FPl_Nazwa='" & Replace(Dokument.FormaPlat, "'", "''") & "'")
                            Catch ex As Exception
                                Form_Status_Dodaj_Opis("#C     Brak formy płatności w Optimie: " & Dokument.FormaPlat)
                            End Try
                        Else
                            ' Used when only the default is allowed, or when the file gives no
                            ' form.
                            Faktura.FormaPlatnosci = JK_Module_Optima.JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_NieAktywny = 0 and FPl_Nazwa='" & Replace(Domyslna_forma_platnosci, "'", "''") & "'")
                        End If

                        Faktura.TypNB = 2
                        ' The record's Opis goes into the document remarks.
                        Faktura.Uwagi = Dokument.Opis

                        'Atrybuty dla dokumentu
                        'ATRYBUTY dodatkowe informacji w nagłówku
                        'zupełnie nowe dane
                        Dim _Atrybuty_Dodatkowe As New Atrybuty_Class

                        ' Its value, assembly name and version, is what the duplicate check
                        ' matches by prefix on later runs.
                        _Atrybuty_Dodatkowe.DodajAtrybut(New Atrybuty_Class.Atrybut With {
                                                         .Kod = Atr_Aplikacja, ' Możenna zmienić kod atrybutu
                                                         .Wartosc = My.Application.Info.AssemblyName & " [v. " & My.Application.Info.Version.ToString & "]"
                                                     })
                        ' Written without splitting long values, while the file's document
                        ' attributes below follow the length setting.
                        JK_Module_Optima.JK_OPT_Dodaj_Atrybuty_Do_Obiektu_HA(Faktura,
                                                                             JK_OPT_Dodaj_Atrybut_Do_Obiektu_HA_Enum_TypObiektu.Dokument_0,
                                                                             False,
                                                                             _Atrybuty_Dodatkowe.Atrybuty,
                                                                             Form1,
                                                                             False)

                        Faktura.eSklepZrodlo = 6 'ręczne

                        JK_Module_Optima.JK_OPT_Dodaj_Atrybuty_Do_Obiektu_HA(Faktura,
                                                                             JK_OPT_Dodaj_Atrybut_Do_Obiektu_HA_Enum_TypObiektu.Dokument_0,
                                                                             Dopuszczac_Atrybuty_Dlugie_Lub_Ich_Wiele_Dokumentu,
                                                                             Dokument.Atrybuty,
                                                                             Form1,
                                                                             False)
                    End If

                    ' Runs for every record, also those that continue a group, so a multi-record
                    ' order collects the lines of all its records in one document. Any False from
                    ' the call marks the whole group as not to be saved.
                    If Not JK_OPT_Dodaj_Pozycje_HA(JK_Module_Optima.JK_OPT_Sesja,
                                                   Faktura,
                                                   Dokument.Pozycje.ToArray,
                                                   Forma_Wolajaca:=Form1,
                                                   Dzielic_Atrybuty_wg_dlugosci:=Dopuszczac_Atrybuty_Dlugie_Lub_Ich_Wiele_Pozycji
                                                  ) Then
                        Dodano_Wszystkie_Pozycje = False
                    End If

                    oo()
                Next
                ' Saves the last group, which no later ID change can save. With no records _Index
                ' stays 0 and nothing is saved.
                If _Index > 0 AndAlso
                    Not IsNothing(JK_Module_Optima.JK_OPT_Sesja) AndAlso
                    Dodano_Wszystkie_Pozycje = True Then
                    Form_Status_Dodaj_Opis("Zapisuję dokument do bazy...")
                    Faktura.Bufor = IIf(Czy_Bufor, 1, 0)
                    Zapis_Sesji()

                    Form_Status_Dodaj_Opis("#NZapisano dokument " & Faktura.NumerPelny)
                End If

                Form_Status_Dodaj_Opis("Koniec importu.")
                TSL_Status_Ustaw_IkoneTekst(Forma_Wolajaca, My.Resources.Resources.META_ZIELONA_32x32, "Koniec importu.")
                ' Reached once every group has been processed, whether or not each was saved.
                Generuj_Dokumenty_RO = True
            Else
                TSL_Status_Ustaw_IkoneTekst(Forma_Wolajaca, My.Resources.Resources.META_CZERWONA_32x32, "Koniec importu (z błędami).")
            End If

        Catch Eks As Exception
            _Bledy_Obsluga_Komunikatow_Catch("#CBłąd!", Eks)
        End Try

        Try
            ' Logs out on every path, after success, after a failed login and after an exception.
            JK_Module_Optima.Wylogowanie(Nothing, False)
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Adds the given lines to a document that is in the buffer. Each line's product is found by
    ''' code, then by TwrID, then by EAN. The loop stops at the first product that cannot be found,
    ''' leaving the lines already added on the document. Returns True only when the last line
    ''' handled found its product. An empty line array returns False, because the flag starts False
    ''' and nothing sets it. Any exception returns False.
    ''' </summary>
    Function JK_OPT_Dodaj_Pozycje_HA(ByRef _JK_OPT_Sesja As Object,
                                   ByRef _dokumentHA As Object,
                                   _Pozycje As Dokument_HA_Class.Pozycja_HA(),
                                   Optional Forma_Wolajaca As Form_Pusta = Nothing,
                                   Optional Dzielic_Atrybuty_wg_dlugosci As Boolean = True,
                                   Optional Czy_Aktualizowac_Atrybut_Jak_Jest As Boolean = False
                                  ) As Boolean
        JK_Stop("JK_OPT_Dodaj_Pozycje_HA")
        Dim Ikona_Default As Image = My.Resources.Resources.STOPY_16x16

        Dim Czy_Znaleziono_Towar As Boolean = False
        ' Product collection of the passed session, so the products belong to the same session as
        ' the document.
        Dim JK_OPT_TOWARY = _JK_OPT_Sesja.CreateObject("CDN.Towary")
        Dim JK_OPT_Towar

        Try
            If _dokumentHA.Bufor = 1 Then
                Dim _pozycjeHA As Object
                _pozycjeHA = _dokumentHA.Elementy

                Dim _PozycjaHA As Object
                _PozycjaHA = Nothing

                ' Lines are added in array order; Lp numbers follow that order.
                For Each _Pozycja As Dokument_HA_Class.Pozycja_HA In _Pozycje
                    Form_Status_Dodaj_Opis_Debug("#S     szukam towar: " & _Pozycja.KodTowaru)
                    TSL_Status_Ustaw_IkoneTekst(Forma_Wolajaca, My.Resources.Resources.ICO_Szukaj_Formatka_16x16x32bit, "szukam towar: " & _Pozycja.KodTowaru)
                    ' The flag is set for each line and cleared only when the product lookup
                    ' fails.
                    Czy_Znaleziono_Towar = True
                    JK_OPT_Towar = Nothing

                    Try
                        ' Each failed Item throws and moves to the next key. The TwrID is
                        ' concatenated as a number, without quotes.
                        JK_OPT_Towar = JK_OPT_TOWARY.Item("Twr_Kod = '" & Replace(_Pozycja.KodTowaru, "'", "''") & "'")
                    Catch exKod As Exception
                        Try
                            JK_OPT_Towar = JK_OPT_TOWARY.Item("Twr_TwrID = " & _Pozycja.TwrID)
                        Catch exID As Exception
                            Try
                                JK_OPT_Towar = JK_OPT_TOWARY.Item("Twr_EAN = '" & Replace(_Pozycja.EAN, "'", "''") & "'")
                            Catch ex_EAN As Exception
                                Form_Status_Dodaj_Opis("#C     nie znalazłem towaru: " & _Pozycja.KodTowaru & IIf(Not IsNothing(_Pozycja.EAN) AndAlso _Pozycja.EAN.Trim() <> "", " (" & _Pozycja.EAN & ")", "") & " ; Przerywam import dokumentu!")
                                TSL_Status_Ustaw_IkoneTekst(Forma_Wolajaca, My.Resources.Resources.Uwaga_24x24, "Nie znalazłem towaru: " & _Pozycja.KodTowaru & vbCrLf & "Przerywam import dokumentu!")
                                Czy_Znaleziono_Towar = False
                                ' Leaves the whole line loop with the flag False, so no later line
                                ' of this document is added and the function returns False.
                                Exit For
                            End Try
                        End Try
                    End Try
                    If Czy_Znaleziono_Towar = True Then
                        'Dodawaj pozycje
                        TSL_Status_Ustaw_IkoneTekst(Forma_Wolajaca, My.Resources.Resources.STOPY_16x16, "dodaję pozycję dokumentu...")
                        _PozycjaHA = _pozycjeHA.AddNew()

                        ' The new line gets the highest Lp on the document plus one. Example:
                        ' existing lines with Lp 1, 2 and 5 give the new line Lp 6.
                        Dim _lastid As Integer = 0
                        For Each _item In _pozycjeHA
                            If _lastid < _item.Lp Then
                                _lastid = _item.Lp
                            End If
                        Next
                        _PozycjaHA.Lp = _lastid + 1

                        ' Quantity is set only when given; otherwise the line keeps its default.
                        If Not IsNothing(_Pozycja.Ilosc) Then
                            _PozycjaHA.IloscJM = _Pozycja.Ilosc ' tu ilość zamawianego towaru
                        End If
                        _PozycjaHA.TowarID = JK_OPT_Towar.ID
                        ' For export and import transactions every line gets rate 0 with the flag
                        ' brakFlaga_4, and the file's VAT values are ignored.
                        Dim _EXPORT As Boolean = (_dokumentHA.Export = RodzajTransakcji_Enum.Eksport_5 Or
                                                    _dokumentHA.Export = RodzajTransakcji_Enum.Import_8 Or
                                                    _dokumentHA.Export = RodzajTransakcji_Enum.Import_uslug_9
                                                    )
                        If _EXPORT Then
                            _PozycjaHA.Stawka = 0
                            _PozycjaHA.Flaga = StawkaVAT_Flaga_Enum.brakFlaga_4
                        Else
                            ' For a foreign payer country, the rate and flag come from the
                            ' product's VAT rates for that country code, and the file's values are
                            ' ignored. If the product has no rate for that country, Item throws
                            ' and the function returns False.
                            Dim _Kraj As String = JK_NIP.JK_Oddaj_Kraj_UE_ISO(_dokumentHA.Platnik.Adres.Kraj & "").Trim().ToUpper
                            If _Kraj <> "" And _Kraj <> "PL" Then
                                'Gdy dokument w UE lub innych krajach, to:
                                'stawki VAT towaru są nadpisywane na podstawie domyślnych stawek dla kraju dokumentu.
                                Dim _StawkiVAT As Object = _PozycjaHA.Towar.StawkiVAT.Item(" TwV_KodKraju = '" & _Kraj & "' ")
                                _PozycjaHA.Stawka = _StawkiVAT.Stawka
                                _PozycjaHA.Flaga = _StawkiVAT.Flaga
                            Else
                                ' Fields equal to -2147483647 are treated as absent and skipped,
                                ' so the line keeps the rate and flag from its product.
                                If Not IsNothing(_Pozycja.StawkaVAT) AndAlso _Pozycja.StawkaVAT <> -2147483647 Then
                                    _PozycjaHA.Stawka = _Pozycja.StawkaVAT
                                End If

                                If Not IsNothing(_Pozycja.StawkaVAT_FLAGA) AndAlso _Pozycja.StawkaVAT_FLAGA <> -2147483647 Then
                                    _PozycjaHA.Flaga = _Pozycja.StawkaVAT_FLAGA
                                End If

                            End If
                        End If
                        If Not IsNothing(_Pozycja.JM) AndAlso _Pozycja.JM.Trim() <> "" Then
                            _PozycjaHA.JM = _Pozycja.JM
                        End If
                        ' With a discount, the price is set as Cena0 for PLN or Cena0WD for
                        ' another currency, and Rabat is applied to it. Without a discount, CenaT
                        ' or CenaWWD is set directly. An empty currency symbol counts as PLN.
                        If Not IsNothing(_Pozycja.Rabat) AndAlso _Pozycja.Rabat <> -2147483647 Then
                            'm.in. od 1.2024 RO - wymagana jest wartość brutto:
                            If _dokumentHA.Waluta.Symbol.ToString().Trim.ToUpper = "" Or
                                _dokumentHA.Waluta.Symbol.ToString().Trim.ToUpper = "PLN" Then
                                If Not IsNothing(_Pozycja.CenaT) AndAlso _Pozycja.CenaT <> -2147483647 Then
                                    _PozycjaHA.Cena0 = _Pozycja.CenaT
                                    Form_Status_Dodaj_Opis_Debug("#S     cena towaru (Cena0): " & _PozycjaHA.Cena0)
                                End If
                            Else
                                If Not IsNothing(_Pozycja.CenaWWD) AndAlso _Pozycja.CenaWWD <> -2147483647 Then
                                    _PozycjaHA.Cena0WD = _Pozycja.CenaWWD
                                    Form_Status_Dodaj_Opis_Debug("#S     cena towaru (Cena0WD): " & _PozycjaHA.Cena0WD)
                                End If
                            End If

                            _PozycjaHA.Rabat = _Pozycja.Rabat
                            Form_Status_Dodaj_Opis_Debug("#S     rabat do ceny: " & _PozycjaHA.Rabat)

                        Else
                            If _dokumentHA.Waluta.Symbol.ToString().Trim.ToUpper = "" Or
                                _dokumentHA.Waluta.Symbol.ToString().Trim.ToUpper = "PLN" Then
                                If Not IsNothing(_Pozycja.CenaT) AndAlso _Pozycja.CenaT <> -2147483647 Then
                                    _PozycjaHA.CenaT = _Pozycja.CenaT
                                    Form_Status_Dodaj_Opis_Debug("#S     cena towaru (CenaT): " & _PozycjaHA.CenaT)
                                End If
                            Else
                                If Not IsNothing(_Pozycja.CenaWWD) AndAlso _Pozycja.CenaWWD <> -2147483647 Then
                                    _PozycjaHA.CenaWWD = _Pozycja.CenaWWD
                                    Form_Status_Dodaj_Opis_Debug("#S     cena towaru (CenaWWD): " & _PozycjaHA.CenaWWD)
                                End If
                            End If
                        End If

                        ' Name, description and category texts are set only when not blank, so
                        ' empty file fields keep the product's own values.
                        If Not IsNothing(_Pozycja.Nazwa) AndAlso _Pozycja.Nazwa.Trim() <> "" Then
                            _PozycjaHA.UstawNazweTowaru(_Pozycja.Nazwa)
                        End If
                        If Not IsNothing(_Pozycja.Opis) AndAlso _Pozycja.Opis.Trim() <> "" Then
                            _PozycjaHA.TowarOpis = _Pozycja.Opis
                        End If
                        ' Both 0 and -2147483647 mean no category; any other ID is looked up by
                        ' Kat_KatID, and a missing one throws to the Catch.
                        If Not IsNothing(_Pozycja.KategoriaID) AndAlso
                            _Pozycja.KategoriaID <> -2147483647 AndAlso
                            _Pozycja.KategoriaID <> 0 _
                        Then
                            _PozycjaHA.Kategoria = _JK_OPT_Sesja.CreateObject("CDN.Kategorie").Item("Kat_KatID = " & _Pozycja.KategoriaID)
                        End If
                        If Not IsNothing(_Pozycja.KategoriaOpis) AndAlso _Pozycja.KategoriaOpis.Trim() <> "" Then
                            _PozycjaHA.KategoriaOpis = _Pozycja.KategoriaOpis
                        End If

                        ' Line attributes follow the caller's split setting and update option.
                        JK_OPT_Dodaj_Atrybuty_Do_Obiektu_HA(_PozycjaHA,
                                                            JK_OPT_Dodaj_Atrybut_Do_Obiektu_HA_Enum_TypObiektu.Pozycja_1,
                                                            Dzielic_Atrybuty_wg_dlugosci,
                                                            _Pozycja.Atrybuty.Atrybuty,
                                                            Forma_Wolajaca,
                                                            Czy_Aktualizowac_Atrybut_Jak_Jest
                                                           )

                    End If
                Next
                ' Holds the value for the last line handled: True when the loop ran to the end,
                ' False after a missing product or when there were no lines.
                JK_OPT_Dodaj_Pozycje_HA = Czy_Znaleziono_Towar 'Jak Optima ma pozycje to tu też coś trzeba, aby wyświetlało Yes or No
            Else
                ' A document outside the buffer gets no lines, and False is returned.
                Form_Status_Dodaj_Opis("#CDokument NIE jest w BUFORZE!")
                TSL_Status_Ustaw_IkoneTekst(Forma_Wolajaca, My.Resources.Resources.Uwaga_24x24, "Dokument NIE jest w BUFORZE!", True)
                JK_OPT_Dodaj_Pozycje_HA = False
            End If
        Catch ex As Exception
            _Bledy_Obsluga_Komunikatow_Catch("#CBłąd (JK_OPT_Dodaj_Pozycje_HA)", ex)
            TSL_Status_Ustaw_IkoneTekst(Forma_Wolajaca, My.Resources.Resources.Uwaga_24x24, "Błąd (JK_OPT_Dodaj_Pozycje_HA)" & vbCrLf & ex.Message, True)
            JK_OPT_Dodaj_Pozycje_HA = False
        End Try

    End Function
    ''' <summary>
    ''' Creates a contractor from a Podmiot and returns it as read through the caller's session, or
    ''' Nothing. Nothing comes back when both NIP and Kod are blank or when any step fails;
    ''' Czy_Po_Bledzie_Uzyc_Nieokreslonego only changes the messages, and the fallback contractor is
    ''' the caller's job. Fields of the passed Podmiot that are Nothing are set to empty values
    ''' first, and the caller sees that change because Podmiot is passed ByRef.
    ''' </summary>
    Function JK_OPT_Dodaj_KNT(ByRef _JK_OPT_Login As Object,
                               ByRef _JK_OPT_Sesja As Object,
                               ByRef _Podmiot As Podmiot,
                               Jako_Akronim_Uzyj_PodmiotKod As Boolean,
                               Optional Czy_Po_Bledzie_Uzyc_Nieokreslonego As Boolean = True
                                ) As Object
        JK_OPT_Dodaj_KNT = Nothing
        JK_Stop("JK_OPT_Dodaj_KNT")


        'uzupełnij puste wartości stringów
        If IsNothing(_Podmiot.KntID) Then _Podmiot.KntID = -1
        If IsNothing(_Podmiot.Kod) Then _Podmiot.Kod = ""
        If IsNothing(_Podmiot.Nazwa) Then _Podmiot.Nazwa = ""
        If IsNothing(_Podmiot.Nazwa1) Then _Podmiot.Nazwa1 = ""
        If IsNothing(_Podmiot.Nazwa2) Then _Podmiot.Nazwa2 = ""
        If IsNothing(_Podmiot.Nazwa3) Then _Podmiot.Nazwa3 = ""
        If IsNothing(_Podmiot.Nip) Then _Podmiot.Nip = ""
        If IsNothing(_Podmiot.Nip_Kraj) Then _Podmiot.Nip_Kraj = ""
        If IsNothing(_Podmiot.PESEL) Then _Podmiot.PESEL = ""

        If IsNothing(_Podmiot.PodmiotTyp) Then _Podmiot.PodmiotTyp = Podmiot._PodmiotTyp.Odbiorca_1

        If IsNothing(_Podmiot.Adres.AdresDodatkowy) Then _Podmiot.Adres.AdresDodatkowy = ""
        If IsNothing(_Podmiot.Adres.Email) Then _Podmiot.Adres.Email = ""
        If IsNothing(_Podmiot.Adres.Gmina) Then _Podmiot.Adres.Gmina = ""
        If IsNothing(_Podmiot.Adres.KodPocztowy) Then _Podmiot.Adres.KodPocztowy = ""
        If IsNothing(_Podmiot.Adres.KontoBankowe) Then _Podmiot.Adres.KontoBankowe = ""
        If IsNothing(_Podmiot.Adres.Kraj) Then _Podmiot.Adres.Kraj = ""
        If IsNothing(_Podmiot.Adres.Miasto) Then _Podmiot.Adres.Miasto = ""
        If IsNothing(_Podmiot.Adres.NrDomu) Then _Podmiot.Adres.NrDomu = ""
        If IsNothing(_Podmiot.Adres.NrLokalu) Then _Podmiot.Adres.NrLokalu = ""
        If IsNothing(_Podmiot.Adres.Poczta) Then _Podmiot.Adres.Poczta = ""
        If IsNothing(_Podmiot.Adres.Powiat) Then _Podmiot.Adres.Powiat = ""
        If IsNothing(_Podmiot.Adres.Telefon) Then _Podmiot.Adres.Telefon = ""

        If IsNothing(_Podmiot.Adres.TypAdresu) Then _Podmiot.Adres.TypAdresu = Adresy_Class.Adres._TypAdresu.Biezacy_1

        If IsNothing(_Podmiot.Adres.Ulica) Then _Podmiot.Adres.Ulica = ""
        If IsNothing(_Podmiot.Adres.Wojewodztwo) Then _Podmiot.Adres.Wojewodztwo = ""

        'koniec uzupełnienia

        If _Podmiot.Nip.Trim() <> "" Or _Podmiot.Kod.ToString.Trim() <> "" Then
            Try
                ' The contractor is built in a separate session from the login, so the Save below
                ' is made on that session, not on the caller's session that holds a pending
                ' document.
                Dim JK_OPT_SESJA = _JK_OPT_Login.CreateSession
                Dim JK_OPT_Kontrahenci = JK_OPT_SESJA.CreateObject("CDN.Kontrahenci")
                Dim JK_OPT_Podmiot_KNT As Object = JK_OPT_Kontrahenci.AddNew()

                JK_OPT_Podmiot_KNT.Nazwa1 = If(_Podmiot.Nazwa1, "").Trim()
                JK_OPT_Podmiot_KNT.Nazwa2 = If(_Podmiot.Nazwa2, "").Trim()
                JK_OPT_Podmiot_KNT.Nazwa3 = If(_Podmiot.Nazwa3, "").Trim()
                If Not IsNothing(_Podmiot.Adres) Then
                    JK_OPT_Podmiot_KNT.Adres.Ulica = If(_Podmiot.Adres.Ulica, "").Trim()
                    JK_OPT_Podmiot_KNT.Adres.NrDomu = If(_Podmiot.Adres.NrDomu, "").Trim()
                    JK_OPT_Podmiot_KNT.Adres.NrLokalu = If(_Podmiot.Adres.NrLokalu, "").Trim()
                    ' The postal code goes to KodPocztowyZKreska, the postal code field with the
                    ' dash form.
                    JK_OPT_Podmiot_KNT.Adres.KodPocztowyZKreska = If(_Podmiot.Adres.KodPocztowy, "").Trim()
                    JK_OPT_Podmiot_KNT.Adres.Miasto = If(_Podmiot.Adres.Miasto, "").Trim()
                    JK_OPT_Podmiot_KNT.Adres.Kraj = If(_Podmiot.Adres.Kraj, "").Trim()
                    JK_OPT_Podmiot_KNT.Adres.Dodatkowe = If(_Podmiot.Adres.AdresDodatkowy, "").Trim()
                    JK_OPT_Podmiot_KNT.Telefon = If(_Podmiot.Adres.Telefon, "").Trim()
                    JK_OPT_Podmiot_KNT.Email = If(_Podmiot.Adres.Email, "").Trim()
                End If

                JK_OPT_Podmiot_KNT.Export = JK_Module_Optima.Ustal_Eksport(_Podmiot)

                ' Finalny comes from the Podmiot but is set to 0 below when the NIP passes
                ' validation.
                JK_OPT_Podmiot_KNT.Finalny = _Podmiot.Finalny

                If _Podmiot.Nip.Trim() <> "" Then
                    ' Only a SprawdzNIP result of 1 stores the NIP. Any other result leaves the
                    ' NIP fields empty and appends it to Nazwa3: with country "DE" and NIP "123"
                    ' rejected, Nazwa3 gets " NIP:DE123".
                    Dim Czy_Kontrahent_Ma_Poprawny_NIP = JK_OPT_Podmiot_KNT.NumerNIP.SprawdzNIP(_Podmiot.Nip_Kraj, _Podmiot.Nip)
                    If Czy_Kontrahent_Ma_Poprawny_NIP = 1 Then
                        JK_OPT_Podmiot_KNT.NumerNIP.NIPKraj = _Podmiot.Nip_Kraj
                        JK_OPT_Podmiot_KNT.NumerNIP.NipE = _Podmiot.Nip
                        JK_OPT_Podmiot_KNT.Finalny = 0
                    Else
                        Form_Status_Dodaj_Opis("#PBłędny NIP (" & _Podmiot.Nip_Kraj.Trim & _Podmiot.Nip.Trim & ") - pomijam go i dopisuję do nazwy kontrhenta.")
                        Form_StatusTree_Opis_AddNew(_TN_Status.Błąd, "Błędny NIP (" & _Podmiot.Nip_Kraj.Trim & _Podmiot.Nip.Trim & ") - pomijam go i dopisuję do nazwy kontrhenta.", _TN_Poziom.P4, -1, _TN_Image.SA_Obj_Uwaga_16)
                        JK_OPT_Podmiot_KNT.Nazwa3 = JK_OPT_Podmiot_KNT.Nazwa3 & " NIP:" & (_Podmiot.Nip_Kraj & _Podmiot.Nip).Trim()
                    End If
                End If

                ' With no NIP country set, the contractor's KrajISO is used and also written back
                ' to the caller's Podmiot.Nip_Kraj.
                If JK_OPT_Podmiot_KNT.KrajISO.Trim <> "" And
                    JK_OPT_Podmiot_KNT.NumerNIP.NIPKraj.ToString().Trim() = "" Then
                    _Podmiot.Nip_Kraj = JK_OPT_Podmiot_KNT.KrajISO
                    JK_OPT_Podmiot_KNT.NumerNIP.NIPKraj = JK_OPT_Podmiot_KNT.KrajISO
                End If

                ' Akronim choice: with the Kod option, the Kod first and then the full NIP;
                ' without it, only the full NIP. When no value applies, the problem is only logged
                ' and the code goes on to the save.
                If Jako_Akronim_Uzyj_PodmiotKod Then
                    If If(_Podmiot.Kod, "").Trim <> "" Then
                        JK_OPT_Podmiot_KNT.Akronim = _Podmiot.Kod
                    ElseIf _Podmiot.Nip.Trim <> "" Then
                        JK_OPT_Podmiot_KNT.Akronim = _Podmiot.Nip_Pelny.Trim
                    Else
                        Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta (błędny NIP oraz brak Kodu): " & IIf(_Podmiot.Nazwa.Trim = "", _Podmiot.Nazwa1.Trim, _Podmiot.Nazwa.Trim) & "|Użyję kontrahenta: !NIEOKREŚLONY!")
                        Form_StatusTree_Opis_AddNew(_TN_Status.Błąd, "Błąd dodawania kontrahenta (błędny NIP oraz brak Kodu): " & IIf(_Podmiot.Nazwa.Trim = "", _Podmiot.Nazwa1.Trim, _Podmiot.Nazwa.Trim) & "|Użyję kontrahenta: !NIEOKREŚLONY!", _TN_Poziom.P4, -1, _TN_Image.SA_Obj_Uwaga_16)
                        JK_Stop("Użyj nieokreślonego ???")
                    End If
                Else
                    If _Podmiot.Nip.Trim <> "" Then
                        JK_OPT_Podmiot_KNT.Akronim = _Podmiot.Nip_Pelny.Trim
                    Else
                        Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta (błędny NIP oraz brak Kodu): " & IIf(_Podmiot.Nazwa.Trim = "", _Podmiot.Nazwa1.Trim, _Podmiot.Nazwa.Trim) & "|Użyję kontrahenta: !NIEOKREŚLONY!")
                        Form_StatusTree_Opis_AddNew(_TN_Status.Błąd, "Błąd dodawania kontrahenta (błędny NIP oraz brak Kodu): " & IIf(_Podmiot.Nazwa.Trim = "", _Podmiot.Nazwa1.Trim, _Podmiot.Nazwa.Trim) & "|Użyję kontrahenta: !NIEOKREŚLONY!", _TN_Poziom.P4, -1, _TN_Image.SA_Obj_Uwaga_16)
                        JK_Stop("Użyj nieokreślonego ???")
                    End If
                End If
                ' The account number is compared and stored with spaces and hyphens removed. When
                ' no payment schedule has it, a new one is added, and its bank is looked up by an
                ' akronim made of characters 3 to 10 of that number. Example: "11 2222 3333"
                ' becomes "1122223333", giving the akronim "22223333".
                If _Podmiot.Adres.KontoBankowe.Trim <> "" Then
                    Dim _SchematyPlatnosci As Object
                    _SchematyPlatnosci = JK_OPT_Podmiot_KNT.SchematyPlatnosci
                    Dim _SchematPlatnosci As Object

                    Try
                        _SchematPlatnosci = _SchematyPlatnosci.Item(" SPL_RachunekNr0 = '" & Replace(_Podmiot.Adres.KontoBankowe.Trim.Replace(" ", "").Replace("-", ""), "'", "''") & "' ")
                    Catch ex As Exception
                        _SchematPlatnosci = JK_OPT_Podmiot_KNT.SchematyPlatnosci.AddNew
                        _SchematPlatnosci.Bank = JK_OPT_SESJA.CreateObject("CDN.Banki").item(" BNa_Akronim = '" & Replace(Mid(_Podmiot.Adres.KontoBankowe.Trim.Replace(" ", "").Replace("-", ""), 3, 8), "'", "''") & "' ")
                        _SchematPlatnosci.RachunekNr = _Podmiot.Adres.KontoBankowe.Trim.Replace(" ", "").Replace("-", "")
                    End Try
                End If

                'ATRYBUTY dodatkowe na podmiotach
                If Not IsNothing(_Podmiot.Atrybuty_Class.Atrybuty) Then
                    ' Each attribute needs a definition with DeA_Typ = 2 and its code. A failure
                    ' is reported and that attribute is skipped, while the rest and the contractor
                    ' are still saved.
                    For Each Atrybut In _Podmiot.Atrybuty_Class.Atrybuty
                        Dim _DefAtrybut As Object
                        Dim _Atrybut As Object
                        Try
                            _DefAtrybut = JK_OPT_SESJA.CreateObject("CDN.DefAtrybuty").Item(" DeA_Typ = 2 and Dea_Kod = '" & Replace(Atrybut.Kod, "'", "''") & "'")
                            _Atrybut = JK_OPT_Podmiot_KNT.Atrybuty.AddNew
                            _Atrybut.DeAID = _DefAtrybut.ID
                            _Atrybut.Kod = Atrybut.Kod
                            _Atrybut.Wartosc = Atrybut.Wartosc
                        Catch ex As Exception
                            _Bledy_Obsluga_Komunikatow_Catch("Błąd dodawania atrybutu kontrahenta", ex)
                        End Try


                    Next
                End If
                JK_OPT_SESJA.Save()
                Form_Status_Dodaj_Opis("#PDodano kontrahenta: " & IIf(_Podmiot.Nazwa.Trim = "", _Podmiot.Nazwa1.Trim, _Podmiot.Nazwa.Trim) & " , Kod: " & JK_OPT_Podmiot_KNT.Akronim)
                Form_StatusTree_Opis_AddNew(_TN_Status.Błąd, "Dodano kontrahenta: " & IIf(_Podmiot.Nazwa.Trim = "", _Podmiot.Nazwa1.Trim, _Podmiot.Nazwa.Trim) & " , Kod: " & JK_OPT_Podmiot_KNT.Akronim, _TN_Poziom.P4, -1, _TN_Image.SA_OK)
                ' Read again by ID through the caller's session, so the returned object belongs to
                ' the session the caller uses for its document.
                JK_OPT_Dodaj_KNT = _JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_KntID = " & JK_OPT_Podmiot_KNT.id & " ")
            Catch ex As Exception
                Form_Status_Dodaj_Opis_Debug("#PBłąd dodawania kontrahenta => " & ex.Message)
                ' Both branches only log; the result stays Nothing.
                If Czy_Po_Bledzie_Uzyc_Nieokreslonego Then
                    Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta: " & IIf(_Podmiot.Nazwa.Trim = "", _Podmiot.Nazwa1.Trim, _Podmiot.Nazwa.Trim) & " , NIP: " & _Podmiot.Nip_Kraj.Trim() & _Podmiot.Nip.Trim() & "|Użyję kontrahenta: !NIEOKREŚLONY!")
                    Form_StatusTree_Opis_AddNew(_TN_Status.Błąd, "Błąd dodawania kontrahenta: " & IIf(_Podmiot.Nazwa.Trim = "", _Podmiot.Nazwa1.Trim, _Podmiot.Nazwa.Trim) & " , NIP: " & _Podmiot.Nip_Kraj.Trim() & _Podmiot.Nip.Trim() & "|Użyję kontrahenta: !NIEOKREŚLONY!", _TN_Poziom.P4, -1, _TN_Image.SA_Obj_Uwaga_16)

                    JK_Stop("Użyj nieokreślonego")
                Else
                    Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta: " & IIf(_Podmiot.Nazwa.Trim = "", _Podmiot.Nazwa1.Trim, _Podmiot.Nazwa.Trim) & " , NIP: " & _Podmiot.Nip_Kraj.Trim() & _Podmiot.Nip.Trim())
                    Form_StatusTree_Opis_AddNew(_TN_Status.Błąd, "Błąd dodawania kontrahenta: " & IIf(_Podmiot.Nazwa.Trim = "", _Podmiot.Nazwa1.Trim, _Podmiot.Nazwa.Trim) & " , NIP: " & _Podmiot.Nip_Kraj.Trim() & _Podmiot.Nip.Trim(), _TN_Poziom.P4, -1, _TN_Image.SA_Obj_Uwaga_16)

                    JK_Stop("BEZ Użyj nieokreślonego")
                End If

            End Try
        Else
            ' Reached when both NIP and Kod are blank; no contractor is created, and the result
            ' stays Nothing.
            If Czy_Po_Bledzie_Uzyc_Nieokreslonego Then
                Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta (brak NIP-u oraz brak Kodu): " & IIf(_Podmiot.Nazwa.Trim = "", _Podmiot.Nazwa1.Trim, _Podmiot.Nazwa.Trim) & "|Użyję kontrahenta: !NIEOKREŚLONY!")
                Form_StatusTree_Opis_AddNew(_TN_Status.Błąd, "Błąd dodawania kontrahenta (brak NIP-u oraz brak Kodu): " & IIf(_Podmiot.Nazwa.Trim = "", _Podmiot.Nazwa1.Trim, _Podmiot.Nazwa.Trim) & "|Użyję kontrahenta: !NIEOKREŚLONY!", _TN_Poziom.P4, -1, _TN_Image.SA_Obj_Uwaga_16)

                JK_Stop("Użyj nieokreślonego")
            Else
                Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta (brak NIP-u oraz brak Kodu): " & IIf(_Podmiot.Nazwa.Trim = "", _Podmiot.Nazwa1.Trim, _Podmiot.Nazwa.Trim))
                Form_StatusTree_Opis_AddNew(_TN_Status.Błąd, "Błąd dodawania kontrahenta (brak NIP-u oraz brak Kodu): " & IIf(_Podmiot.Nazwa.Trim = "", _Podmiot.Nazwa1.Trim, _Podmiot.Nazwa.Trim), _TN_Poziom.P4, -1, _TN_Image.SA_Obj_Uwaga_16)

                JK_Stop("BEZ Użyj nieokreślonego")
            End If
        End If
    End Function



End Module
