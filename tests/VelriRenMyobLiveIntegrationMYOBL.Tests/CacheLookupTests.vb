Imports AccountRightApiServer

''' <summary>
''' Each lookup job through its handler, against the stand-in AccountRight API server on a free
''' loopback port.
''' </summary>
Public Class CacheLookupTests

    ''' <summary>
    ''' Must equal the Id in SampleCompanyFile.json, because the server answers 404 for any other
    ''' first path segment. The paging test also writes it into its generated data file.
    ''' </summary>
    Private Const CompanyFileId As String = "7f3c2a10-5b1e-4c6d-9a8f-0e2d4b6c8a01"
    Private Shared ReadOnly SampleFile As String = IO.Path.Combine(AppContext.BaseDirectory, "SampleCompanyFile.json")

    ''' <summary>
    ''' Handler, a code of the sample file, the UID of its record, the error code of the handler's
    ''' failed requests.
    ''' </summary>
    Public Shared ReadOnly Property Lookups As New TheoryData(Of Type, String, String, String) From {
        {GetType(MyobEntityCacheHandlerAccount), "1-1110", "a1000000-0000-4000-8000-000000000002", "ERRMYOB001"},
        {GetType(MyobEntityCacheHandlerCategory), "SOUTH", "c2000000-0000-4000-8000-000000000002", "ERRMYOB001"},
        {GetType(MyobEntityCacheHandlerEmployee), "EMP000002", "f6000000-0000-4000-8000-000000000002", "ERRMYOB002"},
        {GetType(MyobEntityCacheHandlerCustomer), "CUS000002", "e5000000-0000-4000-8000-000000000002", "ERRMYOB001"},
        {GetType(MyobEntityCacheHandlerItem), "ITM-200", "28000000-0000-4000-8000-000000000002", "ERRMYOB001"},
        {GetType(MyobEntityCacheHandlerJob), "102", "b3000000-0000-4000-8000-000000000003", "ERRMYOB001"},
        {GetType(MyobEntityCacheHandlerSupplier), "SUP000002", "17000000-0000-4000-8000-000000000002", "ERRMYOB001"},
        {GetType(MyobEntityCacheHandlerTaxCode), "FRE", "d4000000-0000-4000-8000-000000000002", "ERRMYOB001"}}

    ''' <summary>
    ''' Port 0 lets the OS choose a free loopback port, and the probe is stopped so that ApiServer
    ''' can bind that port. companyFileUri is ByRef so the caller receives the URI built from that
    ''' port.
    ''' </summary>
    Private Shared Function StartServer(dataFile As String, ByRef companyFileUri As Uri) As ApiServer
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        Dim server As New ApiServer(dataFile, $"http://127.0.0.1:{port}/AccountRight/")
        server.Start()
        companyFileUri = New Uri($"http://127.0.0.1:{port}/AccountRight/{CompanyFileId}")
        Return server
    End Function

    ''' <summary>
    ''' The handler is created by reflection from the theory's Type, so each handler type needs a
    ''' public parameterless constructor. "Administrator" and the default password match the data
    ''' files, and the wrong-password test passes another password.
    ''' </summary>
    Private Shared Function NewHandler(handlerType As Type, companyFileUri As Uri, Optional password As String = "Sample1") As MyobEntityCacheHandler
        Dim handler As MyobEntityCacheHandler = CType(Activator.CreateInstance(handlerType), MyobEntityCacheHandler)
        handler.ConnectionProperties = New Entities.MyobNetConnectionProperties With {
            .CompanyFile = New CompanyFile With {.Uri = companyFileUri},
            .CompanyFileCredentials = New CompanyFileCredentials("Administrator", password)}
        Return handler
    End Function

    <Theory>
    <MemberData(NameOf(Lookups))>
    Public Sub HandlerFindsRecordByCodeAndRejectsBlankCode(handlerType As Type, code As String, uid As String, errorCode As String)
        Dim companyFileUri As Uri = Nothing
        Using server As ApiServer = StartServer(SampleFile, companyFileUri)
            Dim handler As MyobEntityCacheHandler = NewHandler(handlerType, companyFileUri)
            ' A blank code must throw ArgumentException. The real code is then looked up on the
            ' same handler.
            Assert.Throws(Of ArgumentException)(Function() handler.GetEntity(" "))
            Assert.Equal(Guid.Parse(uid), handler.GetEntity(code).UID)
        End Using
    End Sub

    <Theory>
    <MemberData(NameOf(Lookups))>
    Public Sub WrongPasswordFailsWithHandlersErrorCode(handlerType As Type, code As String, uid As String, errorCode As String)
        Dim companyFileUri As Uri = Nothing
        Using server As ApiServer = StartServer(SampleFile, companyFileUri)
            ' A wrong password gets a 401 and the fetch fails. The handler must then throw exactly
            ' Exception, because Assert.Throws(Of Exception) rejects subclasses. Its message must
            ' start with that handler's error code, which is ERRMYOB002 for Employee and
            ' ERRMYOB001 for the rest.
            Dim ex As Exception = Assert.Throws(Of Exception)(Function() NewHandler(handlerType, companyFileUri, "wrong").GetEntity(code))
            Assert.StartsWith(errorCode, ex.Message)
            ' The kind is the handler's type name without its prefix:
            ' MyobEntityCacheHandlerTaxCode gives "TaxCode", which the TaxCode index's message
            ' contains as "MYOB TaxCode data".
            Assert.Contains(handlerType.Name.Replace("MyobEntityCacheHandler", ""), ex.Message)
        End Using
    End Sub

    <Theory>
    <InlineData(GetType(MyobEntityCacheHandlerAccount), "1-0000")>
    <InlineData(GetType(MyobEntityCacheHandlerJob), "100")>
    <InlineData(GetType(MyobEntityCacheHandlerCustomer), "CUS999999")>
    Public Sub HeaderOrUnknownCodeGivesNothing(handlerType As Type, code As String)
        Dim companyFileUri As Uri = Nothing
        Using server As ApiServer = StartServer(SampleFile, companyFileUri)
            ' These codes must give Nothing rather than throw: "1-0000" for Account, "100" for Job
            ' and "CUS999999" for Customer.
            Assert.Null(NewHandler(handlerType, companyFileUri).GetEntity(code))
        End Using
    End Sub

    <Fact>
    Public Sub PagesOnlyAsFarAsNeededAndKeepsWhatItRead()
        Dim dataFile As String = IO.Path.GetTempFileName()
        ' Builds 1300 suppliers, SUP00001 to SUP01300 (D5 pads to five digits). Each UID's first
        ' field is n, so n = 700 (hex 2BC) gives 000002bc-0000-0000-0000-000000000000.
        Dim suppliers = Enumerable.Range(1, 1300).Select(Function(n) New With {.UID = New Guid(n, 0, 0, New Byte(7) {}), .DisplayID = $"SUP{n:D5}"})
        IO.File.WriteAllText(dataFile, JsonSerializer.Serialize(New With {.Id = CompanyFileId, .UserName = "Administrator", .Password = "Sample1",
            .Routes = New Dictionary(Of String, Object) From {{"Contact/Supplier", suppliers}}}))
        Dim companyFileUri As Uri = Nothing
        Dim server As ApiServer = StartServer(dataFile, companyFileUri)
        Dim handler As MyobEntityCacheHandler = NewHandler(GetType(MyobEntityCacheHandlerSupplier), companyFileUri)
        Try
            ' Beyond the first page of 600: the second page is fetched, the third is not.
            Assert.Equal(New Guid(700, 0, 0, New Byte(7) {}), handler.GetEntity("SUP00700").UID)
        Finally
            ' The server is stopped and its file deleted before the last two lookups, so those
            ' lookups can only be answered from records the handler already holds.
            server.Stop()
            IO.File.Delete(dataFile)
        End Try
        ' SUP00005 came in on the first page, so it is found without any request.
        Assert.Equal(New Guid(5, 0, 0, New Byte(7) {}), handler.GetEntity("SUP00005").UID)
        ' SUP01250 is record 1250 and falls on the third page (records 1201–1300), which was never
        ' fetched. Fetching it from the stopped server fails with ERRMYOB001.
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() handler.GetEntity("SUP01250"))
        Assert.StartsWith("ERRMYOB001", ex.Message)
    End Sub

End Class
