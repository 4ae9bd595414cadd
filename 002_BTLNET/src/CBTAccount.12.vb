Imports BridgeTraderInterfaces

Partial Public Class CBTAccount

    ''' <summary>The index a position query goes through.</summary>
    Private Enum PositionsFilter
        Account
        Product
    End Enum

End Class
