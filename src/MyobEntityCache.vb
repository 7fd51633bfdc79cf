' Provides lazily filled lookup caches that resolve MYOB AccountRight entities by their DisplayID
' code. A caller asks a handler for a code, and the handler picks or creates an index object. The
' index is keyed by the first character of the code, or by an empty key when indexing is off, and
' the handler passes it the connection settings and delegates the lookup. Each index pages through
' the matching AccountRight service with OData $top/$skip requests. It appends every fetched page
' to its list and stops as soon as the code appears or the service reports no next page.
' ConnectionProperties must be set on a handler before its first lookup, because indexes take it
' when they are created and build a service from it on every fetch.
Imports MYOB.AccountRight.SDK
Imports MYOB.AccountRight.SDK.Model
Imports MYOB.AccountRight.SDK.Services
Imports MYOB.AccountRight.SDK.Services.GeneralLedger
Imports MYOB.AccountRight.SDK.Contracts
Imports MYOB.AccountRight.SDK.Contracts.Version2
Imports MYOB.AccountRight.SDK.Contracts.Version2.Contact

#Region "MYOB Entity Cache Handlers"

''' <summary>
''' Base for the per-entity-type handlers; holds the connection settings and the map of index
''' objects that subclasses fill on demand.
''' </summary>
Public MustInherit Class MyobEntityCacheHandler

    Private m_ConnectionProperties As Entities.MyobNetConnectionProperties

    ''' <summary>
    ''' When True, lookups are split by the first character of the trimmed code; every constructor
    ''' here sets it False, so all codes share the single index stored under the empty key.
    ''' </summary>
    Protected _Indexed As Boolean
    ''' <summary>
    ''' Maps an index key (first character or empty string) to the index caching entities for that
    ''' key; an entry is added the first time a key is seen and is kept for the handler's lifetime.
    ''' </summary>
    Protected _Indexes As Dictionary(Of String, MyobEntityCacheIndex) = New Dictionary(Of String, MyobEntityCacheIndex)

    ''' <summary>
    ''' Returns the entity whose DisplayID equals Code, or Nothing when the service has no such
    ''' record.
    ''' </summary>
    Public MustOverride Function GetEntity(ByVal Code As String) As BaseEntity

    ''' <summary>
    ''' Each index receives this object when it is created, so assigning a different object later
    ''' leaves existing indexes using the old one.
    ''' </summary>
    Public Property ConnectionProperties As Entities.MyobNetConnectionProperties
        Get
            Return m_ConnectionProperties
        End Get
        Set(value As Entities.MyobNetConnectionProperties)
            m_ConnectionProperties = value
        End Set
    End Property

End Class

''' <summary>
''' Resolves general ledger accounts through MyobEntityCacheIndexAccount.
''' </summary>
Public Class MyobEntityCacheHandlerAccount

    Inherits MyobEntityCacheHandler

    Public Sub New()
        _Indexed = False
    End Sub

    ''' <summary>
    ''' Rejects blank codes, chooses the index key, creates the index if needed and delegates; the
    ''' untrimmed Code is what the index compares with DisplayID, so surrounding spaces lead to a
    ''' miss.
    ''' </summary>
    Public Overrides Function GetEntity(Code As String) As BaseEntity

        ' Whitespace-only codes count as empty, e.g. "  " trims to length 0 and throws.
        If (Code.Trim().Length = 0) Then
            Throw New ArgumentException("Code is empty")
        End If

        Dim CacheIndexName As String = String.Empty

        If (_Indexed) Then
            ' With indexing on, " 1-1000" would give key "1", and that index would only request
            ' DisplayIDs starting with "1".
            CacheIndexName = Code.Trim().Substring(0, 1)
        Else
            ' An empty key makes the index request records without any DisplayID prefix filter.
            CacheIndexName = ""
        End If

        Dim CacheIndex As MyobEntityCacheIndex = Nothing

        If (_Indexes.ContainsKey(CacheIndexName)) Then
            CacheIndex = _Indexes.Item(CacheIndexName)
        Else
            ' Created once per key; later calls with the same key reuse its already fetched pages.
            CacheIndex = New MyobEntityCacheIndexAccount
            CacheIndex.Index = CacheIndexName
            CacheIndex.ConnectionProperties = ConnectionProperties
            _Indexes.Add(CacheIndexName, CacheIndex)
        End If

        Return CacheIndex.GetEntity(Code)

    End Function

