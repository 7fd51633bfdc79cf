Namespace Entities

    ''' <summary>
    ''' The company file and what the SDK's services need to reach it; every cache index reads
    ''' these for each page it requests.
    ''' </summary>
    Public Class MyobNetConnectionProperties

        ''' <summary>
        ''' Neither Program nor the tests set Configuration or OAuthKeyService, so both stay
        ''' Nothing. The TaxCode index still passes both to TaxCodeService's constructor for every
        ''' page it fetches.
        ''' </summary>
        Private m_Configuration As MYOB.AccountRight.SDK.ApiConfiguration
        Private m_OAuthKeyService As MYOB.AccountRight.SDK.OAuthKeyService
        Private m_CompanyFile As MYOB.AccountRight.SDK.CompanyFile
        Private m_CompanyFileCredentials As MYOB.AccountRight.SDK.CompanyFileCredentials

        Public Property Configuration As MYOB.AccountRight.SDK.ApiConfiguration
            Get
                Return m_Configuration
            End Get
            Set(value As MYOB.AccountRight.SDK.ApiConfiguration)
                m_Configuration = value
            End Set
        End Property

        Public Property OAuthKeyService As MYOB.AccountRight.SDK.OAuthKeyService
            Get
                Return m_OAuthKeyService
            End Get
            Set(value As MYOB.AccountRight.SDK.OAuthKeyService)
                m_OAuthKeyService = value
            End Set
        End Property

        Public Property CompanyFile As MYOB.AccountRight.SDK.CompanyFile
            Get
                Return m_CompanyFile
            End Get
            Set(value As MYOB.AccountRight.SDK.CompanyFile)
                m_CompanyFile = value
            End Set
        End Property

        ''' <summary>
        ''' The index reads these credentials again for each page, so replacing them affects only
        ''' pages not yet fetched. A wrong password makes the fetch fail, and the TaxCode index
        ''' turns that into an ERRMYOB001 exception.
        ''' </summary>
        Public Property CompanyFileCredentials As MYOB.AccountRight.SDK.CompanyFileCredentials
            Get
                Return m_CompanyFileCredentials
            End Get
            Set(value As MYOB.AccountRight.SDK.CompanyFileCredentials)
                m_CompanyFileCredentials = value
            End Set
        End Property

    End Class

End Namespace
