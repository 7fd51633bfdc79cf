' Stand-in for an AccountRight API server: it serves the records of one company file from a JSON
' data file and applies the query that this project's cache indexes send. Not MYOB's server.

''' <summary>
''' The data file: the company file's Id, its user, and the records of each route.
''' </summary>
Public Class CompanyFileData
    Public Property Id As String
    Public Property UserName As String
    Public Property Password As String
    Public Property Routes As Dictionary(Of String, List(Of JsonElement))
End Class

Public Class ApiServer
    Implements IDisposable

    Private ReadOnly _data As CompanyFileData
    Private ReadOnly _prefix As String
    Private ReadOnly _listener As New HttpListener()

    ''' <param name="prefix">The URL that the server answers under, e.g. http://127.0.0.1:8080/AccountRight/.</param>
    Public Sub New(dataFile As String, prefix As String)
        _data = JsonSerializer.Deserialize(Of CompanyFileData)(IO.File.ReadAllText(dataFile))
        _prefix = If(prefix.EndsWith("/"), prefix, prefix & "/")
        _listener.Prefixes.Add(_prefix)
    End Sub

    Public Sub Start()
        _listener.Start()
        Task.Run(AddressOf Listen)
    End Sub

    Public Sub [Stop]() Implements IDisposable.Dispose
        _listener.Close()
    End Sub

    Private Sub Listen()
        While _listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = _listener.GetContext()
            Catch ex As Exception When Not _listener.IsListening
                Return
            End Try
            Task.Run(Sub() Answer(context))
        End While
    End Sub

    Private Sub Answer(context As HttpListenerContext)
        Dim status As Integer = 200
        Dim body As String = ""
        Try
            body = Respond(context.Request, status)
        Catch ex As ArgumentException
            status = 400
            body = ex.Message
        End Try
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(body)
        context.Response.StatusCode = status
        context.Response.ContentType = If(status = 200, "application/json", "text/plain")
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub

    ''' <summary>
    ''' GET {prefix}{Id}/{route}?$filter=…&amp;$top=…&amp;$skip=… for one page of the route's records.
    ''' </summary>
    Private Function Respond(request As HttpListenerRequest, ByRef status As Integer) As String
        Dim path As String = Uri.UnescapeDataString(request.Url.AbsolutePath).Substring(New Uri(_prefix).AbsolutePath.Length)
        Dim slash As Integer = path.IndexOf("/"c)
        Dim records As List(Of JsonElement) = Nothing
        If request.HttpMethod <> "GET" OrElse slash < 0 OrElse path.Substring(0, slash) <> _data.Id OrElse
                Not _data.Routes.TryGetValue(path.Substring(slash + 1), records) Then
            status = 404
            Return "Not found"
        End If
        Dim token As String = Convert.ToBase64String(Encoding.UTF8.GetBytes($"{_data.UserName}:{_data.Password}"))
        If request.Headers("x-myobapi-cftoken") <> token Then
            status = 401
            Return "The company file's user name or password is wrong"
        End If

        Dim query As New Specialized.NameValueCollection(request.QueryString)
        Dim matching As List(Of JsonElement) = records.Where(Matches(query("$filter"))).ToList()
        Dim skip As Integer = ReadCount(query("$skip"), 0)
        Dim top As Integer = ReadCount(query("$top"), matching.Count)
        Dim nextPageLink As String = Nothing
        If skip + top < matching.Count Then
            query("$skip") = (skip + top).ToString()
            nextPageLink = request.Url.GetLeftPart(UriPartial.Path) & "?" &
                String.Join("&", query.AllKeys.Select(Function(key) $"{key}={Uri.EscapeDataString(query(key))}"))
        End If
        Return JsonSerializer.Serialize(New With {.Items = matching.Skip(skip).Take(top), .NextPageLink = nextPageLink, .Count = matching.Count})
    End Function

    Private Shared Function ReadCount(value As String, absent As Integer) As Integer
        If value Is Nothing Then Return absent
        Dim count As Integer
        If Not Integer.TryParse(value, count) OrElse count < 0 Then Throw New ArgumentException($"Not a count: {value}")
        Return count
    End Function

    ''' <summary>
    ''' The clauses of $filter joined by " and ": "Field eq true|false" and
    ''' "startswith(Field,'text') eq true", where '' stands for a quote.
    ''' </summary>
    Private Shared Function Matches(text As String) As Func(Of JsonElement, Boolean)
        Dim tests As New List(Of Func(Of JsonElement, Boolean))
        ' This stub understands only clauses of the two forms below joined by " and ", and answers
        ' 400 for anything else. The AccountRight API accepts a wider OData $filter syntax,
        ' including "or" and comparison operators.
        For Each clause As String In If(text, "").Split(" and ", StringSplitOptions.RemoveEmptyEntries Or StringSplitOptions.TrimEntries)
            Dim flag As Match = Regex.Match(clause, "^(\w+) eq (true|false)$")
            Dim prefix As Match = Regex.Match(clause, "^startswith\((\w+),'((?:[^']|'')*)'\) eq true$")
            If flag.Success Then
                Dim field As String = flag.Groups(1).Value
                Dim wanted As JsonValueKind = If(flag.Groups(2).Value = "true", JsonValueKind.True, JsonValueKind.False)
                tests.Add(Function(record) ValueOf(record, field).ValueKind = wanted)
            ElseIf prefix.Success Then
                Dim field As String = prefix.Groups(1).Value
                Dim start As String = prefix.Groups(2).Value.Replace("''", "'")
                tests.Add(Function(record) ValueOf(record, field).ValueKind = JsonValueKind.String AndAlso
                                           ValueOf(record, field).GetString().StartsWith(start, StringComparison.Ordinal))
            Else
                Throw New ArgumentException($"Unsupported $filter clause: {clause}")
            End If
        Next
        Return Function(record) tests.All(Function(test) test(record))
    End Function

    Private Shared Function ValueOf(record As JsonElement, name As String) As JsonElement
        Dim value As JsonElement
        Return If(record.TryGetProperty(name, value), value, Nothing)
    End Function

End Class
