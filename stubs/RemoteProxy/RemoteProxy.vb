' Stand-in for the remote proxy server, which can't be had here. It does the far end of
' ProxySocket's framing: each message is one 16-byte cipher block holding the encrypted 4-byte
' big-endian length, then that many bytes of ciphertext, each a final block of its own. The first
' message names the destination "//host:port/"; later messages are written there decrypted, and
' what the destination sends comes back framed and encrypted. Either side closing closes both.
' Usage: mono RemoteProxy.exe PORT (listens on 127.0.0.1).

Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading

Public Module RemoteProxy

    ' The cipher as ProxySocket's constructor sets it up: the same key and an all-zero IV
    Public Function NewCipher() As SymmetricAlgorithm
        Dim algorithm As SymmetricAlgorithm = New RijndaelManaged()
        algorithm.Key = Encoding.ASCII.GetBytes("YOUR-16-BYTE-KEY")
        algorithm.IV = New Byte(15) {}
        Return algorithm
    End Function

    Public Sub Main(ByVal args() As String)
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Do
            Dim worker As New Thread(AddressOf Serve)
            worker.IsBackground = True
            worker.Start(listener.AcceptTcpClient())
        Loop
    End Sub

    Private Sub Serve(ByVal state As Object)
        Dim client As TcpClient = CType(state, TcpClient)
        Dim destination As New TcpClient()
        Dim cipher As SymmetricAlgorithm = NewCipher()
        Try
            Dim fromClient As NetworkStream = client.GetStream()
            Dim decryptor As ICryptoTransform = cipher.CreateDecryptor()
            Dim target As String = Encoding.ASCII.GetString(ReadMessage(fromClient, decryptor)).Trim("/"c)
            Dim colon As Integer = target.LastIndexOf(":"c)
            destination.Connect(target.Substring(0, colon), CInt(target.Substring(colon + 1)))

            Dim back As New Thread(AddressOf SendBack)
            back.IsBackground = True
            back.Start(New Object() {destination, client, cipher.CreateEncryptor()})

            Do
                Dim message() As Byte = ReadMessage(fromClient, decryptor)
                destination.GetStream().Write(message, 0, message.Length)
            Loop
        Catch ex As Exception
        Finally
            client.Close()
            destination.Close()
        End Try
    End Sub

    ' Carries what the destination sends back to the client, framed and encrypted
    Private Sub SendBack(ByVal state As Object)
        Dim destination As TcpClient = CType(state(0), TcpClient)
        Dim client As TcpClient = CType(state(1), TcpClient)
        Dim encryptor As ICryptoTransform = CType(state(2), ICryptoTransform)
        Dim buffer(10239) As Byte
        Try
            Do
                Dim count As Integer = destination.GetStream().Read(buffer, 0, buffer.Length)
                If count <= 0 Then Exit Do
                Dim body() As Byte = encryptor.TransformFinalBlock(buffer, 0, count)
                Dim length() As Byte = BitConverter.GetBytes(IPAddress.HostToNetworkOrder(body.Length))
                Dim header() As Byte = encryptor.TransformFinalBlock(length, 0, 4)
                client.GetStream().Write(header, 0, header.Length)
                client.GetStream().Write(body, 0, body.Length)
            Loop
        Catch ex As Exception
        Finally
            client.Close()
            destination.Close()
        End Try
    End Sub

    ' Reads one message and returns it decrypted; a closed connection throws
    Private Function ReadMessage(ByVal stream As Stream, ByVal decryptor As ICryptoTransform) As Byte()
        Dim header() As Byte = ReadExactly(stream, decryptor.InputBlockSize)
        Dim length As Integer = IPAddress.NetworkToHostOrder(BitConverter.ToInt32(decryptor.TransformFinalBlock(header, 0, header.Length), 0))
        Dim body() As Byte = ReadExactly(stream, length)
        Return decryptor.TransformFinalBlock(body, 0, length)
    End Function

    Private Function ReadExactly(ByVal stream As Stream, ByVal count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim received As Integer = 0
        While received < count
            Dim read As Integer = stream.Read(buffer, received, count - received)
            If read <= 0 Then Throw New EndOfStreamException()
            received += read
        End While
        Return buffer
    End Function

End Module
