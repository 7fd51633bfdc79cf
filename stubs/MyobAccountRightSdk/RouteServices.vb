' Stand-in for the MYOB AccountRight SDK's read services, one a route: only what this project
' calls, written from those calls; nothing is taken from MYOB's SDK.

Namespace MYOB.AccountRight.SDK.Services.GeneralLedger

    Public Class AccountService
        Inherits ReadableRangeService(Of Contracts.Version2.GeneralLedger.Account)
        ''' <summary>
        ''' Here the second parameter is an HttpClient, where MYOB's SDK services take a web request
        ''' factory. The configuration and keyService are only passed on, and this stub's base class
        ''' keeps neither.
        ''' </summary>
        Public Sub New(configuration As ApiConfiguration, client As HttpClient, keyService As OAuthKeyService)
            MyBase.New("GeneralLedger/Account", configuration, client, keyService)
        End Sub
    End Class

    Public Class CategoryService
        Inherits ReadableRangeService(Of Contracts.Version2.GeneralLedger.Category)
        Public Sub New(configuration As ApiConfiguration, client As HttpClient, keyService As OAuthKeyService)
            MyBase.New("GeneralLedger/Category", configuration, client, keyService)
        End Sub
    End Class

    Public Class JobService
        Inherits ReadableRangeService(Of Contracts.Version2.GeneralLedger.Job)
        Public Sub New(configuration As ApiConfiguration, client As HttpClient, keyService As OAuthKeyService)
            MyBase.New("GeneralLedger/Job", configuration, client, keyService)
        End Sub
    End Class

    Public Class TaxCodeService
        Inherits ReadableRangeService(Of Contracts.Version2.GeneralLedger.TaxCode)
        Public Sub New(configuration As ApiConfiguration, client As HttpClient, keyService As OAuthKeyService)
            MyBase.New("GeneralLedger/TaxCode", configuration, client, keyService)
        End Sub
    End Class

End Namespace

Namespace MYOB.AccountRight.SDK.Services.Contact

    Public Class CustomerService
        Inherits ReadableRangeService(Of Contracts.Version2.Contact.Customer)
        Public Sub New(configuration As ApiConfiguration, client As HttpClient, keyService As OAuthKeyService)
            MyBase.New("Contact/Customer", configuration, client, keyService)
        End Sub
    End Class

    Public Class EmployeeService
        Inherits ReadableRangeService(Of Contracts.Version2.Contact.Employee)
        Public Sub New(configuration As ApiConfiguration, client As HttpClient, keyService As OAuthKeyService)
            MyBase.New("Contact/Employee", configuration, client, keyService)
        End Sub
    End Class

    Public Class SupplierService
        Inherits ReadableRangeService(Of Contracts.Version2.Contact.Supplier)
        Public Sub New(configuration As ApiConfiguration, client As HttpClient, keyService As OAuthKeyService)
            MyBase.New("Contact/Supplier", configuration, client, keyService)
        End Sub
    End Class

End Namespace

Namespace MYOB.AccountRight.SDK.Services.Inventory

    Public Class ItemService
        Inherits ReadableRangeService(Of Contracts.Version2.Inventory.Item)
        Public Sub New(configuration As ApiConfiguration, client As HttpClient, keyService As OAuthKeyService)
            MyBase.New("Inventory/Item", configuration, client, keyService)
        End Sub
    End Class

End Namespace