End Class

''' <summary>
''' Same flow as the account handler, creating MyobEntityCacheIndexCategory for each new key.
''' </summary>
Public Class MyobEntityCacheHandlerCategory

    Inherits MyobEntityCacheHandler

    Public Sub New()
        _Indexed = False
    End Sub

    Public Overrides Function GetEntity(Code As String) As BaseEntity

        If (Code.Trim().Length = 0) Then
            Throw New ArgumentException("Code is empty")
        End If

        Dim CacheIndexName As String = String.Empty

        If (_Indexed) Then
            CacheIndexName = Code.Trim().Substring(0, 1)
        Else
            CacheIndexName = ""
        End If

        Dim CacheIndex As MyobEntityCacheIndex = Nothing

        If (_Indexes.ContainsKey(CacheIndexName)) Then
            CacheIndex = _Indexes.Item(CacheIndexName)
        Else
            CacheIndex = New MyobEntityCacheIndexCategory
            CacheIndex.Index = CacheIndexName
            CacheIndex.ConnectionProperties = ConnectionProperties
            _Indexes.Add(CacheIndexName, CacheIndex)
        End If

        Return CacheIndex.GetEntity(Code)

    End Function

End Class

''' <summary>
''' Same flow as the account handler, creating MyobEntityCacheIndexEmployee for each new key.
''' </summary>
Public Class MyobEntityCacheHandlerEmployee

    Inherits MyobEntityCacheHandler

    Public Sub New()
        _Indexed = False
    End Sub

    Public Overrides Function GetEntity(Code As String) As BaseEntity

        If (Code.Trim().Length = 0) Then
            Throw New ArgumentException("Code is empty")
        End If

        Dim CacheIndexName As String = String.Empty

        If (_Indexed) Then
            CacheIndexName = Code.Trim().Substring(0, 1)
        Else
            CacheIndexName = ""
        End If

        Dim CacheIndex As MyobEntityCacheIndex = Nothing

        If (_Indexes.ContainsKey(CacheIndexName)) Then
            CacheIndex = _Indexes.Item(CacheIndexName)
        Else
            CacheIndex = New MyobEntityCacheIndexEmployee
            CacheIndex.Index = CacheIndexName
            CacheIndex.ConnectionProperties = ConnectionProperties
            _Indexes.Add(CacheIndexName, CacheIndex)
        End If

        Return CacheIndex.GetEntity(Code)

    End Function

End Class

''' <summary>
''' Same flow as the account handler, creating MyobEntityCacheIndexCustomer for each new key.
''' </summary>
Public Class MyobEntityCacheHandlerCustomer

    Inherits MyobEntityCacheHandler

    Public Sub New()
        _Indexed = False
    End Sub

    Public Overrides Function GetEntity(Code As String) As BaseEntity

        If (Code.Trim().Length = 0) Then
            Throw New ArgumentException("Code is empty")
        End If

        Dim CacheIndexName As String = String.Empty

        If (_Indexed) Then
            CacheIndexName = Code.Trim().Substring(0, 1)
        Else
            CacheIndexName = ""
        End If

        Dim CacheIndex As MyobEntityCacheIndex = Nothing

        If (_Indexes.ContainsKey(CacheIndexName)) Then
            CacheIndex = _Indexes.Item(CacheIndexName)
        Else
            CacheIndex = New MyobEntityCacheIndexCustomer
            CacheIndex.Index = CacheIndexName
            CacheIndex.ConnectionProperties = ConnectionProperties
            _Indexes.Add(CacheIndexName, CacheIndex)
        End If

        Return CacheIndex.GetEntity(Code)

    End Function

End Class

''' <summary>
''' Same flow as the account handler, creating MyobEntityCacheIndexItem for each new key.
''' </summary>
Public Class MyobEntityCacheHandlerItem

    Inherits MyobEntityCacheHandler

    Public Sub New()
        _Indexed = False
    End Sub

    Public Overrides Function GetEntity(Code As String) As BaseEntity

        If (Code.Trim().Length = 0) Then
            Throw New ArgumentException("Code is empty")
        End If

        Dim CacheIndexName As String = String.Empty

        If (_Indexed) Then
            CacheIndexName = Code.Trim().Substring(0, 1)
        Else
            CacheIndexName = ""
        End If

        Dim CacheIndex As MyobEntityCacheIndex = Nothing

        If (_Indexes.ContainsKey(CacheIndexName)) Then
            CacheIndex = _Indexes.Item(CacheIndexName)
        Else
            CacheIndex = New MyobEntityCacheIndexItem
            CacheIndex.Index = CacheIndexName
            CacheIndex.ConnectionProperties = ConnectionProperties
            _Indexes.Add(CacheIndexName, CacheIndex)
        End If

        Return CacheIndex.GetEntity(Code)

    End Function

