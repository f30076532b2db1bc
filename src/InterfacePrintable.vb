''' <summary>
''' Contract for objects that can print themselves when given a sender of any type.
''' </summary>
Public Interface InterfacePrintable
    Sub Print(ByVal sender As Object)
End Interface
