' Shows the proxy's connection settings and saves them back to its LocalMachine registry key. When
' the form becomes visible, the text boxes are filled from the Proxy module's current values, and
' the destination is split into host and port. OK checks both port boxes, stops the listener,
' writes the values and restarts the listener, which reads them back from the registry.
Imports Microsoft.Win32

Partial Public Class SettingsForm

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    Private loKey As RegistryKey

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Try
            ' loKey is a form field, so after a failed open it still holds any key opened earlier;
            ' the Nothing check only stops when no key was ever opened.
            loKey = Registry.LocalMachine.CreateSubKey("Software\Fabrikam\wIntegrateProxy")
        Catch ex As Security.SecurityException
            MessageBox.Show("You do not have permission to access the registry. Contact your systems administrator.")
        Catch ex As IO.IOException
            MessageBox.Show("An error occurred while opening the registry. Contact your systems administrator.")
        End Try

        If loKey Is Nothing Then
            Exit Sub
        End If

        ' A port that is blank, pasted non-digits or too large is refused before anything stops.
        Dim port, proxyPort As UShort
        ' TryParse into UShort rejects "", "12a" and "70000", while "8080" gives 8080.
        If Not UShort.TryParse(txtPort.Text, port) OrElse Not UShort.TryParse(txtProxyPort.Text, proxyPort) Then
            MessageBox.Show("My Port Number and Vision Proxy Port must be numbers from 0 to 65535.")
            Exit Sub
        End If

        Proxy.StopListener()
        loKey.SetValue("ListenPort", CInt(port))
        ' The host port is stored as typed, and an empty box stores a value such as "host:".
        loKey.SetValue("Destination", txtHostName.Text & ":" & txtHostPort.Text)
        loKey.SetValue("RemoteProxyName", txtProxyName.Text)
        loKey.SetValue("RemoteProxyPort", CInt(proxyPort))

        lblRestarting.Visible = True
        ' DoEvents lets the label paint before StartListener runs.
        Application.DoEvents()
        Proxy.StartListener()
        lblRestarting.Visible = False
        Me.Hide()
    End Sub

    Private Sub SettingsForm_VisibleChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.VisibleChanged
        If Me.Visible Then
            Try
                loKey = Registry.LocalMachine.CreateSubKey("Software\Fabrikam\wIntegrateProxy")
            Catch ex As Security.SecurityException
                MessageBox.Show("You do not have permission to access the registry. Contact your systems administrator.")
            Catch ex As IO.IOException
                MessageBox.Show("An error occurred while opening the registry. Contact your systems administrator.")
            End Try

            ' The fields show the Proxy module's values in memory, not what the key just opened
            ' holds.
            txtPort.Text = CStr(ListenPort)
            txtProxyName.Text = RemoteProxyName
            txtProxyPort.Text = CStr(RemoteProxyPort)

            ' For "vision4.fabrikam.example:23" the offset is 24, giving the host
            ' "vision4.fabrikam.example" and the port "23". With no colon (-1) or a leading colon
            ' (0), the whole text goes to the host and the port falls back to "23".
            Dim offset As Integer = Destination.IndexOf(":")
            If offset <= 0 Then
                txtHostName.Text = Destination
                txtHostPort.Text = "23"
            Else
                txtHostName.Text = Destination.Substring(0, offset)
                txtHostPort.Text = Destination.Substring(offset + 1)
            End If
        End If
    End Sub

    Private Sub EnsureNumeric(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtPort.KeyPress, txtHostPort.KeyPress, txtProxyPort.KeyPress
        Dim key As Integer = Asc(e.KeyChar)
        ' Codes 48 to 57 are the digits and 8 is backspace; everything else typed is dropped,
        ' though pasted text bypasses this check.
        If ((key < 48 Or key > 57) And key <> 8) Then
            e.Handled = True
        End If
    End Sub
End Class
