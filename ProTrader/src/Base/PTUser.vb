Imports BridgeTraderInterfaces

Namespace Base
''' <summary>
''' The logged-in user as the screens see them: the person number and the kind of person, from the
''' broker link's login (PersonType).
''' </summary>
Public Class PTUser

    ''' <summary>The user of the current login; set by PTApplication.</summary>
    Public Shared currentUser As PTUser

    Private ReadOnly mID As String
    Private ReadOnly mPersonType As BridgeTraderPersonTypes

    Public Sub New(ByVal id As String, ByVal personType As BridgeTraderPersonTypes)
        mID = id
        mPersonType = personType
    End Sub

    Public ReadOnly Property ID() As String
        Get
            Return mID
        End Get
    End Property

    ''' <summary>The broker's administrator (dealer).</summary>
    Public ReadOnly Property isAdmin() As Boolean
        Get
            Return mPersonType = BridgeTraderPersonTypes.PersonTypeAdministrator
        End Get
    End Property

    ''' <summary>A trader working for the broker.</summary>
    Public ReadOnly Property isAdminEmployee() As Boolean
        Get
            Return mPersonType = BridgeTraderPersonTypes.Trader
        End Get
    End Property

    ''' <summary>A clerk working in an office.</summary>
    Public ReadOnly Property isOfficeEmployee() As Boolean
        Get
            Return mPersonType = BridgeTraderPersonTypes.Clerk
        End Get
    End Property

    Public ReadOnly Property isCustomer() As Boolean
        Get
            Return mPersonType = BridgeTraderPersonTypes.Customer OrElse mPersonType = BridgeTraderPersonTypes.BrokerCustomer
        End Get
    End Property

End Class
End Namespace
