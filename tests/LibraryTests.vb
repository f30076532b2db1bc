Imports System.IO
Imports System.Windows.Forms
Imports IntraSell_DLL
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' ClassSettings uses one shared file, and parallel test runs are disabled at the top of this file,
''' so tests that touch it or the registry cannot interfere with each other.
''' </summary>
Public Class SettingsTests
    <Fact>
    Public Sub ValuesWrittenAreReadFromTheFile()
        File.Delete(ClassSettings.GetFileName())
        Dim writer As New ClassSettings()
        writer.Write("SHOP", "Main Street")
        writer.Write("ONLINE", "True")
        ' Writing SHOP a second time must replace its value, because the reader below sees only
        ' Station.
        writer.Write("SHOP", "Station")

        ' A new instance reads from the file, which shows that the values persisted beyond the
        ' writer.
        Dim reader As New ClassSettings()
        Assert.Equal("Station", reader.Read("SHOP"))
        Assert.True(reader.ReadBoolean("ONLINE"))
        ' A key that was never written reads as Nothing, and ReadBoolean treats it as False.
        Assert.Null(reader.Read("MISSING"))
        Assert.False(reader.ReadBoolean("MISSING"))
    End Sub
End Class

Public Class PaymentProviderRegistryTests
    ''' <summary>
    ''' A minimal provider whose members do nothing; it exists only so the registry has distinct
    ''' instances to hold.
    ''' </summary>
    Private Class TestProvider
        Implements InterfacePaymentProvider
        Public Event PurchaseOK(amount As Decimal) Implements InterfacePaymentProvider.PurchaseOK
        Public Event PurchaseFailed(reason As String) Implements InterfacePaymentProvider.PurchaseFailed
        Public Event PurchaseTimeout() Implements InterfacePaymentProvider.PurchaseTimeout
        Public Sub SetAmount(amount As Decimal, currency As String) Implements InterfacePaymentProvider.SetAmount
        End Sub
        Public Sub Purchase(amount As Decimal, currency As String) Implements InterfacePaymentProvider.Purchase
        End Sub
        Public Sub Cancel(amount As Decimal) Implements InterfacePaymentProvider.Cancel
        End Sub
        Public Function GetPaymentButton() As Button Implements InterfacePaymentProvider.GetPaymentButton
            Return Nothing
        End Function
        Public Sub Balance() Implements InterfacePaymentProvider.Balance
        End Sub
    End Class

    <Fact>
    Public Sub DuplicatesAreKeptAndUnregisterRemovesOne()
        Dim card As New TestProvider(), cash As New TestProvider()
        ' Clears the shared registry; registering then works even when the list is Nothing.
        PaymentProviderRegistry.registeredProviders = Nothing
        PaymentProviderRegistry.RegisterPaymentProvider(card)
        PaymentProviderRegistry.RegisterPaymentProvider(cash)
        PaymentProviderRegistry.RegisterPaymentProvider(card)
        ' Only one of the two card entries is removed, and it is the first one, which leaves cash
        ' ahead of the second card, in registration order.
        PaymentProviderRegistry.UnregisterPaymentProvider(card)

        Assert.Equal(New InterfacePaymentProvider() {cash, card}, PaymentProviderRegistry.registeredProviders)
    End Sub
End Class
