' Imports orders from an HTTP JSON API into the shared _Dokumenty_HA collection. Importuj_Dane
' reads the key and base address from the registry into module fields that every request function
' uses. It then fetches the shop's own data to compare its NIP with the licence, and pulls all
' orders in the chosen date range through Get_orders_search, looking up each order's payment with
' Get_Payment. Responses come back as JSON and are turned into XML with Newtonsoft, so fields are
' read by XPath. Each function that calls the API reports its own error and returns empty text,
' and Importuj_Dane stops when the shop data or the order list comes back empty.
Imports System.Text
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography

Imports IOP_KASBOLib.IIntegrate6V1

Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_Bibliotekax_4.JK_Xml
Imports JK_Bibliotekax_4.JK_Funkcje_Graficzne
Imports JK_Bibliotekax_4.JK_Json

Imports JK_Bibliotekax_4.JK_Szukaj
Imports JK_Bibliotekax_4.JK_Struktury
Imports JK_Bibliotekax_4.JK_Baza_Decyzje
Imports JK_Bibliotekax_4.JK_Bibliotekax_Konta
Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports JK_Bibliotekax_4.JK_Bibliotekax_DBICDN
Imports JK_Bibliotekax_4.JK_Module1
Imports JK_Bibliotekax_4.JK_NIP

Imports JK_Bibliotekax_4.Module_JK_Bibliotekax_Dokumenty
Imports JK_Bibliotekax_4.Module_Sygnalizator
Imports JK_Bibliotekax_4.Module_Status_Okno
Imports JK_Bibliotekax_4.Module_Form_Status
Imports JK_Bibliotekax_4.JK_Decyzje_Operator

Imports JK_Bibliotekax_4.Module_JK_Licencja

Imports JK_Bibliotekax_4.Module_JK_CDN_INSPEKT
Imports JK_Bibliotekax_4.Module_JK_Bibliotekax_Licencje
Imports Newtonsoft.Json
Imports JK_Bibliotekax_4.JK_Drukarki


