''' <summary>
''' Contract for anything that accepts text one line at a time.
''' </summary>
Public Interface InterfaceLogger
    Sub WriteLine(ByVal s As String)
End Interface
