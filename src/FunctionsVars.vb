Public Module FunctionsVars
    ''' <summary>
    ''' The value that ClassSettings keeps under name, or defaultValue where none is written.
    ''' </summary>
    Public Function VarValue_Default(ByVal name As String, ByVal defaultValue As String) As String
        Dim value As String = New ClassSettings().Read(name)
        If value Is Nothing Then Return defaultValue
        Return value
    End Function
End Module
