' Stand-in for the ERLI shop API, for local runs and tests.
' It serves the contents of a JSON data file (see dane.json); nothing is hard-coded here.
' Usage: ERLI.exe <port> <path to data file>
' The data file is read again for every request, so it can be edited while the server runs.
Module Program

    Private ReadOnly Utf8 As New UTF8Encoding(False)

    Sub Main(args As String())
        If args.Length < 2 Then
            Console.Error.WriteLine("Usage: ERLI.exe <port> <path to data file>")
            Environment.Exit(2)
        End If
        Dim dataPath = args(1)
        Dim prefix = "http://127.0.0.1:" & args(0) & "/svc/shop-api/"
        Dim listener As New HttpListener()
        listener.Prefixes.Add(prefix)
        listener.Start()
        Console.WriteLine("ERLI stand-in listening on " & prefix)
        Console.Out.Flush()
        Do
            Dim ctx = listener.GetContext()
            Try
                Handle(ctx, dataPath, prefix)
            Catch ex As Exception
                Try
                    Reply(ctx, 500, New JObject From {{"error", ex.Message}})
                Catch
                End Try
            End Try
        Loop
    End Sub

    Private Function ParseJson(text As String) As JToken
        ' DateParseHandling.None keeps date strings exactly as written.
        Using reader As New JsonTextReader(New StringReader(text))
            reader.DateParseHandling = DateParseHandling.None
            Return JToken.ReadFrom(reader)
        End Using
    End Function

    Private Sub Handle(ctx As HttpListenerContext, dataPath As String, prefix As String)
        Dim data = ParseJson(File.ReadAllText(dataPath, Encoding.UTF8))
        Dim req = ctx.Request
        If req.Headers("Authorization") <> "Bearer " & CStr(data("apiKey")) Then
            Reply(ctx, 401, New JObject From {{"error", "unauthorized"}})
            Return
        End If
        Dim path = req.Url.AbsolutePath.Substring(New Uri(prefix).AbsolutePath.Length).TrimEnd("/"c)
        Dim method = req.HttpMethod.ToUpperInvariant()
        If method = "GET" AndAlso path = "me" Then
            Reply(ctx, 200, data("me"))
        ElseIf method = "POST" AndAlso path = "orders/_search" Then
            Dim body As String
            Using sr As New StreamReader(req.InputStream, Encoding.UTF8)
                body = sr.ReadToEnd()
            End Using
            Dim query = If(String.IsNullOrWhiteSpace(body), New JObject(), ParseJson(body))
            Reply(ctx, 200, Search(CType(data("orders"), JArray), query))
        ElseIf method = "GET" AndAlso path.StartsWith("payments/") Then
            Dim id = Uri.UnescapeDataString(path.Substring("payments/".Length))
            Dim payment = data("payments").FirstOrDefault(Function(p) CStr(p("id")) = id)
            If payment Is Nothing Then
                Reply(ctx, 404, New JObject From {{"error", "payment not found"}})
            Else
                Reply(ctx, 200, payment)
            End If
        Else
            Reply(ctx, 404, New JObject From {{"error", "not found"}})
        End If
    End Sub

    Private Function Search(orders As JArray, query As JToken) As JArray
        Dim result As IEnumerable(Of JToken) = orders
        Dim conditions = query.SelectToken("filter.value")
        If conditions IsNot Nothing Then
            For Each c In conditions
                Dim cond = c
                result = result.Where(Function(o) Holds(Compare(Text(o.SelectToken(CStr(cond("field")))), Text(cond("value"))), CStr(cond("operator")))).ToList()
            Next
        End If
        Dim sortField = CStr(query.SelectToken("pagination.sortField"))
        If Not String.IsNullOrEmpty(sortField) Then
            Dim cmp = Comparer(Of String).Create(AddressOf Compare)
            If String.Equals(CStr(query.SelectToken("pagination.order")), "DESC", StringComparison.OrdinalIgnoreCase) Then
                result = result.OrderByDescending(Function(o) Text(o.SelectToken(sortField)), cmp)
            Else
                result = result.OrderBy(Function(o) Text(o.SelectToken(sortField)), cmp)
            End If
        End If
        Dim limit = query.SelectToken("pagination.limit")
        If limit IsNot Nothing AndAlso limit.Type <> JTokenType.Null Then result = result.Take(CInt(limit))
        Return New JArray(result.ToList())
    End Function

    Private Function Holds(c As Integer, op As String) As Boolean
        Select Case op
            Case "<=" : Return c <= 0
            Case ">=" : Return c >= 0
            Case "<" : Return c < 0
            Case ">" : Return c > 0
            Case "=", "==" : Return c = 0
            Case Else : Throw New ArgumentException("unknown operator: " & op)
        End Select
    End Function

    Private Function Text(t As JToken) As String
        If t Is Nothing OrElse t.Type = JTokenType.Null Then Return ""
        If t.Type = JTokenType.String Then Return CStr(t)
        Return t.ToString(Formatting.None)
    End Function

    ' Compares as UTC dates when both are ISO dates, else as numbers, else as ordinal strings.
    Private Function Compare(a As String, b As String) As Integer
        Dim styles = DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal
        Dim da, db As DateTimeOffset
        Dim na, nb As Double
        If IsIsoDate(a) AndAlso IsIsoDate(b) AndAlso
           DateTimeOffset.TryParse(a, CultureInfo.InvariantCulture, styles, da) AndAlso
           DateTimeOffset.TryParse(b, CultureInfo.InvariantCulture, styles, db) Then
            Return da.CompareTo(db)
        End If
        If Double.TryParse(a, NumberStyles.Float, CultureInfo.InvariantCulture, na) AndAlso
           Double.TryParse(b, NumberStyles.Float, CultureInfo.InvariantCulture, nb) Then
            Return na.CompareTo(nb)
        End If
        Return String.CompareOrdinal(a, b)
    End Function

    Private Function IsIsoDate(s As String) As Boolean
        Return s.Length >= 10 AndAlso Char.IsDigit(s(0)) AndAlso s(4) = "-"c AndAlso s(7) = "-"c
    End Function

    Private Sub Reply(ctx As HttpListenerContext, status As Integer, body As JToken)
        Dim bytes = Utf8.GetBytes(body.ToString(Formatting.None))
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "application/json; charset=utf-8"
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.OutputStream.Close()
    End Sub

End Module
