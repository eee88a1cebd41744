' Runs a TCP listener on its own thread and hands each accepted connection to a ProxySocket, set
' up with a destination and a remote proxy host and port. StartProxy registers the event log
' source and then starts the listener. StartListener rereads the registry settings each time it
' runs, so a stop and restart picks up edited values. Accepted ProxySockets are kept in the shared
' SocketList, which is guarded by its SyncRoot; they are added in the accept loop and removed
' again in SocketClosed.
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports Microsoft.Win32
Imports System.IO

Module Proxy
    Private InboundInterface As New InboundInterface
    Public ListenPort As Integer = 2250
    Public Destination As String = "vision4.fabrikam.example:23"
    Public RemoteProxyName As String = "proxy.fabrikam.example"
    Public RemoteProxyPort As Integer = 2250
    Private ListenThread As Thread
    Private LogStream As TextWriter
    Dim myLog As New EventLog()
    
    Public Sub StartProxy()
        Try
            ' CreateEventSource throws if the source already exists or rights are lacking; the
            ' empty Catch lets startup continue in both cases.
            EventLog.CreateEventSource("VisionProxy", "Application")
        Catch
        End Try
        myLog.Source = "VisionProxy"

        ReadRegistry()
        StartListener()
    End Sub

    Public Sub StopListener()
        ' Stopping the listener makes the blocked AcceptSocket throw a SocketException, which ends
        ' the accept loop and its thread. Sockets already in SocketList stay open.
        InboundInterface.Listener.Stop()
    End Sub

    Public Sub StartListener()
        ReadRegistry()
        ' Each call starts a new accept thread that replaces Listener, so StopListener should come
        ' first; otherwise the old listener still holds the port and the new start only logs an
        ' error.
        InboundInterface.ResponsibleThread = New Thread(AddressOf ListenThreadStart)
        InboundInterface.ResponsibleThread.Start()
    End Sub

    Public Sub ReadRegistry()
        Dim loKey As RegistryKey = Nothing
        Try
            ' CreateSubKey opens the key, or creates it if it is missing, and needs write access
            ' to LocalMachine; a refusal leaves loKey as Nothing.
            loKey = Registry.LocalMachine.CreateSubKey("Software\Fabrikam\wIntegrateProxy")
        Catch ex As System.Security.SecurityException
            myLog.WriteEntry("You do not have permission to access the registry. Contact the systems administrator.")
        Catch ex As IO.IOException
            myLog.WriteEntry("An error occurred while opening the registry. Contact the systems administrator.")
        End Try

        ' Without the key the settings keep their last values, the defaults above at first.
        If loKey Is Nothing Then Return

        ' GetValue returns the default when a value is absent, so an empty key yields port 2250. A
        ' stored value that CInt or CStr cannot convert throws to the caller.
        ListenPort = CInt(loKey.GetValue("ListenPort", 2250))
        Destination = CStr(loKey.GetValue("Destination", "vision4.fabrikam.example:23"))
        RemoteProxyName = CStr(loKey.GetValue("RemoteProxyName", "proxy.fabrikam.example"))
        RemoteProxyPort = CInt(loKey.GetValue("RemoteProxyPort", 2250))

        Try
            Dim proxyLoc As Object = loKey.GetValue("LogFile")
            If Not (proxyLoc Is Nothing) Then
                Dim proxyLog As String = CStr(proxyLoc)
                If (proxyLog <> "") Then
                    ' The writer is wrapped with Synchronized because every ProxySocket gets this
                    ' same LogStream and writes from its own thread.
                    LogStream = TextWriter.Synchronized(New StreamWriter(New FileStream(proxyLog, FileMode.Append)))
                End If
            End If
        Catch ex As Exception
            myLog.WriteEntry("Error occured while opening log file: " + ex.Message)
        End Try
    End Sub

    Public Sub ListenThreadStart()
        With InboundInterface
            Dim EndPoint As New System.Net.IPEndPoint(.IPAddress, ListenPort)
            Try
                .Listener = New TcpListener(EndPoint)
                .Listener.Start()
            Catch ex As Exception
                myLog.WriteEntry("Listener " & .IPAddress.ToString & ":" & CStr(ListenPort) & " could not start.  Error: " & ex.Message)
                ' With no listener there is nothing to accept; a restart from the settings tries again.
                Exit Sub
            End Try

            Dim acceptedSocket As Socket
            Dim ps As ProxySocket
            Do
                Try
                    ' AcceptSocket blocks until a client connects or the listener is stopped.
                    acceptedSocket = .Listener.AcceptSocket
                Catch ex As ThreadAbortException
                    .Listener.Stop()
                    Exit Do
                Catch ex As SocketException
                    Exit Do
                End Try

                ps = New ProxySocket(myLog, LogStream)
                ' The handler is attached before processing starts, so a connection that closes
                ' straight away still reaches SocketClosed.
                AddHandler ps.SocketClosed, AddressOf SocketClosed
                ps.Interface = InboundInterface
                ps.SetInboundSocket(acceptedSocket)
                ps.SetDestination(Destination)
                ps.SetRemote(RemoteProxyName, RemoteProxyPort)

                ' The socket is added before StartProcessing, so SocketClosed never tries to
                ' remove it before it is in the list.
                SyncLock .SocketList.SyncRoot
                    .SocketList.Add(ps)
                End SyncLock

                ps.StartProcessing()
            Loop
        End With
    End Sub

    Private Sub SocketClosed(ByVal sender As ProxySocket)
        ' Detaching the handler drops the module's subscription, so a closed ProxySocket is no
        ' longer tied to this module.
        RemoveHandler sender.SocketClosed, AddressOf SocketClosed
        SyncLock sender.Interface.SocketList.SyncRoot
            sender.Interface.SocketList.Remove(sender)
        End SyncLock
    End Sub

End Module
