' Stand-in for the ERLI shop API, for local runs and tests.
' It serves the contents of a JSON data file (see dane.json); nothing is hard-coded here.
' Usage: ERLI.exe <port> <path to data file>
' The data file is read again for every request, so it can be edited while the server runs.
Module Program

    Private ReadOnly Kodowanie As New UTF8Encoding(False)

    Sub Main(Argumenty As String())
        If Argumenty.Length < 2 Then
            Console.Error.WriteLine("Usage: ERLI.exe <port> <path to data file>")
            Environment.Exit(2)
        End If
        Dim Plik_Danych = Argumenty(1)
        ' Listens over plain HTTP on the loopback address under the same /svc/shop-api/ path,
        ' whereas the real ERLI shop API is served over HTTPS.
        Dim Prefiks = "http://127.0.0.1:" & Argumenty(0) & "/svc/shop-api/"
        Dim Nasluch As New HttpListener()
        Nasluch.Prefixes.Add(Prefiks)
        Nasluch.Start()
        Console.WriteLine("ERLI stand-in listening on " & Prefiks)
        Console.Out.Flush()
        Do
            Dim Kontekst = Nasluch.GetContext()
            Try
                Obsluz(Kontekst, Plik_Danych, Prefiks)
            Catch ex As Exception
                Try
                    Odpowiedz(Kontekst, 500, New JObject From {{"error", ex.Message}})
                Catch
                End Try
            End Try
        Loop
    End Sub

    Private Function Czytaj_Json(Tresc As String) As JToken
        ' DateParseHandling.None keeps date strings exactly as written.
        Using Czytnik As New JsonTextReader(New StringReader(Tresc))
            Czytnik.DateParseHandling = DateParseHandling.None
            Return JToken.ReadFrom(Czytnik)
        End Using
    End Function

    Private Sub Obsluz(Kontekst As HttpListenerContext, Plik_Danych As String, Prefiks As String)
        Dim Dane = Czytaj_Json(File.ReadAllText(Plik_Danych, Encoding.UTF8))
        Dim Zadanie = Kontekst.Request
        If Zadanie.Headers("Authorization") <> "Bearer " & CStr(Dane("apiKey")) Then
            Odpowiedz(Kontekst, 401, New JObject From {{"error", "unauthorized"}})
            Return
        End If
        Dim Sciezka = Zadanie.Url.AbsolutePath.Substring(New Uri(Prefiks).AbsolutePath.Length).TrimEnd("/"c)
        Dim Metoda = Zadanie.HttpMethod.ToUpperInvariant()
        If Metoda = "GET" AndAlso Sciezka = "me" Then
            Odpowiedz(Kontekst, 200, Dane("me"))
        ElseIf Metoda = "POST" AndAlso Sciezka = "orders/_search" Then
            Dim Cialo As String
            Using Strumien As New StreamReader(Zadanie.InputStream, Encoding.UTF8)
                Cialo = Strumien.ReadToEnd()
            End Using
            Dim Zapytanie = If(String.IsNullOrWhiteSpace(Cialo), New JObject(), Czytaj_Json(Cialo))
            Odpowiedz(Kontekst, 200, Szukaj(CType(Dane("orders"), JArray), Zapytanie))
        ElseIf Metoda = "GET" AndAlso Sciezka.StartsWith("payments/") Then
            Dim Id_Platnosci = Uri.UnescapeDataString(Sciezka.Substring("payments/".Length))
            Dim Platnosc = Dane("payments").FirstOrDefault(Function(p) CStr(p("id")) = Id_Platnosci)
            If Platnosc Is Nothing Then
                Odpowiedz(Kontekst, 404, New JObject From {{"error", "payment not found"}})
            Else
                Odpowiedz(Kontekst, 200, Platnosc)
            End If
        Else
            Odpowiedz(Kontekst, 404, New JObject From {{"error", "not found"}})
        End If
    End Sub

    Private Function Szukaj(Zamowienia As JArray, Zapytanie As JToken) As JArray
        Dim Wynik As IEnumerable(Of JToken) = Zamowienia
        Dim Warunki = Zapytanie.SelectToken("filter.value")
        If Warunki IsNot Nothing Then
            For Each c In Warunki
                Dim Warunek = c
                Wynik = Wynik.Where(Function(o) Spelnia(Porownaj(Tekst(o.SelectToken(CStr(Warunek("field")))), Tekst(Warunek("value"))), CStr(Warunek("operator")))).ToList()
            Next
        End If
        Dim Pole_Sortowania = CStr(Zapytanie.SelectToken("pagination.sortField"))
        If Not String.IsNullOrEmpty(Pole_Sortowania) Then
            Dim Porownywacz = Comparer(Of String).Create(AddressOf Porownaj)
            If String.Equals(CStr(Zapytanie.SelectToken("pagination.order")), "DESC", StringComparison.OrdinalIgnoreCase) Then
                Wynik = Wynik.OrderByDescending(Function(o) Tekst(o.SelectToken(Pole_Sortowania)), Porownywacz)
            Else
                Wynik = Wynik.OrderBy(Function(o) Tekst(o.SelectToken(Pole_Sortowania)), Porownywacz)
            End If
        End If
        Dim Limit = Zapytanie.SelectToken("pagination.limit")
        If Limit IsNot Nothing AndAlso Limit.Type <> JTokenType.Null Then Wynik = Wynik.Take(CInt(Limit))
        Return New JArray(Wynik.ToList())
    End Function

    Private Function Spelnia(c As Integer, Operator_Warunku As String) As Boolean
        Select Case Operator_Warunku
            Case "<=" : Return c <= 0
            Case ">=" : Return c >= 0
            Case "<" : Return c < 0
            Case ">" : Return c > 0
            Case "=", "==" : Return c = 0
            Case Else : Throw New ArgumentException("unknown operator: " & Operator_Warunku)
        End Select
    End Function

    Private Function Tekst(t As JToken) As String
        If t Is Nothing OrElse t.Type = JTokenType.Null Then Return ""
        If t.Type = JTokenType.String Then Return CStr(t)
        Return t.ToString(Formatting.None)
    End Function

    ' Compares as UTC dates when both are ISO dates, else as numbers, else as ordinal strings.
    Private Function Porownaj(a As String, b As String) As Integer
        Dim Style = DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal
        Dim Data_A, Data_B As DateTimeOffset
        Dim Liczba_A, Liczba_B As Double
        If Czy_Data_ISO(a) AndAlso Czy_Data_ISO(b) AndAlso
           DateTimeOffset.TryParse(a, CultureInfo.InvariantCulture, Style, Data_A) AndAlso
           DateTimeOffset.TryParse(b, CultureInfo.InvariantCulture, Style, Data_B) Then
            Return Data_A.CompareTo(Data_B)
        End If
        If Double.TryParse(a, NumberStyles.Float, CultureInfo.InvariantCulture, Liczba_A) AndAlso
           Double.TryParse(b, NumberStyles.Float, CultureInfo.InvariantCulture, Liczba_B) Then
            Return Liczba_A.CompareTo(Liczba_B)
        End If
        Return String.CompareOrdinal(a, b)
    End Function

    Private Function Czy_Data_ISO(s As String) As Boolean
        Return s.Length >= 10 AndAlso Char.IsDigit(s(0)) AndAlso s(4) = "-"c AndAlso s(7) = "-"c
    End Function

    Private Sub Odpowiedz(Kontekst As HttpListenerContext, Kod_Stanu As Integer, Cialo As JToken)
        Dim Bajty = Kodowanie.GetBytes(Cialo.ToString(Formatting.None))
        Kontekst.Response.StatusCode = Kod_Stanu
        Kontekst.Response.ContentType = "application/json; charset=utf-8"
        Kontekst.Response.ContentLength64 = Bajty.Length
        Kontekst.Response.OutputStream.Write(Bajty, 0, Bajty.Length)
        Kontekst.Response.OutputStream.Close()
    End Sub

End Module
