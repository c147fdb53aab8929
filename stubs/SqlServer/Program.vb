Imports System.Threading

''' <summary>
''' Starts the SQL Server stand-in: SqlServer.exe [port, 14330] [database file, :memory:]
''' </summary>
Module Program

    Sub Main(args As String())
        Dim DatabaseFile = If(args.Length > 1, args(1), ":memory:")
        Using Server As New TdsServer(If(args.Length > 0, CInt(args(0)), 14330), DatabaseFile)
            Console.WriteLine("Serving TDS on 127.0.0.1," & Server.Port & " over " & DatabaseFile)
            Thread.Sleep(Timeout.Infinite)
        End Using
    End Sub

End Module