End Class

''' <summary>
''' Same flow as the account handler, creating MyobEntityCacheIndexJob for each new key.
''' </summary>
Public Class MyobEntityCacheHandlerJob

    Inherits MyobEntityCacheHandler

    Public Sub New()
        _Indexed = False
    End Sub

    Public Overrides Function GetEntity(Code As String) As BaseEntity

        If (Code.Trim().Length = 0) Then
            Throw New ArgumentException("Code is empty")
        End If

        Dim CacheIndexName As String = String.Empty

        If (_Indexed) Then
            CacheIndexName = Code.Trim().Substring(0, 1)
        Else
            CacheIndexName = ""
        End If

        Dim CacheIndex As MyobEntityCacheIndex = Nothing

        If (_Indexes.ContainsKey(CacheIndexName)) Then
            CacheIndex = _Indexes.Item(CacheIndexName)
        Else
            CacheIndex = New MyobEntityCacheIndexJob
            CacheIndex.Index = CacheIndexName
            CacheIndex.ConnectionProperties = ConnectionProperties
            _Indexes.Add(CacheIndexName, CacheIndex)
        End If

        Return CacheIndex.GetEntity(Code)

    End Function

End Class

''' <summary>
''' Same flow as the account handler, creating MyobEntityCacheIndexSupplier for each new key.
''' </summary>
Public Class MyobEntityCacheHandlerSupplier

    Inherits MyobEntityCacheHandler

    Public Sub New()
        _Indexed = False
    End Sub

    Public Overrides Function GetEntity(Code As String) As BaseEntity

        If (Code.Trim().Length = 0) Then
            Throw New ArgumentException("Code is empty")
        End If

        Dim CacheIndexName As String = String.Empty

        If (_Indexed) Then
            CacheIndexName = Code.Trim().Substring(0, 1)
        Else
            CacheIndexName = ""
        End If

        Dim CacheIndex As MyobEntityCacheIndex = Nothing

        If (_Indexes.ContainsKey(CacheIndexName)) Then
            CacheIndex = _Indexes.Item(CacheIndexName)
        Else
            CacheIndex = New MyobEntityCacheIndexSupplier
            CacheIndex.Index = CacheIndexName
            CacheIndex.ConnectionProperties = ConnectionProperties
            _Indexes.Add(CacheIndexName, CacheIndex)
        End If

        Return CacheIndex.GetEntity(Code)

    End Function

End Class

