''' <summary>
''' Holds one shared list of payment providers that is created on the first registration. The same
''' provider can be added more than once, and removing it drops only the first match. Unregistering
''' before anything has been registered finds no list.
''' </summary>
Public Class PaymentProviderRegistry
    Public Shared registeredProviders As Generic.List(Of InterfacePaymentProvider)

    Public Shared Sub RegisterPaymentProvider(ByVal paymentProvider As InterfacePaymentProvider)
        If registeredProviders Is Nothing Then
            registeredProviders = New Generic.List(Of InterfacePaymentProvider)
        End If

        registeredProviders.Add(paymentProvider)
    End Sub

    Public Shared Sub UnregisterPaymentProvider(ByVal paymentProvider As InterfacePaymentProvider)
        registeredProviders.Remove(paymentProvider)
    End Sub
End Class
