' Finds one non-header job by its Number, requesting jobs from the AccountRight API a page at a
' time and keeping every page in the instance's cache. GetEntity searches the cache, then keeps
' calling FetchNextPage until a page holds the code or the server gives no next-page link.
' FetchNextPage moves the shared page counter on, sets the last-page flag and grows the cache.
' Header jobs are filtered out by the server, so looking up a header's Number yields Nothing.
Imports log4net
Imports MYOB.AccountRight.SDK
Imports MYOB.AccountRight.SDK.Contracts
Imports MYOB.AccountRight.SDK.Contracts.Version2
Imports MYOB.AccountRight.SDK.Contracts.Version2.GeneralLedger
Imports MYOB.AccountRight.SDK.Services
Imports MYOB.AccountRight.SDK.Services.GeneralLedger

Public Class MyobEntityCacheIndexJob
    Inherits MyobEntityCacheIndex

    Public Overrides Function GetEntity(Code As String) As BaseEntity
        Dim returnEntity As BaseEntity = Nothing

        ' Before the first fetch the cache is skipped; duplicate Numbers resolve to the earliest
        ' cached job.
        If _FetchedFirstPage = True Then
            returnEntity = (From currentEntity As Version2.BaseEntity In _entityCache
    Where CType(currentEntity, GeneralLedger.Job).Number = Code Select currentEntity).FirstOrDefault()
        End If

        'If we haven't returned anything then keep going until we have a page that returns an result
        If returnEntity Is Nothing Then
            While returnEntity Is Nothing And _FetchedLastPage = False
                Dim entities As List(Of GeneralLedger.Job) = FetchNextPage()
                returnEntity = (From currentEntity As GeneralLedger.Job In entities
                                Where currentEntity.Number = Code
                                Select currentEntity).FirstOrDefault()

            End While
        End If

        Return returnEntity

    End Function

    Private Function FetchNextPage() As List(Of GeneralLedger.Job)

        _FetchedFirstPage = True
        Try
            Dim filterQuery As String
            If _Index.Equals(String.Empty) Then
                ' With 600 records per page and _currentPage at 3, this skips 1800, counted
                ' after the filter is applied.
                filterQuery = $"$filter=IsHeader eq false&$top={_recordsPerPage}&$skip={_recordsPerPage * _currentPage}"
            Else
                ' Both conditions must hold, so with an _Index the request is limited to
                ' non-header jobs whose Number starts with it.
                filterQuery =
                    $"$filter=IsHeader eq false and startswith(Number,'{_Index}') eq true&$top={_recordsPerPage}&$skip={_recordsPerPage * _currentPage}"
            End If

            Dim pagedItems As PagedCollection(Of GeneralLedger.Job)
            pagedItems = New JobService(ConnectionProperties.Configuration, Nothing, ConnectionProperties.OAuthKeyService).GetRange(ConnectionProperties.CompanyFile, filterQuery, ConnectionProperties.CompanyFileCredentials, Nothing)

            _FetchedLastPage = (pagedItems.NextPageLink Is Nothing)

            ' Incremented after the page arrives; a failed request leaves it unchanged, so the
            ' next call repeats the same skip.
            _currentPage = _currentPage + 1
            Dim items As List(Of GeneralLedger.Job) = pagedItems.Items.ToList()
            _entityCache.AddRange(items.ConvertAll(New Converter(Of GeneralLedger.Job, Version2.BaseEntity)(AddressOf ConvertJobToBaseEntity)))

            Return items

        Catch ex As Exception
            Dim msg = $"ERRMYOB001::MYOB FETCH DATA::Retrieving validation MYOB Job data has failed. {ex.InnerException}."

            Throw New Exception(msg)
        End Try
    End Function

    ''' <summary>
    ''' An identity upcast so the page list can be appended to the base-typed cache.
    ''' </summary>
    Private Function ConvertJobToBaseEntity(entity As GeneralLedger.Job) As Version2.BaseEntity
        Return entity
    End Function
End Class