''' <summary>
''' Same flow as the account handler, creating MyobEntityCacheIndexTaxCode for each new key.
''' </summary>
Public Class MyobEntityCacheHandlerTaxCode

    Inherits MyobEntityCacheHandler

    Public Sub New()
        _Indexed = False
    End Sub

    Public Overrides Function GetEntity(Code As String) As BaseEntity

        If (Code.Trim().Length = 0) Then
            Throw New ArgumentException("Code is empty")
        End If

        Dim CacheIndexName As String = String.Empty

        If (_Indexed) Then
            CacheIndexName = Code.Trim().Substring(0, 1)
        Else
            CacheIndexName = ""
        End If

        Dim CacheIndex As MyobEntityCacheIndex = Nothing

        If (_Indexes.ContainsKey(CacheIndexName)) Then
            CacheIndex = _Indexes.Item(CacheIndexName)
        Else
            CacheIndex = New MyobEntityCacheIndexTaxCode
            CacheIndex.Index = CacheIndexName
            CacheIndex.ConnectionProperties = ConnectionProperties
            _Indexes.Add(CacheIndexName, CacheIndex)
        End If

        Return CacheIndex.GetEntity(Code)

    End Function

End Class

#End Region

#Region "MYOB Entity Cache Indexes"

''' <summary>
''' Base for per-type indexes, each holding the fetched entities and paging position for one key;
''' its state only accumulates, so pages are never requested twice and the list only grows.
''' </summary>
Public MustInherit Class MyobEntityCacheIndex

    Protected m_ConnectionProperties As Entities.MyobNetConnectionProperties

    Protected _Index As String
    ''' <summary>
    ''' Every entity fetched so far for this key, in page order; GetEntity searches it before asking
    ''' for more.
    ''' </summary>
    Protected _entityCache As List(Of BaseEntity) = New List(Of BaseEntity)
    ''' <summary>
    ''' Zero-based number of the next page to request; skip is 600 times this value, so page 0 skips
    ''' 0 and page 2 skips 1200.
    ''' </summary>
    Protected _currentPage As Integer = 0
    Protected _recordsPerPage As Integer = 600 'maximum response size is 1mb

    ''' <summary>
    ''' Set at the start of each fetch, even one that then fails, so later lookups search the list
    ''' first.
    ''' </summary>
    Protected _FetchedFirstPage As Boolean = False
    ''' <summary>
    ''' Becomes True once a response has no NextPageLink; after that a miss returns Nothing without
    ''' contacting the service.
    ''' </summary>
    Protected _FetchedLastPage As Boolean = False

    Public Property ConnectionProperties As Entities.MyobNetConnectionProperties
        Get
            Return m_ConnectionProperties
        End Get
        Set(value As Entities.MyobNetConnectionProperties)
            m_ConnectionProperties = value
        End Set
    End Property

    ''' <summary>
    ''' Key this index serves, where the empty string means no prefix filter; it must be set before
    ''' the first fetch, since FetchNextPage calls Equals on it.
    ''' </summary>
    Public Property Index As String
        Get
            Return Me._Index
        End Get
        Set(value As String)
            Me._Index = value
        End Set
    End Property

    Public MustOverride Function GetEntity(ByVal Code As String) As BaseEntity

End Class

#Region "MYOB Entity Cache Indexes API"

''' <summary>
''' Caches non-header general ledger accounts.
''' </summary>
Public Class MyobEntityCacheIndexAccount

    Inherits MyobEntityCacheIndex

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Scans the cached accounts first; on a miss it fetches pages one at a time, scanning only
    ''' each new page, until a match is found or the last page has been read. Example: with an empty
    ''' cache, a code on the third page costs three requests, and a second lookup for the same code
    ''' costs none.
    ''' </summary>
    Public Overrides Function GetEntity(ByVal Code As String) As BaseEntity

        Dim retval As BaseEntity = Nothing

        If (_FetchedFirstPage) Then
            ' The cast holds because only FetchNextPage adds to this list, and it adds only
            ' Account objects.
            retval = _entityCache.Where(Function(x) CType(x, MYOB.AccountRight.SDK.Contracts.Version2.GeneralLedger.Account).DisplayID = Code).FirstOrDefault()
        End If

        If (retval Is Nothing) Then
            ' Stops at the first match, so later pages stay unfetched until a code that needs them
            ' is requested.
            Do While ((retval Is Nothing) And (Not _FetchedLastPage))
                Dim entities As List(Of MYOB.AccountRight.SDK.Contracts.Version2.GeneralLedger.Account) = FetchNextPage()
                retval = entities.Where(Function(x) x.DisplayID = Code).FirstOrDefault()
            Loop
        End If

        Return retval

    End Function

    ''' <summary>
    ''' Requests the next page, advances the page counter, appends the page to the cache and returns
    ''' only that new page.
    ''' </summary>
    Private Function FetchNextPage() As List(Of MYOB.AccountRight.SDK.Contracts.Version2.GeneralLedger.Account)

        _FetchedFirstPage = True

        Try
            Dim requestFilter As String = ""

            If (_Index.Equals(String.Empty)) Then
                requestFilter = String.Format("$filter=IsHeader eq false&$top={0}&$skip={1}", _recordsPerPage, _recordsPerPage * _currentPage) 'IsHeader eq false is used in replace for ItemType scripts
            Else
                ' Single quotes in the key are doubled so that a quote cannot end the OData string
                ' literal early.
                requestFilter = String.Format("$filter=IsHeader eq false and startswith(DisplayID,'{0}') eq true&$top={1}&$skip={2}", _Index.Replace("'", "''"), _recordsPerPage, _recordsPerPage * _currentPage) 'IsHeader eq false is used in replace for ItemType scripts
            End If

            ' A new service is built for every page from the current connection settings.
            Dim service As New MYOB.AccountRight.SDK.Services.GeneralLedger.AccountService(ConnectionProperties.Configuration, Nothing, ConnectionProperties.OAuthKeyService)
            Dim result As PagedCollection(Of MYOB.AccountRight.SDK.Contracts.Version2.GeneralLedger.Account) = service.GetRange(ConnectionProperties.CompanyFile, requestFilter, ConnectionProperties.CompanyFileCredentials)

            ' Read from the response just received, before the counter moves on.
            _FetchedLastPage = (result.NextPageLink Is Nothing)

            ' Advances only after a successful request; a failure leaves the counter unchanged, so
            ' the same page is requested on the next miss.
            _currentPage += 1

            Dim items As List(Of MYOB.AccountRight.SDK.Contracts.Version2.GeneralLedger.Account) = result.Items.ToList()
            _entityCache.AddRange(items.ConvertAll(Of BaseEntity)(AddressOf ConvertAccountToBaseEntity))
            Return items
        Catch ex As Exception
            ' The message includes the inner exception only, and the result is rethrown as a plain
            ' Exception with no inner exception attached.
            Dim ErrCheck As String = String.Format("ERRMYOB001::MYOB FETCH DATA::Retrieving validation MYOB Account data has failed. {0}.", ex.InnerException)
            Throw New Exception(ErrCheck)
        End Try

    End Function

    ''' <summary>
    ''' Identity function that ConvertAll uses to type the page as a List(Of BaseEntity) for the
    ''' shared cache.
    ''' </summary>
    Private Function ConvertAccountToBaseEntity(ByVal entity As MYOB.AccountRight.SDK.Contracts.Version2.GeneralLedger.Account) As BaseEntity
        Return entity
    End Function

