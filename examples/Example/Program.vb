''' <summary>
''' What an add-on does with RenvoLin, against the server given as the first argument
''' (for example 127.0.0.1,14330).
''' </summary>
Module Program

    Sub Main(args As String())
        ' Without an argument this throws IndexOutOfRangeException before anything runs; the
        ' server text goes unchanged to every call below.
        Dim server = args(0)

        Console.WriteLine("Companies: " & String.Join(", ", GetZALLEDORCompanyNames(server).Where(Function(n) n IsNot Nothing)))
        Console.WriteLine("Readers: " & String.Join(", ", GetZALLEDORReaderNames(server, sort:=True).Where(Function(n) n IsNot Nothing)))
        ' Now passes the local clock time, so the answer can change with the moment the example
        ' runs.
        Console.WriteLine("Card 10 at reader 1 now: " & DoesCardHaveAccess(server, 10, 1, Now).ToString)

        LogZALLEDORBatch(False, "Example add-on started", "Example", Now, "", "")
        LogZALLEDORBatchProcess(server)
        Console.WriteLine("Logged one event")

        Dim scanner As New ImportErrorScanner With {.Server = server}
        scanner.LoadTable()
        Console.WriteLine("Failed imports: " & scanner.RowCount)
        If scanner.RowCount > 0 Then scanner.ShowDialog()
    End Sub

End Module
