''' <summary>
''' Checks a server: its name resolved, a TCP port that accepts a connection, and ICMP echo round
''' trips.
''' </summary>
Public Class CPing

    Private m_HostName As String = ""
    Private m_Address As Net.IPAddress

    ' Setting it resolves the name; it reads back "" when the name can't be resolved
    Public Property HostName() As String
        Get
            Return m_HostName
        End Get
        Set(ByVal Value As String)
            Try
                m_Address = Net.Dns.GetHostAddresses(Value)(0)
                m_HostName = Value
            Catch
                m_Address = Nothing
                m_HostName = ""
            End Try
        End Set
    End Property

    ' True when Port is 1-65535 and HostName accepts a TCP connection on it within 2 seconds
    Public Function VerifyPort(ByVal Port As String) As Boolean
        Dim PortNumber As Integer
        If m_Address Is Nothing OrElse Not Integer.TryParse(Port, PortNumber) OrElse PortNumber < 1 OrElse PortNumber > 65535 Then Return False
        Using Client As New Net.Sockets.TcpClient(m_Address.AddressFamily)
            Try
                Return Client.ConnectAsync(m_Address, PortNumber).Wait(2000)
            Catch
                Return False
            End Try
        End Using
    End Function

    ' True when the machine has a network
    Public Function Open() As Boolean
        Return Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable()
    End Function

    ' One ICMP echo round trip in ms, -1 when no reply comes within a second
    Public Function Ping() As Double
        Try
            Using Pinger As New Net.NetworkInformation.Ping
                Dim Reply As Net.NetworkInformation.PingReply = Pinger.Send(m_Address, 1000)
                If Reply.Status = Net.NetworkInformation.IPStatus.Success Then Return Reply.RoundtripTime
            End Using
        Catch
        End Try
        Return -1
    End Function

End Class
