' Builds receipt-printer control strings, writes them to files under PRINTFOLDER and hands each
' file to the shell "print" command, with HW_CONFIG choosing whether an explicit port is used.
' Text passes through t, which swaps umlauts via CHARMAP_POS and pads to a width. SqlToText turns
' the first column of a query into lines; it needs Open first, and Dispose closes the connection.
' A logo is sent through LoadImageToPOSPrinter and printed again later with PRINT_LOADED_IMAGE.
' Most senders write a file with WriteFile and then call PrintFile.
Imports System.Data.OleDb
Imports System.Threading
Imports System.Drawing
Imports System.IO

Namespace Printing

Public Class ClassPrinter

    ''' <summary>
    ''' Built from PRINTFOLDER when the instance is created, so PRINTFOLDER must be set beforehand;
    ''' changing it later does not move the files of existing instances.
    ''' </summary>
    Protected PRINT_FILENAME As String = PRINTFOLDER & "RD2.POS"
    ''' <summary>
    ''' Adresse nicht drucken -&gt; Wenn kein Online-System !!!
    ''' </summary>
    ''' <remarks></remarks>
    Protected HIDE_ADDRESS As Boolean = False
    Private PRINT_FILENAME_OPENCASSA As String = PRINTFOLDER & "RD2Cassa.POS"
    Private PRINT_FILENAME_LOGO As String = PRINTFOLDER & "Logo.POS"
    Public Shared PRINTFOLDER As String = ""
    Protected logoImage As Image
    Protected imageLogoCreatedFlag As Boolean = False

    Private dsUnicodeToPos As DataSet = New DataSet

    ''' <summary>
    ''' Hardware Configuration:
    ''' 1 - Drucker per USB mit Windows-Printmanager: Bitmap-Conversion -&gt; POS-String
    ''' 2 - Drucker per USB mit Windows-Printmanager: fertiges POS-Bild aus SQL
    ''' 3 - Drucker via LPT3 mit POS-Bild aus SQL
    ''' 4 - Drucker via LPT3 mit Bitmap - &gt; POS-String
    ''' </summary>
    ''' <remarks></remarks>
    Protected HW_CONFIG As Integer = 1

    ''' <summary>
    ''' Values for HW_CONFIG; PrintFile only separates 3 and 4, which print to an explicit port,
    ''' from all others.
    ''' </summary>
    Public Const HW_CONFIG_1 As Integer = 1
    Public Const HW_CONFIG_2 As Integer = 2
    Public Const HW_CONFIG_3 As Integer = 3
    Public Const HW_CONFIG_4 As Integer = 4

    Const USB_CONNECT As String = "NET use lpt1: \\127.0.0.1\Drucker"
    Const USB_CONNECT_REMOVE As String = "NET use lpt1: /delete"

    ''' <summary>
    ''' PrintFile blocks until the print command ends or 5000 ms pass.
    ''' </summary>
    Const PRINTER_WAIT As Boolean = True
    Const PRINTER_TIMEOUT As Integer = 5000

    Private CHARMAP_POS_ As String() = {
                "Ä",
                "[",
                "Ö",
                "\",
                "Ü",
                "]",
                "ä",
                "{",
                "ö",
                "|",
                "ü",
                "}",
                "ß",
                "~"
            }

    ''' <summary>
    ''' Pairs of an umlaut at an even index and the character the printer receives for it at the
    ''' next odd index, read by CodeToPos.
    ''' </summary>
    Private CHARMAP_POS As String() = {
                "Ä",
                Chr(142),
                "Ö",
                Chr(153),
                "Ü",
                Chr(154),
                "ä",
                Chr(132),
                "ö",
                Chr(148),
                "ü",
                Chr(129),
                "ß",
                Chr(159)
            }


    ''' <summary>
    ''' Leaves connString unset and HW_CONFIG at 1, so Open cannot connect until connString is
    ''' assigned.
    ''' </summary>
    Public Sub New()


    End Sub
    Public Sub New(ByVal cString As String, ByVal hw_conf As Integer)

        Me.connString = cString
        HW_CONFIG = hw_conf

    End Sub

    ''' <summary>
    ''' Only stores the logo reference; nothing is sent until LoadImageToPOSPrinter is called.
    ''' </summary>
    Public Sub New(ByVal cString As String, ByVal hw_conf As Integer, ByRef logoImg As Image)
        Me.connString = cString
        HW_CONFIG = hw_conf
        Me.logoImage = logoImg

    End Sub

    ''' <summary>
    ''' Creates the connection only once; Open on an already open connection throws, so pair it with
    ''' Dispose, after which Open reopens it.
    ''' </summary>
    Public Sub Open()
        If conn Is Nothing Then conn = New OleDbConnection(connString)
        conn.Open()
    End Sub

    Public Sub Dispose()
        If conn IsNot Nothing Then conn.Close()
    End Sub

    '**************************************************************************************************************
    ' Gibt ein Ausdrucken einer Datei aus und setzt die Vorgaben des OS um, um direkt wieder weitermachen zu können
    '**************************************************************************************************************
    Public Sub PrintFile(ByVal filename As String, Optional ByVal printer As String = Nothing)
        Dim cmd As String
        Dim printerPort As String
        If Me.HW_CONFIG = HW_CONFIG_3 Or Me.HW_CONFIG = HW_CONFIG_4 Then
            printerPort = "/d:lpt3"

            Try
                printerPort = FunctionsVars.VarValue_Default("PRINT_PORT", "/d:lpt3")
            Catch ex As Exception

            End Try

            If Not (printer Is Nothing) Then
                printerPort = printer
            End If

            cmd = "print " & printerPort & " " & filename

            WriteLog("PrintFile Command " & cmd)
            WriteLog("PrintFile Wait " & PRINTER_WAIT)
            WriteLog("PrintFile Timeout " & PRINTER_TIMEOUT)

            Shell(cmd, AppWinStyle.Hide, PRINTER_WAIT, PRINTER_TIMEOUT)
        Else
            Shell("print " & filename, AppWinStyle.Hide, PRINTER_WAIT, PRINTER_TIMEOUT)
        End If
    End Sub


    ''' <summary>
    ''' Converts umlauts, then appends spaces until the text is extendMaxChars long; e.g. t("Käse",
    ''' 8) gives four converted characters plus four spaces. The first padding loop runs only if
    ''' conversion shortened the text, which the one-to-one replacements do not.
    ''' </summary>
    Public Function t(ByVal inputString As String, Optional ByVal extendMaxChars As Integer = 0) As String
        Dim erg As String = inputString
        erg = CodeToPos(erg)
        erg = ConvertUnicodeToPos(erg)

        Dim i As Integer

        If erg.Length < inputString.Length Then
            For i = 1 To inputString.Length - erg.Length - 1
                erg = erg & " "
            Next
        End If

        While erg.Length < extendMaxChars
            erg = erg & " "
        End While
        Return erg

    End Function

    ''' <summary>
    ''' Ersetzt die Umlaute durch die Zeichen des POS-Zeichensatzes
    ''' </summary>
    Public Function CodeToPos(ByVal s As String) As String
        Dim i As Integer
        ' UBound is 13 and 13 / 2 = 6.5, which the Integer loop converts to 6 by banker's
        ' rounding, so i runs 0 to 6 and covers all seven pairs.
        For i = 0 To UBound(CHARMAP_POS) / 2
            s = s.Replace(CHARMAP_POS(i * 2), CHARMAP_POS(i * 2 + 1))
        Next
        Return s
    End Function

    ''' <summary>
    ''' Returns its input unchanged, so wrapping t in it, as PrinterTest does, adds no conversion.
    ''' </summary>
    Public Function ConvertUnicodeToPos(ByVal wordToConvert As String) As String
        Return wordToConvert

    End Function

    Public Function Center(ByVal s As String) As String
        Try
            Dim i As Integer, numSpaces As Integer
            ' Assigned to an Integer with banker's rounding, and the loop adds numSpaces + 1
            ' spaces: "ABCD" gives 20 and 21 spaces; length 5 gives 19.5, rounded to 20. Texts of
            ' 46 or more characters give a negative count and stay unchanged.
            numSpaces = ((44 - s.Length) / 2)
            For i = 0 To numSpaces
                s = " " & s
            Next i
            Center = s
        Catch ex As Exception
            Debug.Write("ClassPrinter.center: error in Ticket center :" & Err.Description)
            Center = s
        End Try


    End Function
    '-----------------------------------------------------------
    ' sqlToText:
    '            Macht aus einer sql-Query einen Text,
    '            Geht auf alle Fälle (auch wenn DB weg oder falsches SQL).
    '-----------------------------------------------------------
    Public Function SqlToText(ByVal sql As String, Optional ByVal maxPrintRows As Integer = 50) As String

        ' Needs Open first. Returns the first column of up to maxPrintRows rows, each followed by
        ' LF (CR+LF); a value CStr cannot convert, such as DBNull, becomes "?", an empty result
        ' becomes "-", and any failure shows a message box and returns Nothing.
        Try
            Dim text As String
            text = ""

            ' Create the events command based on the query passed
            Dim currentCommand As OleDbCommand = New OleDbCommand(sql, conn)


            ' Execute query
            Dim dr As OleDbDataReader
            dr = currentCommand.ExecuteReader

            Dim i As Integer
            i = 0
            While dr.Read And i < maxPrintRows

                i = i + 1
                Try
                    text = text & CStr(dr.Item(0)) & LF

                Catch
                    text = text & "?" & vbCrLf
                End Try
            End While
            dr.Close()
            If text = "" Then text = "-" & vbCrLf

            SqlToText = text
        Catch
            MsgBox(Err.Description, MsgBoxStyle.Exclamation)
            Debug.WriteLine("ClassPrinter.sqlToText: " & Err.Description)
            Debug.WriteLine("ClassPrinter.sqlToText SQL: " & sql)

            SqlToText = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Uses fixed file number 1, as AppendFile does, so the two cannot hold files open at the same
    ''' time. Output mode replaces the file, a single space precedes the content, and errors are
    ''' logged and rethrown.
    ''' </summary>
    Public Sub WriteFile(ByVal filename As String, ByVal content As String)
        Try
            FileOpen(1, filename, OpenMode.Output, OpenAccess.Write, OpenShare.LockReadWrite)
            Print(1, " ")
            Print(1, content)
            FileClose(1)

        Catch
            Debug.WriteLine("ClassPrinter.writeFile:" & Err.Description)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Adds content to the end of the file without the leading space WriteFile writes.
    ''' </summary>
    Public Sub AppendFile(ByVal filename As String, ByVal content As String)
        Try
            FileOpen(1, filename, OpenMode.Append, OpenAccess.Write, OpenShare.LockReadWrite)
            Print(1, content)
            FileClose(1)

        Catch
            Debug.WriteLine("ClassPrinter.appendFile:" & Err.Description)
            Throw
        End Try
    End Sub

    Public Sub DeleteFile(ByVal filename As String)
        File.Delete(filename)
    End Sub

    ''' <summary>
    ''' LF is carriage return plus line feed, while CR is the carriage return alone.
    ''' </summary>
    Public Const LF As String = Chr(13) & Chr(10)
    Public Const CR As String = Chr(13)
    Public Const RS As String = Chr(30)
    Public Const ESC As String = Chr(27)
    Public Const GS As String = Chr(29)
    Public Const NUL As String = Chr(0)
    ''' <summary>
    ''' Followed by width and height counts in 8-dot units and then the dot bytes, as
    ''' LoadImageToPOSPrinter and PrintImageTest build them.
    ''' </summary>
    Public Const LOAD_IMAGE As String = GS & "*"
    Public Const PRINT_LOADED_IMAGE As String = GS & "/0"

    ''' <summary>
    ''' Appended last to the receipt in PrinterTest.
    ''' </summary>
    Public Const TEAR As String = GS & "V" & NUL

    Public Const OPEN_CASSA As String = ESC & "p0" & ESC & "p1"


    Public Const INIT As String = ESC & "@"
    Public Const JUSTIFICATION_LEFT As String = ESC & "a0"
    Public Const JUSTIFICATION_CENTER As String = ESC & "a1"
    Public Const JUSTIFICATION_RIGHT As String = ESC & "a2"
    Public Const PRINT_MODE As String = ESC & "!0"
    Public Const IMAGE_MODE As String = ESC & "*"

    Public Const BoldOn As String = ESC & "E" & Chr(1)
    Public Const BoldOff As String = ESC & "E" & NUL

    Public Const DoubleOn As String = GS & "!" & Chr(17)
    Public Const DoubleOff As String = GS & "!" & NUL

    Public Const Buzzer As String =  ""

    Public Sub PrinterTest()

        Dim print As String
        print = "------------------------------------------" & vbCrLf
        print = print & "Hello World!" & vbCrLf
        print = print & "------------------------------------------" & vbCrLf

        print = print & ConvertUnicodeToPos(t("CURRENT GAME")) & LF


        print = print & ConvertUnicodeToPos(t("CASH CLOSE PREVIEW")) & LF

        print = print & GS & "/"


        print = print & TEAR

        WriteFile(PRINT_FILENAME, print)
        Debug.Write(print)


        PrintFile(PRINT_FILENAME)
    End Sub

    ''' <summary>
    ''' Selects the code page with ESC GS "t" and the given number, then sends codes 3 to 255,
    ''' ending a row after every multiple of 10 with ":" and that code; the first row holds codes 3
    ''' to 10, then ":10".
    ''' </summary>
    Public Sub PrinterTestCodepage(ByVal codepageNr As Integer)
        Dim line As Integer

        Dim print As String
        print = "--------------------------------------" & vbCrLf
        print = print & "Test Print Codepage:" & codepageNr & LF
        print = print & "--------------------------------------" & vbCrLf
        print = print & ESC & GS & "t" & Chr(codepageNr)

        For line = 3 To 255
            print = print & Chr(line)
            If line Mod 10 = 0 Then print = print & ":" & line & LF
        Next
        print = print & GS & "/"


        WriteFile(PRINT_FILENAME, print)
        Debug.Write(print)

        PrintFile(PRINT_FILENAME)
    End Sub

    ''' <summary>
    ''' Waits POS_WAIT first, then writes the command to its own file and starts "print" without
    ''' waiting; it bypasses PrintFile, so HW_CONFIG and PRINT_PORT are not applied.
    ''' </summary>
    Public Sub OpenKassa()
        Wait()


        WriteFile(PRINT_FILENAME_OPENCASSA, OPEN_CASSA)
        Shell("print " & PRINT_FILENAME_OPENCASSA, AppWinStyle.Hide, False)

    End Sub

    ''' <summary>
    ''' Sends a 10 by 5 test pattern: 80 dot columns of 5 bytes, each byte equal to its column
    ''' number, then prints it with GS "/" and mode 3.
    ''' </summary>
    Public Sub PrintImageTest()
        Dim x, y As Integer

        Dim xL As Short = 10
        Dim yL As Short = 5

        Dim print As String

        print = INIT
        print = print & LOAD_IMAGE & Chr(xL) & Chr(yL)

        For x = 1 To xL * 8
            For y = 1 To yL
                print = print & Chr(x)
            Next
        Next

        print = print & GS & "/" & Chr(3)
        Debug.Write(print)

        WriteFile(PRINT_FILENAME, print)
        PrintFile(PRINT_FILENAME)

    End Sub

    Public Function LoadImageToPOSPrinter(ByVal img As Image, Optional ByVal printFileImmediately As Boolean = True) As String


        Dim y8 As Integer ' Merkt sich die aktuelle ganze Reihe y8*8
        Dim b As Integer ' Der Byte-Wert, den der Drucker versteht
        Dim p As Integer ' die aktuelle Potenz, die hochgezählt wird 1,2,4,...
        Dim xi As Integer
        Dim yi As Integer
        Dim erg As String
        Dim xL As Integer
        Dim yL As Integer

        ' Rounded on assignment to Integer and raised by one if short, which yields the ceiling:
        ' width 100 gives 12.5, rounded to 12, and 96 < 100 makes it 13.
        xL = img.Width / 8
        yL = img.Height / 8

        'Immer mindestens ein ganzes Byte

        If xL * 8 < img.Width Then xL = xL + 1
        If yL * 8 < img.Height Then yL = yL + 1

        Dim b1 As Bitmap
        b1 = New Bitmap(img)


        erg = ""

        erg = INIT
        erg = erg & (LOAD_IMAGE & Chr(xL) & Chr(yL))

        ' Bytes go column by column: each dot column gets yL bytes, one per 8-dot band from the
        ' top, with the band's top dot in bit 7 since y8 = yi*8 + 7 - p; dots beyond the image
        ' count as white.
        For xi = 0 To xL * 8 - 1


            For yi = 0 To yL - 1

                b = 0
                p = 0

                For p = 0 To 7

                    y8 = yi * 8 + 7 - p


                    Dim pixelColor As Color

                    'Einzelnen Punkt aus Image holen
                    If (xi < b1.Width) And (y8 < b1.Height) Then
                        pixelColor = b1.GetPixel(xi, y8)
                    Else
                        pixelColor = Color.White
                    End If


                    'Note: Der Drucker druckt ein schwarzer Punkt wenn ein 1-Bit gesendet wird.

                    If pixelColor.G = 0 Then
                        ' Only a green channel of exactly 0 sets the bit, so pure red (255,0,0)
                        ' prints black while dark gray (1,1,1) stays white.
                        b = b + 2 ^ p
                    End If

                Next
                erg = erg & Chr(b)

            Next

        Next
        b1.Dispose()

        ' Centering and the print command follow the image data in the same file, so the logo
        ' prints when that file is sent.
        erg = erg & JUSTIFICATION_CENTER

        erg = erg & PRINT_LOADED_IMAGE


        WriteFile(PRINT_FILENAME_LOGO, erg)

        Me.imageLogoCreatedFlag = True

        If printFileImmediately Then
            PrintFile(PRINT_FILENAME_LOGO)
            Wait()

        End If

        ' Returned so callers can embed the sequence in their own print data when
        ' printFileImmediately is False.
        LoadImageToPOSPrinter = erg

    End Function

    Public Sub Wait()

        Try
            Dim posWait As Integer
            ' POS_WAIT in milliseconds, default 1000; if the lookup or its conversion to Integer
            ' throws, no wait happens.
            posWait = FunctionsVars.VarValue_Default("POS_WAIT", "1000")

            Thread.Sleep(posWait)

        Catch ex As Exception

        End Try
    End Sub

    Public Sub PrintLoadedImage()

        Dim print As String

        ' Sends no image data, so what prints depends on data an earlier LoadImageToPOSPrinter
        ' sent.
        print = PRINT_LOADED_IMAGE

        WriteFile(PRINT_FILENAME, print)
        Debug.Write(print)

        PrintFile(PRINT_FILENAME)

    End Sub

    Public Function PrintBC(ByVal bc As String) As String
        Dim erg As String


        erg = ""

        erg = erg & GS & "H3"
        erg = erg & GS & "w" & Chr(2)

        ' The length byte also counts the "{B" prefix, e.g. "12345" sends Chr(7); the sequence is
        ' only returned, not printed.
        erg = erg & GS & "kI" & Chr(bc.Length + 2) & "{B" & bc

        PrintBC = erg
    End Function


    ''' <summary>
    ''' Set by the constructors and used by Open; conn stays Nothing until Open runs.
    ''' </summary>
    Friend connString As String
    Private conn As OleDbConnection

End Class

End Namespace
