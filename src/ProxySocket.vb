Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text

Public Class ProxySocket

    ' Notification event
    Public Event SocketClosed(ByVal sender As ProxySocket)

    ' Public storage for the interface this connection uses
    Public [Interface] As InboundInterface

    ' Connection parameters
    Private ClientIP As String
    Private Destination As String
    Private RemoteName As String
    Private RemotePort As Integer

    ' Connection objects
    Private InboundSocket As Socket
    Private OutboundClient As TcpClient
    Private OutboundStream As NetworkStream

    ' State variables
    Private Encrypting As Boolean = False
    Private LookingForRedirect As Boolean = True
    Private LookingForMsgHeader As Boolean = True
    Private InboundBytesReceived As Integer = 0
    Private EncryptedMessageLength As Integer = 0

    ' Data storage
    Private EncryptedMessage() As Byte
    Private ClientBuffer(10240) As Byte

    ' Cryptography members
    Private Encryptor, Decryptor As ICryptoTransform
    Private ASCII As New ASCIIEncoding()

    ' Event log for logging
    Private myLog As EventLog
    Private LogWriter As TextWriter

    ' State of the pipe end
    Private ClosedAlready As Boolean = False

    ' Constructors initializes the encryptor and log
    Public Sub New(ByVal eventLog As EventLog, ByVal logStream As TextWriter)

        Dim initBuffer(15) As Byte
        Dim algorithm As SymmetricAlgorithm
        Dim secretKey As String = "YOUR-16-BYTE-KEY"

        myLog = eventLog
        LogWriter = logStream

        initBuffer(0) = &H0
        initBuffer(1) = &H0
        initBuffer(2) = &H0
        initBuffer(3) = &H0
        initBuffer(4) = &H0
        initBuffer(5) = &H0
        initBuffer(6) = &H0
        initBuffer(7) = &H0
        initBuffer(8) = &H0
        initBuffer(9) = &H0
        initBuffer(10) = &H0
        initBuffer(11) = &H0
        initBuffer(12) = &H0
        initBuffer(13) = &H0
        initBuffer(14) = &H0
        initBuffer(15) = &H0

        algorithm = New RijndaelManaged()
        algorithm.Key = ASCIIEncoding.ASCII.GetBytes(secretKey)
        algorithm.IV = initBuffer

        Encryptor = algorithm.CreateEncryptor
        Decryptor = algorithm.CreateDecryptor

    End Sub

    ' Hostport should be of the form hostname:port
    Public Sub SetDestination(ByVal hostport As String)
        Destination = "//" + hostport + "/"
    End Sub

    Public Sub SetInboundSocket(ByVal s As Socket)
        InboundSocket = s
        InboundSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, 1)
        Dim p As IPEndPoint = s.RemoteEndPoint
        ClientIP = p.Address.ToString + ":" + p.Port.ToString
    End Sub

    ' Set the remote machine name and port for the HTTP->HTTP connection
    Public Sub SetRemote(ByVal name As String, ByVal port As Integer)
        RemoteName = name
        RemotePort = port
    End Sub

    ' Fire it up
    Public Sub StartProcessing()
        OpenOutboundSocket()
        If ClosedAlready Then Return
        StartServerRead()
        StartClientRead()
    End Sub

    ' Closes both sides of the pipe
    Public Sub Shutdown()

        ' If we already tore down the socket, don't do the work again. Both callbacks can
        ' get here at once, so the check and the set are one step.
        SyncLock Me
            If (ClosedAlready) Then Return
            ClosedAlready = True
        End SyncLock

        LogMessage("Closing socket from " + ClientIP + " to " + Destination)

        ' Close the inbound socket
        If (Not InboundSocket Is Nothing) Then

            Try
                InboundSocket.Shutdown(SocketShutdown.Both)
            Catch e As SocketException
                ' A reset connection is no longer connected; it is closed all the same
            End Try
            InboundSocket.Close()
            InboundSocket = Nothing

        End If

        ' Close the outbound 
        If (Not OutboundClient Is Nothing) Then

            If (Not OutboundStream Is Nothing) Then
                OutboundStream.Close()
            End If

            OutboundClient.Close()
            OutboundClient = Nothing

        End If

    End Sub

    Private Sub LogMessage(ByVal message As String)

        If LogWriter Is Nothing Then
            myLog.WriteEntry(message)
            Return
        End If

        LogWriter.WriteLine(Now & ": " & message)
        LogWriter.Flush()

    End Sub

    ' Client -> Server direction is simpler. We just setup an
    ' asynchronous read with a callback.
    Private Sub StartClientRead()

        ' Start reading - the DataFromClient callback will do the rest. The other side's
        ' callback may have torn the pipe down already.
        Try
            InboundSocket.BeginReceive(ClientBuffer, 0, ClientBuffer.Length, _
                SocketFlags.None, New AsyncCallback(AddressOf Me.DataFromClient), Nothing)
        Catch e As Exception
            Shutdown()
            RaiseEvent SocketClosed(Me)
        End Try

    End Sub
    Private Sub DataFromClient(ByVal AsyncResult As IAsyncResult)

        Dim bytesRead As Integer

        ' Check whether the pipe is being torn down
        If InboundSocket Is Nothing Then
            Return
        End If

        ' Collect the results of the read
        Try
            bytesRead = InboundSocket.EndReceive(AsyncResult)
        Catch e As Exception
            Shutdown()
            RaiseEvent SocketClosed(Me)
            Return
        End Try

        ' If we read nothing, the remote end has closed the socket,
        ' so Close both sockets and drain the queue. If we read something,
        ' just send it normally
        If bytesRead <= 0 Then
            Shutdown()
            RaiseEvent SocketClosed(Me)
        Else
            Try
                SendToServer(ClientBuffer, 0, bytesRead)
            Catch e As Exception
                Shutdown()
                RaiseEvent SocketClosed(Me)
                Return
            End Try
            StartClientRead()
        End If

    End Sub

    ' Convenience method to allow strings to be sent
    Private Sub SendToServer(ByVal text As String)
        Static encoder As New ASCIIEncoding()
        Dim bytes As Byte()

        ' Send an encrypted message
        bytes = encoder.GetBytes(text)
        SendToServer(bytes, 0, bytes.Length)
    End Sub

    ' Send bytes to the server encrypted
    Private Sub SendToServer(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
        Dim block() As Byte
        Dim lenBytes() As Byte

        ' Get the encrypted message
        block = Encryptor.TransformFinalBlock(buffer, offset, count)

        ' Add a length field
        lenBytes = BuildHeader(block.Length)

        ' Send it
        OutboundStream.Write(lenBytes, 0, lenBytes.Length)
        OutboundStream.Write(block, 0, block.Length)


    End Sub

    ' Open an outbound socket. If this fails, it closed the pipe
    ' automatically (Which cascades into closing the client socket)
    Private Sub OpenOutboundSocket()
        Dim ip As IPAddress
        Dim RemoteEndPoint As IPEndPoint

        LogMessage("Opening socket from " + ClientIP + " to " + Destination + " via " + RemoteName + ":" & RemotePort)
        OutboundClient = New TcpClient()

        Try
            ip = Dns.GetHostEntry(RemoteName).AddressList(0)
            RemoteEndPoint = New IPEndPoint(ip, RemotePort)
            ' Connect the outbound socket
            OutboundClient.Connect(RemoteEndPoint)
            OutboundStream = OutboundClient.GetStream()

            ' Tell the server where we want to go then shut down this socket
            SendToServer(Destination)

        Catch e As Exception
            Shutdown()
            RaiseEvent SocketClosed(Me)
            Return
        End Try

    End Sub

    ' This sets up an asynchronous read on the server side. When 
    ' the read completes, DataFromServer is called to handle it
    ' This never gets called until after the outbound connection
    ' is established.
    Private Sub StartServerRead()
        Static byteType As System.Type = System.Type.GetType("System.Byte")

        ' Set up the decryptor to read the four bytes of 
        ' the header.

        If LookingForMsgHeader Then
            EncryptedMessageLength = Decryptor.InputBlockSize
        End If

        ' Create the message buffer if it doesn't exist yet
        If EncryptedMessage Is Nothing OrElse _
           EncryptedMessageLength > EncryptedMessage.Length Then
            ' Redimension the buffer
            EncryptedMessage = System.Array.CreateInstance(byteType, EncryptedMessageLength)
        End If

        ' Start a read. Possible optimization - if a message is
        ' big enough that we can use overlapped I/O to have some 
        ' Useful processing happen concurrently, only read the first
        ' block in this call.

        Try
            OutboundStream.BeginRead(EncryptedMessage, InboundBytesReceived, _
                EncryptedMessageLength - InboundBytesReceived, _
                AddressOf Me.DataFromServer, Nothing)
        Catch e As Exception
            Shutdown()
            RaiseEvent SocketClosed(Me)
        End Try

    End Sub
    Private Sub DataFromServer(ByVal AsyncResult As IAsyncResult)

        Dim count As Integer 'Count of bytes read in this round
        Dim clearMessage() As Byte ' Decrypted header
        Dim clearData() As Byte ' Decrypted message body

        ' Collect the results of the read
        Try
            count = OutboundStream.EndRead(AsyncResult)
        Catch e As Exception
            Shutdown()
            RaiseEvent SocketClosed(Me)
            Return
        End Try

        ' Did we get any data?
        If (count <= 0) Then
            ' Nope.That meants the outbound client shut down. Kill the socket
            Shutdown()
            RaiseEvent SocketClosed(Me)
            Return
        End If

        ' Update the number of bytes in the message we've received so far
        InboundBytesReceived += count

        ' Did we read (or reread) a header?
        If InboundBytesReceived >= EncryptedMessageLength Then

            If LookingForMsgHeader Then

                ' Yep. Extract the message length, and reinstall a decryption
                ' tail to wrap the message.

                Try
                    clearMessage = Decryptor.TransformFinalBlock(EncryptedMessage, _
                                                                 0, _
                                                                 EncryptedMessageLength)
                    EncryptedMessageLength = GetMessageLen(clearMessage)
                Catch e As CryptographicException
                    EncryptedMessageLength = -1
                End Try

                ' An encrypted message always fills one or more whole cipher blocks, and a
                ' header that doesn't decrypt gives no length
                If EncryptedMessageLength <= 0 OrElse _
                   EncryptedMessageLength Mod Decryptor.InputBlockSize <> 0 Then
                    Shutdown()
                    RaiseEvent SocketClosed(Me)
                    Return
                End If

                LookingForMsgHeader = False
                InboundBytesReceived = 0

            Else

                ' Nope. Got the message. Forward the message. Reset the pipeline for the
                ' next message
                Try
                    clearData = Decryptor.TransformFinalBlock(EncryptedMessage, _
                                  0, _
                                  EncryptedMessageLength)

                    InboundSocket.Send(clearData, 0, clearData.Length, SocketFlags.None)
                Catch e As Exception
                    Shutdown()
                    RaiseEvent SocketClosed(Me)
                    Return
                End Try

                LookingForMsgHeader = True
                InboundBytesReceived = 0
            End If

        Else

            ' Nope. The system delivered a partial message.
            ' Just do the outstanding reread and let it build the entire
            ' message. This approach works for arbitrarily long messages
            ' by arbitrary packing.

        End If

        ' Do the new read on the server side
        StartServerRead()

    End Sub

    ' Returns the message length in the inbound buffer
    Private Function GetMessageLen(ByVal ClearMessage() As Byte) As Integer

        If ClearMessage Is Nothing OrElse ClearMessage.Length < 4 OrElse _
           ClearMessage(0) >= &H80 Then
            Return -1
        End If

        Return (ClearMessage(0) * &H1000000) + _
               (ClearMessage(1) * &H10000) + _
               (ClearMessage(2) * &H100) + _
               (ClearMessage(3) * &H1)

    End Function

    ' Returns the message header given a message length
    Private Function BuildHeader(ByVal len As Integer) As Byte()

        ' Prepare encrypted message header
        Static ms(3) As Byte

        ms(0) = CType(len \ &H1000000, Byte)
        ms(1) = CType((len \ &H10000) Mod &H100, Byte)
        ms(2) = CType((len \ &H100) Mod &H100, Byte)
        ms(3) = CType(len Mod &H100, Byte)

        Return Encryptor.TransformFinalBlock(ms, 0, 4)

    End Function

End Class
