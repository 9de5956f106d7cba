' Stands in for Windows.Services.Store (WinRT). There is no Microsoft Store here, so the context
' answers as for a user who has not paid: the app licence is neither active nor a trial, the
' Store offers no product for this app, and a purchase ends NotPurchased.
Imports Windows.Foundation

Namespace Windows.Services.Store

    Public Enum StorePurchaseStatus
        Succeeded = 0
        AlreadyPurchased = 1
        NotPurchased = 2
        NetworkError = 3
    End Enum

    Public NotInheritable Class StoreContext

        Private Sub New()
        End Sub

        Public Shared Function GetDefault() As StoreContext
            Return New StoreContext()
        End Function

        Public Function GetAppLicenseAsync() As IAsyncOperation(Of StoreAppLicense)
            Return New TaskAsyncOperation(Of StoreAppLicense)(Task.FromResult(New StoreAppLicense()))
        End Function

        Public Function GetStoreProductForCurrentAppAsync() As IAsyncOperation(Of StoreProductResult)
            Return New TaskAsyncOperation(Of StoreProductResult)(Task.FromResult(New StoreProductResult()))
        End Function

    End Class

    Public NotInheritable Class StoreAppLicense
        Friend Sub New()
        End Sub

        Public ReadOnly Property IsActive As Boolean = False
        Public ReadOnly Property IsTrial As Boolean = False
        Public ReadOnly Property TrialTimeRemaining As TimeSpan = TimeSpan.Zero
    End Class

    Public NotInheritable Class StoreProductResult
        Friend Sub New()
        End Sub

        Public ReadOnly Property Product As StoreProduct = Nothing
    End Class

    Public NotInheritable Class StoreProduct
        Private Sub New()
        End Sub

        Public Function RequestPurchaseAsync() As IAsyncOperation(Of StorePurchaseResult)
            Return New TaskAsyncOperation(Of StorePurchaseResult)(Task.FromResult(New StorePurchaseResult()))
        End Function
    End Class

    Public NotInheritable Class StorePurchaseResult
        Friend Sub New()
        End Sub

        Public ReadOnly Property Status As StorePurchaseStatus = StorePurchaseStatus.NotPurchased
    End Class

End Namespace
