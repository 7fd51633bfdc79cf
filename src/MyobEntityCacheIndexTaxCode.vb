' Finds a tax code by exact Code. It looks first in the records already cached, then fetches
' further pages from the TaxCodeService until one matches or the last page has been read.
' GetEntity drives the loop. FetchNextPage builds each page's query from _Index, _recordsPerPage
' and _currentPage, sets the first and last page flags, advances the page count and appends each
' page to _entityCache, so later lookups find those records without a request.
Imports log4net
Imports MYOB.AccountRight.SDK
Imports MYOB.AccountRight.SDK.Contracts
Imports MYOB.AccountRight.SDK.Contracts.Version2
Imports MYOB.AccountRight.SDK.Contracts.Version2.GeneralLedger
Imports MYOB.AccountRight.SDK.Services
Imports MYOB.AccountRight.SDK.Services.GeneralLedger

''' <summary>
''' Finds a tax code by Code, fetching pages only when the cached records hold no match.
''' </summary>
Public Class MyobEntityCacheIndexTaxCode
    Inherits MyobEntityCacheIndex

    Public Overrides Function GetEntity(Code As String) As BaseEntity
        Dim returnEntity As BaseEntity = Nothing

        If _FetchedFirstPage = True Then
            ' Every entity this class adds to the cache is a tax code, which the cast relies
            ' on.
            returnEntity = (From currentEntity As Version2.BaseEntity In _entityCache
                    Where CType(currentEntity, GeneralLedger.TaxCode).Code = Code Select currentEntity).FirstOrDefault()
        End If

        'If we haven't returned anything then keep going until we have a page that returns an result
        If returnEntity Is Nothing Then
            ' The loop stops on a match or after the page that has no NextPageLink; if no page
            ' matches, Nothing is returned.
            While returnEntity Is Nothing And _FetchedLastPage = False
                ' Only the new page is searched, because the cache search above already covered
                ' earlier pages.
                Dim entities As List(Of GeneralLedger.TaxCode) = FetchNextPage()
                returnEntity = (From currentEntity As GeneralLedger.TaxCode In entities
Where currentEntity.Code = Code
Select currentEntity).FirstOrDefault()

            End While
        End If

        Return returnEntity

    End Function

    Private Function FetchNextPage() As List(Of GeneralLedger.TaxCode)

        _FetchedFirstPage = True
        Try

            Dim filterQuery As String
            If _Index.Equals(String.Empty) Then
                ' For example, _recordsPerPage 400 and _currentPage 2 give $top=400&$skip=800,
                ' which is the third page.
                filterQuery = $"$top={_recordsPerPage}&$skip={_recordsPerPage * _currentPage}"
            Else
                ' The server returns only codes starting with _Index; GetEntity still requires an
                ' exact match.
                filterQuery = $"$filter=startswith(Code,'{_Index}') eq true&$top={_recordsPerPage}&$skip={_recordsPerPage * _currentPage}"
            End If

            Dim pagedItems As PagedCollection(Of GeneralLedger.TaxCode)
            pagedItems = New TaxCodeService(ConnectionProperties.Configuration, Nothing, ConnectionProperties.OAuthKeyService).GetRange(ConnectionProperties.CompanyFile, filterQuery, ConnectionProperties.CompanyFileCredentials, Nothing)

            _FetchedLastPage = (pagedItems.NextPageLink Is Nothing)

            _currentPage = _currentPage + 1
            Dim items As List(Of Version2.GeneralLedger.TaxCode) = pagedItems.Items.ToList()
            _entityCache.AddRange(items.ConvertAll(New Converter(Of GeneralLedger.TaxCode, Version2.BaseEntity)(AddressOf ConvertTaxCodeToBaseEntity)))

            Return items

        Catch ex As Exception
            ' The message carries the inner exception's text, such as the HTTP status that
            ' GetRange wraps.
            Dim msg = $"ERRMYOB001::MYOB FETCH DATA::Retrieving validation MYOB TaxCode data has failed. {ex.InnerException}."

            Throw New Exception(msg)
        End Try

    End Function

    ''' <summary>
    ''' Needed by ConvertAll; returns the same object typed as its base.
    ''' </summary>
    Private Function ConvertTaxCodeToBaseEntity(entity As GeneralLedger.TaxCode) As Version2.BaseEntity
        Return entity
    End Function

End Class
