' Stand-in for the MYOB AccountRight SDK's connection types and read services: only what this
' project calls, written from those calls; nothing is taken from MYOB's SDK. GetRange really
' asks an AccountRight API server over HTTP.

Namespace MYOB.AccountRight.SDK

    ''' <summary>
    ''' API settings; a local AccountRight API server needs none.
    ''' </summary>
    Public Class ApiConfiguration
    End Class

    ''' <summary>
    ''' OAuth keys for the cloud API; a local AccountRight API server needs none.
    ''' </summary>
    Public Class OAuthKeyService
    End Class

    Public Class CompanyFile
        ''' <summary>
        ''' The company file on its API server, e.g. http://host:8080/AccountRight/{Id}.
        ''' </summary>
        Public Property Uri As Uri
    End Class

    Public Class CompanyFileCredentials

        Public Sub New(username As String, password As String)
            Me.Username = username
            Me.Password = password
        End Sub

        Public Property Username As String
        Public Property Password As String

    End Class

End Namespace

Namespace MYOB.AccountRight.SDK.Services

    ''' <summary>
    ''' Reads pages of one route of a company file.
    ''' </summary>
    Public MustInherit Class ReadableRangeService(Of T)

        Private Shared ReadOnly SharedClient As New HttpClient()
        Private ReadOnly _route As String
        Private ReadOnly _client As HttpClient

        ''' <param name="client">The HttpClient to send with; Nothing takes a shared one.</param>
        Protected Sub New(route As String, configuration As ApiConfiguration, client As HttpClient, keyService As OAuthKeyService)
            _route = route
            _client = If(client, SharedClient)
        End Sub

        ''' <summary>
        ''' GET {companyFile.Uri}/{route}?{query} with the company-file token; an answer that is
        ''' not a success throws.
        ''' </summary>
        Public Function GetRange(companyFile As CompanyFile, query As String, credentials As CompanyFileCredentials, Optional cancellationToken As CancellationToken = Nothing) As PagedCollection(Of T)
            Dim request As New HttpRequestMessage(HttpMethod.Get, $"{companyFile.Uri.ToString().TrimEnd("/"c)}/{_route}?{query}")
            request.Headers.Add("x-myobapi-cftoken", Convert.ToBase64String(Encoding.UTF8.GetBytes($"{credentials.Username}:{credentials.Password}")))
            Using response As HttpResponseMessage = _client.Send(request, cancellationToken)
                If Not response.IsSuccessStatusCode Then
                    Throw New Exception($"GET {_route} failed.", New HttpRequestException($"{CInt(response.StatusCode)} {response.ReasonPhrase}", Nothing, response.StatusCode))
                End If
                Return JsonSerializer.Deserialize(Of PagedCollection(Of T))(response.Content.ReadAsStream(cancellationToken))
            End Using
        End Function

    End Class

End Namespace
