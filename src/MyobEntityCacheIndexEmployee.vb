' Finds one employee by DisplayID, loading employees from the AccountRight API a page at a time
' and keeping every fetched page in a cache that lasts for the life of the instance. GetEntity
' scans the cache, then calls FetchNextPage until a page contains the code or no page is left. The
' two share base-class state: the page counter, the first- and last-page flags, the optional
' DisplayID prefix and the cache list, so each page is requested once per instance.
Imports log4net
Imports MYOB.AccountRight.SDK
Imports MYOB.AccountRight.SDK.Contracts
Imports MYOB.AccountRight.SDK.Contracts.Version2
Imports MYOB.AccountRight.SDK.Contracts.Version2.Contact
Imports MYOB.AccountRight.SDK.Services
Imports MYOB.AccountRight.SDK.Services.Contact

Public Class MyobEntityCacheIndexEmployee
    Inherits MyobEntityCacheIndex

    Public Overrides Function GetEntity(Code As String) As BaseEntity
        Dim returnEntity As BaseEntity = Nothing

        ' The cast expects every cached entry to be an Employee, which is what FetchNextPage adds;
        ' with duplicate DisplayIDs the first one fetched wins.
        If _FetchedFirstPage = True Then
            returnEntity = (From currentEntity As Version2.BaseEntity In _entityCache
                    Where CType(currentEntity, Contact.Employee).DisplayID = Code Select currentEntity).FirstOrDefault()
        End If

        'If we haven't returned anything then keep going until we have a page that returns an result
        If returnEntity Is Nothing Then
            ' Paging resumes after the last cached page. An unknown code makes every remaining
            ' page load before Nothing is returned, and once the last page is in, later misses
            ' return Nothing with no request.
            While returnEntity Is Nothing And _FetchedLastPage = False
                Dim entities As List(Of Contact.Employee) = FetchNextPage()
                returnEntity = (From currentEntity As Contact.Employee In entities
Where currentEntity.DisplayID = Code
Select currentEntity).FirstOrDefault()

            End While
        End If

        Return returnEntity

    End Function

    Private Function FetchNextPage() As List(Of Contact.Employee)

        _FetchedFirstPage = True
        Try

            Dim filterQuery As String
            If _Index.Equals(String.Empty) Then
                ' With 600 records per page and _currentPage at 2, this skips 1200 records.
                filterQuery = $"$top={_recordsPerPage}&$skip={_recordsPerPage * _currentPage}"
            Else
                filterQuery = $"$filter=startswith(DisplayID,'{_Index}') eq true&$top={_recordsPerPage}&$skip={_recordsPerPage * _currentPage}"
            End If

            Dim pagedItems As PagedCollection(Of Contact.Employee)
            pagedItems = New EmployeeService(ConnectionProperties.Configuration, Nothing, ConnectionProperties.OAuthKeyService).GetRange(ConnectionProperties.CompanyFile, filterQuery, ConnectionProperties.CompanyFileCredentials, Nothing)

            _FetchedLastPage = (pagedItems.NextPageLink Is Nothing)

            ' The counter moves only after a successful request, so after a failure the next call
            ' asks for the same page again.
            _currentPage = _currentPage + 1
            Dim items As List(Of Version2.Contact.Employee) = pagedItems.Items.ToList()
            _entityCache.AddRange(items.ConvertAll(New Converter(Of Contact.Employee, Version2.BaseEntity)(AddressOf ConvertEmployeeToBaseEntity)))

            Return items

        Catch ex As Exception
            Dim msg = $"ERRMYOB002::MYOB FETCH DATA::Retrieving Employee validation MYOB data has failed. {ex.InnerException}."

            Throw New Exception(msg)
        End Try

    End Function

    Private Function ConvertEmployeeToBaseEntity(entity As Contact.Employee) As Version2.BaseEntity
        Return entity
    End Function

End Class
