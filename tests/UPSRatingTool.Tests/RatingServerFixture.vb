''' <summary>
''' Starts the stand-in UPS rating server on a free port of this machine for the test run, and
''' points UPS_RATE_URL at it.
''' </summary>
Public Class RatingServerFixture
    Implements IDisposable

    Public ReadOnly Port As Integer = FreePort()
    Public ReadOnly Url As String = "http://localhost:" & Port & "/ups.app/xml/Rate"
    Private ReadOnly m_Server As New UpsRateServer.UpsRateServer(Port)

    Public Sub New()
        m_Server.Start()
        Environment.SetEnvironmentVariable("UPS_RATE_URL", Url)
    End Sub

    Public Shared Function FreePort() As Integer
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("UPS_RATE_URL", Nothing)
        m_Server.Stop()
    End Sub
End Class
