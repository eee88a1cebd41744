Partial Public Class SettingsForm
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents txtPort As System.Windows.Forms.TextBox
    Friend WithEvents txtHostName As System.Windows.Forms.TextBox
    Friend WithEvents txtHostPort As System.Windows.Forms.TextBox
    Friend WithEvents txtProxyName As System.Windows.Forms.TextBox
    Friend WithEvents txtProxyPort As System.Windows.Forms.TextBox
    Friend WithEvents lblRestarting As System.Windows.Forms.Label
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.btnOK = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.txtPort = New System.Windows.Forms.TextBox
        Me.txtHostName = New System.Windows.Forms.TextBox
        Me.txtHostPort = New System.Windows.Forms.TextBox
        Me.txtProxyName = New System.Windows.Forms.TextBox
        Me.txtProxyPort = New System.Windows.Forms.TextBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.btnCancel = New System.Windows.Forms.Button
        Me.lblRestarting = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(64, 215)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(64, 32)
        Me.btnOK.TabIndex = 0
        Me.btnOK.Text = "Change Settings"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(-3, 95)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(120, 16)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Vision Host System"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(21, 116)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(96, 16)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Vision Host Port"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(5, 142)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(112, 16)
        Me.Label3.TabIndex = 3
        Me.Label3.Text = "Vision Proxy Server"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(21, 164)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(96, 16)
        Me.Label4.TabIndex = 4
        Me.Label4.Text = "Vision Proxy Port"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(13, 65)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(104, 16)
        Me.Label5.TabIndex = 5
        Me.Label5.Text = "My Port Number"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtPort
        '
        Me.txtPort.Location = New System.Drawing.Point(116, 62)
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(44, 20)
        Me.txtPort.TabIndex = 6
        Me.txtPort.Text = "2250"
        '
        'txtHostName
        '
        Me.txtHostName.Location = New System.Drawing.Point(116, 94)
        Me.txtHostName.Name = "txtHostName"
        Me.txtHostName.Size = New System.Drawing.Size(140, 20)
        Me.txtHostName.TabIndex = 7
        Me.txtHostName.Text = "vision4.fabrikam.example"
        '
        'txtHostPort
        '
        Me.txtHostPort.Location = New System.Drawing.Point(116, 114)
        Me.txtHostPort.Name = "txtHostPort"
        Me.txtHostPort.Size = New System.Drawing.Size(44, 20)
        Me.txtHostPort.TabIndex = 8
        Me.txtHostPort.Text = "23"
        '
        'txtProxyName
        '
        Me.txtProxyName.Location = New System.Drawing.Point(116, 142)
        Me.txtProxyName.Name = "txtProxyName"
        Me.txtProxyName.Size = New System.Drawing.Size(140, 20)
        Me.txtProxyName.TabIndex = 9
        Me.txtProxyName.Text = "proxy.fabrikam.example"
        '
        'txtProxyPort
        '
        Me.txtProxyPort.Location = New System.Drawing.Point(116, 162)
        Me.txtProxyPort.Name = "txtProxyPort"
        Me.txtProxyPort.Size = New System.Drawing.Size(44, 20)
        Me.txtProxyPort.TabIndex = 10
        Me.txtProxyPort.Text = "2250"
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(8, 8)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(280, 44)
        Me.Label6.TabIndex = 11
        Me.Label6.Text = "Warning:  You should consult with the support desk of Fabrikam before ch" & _
            "anging any of these settings!"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(160, 215)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(64, 32)
        Me.btnCancel.TabIndex = 12
        Me.btnCancel.Text = "Cancel"
        '
        'lblRestarting
        '
        Me.lblRestarting.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRestarting.Location = New System.Drawing.Point(64, 193)
        Me.lblRestarting.Name = "lblRestarting"
        Me.lblRestarting.Size = New System.Drawing.Size(192, 16)
        Me.lblRestarting.TabIndex = 13
        Me.lblRestarting.Text = "Restarting wIntegrate Proxy..."
        Me.lblRestarting.Visible = False
        '
        'SettingsForm
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(292, 266)
        Me.Controls.Add(Me.lblRestarting)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.txtProxyPort)
        Me.Controls.Add(Me.txtProxyName)
        Me.Controls.Add(Me.txtHostPort)
        Me.Controls.Add(Me.txtHostName)
        Me.Controls.Add(Me.txtPort)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnOK)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SettingsForm"
        Me.ShowInTaskbar = False
        Me.Text = "wIntegrate Proxy Settings"
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
