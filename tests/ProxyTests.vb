Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports Microsoft.Win32
Imports Xunit
Imports wIntegrate_Proxy

' The proxy is a module with shared state, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test writes the settings, constructs MainForm so that a listener comes up on ListenPort,
''' and calls ExitSelect to stop it again. The tests share the Proxy module's fields, so each one
''' sets every value it relies on.
''' </summary>
Public Class ProxyTests

    <Fact>
    Public Sub StartListensAndExitStops()
        ' FreePort gives a port that was free a moment ago, and another process could take it
        ' before the listener binds.
        Dim port As Integer = FreePort()
        WriteSettings(port, "vision.test:23", "127.0.0.1", FreePort(), "")
        Dim main As New MainForm()
        ' Connect retries until the listener accepts, so a successful connection shows that
        ' constructing MainForm started it.
        Connect(port).Close()
        main.ExitSelect(Nothing, EventArgs.Empty)
        ' Once ExitSelect has run, the port refuses connections, and the TcpClient constructor
        ' reports that as a SocketException.
        Assert.Throws(Of SocketException)(Sub() Call New TcpClient("127.0.0.1", port).Close())

        ' A listen port in use is logged to the event log, and the program goes on. It runs as a
        ' user starts it, as this test host keeps a thread's failure from ending the process.
        Dim busy As New TcpListener(IPAddress.Loopback, port)
        ' Holding the port with another listener makes the started program's own bind fail.
        busy.Start()
        Dim events As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Dim start As New ProcessStartInfo("mono", GetType(MainForm).Assembly.Location)
        start.UseShellExecute = False
        ' With this setting, Mono's local event log keeps its entries as files under the events
        ' directory, which the loop below searches.
        start.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & events
        Dim program As Process = Process.Start(start)
        Try
            Dim deadline As DateTime = DateTime.Now.AddSeconds(20)
            ' This polls every 100 ms for up to 20 seconds until some file holds the failure
            ' message for this port. The assertion inside fails at once if the process has exited.
            Do Until Directory.Exists(events) AndAlso Directory.GetFiles(events, "*", SearchOption.AllDirectories).Any(Function(entry) File.ReadAllText(entry).Contains("Listener 127.0.0.1:" & port & " could not start"))
                Assert.True(DateTime.Now < deadline AndAlso Not program.HasExited)
                Thread.Sleep(100)
            Loop
            ' WaitForExit returns False after a second while the process is still running after
            ' the failure.
            Assert.False(program.WaitForExit(1000))
        Finally
            If Not program.HasExited Then program.Kill()
            busy.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub ConnectionPropertiesShowsSettingsAndRestartsListener()
        ' Two ports let the test show the listener moving from one to the other.
        Dim oldPort As Integer = FreePort(), newPort As Integer = FreePort()
        WriteSettings(oldPort, "vision.test:2323", "proxy.test", 4444, "")
        Dim main As New MainForm()
        Dim dialog As New SettingsForm()
        Try
            ' Show fills the boxes with the current settings.
            dialog.Show()
            Assert.Equal(CStr(oldPort), dialog.txtPort.Text)
            Assert.Equal("vision.test", dialog.txtHostName.Text)
            Assert.Equal("2323", dialog.txtHostPort.Text)
            Assert.Equal("proxy.test", dialog.txtProxyName.Text)
            Assert.Equal("4444", dialog.txtProxyPort.Text)

            ' With no colon the whole string is the host, and port 23 is shown
            Proxy.Destination = "vision.test"
            ' Hiding and showing again reloads the boxes from Proxy.Destination, which now differs
            ' from the registry's "vision.test:2323".
            dialog.Hide()
            dialog.Show()
            Assert.Equal("vision.test", dialog.txtHostName.Text)
            Assert.Equal("23", dialog.txtHostPort.Text)

            ' TypeKey returns True when the key is refused. Here a letter is refused in the listen
            ' port box and a digit is accepted in the proxy port box.
            Assert.True(TypeKey(dialog.txtPort, "a"c))
            Assert.False(TypeKey(dialog.txtProxyPort, "7"c))

            ' A cleared port is refused with a message, before the listener stops
            dialog.txtPort.Text = ""
            ' The message box is modal, so PerformClick would block on it. ClickShowsMessage
            ' closes it with a timer. After that the registry and the old listener must be
            ' unchanged.
            Assert.True(ClickShowsMessage(dialog))
            Assert.Equal(oldPort, SettingsKey().GetValue("ListenPort"))
            Connect(oldPort).Close()

            dialog.txtPort.Text = CStr(newPort)
            CType(dialog.AcceptButton, Button).PerformClick()
            Assert.Equal(newPort, SettingsKey().GetValue("ListenPort"))
            ' Destination is saved as host and port joined by a colon, so the host-only value set
            ' earlier comes back as "vision.test:23".
            Assert.Equal("vision.test:23", SettingsKey().GetValue("Destination"))
            Connect(newPort).Close()
            Assert.Throws(Of SocketException)(Sub() Call New TcpClient("127.0.0.1", oldPort).Close())
        Finally
            ' ExitSelect runs in Finally so that the listener stops even when an assertion fails,
            ' and the next test can start its own.
            main.ExitSelect(Nothing, EventArgs.Empty)
            dialog.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub TunnelCarriesBothWaysAndLogsOpenAndClose()
        Dim remotePort As Integer = FreePort()
        ' RemoteProxy.Main accepts connections in an endless loop. Running it on a background
        ' thread keeps it from holding the test process open.
        Dim remote As New Thread(Sub() RemoteProxy.Main(New String() {CStr(remotePort)}))
        remote.IsBackground = True
        remote.Start()
        ' This probe connection closes at once, so its Serve call ends in ReadMessage's
        ' EndOfStreamException and closes quietly.
        Connect(remotePort).Close() ' waits until the stand-in listens

        ' Port 0 lets the system choose a port. The port it picks goes into Destination below.
        Dim destination As New TcpListener(IPAddress.Loopback, 0)
        destination.Start()
        Dim port As Integer = FreePort()
        Dim logFile As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        ' Data runs from the client to the proxy on port, then to RemoteProxy on remotePort, then
        ' to this destination listener. A log file name turns logging on.
        WriteSettings(port, "127.0.0.1:" & CType(destination.LocalEndpoint, IPEndPoint).Port, "127.0.0.1", remotePort, logFile)
        Dim main As New MainForm()
        Try
            Dim client As TcpClient = Connect(port)
            ' RemoteProxy connects to the destination only after decrypting the first message,
            ' which names it, so this accept shows that the tunnel is open.
            Dim accept As Tasks.Task(Of TcpClient) = destination.AcceptTcpClientAsync()
            Assert.True(accept.Wait(5000))
            Dim far As TcpClient = accept.Result
            far.GetStream().ReadTimeout = 5000

            ' Two round trips show that the tunnel carries more than one message each way.
            For Each turn As String In New String() {"first", "second"}
                Send(client, turn & " from the client")
                ' Receive reads until it has the expected length, since TCP may deliver the text
                ' in pieces.
                Assert.Equal(turn & " from the client", Receive(far, (turn & " from the client").Length))
                Send(far, turn & " reply")
                Assert.Equal(turn & " reply", Receive(client, (turn & " reply").Length))
            Next

            ' The endpoint is read before Close disposes the socket, because the log names the
            ' client by it.
            Dim clientEnd As String = client.Client.LocalEndPoint.ToString()
            client.Close()
            AssertClosed(far)

            ' FileShare.ReadWrite lets the test read the log while the proxy may still hold it
            ' open for writing.
            Dim log As String = New StreamReader(New FileStream(logFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)).ReadToEnd()
            Assert.Contains("Opening socket from " & clientEnd & " to //127.0.0.1:", log)
            Assert.Contains("Closing socket from " & clientEnd & " to //127.0.0.1:", log)

            ' A client that resets its connection closes that tunnel, and the program goes on
            client = Connect(port)
            accept = destination.AcceptTcpClientAsync()
            Assert.True(accept.Wait(5000))
            far = accept.Result
            far.GetStream().ReadTimeout = 5000
            ' Lingering with a zero timeout makes Close reset the connection instead of shutting
            ' it down in order.
            client.Client.LingerState = New LingerOption(True, 0)
            client.Client.Close()
            AssertClosed(far)
            ' A new connection after the reset shows that the listener survived.
            Connect(port).Close()
        Finally
            main.ExitSelect(Nothing, EventArgs.Empty)
            destination.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub UnreachableRemoteClosesOnlyThatClient()
        Dim port As Integer = FreePort()
        WriteSettings(port, "vision.test:23", "127.0.0.1", FreePort(), "")
        Dim main As New MainForm()
        Try
            ' Nothing listens on the remote port FreePort gave, so the proxy's connect fails and
            ' the client sees end of stream.
            AssertClosed(Connect(port))
            ' A name that doesn't resolve closes the client too, and the listener goes on
            Proxy.RemoteProxyName = "proxy.fabrikam.example"
            AssertClosed(Connect(port))
        Finally
            main.ExitSelect(Nothing, EventArgs.Empty)
        End Try
    End Sub

    <Fact>
    Public Sub BadHeaderFromRemoteClosesClient()
        ' A bare listener plays the remote end, so the test can send raw bytes.
        Dim remote As New TcpListener(IPAddress.Loopback, 0)
        remote.Start()
        Dim port As Integer = FreePort()
        WriteSettings(port, "vision.test:23", "127.0.0.1", CType(remote.LocalEndpoint, IPEndPoint).Port, "")
        Dim main As New MainForm()
        Try
            Dim client As TcpClient = Connect(port)
            Dim accept As Tasks.Task(Of TcpClient) = remote.AcceptTcpClientAsync()
            Assert.True(accept.Wait(5000))
            ' This is a correctly encrypted header claiming 20 bytes, with no body ever sent. The
            ' test expects the client to be closed on the header alone.
            Dim header() As Byte = RemoteProxy.NewCipher().CreateEncryptor().TransformFinalBlock(New Byte() {0, 0, 0, 20}, 0, 4)
            accept.Result.GetStream().Write(header, 0, header.Length)
            AssertClosed(client)

            ' A server that doesn't speak the framing sends a header that doesn't decrypt
            client = Connect(port)
            accept = remote.AcceptTcpClientAsync()
            Assert.True(accept.Wait(5000))
            ' The first 16 bytes of this text are read as the header block. Decrypting them fails,
            ' and the client is closed.
            Send(accept.Result, "SSH-2.0-OpenSSH_9.2p1 Debian")
            AssertClosed(client)
        Finally
            main.ExitSelect(Nothing, EventArgs.Empty)
            remote.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' CreateSubKey opens the key, or creates it if it is missing. It is the key the tests expect
    ''' MainForm to read.
    ''' </summary>
    Private Shared Function SettingsKey() As RegistryKey
        Return Registry.LocalMachine.CreateSubKey("Software\Fabrikam\wIntegrateProxy")
    End Function

    Private Shared Sub WriteSettings(ByVal listenPort As Integer, ByVal destination As String, ByVal remoteName As String, ByVal remotePort As Integer, ByVal logFile As String)
        Dim key As RegistryKey = SettingsKey()
        key.SetValue("ListenPort", listenPort)
        key.SetValue("Destination", destination)
        key.SetValue("RemoteProxyName", remoteName)
        key.SetValue("RemoteProxyPort", remotePort)
        key.SetValue("LogFile", logFile)
        key.Close() ' saved for a program started in its own process
    End Sub

    Private Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        ' Assigning to the function name sets the return value. Stop frees the port for the caller
        ' to bind.
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    ' Connects once the listener thread is up, within five seconds
    Private Shared Function Connect(ByVal port As Integer) As TcpClient
        Dim deadline As DateTime = DateTime.Now.AddSeconds(5)
        Do
            Try
                Dim client As New TcpClient("127.0.0.1", port)
                client.GetStream().ReadTimeout = 5000
                Return client
            Catch ex As SocketException When DateTime.Now < deadline
                Thread.Sleep(50)
            End Try
        Loop
    End Function

    Private Shared Sub AssertClosed(ByVal client As TcpClient)
        ' Read returns 0 at end of stream. With ReadTimeout at 5000, a connection that stays open
        ' throws instead of hanging the test.
        Assert.Equal(0, client.GetStream().Read(New Byte(0) {}, 0, 1))
    End Sub

    Private Shared Sub Send(ByVal client As TcpClient, ByVal text As String)
        Dim bytes() As Byte = Encoding.ASCII.GetBytes(text)
        client.GetStream().Write(bytes, 0, bytes.Length)
    End Sub

    Private Shared Function Receive(ByVal client As TcpClient, ByVal count As Integer) As String
        Dim buffer(count - 1) As Byte
        Dim received As Integer = 0
        While received < count
            Dim read As Integer = client.GetStream().Read(buffer, received, count - received)
            ' The loop stops early at end of stream, so a short reply fails the comparison instead
            ' of looping forever.
            If read <= 0 Then Exit While
            received += read
        End While
        Return Encoding.ASCII.GetString(buffer, 0, received)
    End Function

    ' Clicks Change Settings, closes any message box that it shows, and returns whether one was shown
    Private Shared Function ClickShowsMessage(ByVal dialog As SettingsForm) As Boolean
        Dim shown As Boolean = False
        ' A Windows Forms timer ticks on the UI thread. The modal message box keeps pumping
        ' messages there, so Tick fires while PerformClick is still inside the click.
        Dim closer As New Windows.Forms.Timer()
        closer.Interval = 100
        AddHandler closer.Tick, Sub()
                                    For Each open As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                                        If open IsNot dialog Then
                                            shown = True
                                            open.Close()
                                        End If
                                    Next
                                End Sub
        closer.Start()
        ' PerformClick returns only after any message box it opened has been closed.
        CType(dialog.AcceptButton, Button).PerformClick()
        closer.Dispose()
        Return shown
    End Function

    ' Raises KeyPress on the box as a typed key would, and returns whether it was refused
    Private Shared Function TypeKey(ByVal box As TextBox, ByVal key As Char) As Boolean
        Dim e As New KeyPressEventArgs(key)
        ' OnKeyPress is protected, so it is invoked by reflection. That runs the box's KeyPress
        ' handlers, which may set Handled.
        GetType(Control).GetMethod("OnKeyPress", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(box, New Object() {e})
        Return e.Handled
    End Function

End Class