End Class

''' <summary>
''' Caches categories with the same lookup and paging as the account index, except that requests are
''' not limited to non-header records.
''' </summary>
Public Class MyobEntityCacheIndexCategory

    Inherits MyobEntityCacheIndex

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Cache-first scan followed by page-by-page fetching, exactly as in the account index.
    ''' </summary>
    Public Overrides Function GetEntity(ByVal Code As String) As BaseEntity

        Dim retval As BaseEntity = Nothing

        If (_FetchedFirstPage) Then
            retval = _entityCache.Where(Function(x) CType(x, MYOB.AccountRight.SDK.Contracts.Version2.GeneralLedger.Category).DisplayID = Code).FirstOrDefault()
        End If

        If (retval Is Nothing) Then
            Do While ((retval Is Nothing) And (Not _FetchedLastPage))
                Dim entities As List(Of MYOB.AccountRight.SDK.Contracts.Version2.GeneralLedger.Category) = FetchNextPage()
                retval = entities.Where(Function(x) x.DisplayID = Code).FirstOrDefault()
            Loop
        End If

        Return retval

    End Function

    Private Function FetchNextPage() As List(Of MYOB.AccountRight.SDK.Contracts.Version2.GeneralLedger.Category)

        _FetchedFirstPage = True

        Try
            Dim requestFilter As String = ""

            If (_Index.Equals(String.Empty)) Then
                ' Without a key only paging parameters are sent, so every category is returned
                ' page by page.
                requestFilter = String.Format("$top={0}&$skip={1}", _recordsPerPage, _recordsPerPage * _currentPage)
            Else
                requestFilter = String.Format("$filter=startswith(DisplayID,'{0}') eq true&$top={1}&$skip={2}", _Index.Replace("'", "''"), _recordsPerPage, _recordsPerPage * _currentPage)
            End If

            Dim service As New MYOB.AccountRight.SDK.Services.GeneralLedger.CategoryService(ConnectionProperties.Configuration, Nothing, ConnectionProperties.OAuthKeyService)
            Dim result As PagedCollection(Of MYOB.AccountRight.SDK.Contracts.Version2.GeneralLedger.Category) = service.GetRange(ConnectionProperties.CompanyFile, requestFilter, ConnectionProperties.CompanyFileCredentials)

            _FetchedLastPage = (result.NextPageLink Is Nothing)

            _currentPage += 1

            Dim items As List(Of MYOB.AccountRight.SDK.Contracts.Version2.GeneralLedger.Category) = result.Items.ToList()
            _entityCache.AddRange(items.ConvertAll(Of BaseEntity)(AddressOf ConvertCategoryToBaseEntity))
            Return items
        Catch ex As Exception
            ' Same error wrapping as the account fetch, naming Category data.
            Dim ErrCheck As String = String.Format("ERRMYOB001::MYOB FETCH DATA::Retrieving validation MYOB Category data has failed. {0}.", ex.InnerException)
            Throw New Exception(ErrCheck)
        End Try

    End Function

    ''' <summary>
    ''' Identity function that ConvertAll uses to add categories to the BaseEntity cache.
    ''' </summary>
    Private Function ConvertCategoryToBaseEntity(ByVal entity As MYOB.AccountRight.SDK.Contracts.Version2.GeneralLedger.Category) As BaseEntity
        Return entity
    End Function

