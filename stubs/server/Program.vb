' Stands in for the broker's back end, which cannot be had: one console program, bound to
' 127.0.0.1, serving from its data folder what the client reaches on the broker's servers.

''' <summary>
''' Starts the stand-in's services and waits. Arguments (all optional): --data folder (default: data
''' beside the program), --prices-port port of the price service (default 8081).
''' </summary>
Module Program
    Sub Main(ByVal args As String())
        Dim dataFolder As String = Argument(args, "data", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data"))
        Dim pricesPort As Integer = CInt(Argument(args, "prices-port", CStr(PricesService.DefaultPort)))
        Broker.Start(dataFolder, pricesPort, PricesService.Start(pricesPort, dataFolder).Market)
        Console.WriteLine("Price service: http://127.0.0.1:" & pricesPort & "/" & CPricesRemote.ServerObjectUri)
        Console.WriteLine("Ready")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>The value after --name on the command line, else the default.</summary>
    Private Function Argument(ByVal args As String(), ByVal name As String, ByVal defaultValue As String) As String
        Dim i As Integer = Array.IndexOf(args, "--" & name)
        If i >= 0 AndAlso i + 1 < args.Length Then Return args(i + 1)
        Return defaultValue
    End Function
End Module
