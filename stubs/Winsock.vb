' Stand-in for the Winsock component (not served by NuGet): one System.Net TCP connection
' with the members the server calls, sending text or bytes and closing.
Namespace Winsock_Orcas
    Public Class Winsock
        Private ReadOnly _client As System.Net.Sockets.TcpClient

        Public Sub New(ByVal client As System.Net.Sockets.TcpClient)
            _client = client
        End Sub

        Public Sub Send(ByVal data As Object)
            Dim bytes As Byte() = TryCast(data, Byte())
            If bytes Is Nothing Then bytes = System.Text.Encoding.ASCII.GetBytes(CStr(data))
            _client.GetStream().Write(bytes, 0, bytes.Length)
        End Sub

        Public Sub Close()
            _client.Close()
        End Sub
    End Class
End Namespace
