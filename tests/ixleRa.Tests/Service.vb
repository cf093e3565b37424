''' <summary>
''' Starts the market-data stand-in once, on a free port and the tests' own data, and points
''' clssIxleRa at it through IXLERA_BASE.
''' </summary>
Public Module Service
    Private ReadOnly port As New Lazy(Of Integer)(
        Function()
            Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
            probe.Start()
            Dim free As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
            probe.Stop()
            Call New MarketData.Server(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")).Start(free)
            Environment.SetEnvironmentVariable("IXLERA_BASE", "http://127.0.0.1:" & free & "/service1/")
            Return free
        End Function)

    Public Function NewClient() As clssIxleRa
        Dim started As Integer = port.Value
        Return New clssIxleRa
    End Function

    Public Function SignedIn() As clssIxleRa
        Dim ft As clssIxleRa = NewClient()
        Assert.Equal(1, ft.DBOpen("demo", "secret", "TESTS"))
        Return ft
    End Function
End Module
