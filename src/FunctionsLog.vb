Public Module FunctionsLog
    ''' <summary>
    ''' The logger that the calling program sets; while it is Nothing, log lines are dropped.
    ''' </summary>
    Public Logger As InterfaceLogger

    Public Sub WriteLog(ByVal s As String)
        If Logger IsNot Nothing Then Logger.WriteLine(s)
    End Sub
End Module
