' Defines what every payment provider exposes: setting an amount and currency, purchasing,
' cancelling, balancing, and a WinForms button to start payment.
Imports System.Windows.Forms

Public Interface InterfacePaymentProvider
    Sub SetAmount(ByVal amount As Decimal, ByVal currency As String)
    Sub Purchase(ByVal amount As Decimal, ByVal currency As String)
    Sub Cancel(ByVal amount As Decimal)
    Function GetPaymentButton() As Button
    Sub Balance()

    ''' <summary>
    ''' Purchase returns nothing, so its outcome arrives only through these three events.
    ''' </summary>
    Event PurchaseOK(amount As Decimal)
    Event PurchaseFailed(reason As String)
    Event PurchaseTimeout()
End Interface
