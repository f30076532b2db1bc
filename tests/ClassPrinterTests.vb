Imports System.Drawing
Imports System.IO
Imports System.Text
Imports System.Threading
Imports IntraSell_DLL
Imports IntraSell_DLL.Printing
Imports Mono.Data.Sqlite
Imports Xunit

''' <summary>
''' Each test gets a fresh temporary folder as PRINTFOLDER and PRINT_SPOOL, no settings file and no
''' logger; Dispose deletes the folder afterwards.
''' </summary>
Public Class ClassPrinterTests
    Implements IDisposable
    ''' <summary>
    ''' The trailing slash lets paths be built by plain concatenation, such as folder &amp; "lpt1".
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & "/"
    Private ReadOnly ansi As Encoding = Encoding.GetEncoding(1252)

    ''' <summary>
    ''' Records each log line in order, so a test can assert the exact sequence PrintFile logs.
    ''' </summary>
    Private Class TestLogger
        Implements InterfaceLogger
        Public ReadOnly Lines As New List(Of String)
        Public Sub WriteLine(s As String) Implements InterfaceLogger.WriteLine
            Lines.Add(s)
        End Sub
    End Class

    Public Sub New()
        Directory.CreateDirectory(folder)
        ClassPrinter.PRINTFOLDER = folder
        Environment.SetEnvironmentVariable("PRINT_SPOOL", folder)
        ' Removes any PRINT_PORT or POS_WAIT that an earlier test wrote, so PrintFile falls back
        ' to its default port unless a test sets one.
        File.Delete(ClassSettings.GetFileName())
        FunctionsLog.Logger = Nothing
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>
    ''' Printing finishes asynchronously, so this polls up to 50 times, 100 ms apart (about 5 s),
    ''' until the spool file exists and is non-empty, then decodes its bytes as code page 1252; if
    ''' the file never appears, ReadAllBytes throws.
    ''' </summary>
    Private Function Spool(ByVal port As String) As String
        Dim file As String = folder & port
        For i As Integer = 1 To 50
            If IO.File.Exists(file) AndAlso New FileInfo(file).Length > 0 Then Exit For
            Thread.Sleep(100)
        Next
        Return ansi.GetString(IO.File.ReadAllBytes(file))
    End Function

    <Fact>
    Public Sub TextMapsUmlautsAndPads()
        Dim printer As New ClassPrinter()
        Dim mapped As String = printer.t("ÄÖÜäöüß")
        ' Each of the seven characters must map to exactly one byte, compared as integers.
        Assert.Equal({142, 153, 154, 132, 148, 129, 159}, ansi.GetBytes(mapped).Select(Function(b) CInt(b)))
        ' With a width, t pads on the right with spaces: "ab" to width 5 gives "ab" plus three
        ' spaces.
        Assert.Equal("ab   ", printer.t("ab", 5))
        ' A 4-character text gets 21 leading spaces and no trailing padding.
        Assert.Equal(Space(21) & "1234", printer.Center("1234"))
        Assert.Equal(ClassPrinter.GS & "H3" & ClassPrinter.GS & "w" & Chr(2) & ClassPrinter.GS & "kI" & Chr(5) & "{B123", printer.PrintBC("123"))
    End Sub

    <Fact>
    Public Sub SqlToTextGivesFirstColumnUpToMaxRows()
        Dim db As String = folder & "shop.db"
        Using conn As New SqliteConnection("Data Source=" & db)
            conn.Open()
            ' The id column gives a fixed row order for the ORDER BY below.
            Using cmd As New SqliteCommand("CREATE TABLE lines (id INTEGER, text TEXT); INSERT INTO lines VALUES (1, @a), (2, @b), (3, @c);", conn)
                cmd.Parameters.AddWithValue("@a", "Bread")
                cmd.Parameters.AddWithValue("@b", "Milk")
                cmd.Parameters.AddWithValue("@c", "Tea")
                cmd.ExecuteNonQuery()
            End Using
        End Using

        Dim printer As New ClassPrinter("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & db, ClassPrinter.HW_CONFIG_1)
        printer.Open()
        ' Only the first column is used even when more are selected, and every row, including the
        ' last, ends with LF.
        Assert.Equal("Bread" & ClassPrinter.LF & "Milk" & ClassPrinter.LF & "Tea" & ClassPrinter.LF, printer.SqlToText("SELECT text, id FROM lines ORDER BY id"))
        ' With a maximum of 2, reading stops after Milk.
        Assert.Equal("Bread" & ClassPrinter.LF & "Milk" & ClassPrinter.LF, printer.SqlToText("SELECT text FROM lines ORDER BY id", 2))
        printer.Dispose()
    End Sub

    <Fact>
    Public Sub PrintFilesAreWrittenAppendedAndDeleted()
        Dim printer As New ClassPrinter()
        Dim file As String = folder & "receipt.POS"
        printer.WriteFile(file, "Total")
        printer.AppendFile(file, ClassPrinter.TEAR)
        ' WriteFile puts a space before its text, while AppendFile adds its text as is.
        Assert.Equal(" Total" & ClassPrinter.TEAR, IO.File.ReadAllText(file))
        printer.DeleteFile(file)
        Assert.False(IO.File.Exists(file))
    End Sub

    <Fact>
    Public Sub PrintFileSendsToTheSettingsPortAndLogs()
        Dim logger As New TestLogger()
        FunctionsLog.Logger = logger
        Call New ClassSettings().Write("PRINT_PORT", "/d:lpt1")
        Dim printer As New ClassPrinter("", ClassPrinter.HW_CONFIG_3)
        Dim file As String = folder & "receipt.POS"
        printer.WriteFile(file, "Total")

        printer.PrintFile(file)

        Assert.Equal(" Total", Spool("lpt1"))
        ' The log shows the print command built from the PRINT_PORT setting and the file path,
        ' followed by the wait flag and a 5000 ms timeout.
        Assert.Equal({"PrintFile Command print /d:lpt1 " & file, "PrintFile Wait True", "PrintFile Timeout 5000"}, logger.Lines)
    End Sub

    <Fact>
    Public Sub PrintFilePortComesFromArgumentElseDefault()
        Dim file As String = folder & "receipt.POS"
        Dim printer As New ClassPrinter("", ClassPrinter.HW_CONFIG_4)
        printer.WriteFile(file, "A")
        printer.PrintFile(file)
        printer.PrintFile(file, "/d:com2")
        ' Between them, the three calls must fill lpt3, com2 and default, so the chosen port
        ' depends on the hardware configuration as well as on the argument.
        Call New ClassPrinter("", ClassPrinter.HW_CONFIG_1).PrintFile(file, "/d:com2")

        Assert.Equal(" A", Spool("lpt3"))
        Assert.Equal(" A", Spool("com2"))
        Assert.Equal(" A", Spool("default"))
    End Sub

    <Fact>
    Public Sub PrinterTestPageReachesThePrinter()
        ' With no port set, the test page goes to the default spool file.
        Call New ClassPrinter().PrinterTest()
        Assert.Contains("Hello World!", Spool("default"))
    End Sub

    <Fact>
    Public Sub OpenKassaSendsTheOpenDrawerCommand()
        Call New ClassSettings().Write("POS_WAIT", "10")
        Call New ClassPrinter().OpenKassa()
        ' The spool file holds a leading space followed by the OPEN_CASSA sequence.
        Assert.Equal(" " & ClassPrinter.OPEN_CASSA, Spool("default"))
    End Sub

    <Fact>
    Public Sub LogoIsRasterisedWrittenAndPrinted()
        ' A 10x9 image is padded to 2x2 blocks of 8 dots, giving 16 columns of 2 bytes, 32 bytes
        ' in all, stored column by column with the top pixel in the high bit: (0,0) and (0,7) give
        ' 128+1=129 at index 0, and (9,8) gives 128 at index 9*2+1=19.
        Dim img As New Bitmap(10, 9)
        Graphics.FromImage(img).Clear(Color.White)
        img.SetPixel(0, 0, Color.Black)
        img.SetPixel(0, 7, Color.Black)
        img.SetPixel(9, 8, Color.Black)

        Dim erg As String = New ClassPrinter().LoadImageToPOSPrinter(img)

        Dim raster(31) As Char
        For i As Integer = 0 To 31
            raster(i) = Chr(0)
        Next
        raster(0) = Chr(129)
        raster(9 * 2 + 1) = Chr(128)
        Assert.Equal(ClassPrinter.INIT & ClassPrinter.LOAD_IMAGE & Chr(2) & Chr(2) & New String(raster) & ClassPrinter.JUSTIFICATION_CENTER & ClassPrinter.PRINT_LOADED_IMAGE, erg)
        ' Logo.POS holds the same sequence behind a leading space, encoded one byte per character.
        Assert.Equal(ansi.GetBytes(" " & erg), File.ReadAllBytes(folder & "Logo.POS"))
        Assert.Equal(" " & erg, Spool("default"))
    End Sub
End Class
