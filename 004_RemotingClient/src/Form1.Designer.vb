Partial Public Class Form1
    Inherits System.Windows.Forms.Form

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
    Friend WithEvents MessageButton As System.Windows.Forms.Button
    Friend WithEvents EverythingButton As System.Windows.Forms.Button
    Friend WithEvents ProcessButton As System.Windows.Forms.Button
    Friend WithEvents AddressButton As System.Windows.Forms.Button
    Friend WithEvents MachineButton As System.Windows.Forms.Button
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.MachineButton = New System.Windows.Forms.Button
        Me.AddressButton = New System.Windows.Forms.Button
        Me.ProcessButton = New System.Windows.Forms.Button
        Me.EverythingButton = New System.Windows.Forms.Button
        Me.MessageButton = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'MachineButton
        '
        Me.MachineButton.Location = New System.Drawing.Point(32, 24)
        Me.MachineButton.Name = "MachineButton"
        Me.MachineButton.Size = New System.Drawing.Size(216, 23)
        Me.MachineButton.TabIndex = 0
        Me.MachineButton.Text = "Get &Machine Name"
        '
        'AddressButton
        '
        Me.AddressButton.Location = New System.Drawing.Point(32, 56)
        Me.AddressButton.Name = "AddressButton"
        Me.AddressButton.Size = New System.Drawing.Size(216, 23)
        Me.AddressButton.TabIndex = 1
        Me.AddressButton.Text = "Get &IP Addresses"
        '
        'ProcessButton
        '
        Me.ProcessButton.Location = New System.Drawing.Point(32, 88)
        Me.ProcessButton.Name = "ProcessButton"
        Me.ProcessButton.Size = New System.Drawing.Size(216, 23)
        Me.ProcessButton.TabIndex = 2
        Me.ProcessButton.Text = "Get &Process ID"
        '
        'EverythingButton
        '
        Me.EverythingButton.Location = New System.Drawing.Point(32, 120)
        Me.EverythingButton.Name = "EverythingButton"
        Me.EverythingButton.Size = New System.Drawing.Size(216, 23)
        Me.EverythingButton.TabIndex = 3
        Me.EverythingButton.Text = "Get &Everything"
        '
        'MessageButton
        '
        Me.MessageButton.Location = New System.Drawing.Point(32, 152)
        Me.MessageButton.Name = "MessageButton"
        Me.MessageButton.Size = New System.Drawing.Size(216, 23)
        Me.MessageButton.TabIndex = 4
        Me.MessageButton.Text = "Request message"
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(292, 190)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.MessageButton, Me.EverythingButton, Me.ProcessButton, Me.AddressButton, Me.MachineButton})
        Me.Name = "Form1"
        Me.Text = "Remoting Client"
        Me.ResumeLayout(False)

    End Sub

End Class
