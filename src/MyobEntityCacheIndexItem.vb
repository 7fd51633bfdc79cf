' Finds one inventory item by its Number, pulling items from the AccountRight API page by page and
' caching each page on the instance. GetEntity checks the cache first and calls FetchNextPage only
' while the code is still unfound and the last-page flag is unset. FetchNextPage advances the
' shared page counter, sets that flag and appends to the cache, which is what lets the next lookup
' skip pages already seen.
Imports log4net
Imports MYOB.AccountRight.SDK
Imports MYOB.AccountRight.SDK.Contracts
Imports MYOB.AccountRight.SDK.Contracts.Version2
Imports MYOB.AccountRight.SDK.Contracts.Version2.Inventory
Imports MYOB.AccountRight.SDK.Services
Imports MYOB.AccountRight.SDK.Services.Inventory

Public Class MyobEntityCacheIndexItem
    Inherits MyobEntityCacheIndex

    Public Overrides Function GetEntity(Code As String) As BaseEntity
        Dim returnEntity As BaseEntity = Nothing

        If _FetchedFirstPage = True Then
            returnEntity = (From currentEntity As Version2.BaseEntity In _entityCache
Where CType(currentEntity, Inventory.Item).Number = Code Select currentEntity).FirstOrDefault()
        End If

        'If we haven't returned anything then keep going until we have a page that returns an result
        If returnEntity Is Nothing Then

            ' For example, with the code on the third page and nothing cached, three requests run
            ' and all three pages stay cached.
            While returnEntity Is Nothing And _FetchedLastPage = False
                Dim entities As List(Of Inventory.Item) = FetchNextPage()
                returnEntity = (From currentEntity As Inventory.Item In entities
                               Where currentEntity.Number = Code
                               Select currentEntity).FirstOrDefault()

            End While
        End If

        Return returnEntity

    End Function

    Private Function FetchNextPage() As List(Of Inventory.Item)

        _FetchedFirstPage = True

        Try

            Dim filterQuery As String
            If _Index.Equals(String.Empty) Then
                filterQuery = $"$top={_recordsPerPage}&$skip={_recordsPerPage * _currentPage}"
            Else
                ' A non-empty _Index narrows the request to items whose Number starts with it, so
                ' codes outside that prefix are never found.
                filterQuery = $"$filter=startswith(Number,'{_Index}') eq true&$top={_recordsPerPage}&$skip={_recordsPerPage * _currentPage}"
            End If

            Dim pagedItems As PagedCollection(Of Inventory.Item)
            pagedItems = New ItemService(ConnectionProperties.Configuration, Nothing, ConnectionProperties.OAuthKeyService).GetRange(ConnectionProperties.CompanyFile, filterQuery, ConnectionProperties.CompanyFileCredentials, Nothing)

            ' Apart from a match, an absent next-page link is the only thing that ends the loop in
            ' GetEntity.
            _FetchedLastPage = (pagedItems.NextPageLink Is Nothing)

            _currentPage = _currentPage + 1
            Dim items As List(Of Inventory.Item) = pagedItems.Items.ToList()
            _entityCache.AddRange(items.ConvertAll(New Converter(Of Inventory.Item, Version2.BaseEntity)(AddressOf ConvertItemToBaseEntity)))

            Return items

        Catch ex As Exception
            Dim msg = $"ERRMYOB001::MYOB FETCH DATA::Retrieving validation MYOB Item data has failed. {ex.InnerException}."

            Throw New Exception(msg)
        End Try

    End Function

    Private Function ConvertItemToBaseEntity(entity As Inventory.Item) As Version2.BaseEntity
        Return entity
    End Function

End Class
