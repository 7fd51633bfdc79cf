' Stand-in for the MYOB AccountRight SDK's contracts: only the types and members that this
' project calls, written from those calls; nothing is taken from MYOB's SDK.

Namespace MYOB.AccountRight.SDK.Contracts.Version2

    Public Class BaseEntity
        Public Property UID As Guid
    End Class

    ''' <summary>
    ''' One page of a GET answer; NextPageLink is Nothing on the last page.
    ''' </summary>
    Public Class PagedCollection(Of T)
        Public Property Items As T()
        Public Property NextPageLink As Uri
    End Class

End Namespace

Namespace MYOB.AccountRight.SDK.Contracts.Version2.GeneralLedger

    Public Class Account
        Inherits BaseEntity
        Public Property DisplayID As String
    End Class

    Public Class Category
        Inherits BaseEntity
        Public Property DisplayID As String
    End Class

    Public Class Job
        Inherits BaseEntity
        Public Property Number As String
    End Class

    Public Class TaxCode
        Inherits BaseEntity
        Public Property Code As String
    End Class

End Namespace

Namespace MYOB.AccountRight.SDK.Contracts.Version2.Contact

    Public Class Customer
        Inherits BaseEntity
        Public Property DisplayID As String
    End Class

    Public Class Employee
        Inherits BaseEntity
        Public Property DisplayID As String
    End Class

    Public Class Supplier
        Inherits BaseEntity
        Public Property DisplayID As String
    End Class

End Namespace

Namespace MYOB.AccountRight.SDK.Contracts.Version2.Inventory

    Public Class Item
        Inherits BaseEntity
        Public Property Number As String
    End Class

End Namespace
