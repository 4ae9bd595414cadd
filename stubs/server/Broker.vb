' Stands in for the broker's back end, which cannot be had: starts its data, order desk, web site
' and remoting object.

Public Module Broker
    ''' <summary>
    ''' Starts the broker on 127.0.0.1 from the data folder's broker files: the web site on the
    ''' site's HTTP port (80) and the remoting object on its notify port. The login answer names the
    ''' price service on pricesPort. When a port is taken the broker says so and stays down, and the
    ''' rest of the stand-in runs on.
    ''' </summary>
    Public Sub Start(ByVal dataFolder As String, ByVal pricesPort As Integer, ByVal market As PricesServiceMarket)
        Try
            Dim data As New BrokerData(dataFolder, pricesPort, market)
            Dim desk As New BrokerDesk(data)
            BrokerRemoting.Start(data, desk)
            BrokerHttp.Start(data, desk)
            Console.WriteLine("Broker: http://127.0.0.1:" & data.Site.@http_port & "/, remoting on port " & data.Site.@notify_port)
        Catch ex As Exception
            Console.WriteLine("Broker not started: " & ex.Message)
        End Try
    End Sub
End Module
