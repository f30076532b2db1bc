Imports IntraSell_DLL
Imports IntraSell_DLL.Printing
Imports Mono.Data.Sqlite

' A till's sale: start with "localconfig"; stubs/ must come first on PATH so that `print` reaches the printer stand-in.
Module Program
    ''' <summary>
    ''' Seeds the settings, builds the sale table, composes a receipt from it, then prints the
    ''' receipt and opens the drawer; the settings are written before any printing so that PrintFile
    ''' and OpenKassa find PRINT_PORT and POS_WAIT.
    ''' </summary>
    Sub Main()
        Dim settings As New ClassSettings()
        settings.Write("PRINT_PORT", "/d:lpt1")
        settings.Write("POS_WAIT", "200")

        ' The table is dropped and rebuilt, so each run prints exactly these three parameterised
        ' lines and never piles up rows from earlier runs.
        Using conn As New SqliteConnection("Data Source=shop.db")
            conn.Open()
            Using cmd As New SqliteCommand("DROP TABLE IF EXISTS sale; CREATE TABLE sale (line TEXT); INSERT INTO sale VALUES (@a), (@b), (@c);", conn)
                cmd.Parameters.AddWithValue("@a", "1 x Brötchen      0.40")
                cmd.Parameters.AddWithValue("@b", "2 x Käse          5.80")
                cmd.Parameters.AddWithValue("@c", "Summe             6.20")
                cmd.ExecuteNonQuery()
            End Using
        End Using

        ' OleDbConnection drops the Provider part and opens the Data Source through SQLite, so
        ' this reaches the same shop.db that was just written.
        Dim printer As New ClassPrinter("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=shop.db", ClassPrinter.HW_CONFIG_3)
        printer.Open()
        Dim receipt As String = ClassPrinter.INIT & printer.Center(printer.t("Bäckerei am Markt")) & ClassPrinter.LF
        ' SqlToText returns the first column of each row, each followed by LF, so the three sale
        ' lines become three receipt lines.
        receipt = receipt & printer.t(printer.SqlToText("SELECT line FROM sale")) & ClassPrinter.TEAR
        ' The connection is only needed for the query; WriteFile, PrintFile and OpenKassa work
        ' without it.
        printer.Dispose()

        printer.WriteFile("receipt.POS", receipt)
        printer.PrintFile("receipt.POS")
        printer.OpenKassa()
        Console.WriteLine("Receipt sent to the spool file lpt1, open-drawer command to the spool file default.")
    End Sub
End Module
