Imports IxroLor

Partial Public Class CCompanyPrices
    Implements ICompanyPrices, IDisposable

End Class
