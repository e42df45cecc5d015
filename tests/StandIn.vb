' mdlCommon and mdlCommonViettel keep their tokens in module variables: no test runs beside another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the stand-in server of stubs/ in the test process, once, on a free loopback port, and
''' points the library's address settings at it.
''' </summary>
Public Module StandIn
    Private url As String

    Public Function Start() As String
        If url IsNot Nothing Then Return url
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        url = "http://127.0.0.1:" & CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        StandInServer.Start(url)
        gApiLink = url
        APILinkViettel = url
        Return url
    End Function
End Module
