''' <summary>
''' Looks up codes of one kind in a company file and prints the UID of each record found.
''' Usage: Example &lt;company file URI&gt; &lt;user&gt; &lt;password&gt; &lt;kind&gt; &lt;code&gt;...
''' </summary>
Module Program

    ''' <summary>
    ''' Fewer than five arguments makes the kind empty, which matches no Case; handler then stays
    ''' Nothing and the usage text is printed, so args(0) to args(3) are read only when they exist.
    ''' </summary>
    Function Main(args As String()) As Integer
        Dim handler As MyobEntityCacheHandler = Nothing
        Select Case If(args.Length < 5, "", args(3))
            Case "Account" : handler = New MyobEntityCacheHandlerAccount()
            Case "Category" : handler = New MyobEntityCacheHandlerCategory()
            Case "Customer" : handler = New MyobEntityCacheHandlerCustomer()
            Case "Employee" : handler = New MyobEntityCacheHandlerEmployee()
            Case "Item" : handler = New MyobEntityCacheHandlerItem()
            Case "Job" : handler = New MyobEntityCacheHandlerJob()
            Case "Supplier" : handler = New MyobEntityCacheHandlerSupplier()
            Case "TaxCode" : handler = New MyobEntityCacheHandlerTaxCode()
        End Select
        If handler Is Nothing Then
            Console.Error.WriteLine("Usage: Example <company file URI> <user> <password> <Account|Category|Customer|Employee|Item|Job|Supplier|TaxCode> <code>...")
            ' Exit code 2 means bad usage. Main returns 0 once every code has been tried, even if
            ' some codes were not found or failed.
            Return 2
        End If

        handler.ConnectionProperties = New Entities.MyobNetConnectionProperties With {
            .CompanyFile = New CompanyFile With {.Uri = New Uri(args(0))},
            .CompanyFileCredentials = New CompanyFileCredentials(args(1), args(2))}

        ' Codes start at the fifth argument. All of them go through the one handler, so records it
        ' read for an earlier code can answer later codes.
        For Each code As String In args.Skip(4)
            Try
                Dim entity As MYOB.AccountRight.SDK.Contracts.Version2.BaseEntity = handler.GetEntity(code)
                Console.WriteLine(If(entity Is Nothing, $"{code}: not found", $"{code}: {entity.UID}"))
            Catch ex As ArgumentException
                Console.WriteLine($"{code}: {ex.Message}")
            Catch ex As Exception When ex.Message.StartsWith("ERRMYOB")
                Console.WriteLine($"{code}: {ex.Message}")
            End Try
        Next
        Return 0
    End Function

End Module