Module Module_ERLI

    Public _load As Boolean = True


    ''' <summary>
    ''' The bearer key and base address are set in Importuj_Dane and read by every request function.
    ''' The address is joined directly to relative paths such as "me" or "orders/_search", so it has
    ''' to end with the path separator.
    ''' </summary>
    Private _Token As String = ""
    Private _Adres_API As String = ""

    ''' <summary>
    ''' Replaces _Dokumenty_HA on every run. It builds one document per order whose seller status is
    ''' readyToProcess, with payer, receiver, dates, payment form and lines, plus a shipping line
    ''' when delivery costs something. The registry is read first because the request functions
    ''' depend on _Token and _Adres_API.
    ''' </summary>
    Sub Importuj_Dane()

        Form_Status_Dodaj_Opis("Rozpoczynam wczytywanie danych z API...", False, "", False, False)


        _Token = (Rejestr_Odczytaj("klucz API", False)).ToString.Trim
        _Adres_API = (Rejestr_Odczytaj("Adres API", False)).ToString.Trim
        Dim _domyslna_forma_platnosci As String = (Rejestr_Odczytaj("Domyślna forma płatności", False)).ToString.Trim
        ' Only the text TAK, ignoring case and surrounding spaces, turns this on. Any other value
        ' lets each order's own payment method be used.
        Dim _tylko_domyślna_forma_platnosci As Boolean = ((Rejestr_Odczytaj("Używaj tylko domyślnej formy płatności", False)).ToString.Trim.ToUpper = "TAK")

        '############# sprawdzenie danych sklepu ###################
        Dim _dane_sklepu As String = Get_Dane_Sklepu()
        ' Get_Dane_Sklepu has already shown the error, so the import just stops.
        If _dane_sklepu = "" Then Exit Sub
        ' The response is wrapped under one Dane_Sklepu property so DeserializeXmlNode gets a
        ' single root, and the XPath below starts from that element.
        Dim _Dane_Sklepu_XML As Xml.XmlNode = Newtonsoft.Json.JsonConvert.DeserializeXmlNode("{""Dane_Sklepu"":" & _dane_sklepu & "}")

        Dim _NIP As String = _Dane_Sklepu_XML.SelectSingleNode(".//Dane_Sklepu//company//nip").InnerText.ToUpper
        Dim _Dane_Sklepu_HA As New Dokument_HA_Class
        ' A temporary document is used only to run NIP_rozbij_na_NIP_i_kraj. Its Platnik.Nip is
        ' what gets shown and compared with the licence below.
        _Dane_Sklepu_HA.Platnik.NIP_rozbij_na_NIP_i_kraj(_NIP)

        Dim _nazwa_sklepu As String = _Dane_Sklepu_XML.SelectSingleNode(".//Dane_Sklepu//company//name").InnerText
        _nazwa_sklepu = JK_Konwertuj_Tekst_UTF8_WIN(_nazwa_sklepu)



        Form_Status_Dodaj_Opis("dane sklepu: NIP: " & _Dane_Sklepu_HA.Platnik.Nip & " nazwa: " & _nazwa_sklepu, False, "", False, False)
        ' A different NIP switches the whole program to demo mode through the shared
        ' _Czy_Wersja_Demo flag, which also narrows the date range below.
        If _Licencja_NIP <> _Dane_Sklepu_HA.Platnik.Nip Then
            Form_Status_Dodaj_Opis("#CImportujesz dane ze sklepu innej firmy niż ta, na którą posiadasz licencję!", False, "", False, False)
            Form_Status_Dodaj_Opis("#CPosiadasz licencję dla firmy: NIP:" & _Licencja_NIP & " " & _Licencja_Text, False, "", False, False)
            Form_Status_Dodaj_Opis("#CProgram zostaje przełączony w tryb DEMO!", False, "", False, False)
            _Czy_Wersja_Demo = True
        End If






        ' The demo range runs from the 1st of the month picked in DTP_Od at midnight to the 10th
        ' of that month at 23:59:59, built as text and converted back to Date.
        Dim _data_od As Date = Format(Form1.DTP_Od.Value, "yyyy-MM-01 00:00:00")
        Dim _data_do As Date = Format(Form1.DTP_Od.Value, "yyyy-MM-10 23:59:59")

        ' Outside demo the two pickers are used as they are, and both ends are later sent as
        ' inclusive bounds on the creation time.
        If _Czy_Wersja_Demo = False Then
            _data_od = Form1.DTP_Od.Value
            _data_do = Form1.DTP_Do.Value
        Else
            Form_Status_Dodaj_Opis("#CWersja DEMO importuje dokumenty od: " & Format(_data_od, "yyyy-MM-dd") & " do: " & Format(_data_do, "yyyy-MM-dd") & " !", False, "", False, False)
        End If

        Dim _dokumenty As String

        ' Pages of 50, sorted by id ascending: the search fetches every page in the range.
        _dokumenty = Get_orders_search(_data_od, _data_do, 50)
        ' An empty result means a page failed and the error was already shown.
        If _dokumenty = "" Then Exit Sub
        ' The array needs a property name to become XML. Each order in it turns into its own
        ' element named root under the added root element, which is why two loops are needed
        ' below.
        _dokumenty = "{ ""root"": " & _dokumenty & " } "

        Dim _document As Xml.XmlDocument = Newtonsoft.Json.JsonConvert.DeserializeXmlNode(_dokumenty, "root")

        ' A fresh collection replaces the previous results even when no order qualifies.
        _Dokumenty_HA = New Dokumenty_HA_Class


        For Each _dokument In _document.ChildNodes
            For Each _item As Xml.XmlElement In _dokument.ChildNodes

                ' Orders in any other seller status are skipped and never reach the collection.
                If _item.SelectSingleNode(".//sellerStatus").InnerText <> "readyToProcess" Then
                    oo()
                    Continue For
                End If

                Dim _Dokument_HA As New Dokument_HA_Class
                ' The order id serves as the foreign id, the full number and the foreign number
                ' alike.
                _Dokument_HA.NumerIDObcegoDokumentu = _item.SelectSingleNode(".//id").InnerText
                _Dokument_HA.NumerPelny = _item.SelectSingleNode(".//id").InnerText
                _Dokument_HA.NumerObcyDokumentu = _item.SelectSingleNode(".//id").InnerText
                Dim _nazwa As String = ""

                Dim _czy_firma As Boolean = False

                ' Only an invoice address of type company makes the payer a firm with its own
                ' address, name and NIP. Any other type, or no invoice address, leaves _czy_firma
                ' false, and the payer is copied from the delivery data further down.
                If Not IsNothing(_item.SelectSingleNode(".//invoiceAddress//type")) Then
                    If _item.SelectSingleNode(".//invoiceAddress//type").InnerText = "company" Then
                        _czy_firma = True

                        _Dokument_HA.Platnik.Finalny = Podmiot.Finalny_Enum.Firma

                        _Dokument_HA.Platnik.Adres.Ulica = _item.SelectSingleNode(".//invoiceAddress//street").InnerText
                        _Dokument_HA.Platnik.Adres.NrDomu = _item.SelectSingleNode(".//invoiceAddress//buildingNumber").InnerText
                        If Not IsNothing(_item.SelectSingleNode(".//invoiceAddress//flatNumber")) Then _Dokument_HA.Platnik.Adres.NrLokalu = _item.SelectSingleNode(".//invoiceAddress//flatNumber").InnerText
                        _Dokument_HA.Platnik.Adres.KodPocztowy = _item.SelectSingleNode(".//invoiceAddress//zip").InnerText
                        _Dokument_HA.Platnik.Adres.Miasto = _item.SelectSingleNode(".//invoiceAddress//city").InnerText
                        _Dokument_HA.Platnik.Adres.Kraj_ISO = _item.SelectSingleNode(".//invoiceAddress//country").InnerText
                        ' An empty country code defaults to PL before the country name is looked
                        ' up.
                        If (_Dokument_HA.Platnik.Adres.Kraj_ISO & "").Trim = "" Then _Dokument_HA.Platnik.Adres.Kraj_ISO = "PL"
                        _Dokument_HA.Platnik.Adres.Kraj = JK_Oddaj_Kraj_UE_ISO(_Dokument_HA.Platnik.Adres.Kraj_ISO)

                        Dim _Nazwa_pl As String = ""

                        ' The company name, then the first and last name when present, are joined
                        ' with leading spaces into one text that Nazwa_rozbij_na_123 splits into
                        ' the payer's name fields.
                        _Nazwa_pl += " " & _item.SelectSingleNode(".//invoiceAddress//companyName").InnerText
                        If Not IsNothing(_item.SelectSingleNode(".//invoiceAddress//firstName")) Then _Nazwa_pl += " " & _item.SelectSingleNode(".//invoiceAddress//firstName").InnerText
                        If Not IsNothing(_item.SelectSingleNode(".//invoiceAddress//lastName")) Then _Nazwa_pl += " " & _item.SelectSingleNode(".//invoiceAddress//lastName").InnerText


                        _Dokument_HA.Platnik.Nazwa_rozbij_na_123(_Nazwa_pl)

                        If Not IsNothing(_item.SelectSingleNode(".//invoiceAddress//nip")) Then _Dokument_HA.Platnik.NIP_rozbij_na_NIP_i_kraj(_item.SelectSingleNode(".//invoiceAddress//nip").InnerText.ToUpper)
                        ' For firms the delivery company name starts the receiver's name, and the
                        ' first and last name are appended after it.
                        If Not IsNothing(_item.SelectSingleNode(".//deliveryAddress//companyName")) Then _nazwa += " " & _item.SelectSingleNode(".//deliveryAddress//companyName").InnerText

                    End If
                End If

                If _czy_firma = False Then _Dokument_HA.Platnik.Finalny = Podmiot.Finalny_Enum.Paragon


                ' Receiver data always comes from the delivery address and the user's email. These
                ' nodes are required: InnerText on a missing one throws, and nothing here catches
                ' it.
                _Dokument_HA.Odbiorca.Adres.Email = _item.SelectSingleNode(".//user//email").InnerText
                _nazwa += " " & _item.SelectSingleNode(".//deliveryAddress//firstName").InnerText
                _nazwa += " " & _item.SelectSingleNode(".//deliveryAddress//lastName").InnerText
                _Dokument_HA.Odbiorca.Nazwa_rozbij_na_123(_nazwa)

                _Dokument_HA.Odbiorca.Adres.Ulica = _item.SelectSingleNode(".//deliveryAddress//street").InnerText
                _Dokument_HA.Odbiorca.Adres.NrDomu = _item.SelectSingleNode(".//deliveryAddress//buildingNumber").InnerText
                If Not IsNothing(_item.SelectSingleNode(".//deliveryAddress//flatNumber")) Then _Dokument_HA.Odbiorca.Adres.NrLokalu = _item.SelectSingleNode(".//deliveryAddress//flatNumber").InnerText
                _Dokument_HA.Odbiorca.Adres.KodPocztowy = _item.SelectSingleNode(".//deliveryAddress//zip").InnerText
                _Dokument_HA.Odbiorca.Adres.Miasto = _item.SelectSingleNode(".//deliveryAddress//city").InnerText
                _Dokument_HA.Odbiorca.Adres.Kraj_ISO = _item.SelectSingleNode(".//deliveryAddress//country").InnerText
                ' Same PL default as for the payer.
                If (_Dokument_HA.Odbiorca.Adres.Kraj_ISO & "").Trim = "" Then _Dokument_HA.Odbiorca.Adres.Kraj_ISO = "PL"
                _Dokument_HA.Odbiorca.Adres.Kraj = JK_Oddaj_Kraj_UE_ISO(_Dokument_HA.Odbiorca.Adres.Kraj_ISO)

                _Dokument_HA.Odbiorca.Adres.Telefon = _item.SelectSingleNode(".//deliveryAddress//phone").InnerText

                ' A private buyer gets a receipt-type payer that mirrors the receiver's email,
                ' name, address, country and phone.
                If _czy_firma = False Then
                    _Dokument_HA.Platnik.Adres.Email = _Dokument_HA.Odbiorca.Adres.Email
                    _Dokument_HA.Platnik.Nazwa_rozbij_na_123(_Dokument_HA.Odbiorca.Nazwa)
                    _Dokument_HA.Platnik.Adres.Ulica = _Dokument_HA.Odbiorca.Adres.Ulica
                    _Dokument_HA.Platnik.Adres.NrDomu = _Dokument_HA.Odbiorca.Adres.NrDomu
                    _Dokument_HA.Platnik.Adres.NrLokalu = _Dokument_HA.Odbiorca.Adres.NrLokalu
                    _Dokument_HA.Platnik.Adres.KodPocztowy = _Dokument_HA.Odbiorca.Adres.KodPocztowy
                    _Dokument_HA.Platnik.Adres.Miasto = _Dokument_HA.Odbiorca.Adres.Miasto

                    _Dokument_HA.Platnik.Adres.Kraj_ISO = _Dokument_HA.Odbiorca.Adres.Kraj_ISO
                    _Dokument_HA.Platnik.Adres.Kraj = _Dokument_HA.Odbiorca.Adres.Kraj

                    _Dokument_HA.Platnik.Adres.Telefon = _Dokument_HA.Odbiorca.Adres.Telefon
                End If


                ' purchasedAt is assigned as text, and all three document dates take the same
                ' value.
                _Dokument_HA.Data_Dokumentu = _item.SelectSingleNode(".//purchasedAt").InnerText
                _Dokument_HA.Data_Operacji = _Dokument_HA.Data_Dokumentu
                _Dokument_HA.Data_Wystawienia = _Dokument_HA.Data_Dokumentu

                Dim Forma_platnosci As String
                ' A failed payment lookup returns empty text, which falls back to the registry's
                ' default form, just as the only-default setting does.
                Forma_platnosci = Get_Payment(_item.SelectSingleNode(".//payment//id").InnerText)

                If _tylko_domyślna_forma_platnosci = False AndAlso Forma_platnosci.Trim <> "" Then
                    ' Only methodCode of the payment response is used as the payment form.
                    Dim _Doc_Payment As Xml.XmlDocument = Newtonsoft.Json.JsonConvert.DeserializeXmlNode(Forma_platnosci, "root")
                    _Dokument_HA.FormaPlat = _Doc_Payment.SelectSingleNode(".//methodCode").InnerText

                Else
                    _Dokument_HA.FormaPlat = _domyslna_forma_platnosci
                End If

                ' Each entry of the items array becomes an items element. Its children are matched
                ' by name regardless of case, and fields not listed are ignored.
                For Each _poz As Xml.XmlElement In _item.SelectNodes(".//items")
                    Dim _Poz_HA As New Dokument_HA_Class.Pozycja_HA

                    For Each _element As Xml.XmlNode In _poz.ChildNodes

                        Select Case _element.Name.ToUpper
                            Case "externalId".ToUpper
                                oo()
                            Case "quantity".ToUpper
                                ' The dot is swapped for a comma, so 2.5 becomes 2,5 before it is
                                ' stored as the quantity.
                                _Poz_HA.Ilosc = _element.InnerText.Replace(".", ",")
                            Case "unitPrice".ToUpper
                                ' Prices arrive as whole numbers in the smallest currency unit, so
                                ' 1999 becomes 19.99 in both price fields. A value outside the
                                ' Integer range makes CInt throw.
                                _Poz_HA.CenaWWD = CInt(_element.InnerText) / 100
                                _Poz_HA.CenaT = CInt(_element.InnerText) / 100
                                _Poz_HA.Rabat = -2147483647
                            Case "ean".ToUpper
                                _Poz_HA.EAN = _element.InnerText
                            Case "sku".ToUpper
                                _Poz_HA.KodTowaru = _element.InnerText

                            Case "taxRate".ToUpper
                                ' Known rate codes set both the percentage and the flag. TAX_NP
                                ' and TAX_ZW both use 0, with a flag that tells them apart from
                                ' TAX_0. An unknown code leaves the line's defaults unchanged.
                                Select Case _element.InnerText

                                    Case "TAX_0"
                                        _Poz_HA.StawkaVAT = 0
                                        _Poz_HA.StawkaVAT_FLAGA = StawkaVAT_Flaga_Enum.VAT_Z_Numerycznej
                                    Case "TAX_5"
                                        _Poz_HA.StawkaVAT = 5
                                        _Poz_HA.StawkaVAT_FLAGA = StawkaVAT_Flaga_Enum.VAT_Z_Numerycznej
                                    Case "TAX_8"
                                        _Poz_HA.StawkaVAT = 8
                                        _Poz_HA.StawkaVAT_FLAGA = StawkaVAT_Flaga_Enum.VAT_Z_Numerycznej
                                    Case "TAX_23"
                                        _Poz_HA.StawkaVAT = 23
                                        _Poz_HA.StawkaVAT_FLAGA = StawkaVAT_Flaga_Enum.VAT_Z_Numerycznej
                                    Case "TAX_NP"
                                        _Poz_HA.StawkaVAT = 0
                                        _Poz_HA.StawkaVAT_FLAGA = StawkaVAT_Flaga_Enum.PNP
                                    Case "TAX_ZW"
                                        _Poz_HA.StawkaVAT = 0
                                        _Poz_HA.StawkaVAT_FLAGA = StawkaVAT_Flaga_Enum.ZW

                                End Select

                        End Select
                    Next

                    _Dokument_HA.DodajPozycje(_Poz_HA)

                Next

                'Jezeli jest koszt przesylki
                If Not IsNothing(_item.SelectSingleNode(".//delivery//price")) AndAlso _item.SelectSingleNode(".//delivery//price").InnerText <> 0 Then
                    ' A shipping line is added only when a delivery price exists and its text
                    ' compares unequal to 0. It uses the delivery name as its code and a quantity
                    ' of 1, and its price is converted like item prices, so 1500 gives 15.
                    Dim _Poz_HA As New Dokument_HA_Class.Pozycja_HA
                    _Poz_HA.Ilosc = 1
                    _Poz_HA.KodTowaru = _item.SelectSingleNode(".//delivery//name").InnerText
                    _Poz_HA.CenaWWD = CInt(_item.SelectSingleNode(".//delivery//price").InnerText) / 100
                    _Poz_HA.CenaT = _Poz_HA.CenaWWD
                    _Poz_HA.Rabat = -2147483647
                    _Dokument_HA.DodajPozycje(_Poz_HA)

                End If

                ' Documents are added in the order the search returned them, which is ascending
                ' id.
                _Dokumenty_HA.AddNew(_Dokument_HA)

            Next

        Next


        ' Dokumenty_HA being Nothing is reported as no documents; otherwise its count is shown.
        If Not IsNothing(_Dokumenty_HA.Dokumenty_HA) Then
            Form_Status_Dodaj_Opis("Wczytano dane z API (dokumentów: " & _Dokumenty_HA.Dokumenty_HA.Count & ").", False, "", False, False)
        Else
            Form_Status_Dodaj_Opis("#PBrak dokumentów do wczytania z API.", False, "", False, False)
        End If

    End Sub

    ''' <summary>
    ''' GETs the shop's own account data from the me endpoint with the bearer key through
    ''' WebClientExtended. It returns the raw JSON, or empty text after reporting the error.
    ''' </summary>
    Public Function Get_Dane_Sklepu() As String

        Try
            Dim _data As String = ""
            ' These ServicePointManager settings apply to the whole process. Get_orders_search
            ' sets no protocol of its own and runs after this call in Importuj_Dane.
            ServicePointManager.Expect100Continue = True
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Using Client As New WebClientExtended
                Client._Token = _Token
                _data = Client.DownloadString(_Adres_API & "me")
                Return _data
            End Using

        Catch ex As Exception
            _Bledy_Obsluga_Komunikatow_Catch("#CBłąd pobierania danych sklepu", ex, _Tlo.Czerwone, _Ikona.Blad)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' POSTs a search for orders created between the two dates, both ends inclusive, a page of
    ''' _Ile_Dokumentow orders at a time, each page after the last id of the one before. Returns the
    ''' raw JSON array of all pages, or empty text after reporting the error.
    ''' </summary>
    Public Function Get_orders_search(data_od As Date, data_do As Date, _Ile_Dokumentow As Integer, Optional _Po_Id As String = "") As String
        Try
            Dim myReq As HttpWebRequest = DirectCast(HttpWebRequest.Create(_Adres_API & "orders/_search"), HttpWebRequest)
            myReq.UserAgent = "SuperShop v8.8 (marketplace-plugin v1.2)"
            myReq.Accept = "application/json"
            myReq.ContentType = "application/json"
            myReq.KeepAlive = True
            myReq.Method = "POST"
            myReq.Headers.Add("20", "application/json")
            myReq.Headers.Add("24", "Bearer " + _Token)
            myReq.Headers.Add("Authorization", "Bearer " + _Token)
            myReq.AuthenticationLevel = Net.Security.AuthenticationLevel.MutualAuthRequested

            ' Both bounds are sent in UTC with milliseconds and a Z suffix.
            Dim data_od_txt As String = Format(data_od.ToUniversalTime, "yyyy-MM-ddTHH:mm:ss.fffZ")
            Dim data_do_txt As String = Format(data_do.ToUniversalTime, "yyyy-MM-ddTHH:mm:ss.fffZ")

            ' The filter combines created <= end and created >= start, plus id > _Po_Id on later
            ' pages, with JsonConvert.ToString quoting and escaping the id. Sorting by id
            ' ascending is what makes a page's last id a valid starting point for the next page.
            Dim _request As String = "{""pagination"": {""sortField"": ""id"",""order"": ""ASC"",""limit"": " & _Ile_Dokumentow & "},""filter"": {""operator"": ""and"",""value"": [{""field"": ""created"",""operator"": ""<="",""value"": """ & data_do_txt & """},{""field"": ""created"",""operator"": "">="",""value"": """ & data_od_txt & """}" & IIf(_Po_Id = "", "", ",{""field"": ""id"",""operator"": "">"",""value"": " & JsonConvert.ToString(_Po_Id) & "}") & "]}}"

            Dim _EncodedBody As Byte() = System.Text.Encoding.UTF8.GetBytes(_request)
            ' ContentLength has to equal the UTF-8 byte count written below, which can exceed the
            ' character count for non-ASCII text.
            myReq.ContentLength = _EncodedBody.Length
            Dim _Stream As Stream = myReq.GetRequestStream()
            _Stream.Write(_EncodedBody, 0, _EncodedBody.Length)
            _Stream.Close()

            Dim myResp As HttpWebResponse = DirectCast(myReq.GetResponse(), HttpWebResponse)
            Using sr As New StreamReader(myResp.GetResponseStream())


                Dim _data As String = sr.ReadToEnd()

                oo()

                ' A full page may have more orders after it: they are appended from the next pages,
                ' asked for once this response is closed.
                sr.Close()
                Dim _Strona As Linq.JArray = Linq.JArray.Parse(_data)
                ' With a limit of 50, a page of 37 ends the chain and is returned as it is. A page
                ' of exactly 50 starts another request after its last id, and this repeats until a
                ' short page arrives. If a later page fails, its empty text makes JArray.Parse
                ' throw here, so the whole search is reported and returns empty.
                If _Strona.Count < _Ile_Dokumentow Then Return _data
                _Strona.Merge(Linq.JArray.Parse(Get_orders_search(data_od, data_do, _Ile_Dokumentow, _Strona.Last()("id").ToString)))
                Return _Strona.ToString
            End Using
        Catch ex As Exception
            _Bledy_Obsluga_Komunikatow_Catch("#CBłąd pobierania listy dokumentów", ex, _Tlo.Czerwone, _Ikona.Blad)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' GETs one document by id under the dokument path with the bearer key. It returns the raw
    ''' body, or empty text after reporting the error.
    ''' </summary>
    Public Function Get_Document(_documentId As String) As String
        Try
            ServicePointManager.Expect100Continue = True
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Dim myReq As HttpWebRequest = DirectCast(HttpWebRequest.Create(_Adres_API & "dokument/" & _documentId), HttpWebRequest)
            myReq.Method = "Get"
            myReq.Accept = "application/json, text/json, application/xml, text/xml"
            myReq.Headers.Add("Authorization", "Bearer " + _Token)

            Dim myResp As HttpWebResponse = DirectCast(myReq.GetResponse(), HttpWebResponse)
            Using sr As New StreamReader(myResp.GetResponseStream())


                Dim _data As String = sr.ReadToEnd()

                oo()

                Return _data
            End Using

        Catch ex As Exception
            _Bledy_Obsluga_Komunikatow_Catch("#CBłąd pobierania dokumentu", ex, _Tlo.Czerwone, _Ikona.Blad)
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' GETs the payment with the given id, and Importuj_Dane reads methodCode from the JSON it
    ''' returns. Any failure, including an HTTP error status that GetResponse raises as an
    ''' exception, is reported and yields empty text.
    ''' </summary>
    Public Function Get_Payment(_PaymentId As String) As String
        Try
            ServicePointManager.Expect100Continue = True
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Dim myReq As HttpWebRequest = DirectCast(HttpWebRequest.Create(_Adres_API & "payments/" & _PaymentId), HttpWebRequest)
            myReq.Method = "Get"
            myReq.Accept = "application/json, text/json, application/xml, text/xml"
            myReq.Headers.Add("Authorization", "Bearer " + _Token)

            Dim myResp As HttpWebResponse = DirectCast(myReq.GetResponse(), HttpWebResponse)
            Using sr As New StreamReader(myResp.GetResponseStream())


                Dim _data As String = sr.ReadToEnd()

                oo()

                Return _data
            End Using

        Catch ex As Exception
            _Bledy_Obsluga_Komunikatow_Catch("#CBłąd pobierania płatności", ex, _Tlo.Czerwone, _Ikona.Blad)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Returns empty text for any id.
    ''' </summary>
    Public Function Get_partners(_partnerId As String) As String
        oo()
        Return ""
    End Function

    Public Sub Potwierdz_Dokument(_NumerIDObcegoDokumentu As String, _Status_OK As Boolean, _Komunikat As String)

        oo()

    End Sub


End Module