End Class

''' <summary>
''' Caches customers with the same lookup and paging as the category index.
''' </summary>
Public Class MyobEntityCacheIndexCustomer

    Inherits MyobEntityCacheIndex

    Public Sub New()

    End Sub

    Public Overrides Function GetEntity(ByVal Code As String) As BaseEntity

        Dim retval As BaseEntity = Nothing

        If (_FetchedFirstPage) Then
            ' The cast holds because this index's FetchNextPage adds only Customer objects.
            retval = _entityCache.Where(Function(x) CType(x, MYOB.AccountRight.SDK.Contracts.Version2.Contact.Customer).DisplayID = Code).FirstOrDefault()
        End If

        If (retval Is Nothing) Then
            Do While ((retval Is Nothing) And (Not _FetchedLastPage))
                Dim entities As List(Of MYOB.AccountRight.SDK.Contracts.Version2.Contact.Customer) = FetchNextPage()
                retval = entities.Where(Function(x) x.DisplayID = Code).FirstOrDefault()
            Loop
        End If

        Return retval

    End Function

    Private Function FetchNextPage() As List(Of MYOB.AccountRight.SDK.Contracts.Version2.Contact.Customer)

        _FetchedFirstPage = True

        Try
            Dim requestFilter As String = ""

            If (_Index.Equals(String.Empty)) Then
                requestFilter = String.Format("$top={0}&$skip={1}", _recordsPerPage, _recordsPerPage * _currentPage)
            Else
                ' The key becomes a startswith filter on DisplayID, with quotes doubled as in the
                ' other indexes.
                requestFilter = String.Format("$filter=startswith(DisplayID,'{0}') eq true&$top={1}&$skip={2}", _Index.Replace("'", "''"), _recordsPerPage, _recordsPerPage * _currentPage)
            End If

            ' A customer service is built for every page from the current connection settings.
            Dim service As New MYOB.AccountRight.SDK.Services.Contact.CustomerService(ConnectionProperties.Configuration, Nothing, ConnectionProperties.OAuthKeyService)
            Dim result As PagedCollection(Of MYOB.AccountRight.SDK.Contracts.Version2.Contact.Customer) = service.GetRange(ConnectionProperties.CompanyFile, requestFilter, ConnectionProperties.CompanyFileCredentials)

            ' No NextPageLink marks this as the final page, ending all further requests for this
            ' key.
            _FetchedLastPage = (result.NextPageLink Is Nothing)

            _currentPage += 1

            Dim items As List(Of MYOB.AccountRight.SDK.Contracts.Version2.Contact.Customer) = result.Items.ToList()
            _entityCache.AddRange(items.ConvertAll(Of BaseEntity)(AddressOf ConvertCustomerToBaseEntity))
            Return items
        Catch ex As Exception
            Dim ErrCheck As String = String.Format("ERRMYOB001::MYOB FETCH DATA::Retrieving validation MYOB Customer data has failed. {0}.", ex.InnerException)
            Throw New Exception(ErrCheck)
        End Try

    End Function

    Private Function ConvertCustomerToBaseEntity(ByVal entity As MYOB.AccountRight.SDK.Contracts.Version2.Contact.Customer) As BaseEntity
        Return entity
    End Function

End Class

#End Region

#End Region
