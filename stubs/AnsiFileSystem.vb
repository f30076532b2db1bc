' Stand-in for Visual Basic's FileOpen, Print and FileClose, which under Mono write UTF-8: only the forms that
' ClassPrinter calls, writing one byte a character in the current culture's ANSI code page, as Windows does.
' Compiled with the library only where $(OS) isn't Windows_NT; Visual Basic finds this module before Microsoft.VisualBasic's.
Imports System.Globalization
Imports System.IO
Imports System.Text

Public Module AnsiFileSystem
    Private ReadOnly openFiles As New Dictionary(Of Integer, FileStream)

    Public Sub FileOpen(ByVal fileNumber As Integer, ByVal fileName As String, ByVal mode As OpenMode, ByVal access As OpenAccess, ByVal share As OpenShare)
        Dim fileMode As FileMode = If(mode = OpenMode.Append, IO.FileMode.Append, IO.FileMode.Create)
        openFiles.Add(fileNumber, New FileStream(fileName, fileMode, FileAccess.Write, FileShare.None))
    End Sub

    Public Sub Print(ByVal fileNumber As Integer, ByVal output As String)
        Dim bytes As Byte() = Encoding.GetEncoding(CultureInfo.CurrentCulture.TextInfo.ANSICodePage).GetBytes(output)
        openFiles(fileNumber).Write(bytes, 0, bytes.Length)
    End Sub

    Public Sub FileClose(ByVal fileNumber As Integer)
        openFiles(fileNumber).Close()
        openFiles.Remove(fileNumber)
    End Sub
End Module
