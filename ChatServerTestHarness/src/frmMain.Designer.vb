<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.StartButton = New System.Windows.Forms.Button()
        Me.IPAddressList = New System.Windows.Forms.ListBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtPort = New System.Windows.Forms.TextBox()
        Me.txtReceiveBufferSize = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtMaxMessagesPerMinute = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtMaxConnections = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.lblConnections = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtWelcome = New System.Windows.Forms.TextBox()
        Me.Server = New ObvaTor.ChatServer()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'StartButton
        '
        Me.StartButton.Location = New System.Drawing.Point(169, 58)
        Me.StartButton.Name = "StartButton"
        Me.StartButton.Size = New System.Drawing.Size(86, 23)
        Me.StartButton.TabIndex = 0
        Me.StartButton.Text = "Start"
        Me.StartButton.UseVisualStyleBackColor = True
        '
        'IPAddressList
        '
        Me.IPAddressList.FormattingEnabled = True
        Me.IPAddressList.Location = New System.Drawing.Point(12, 25)
        Me.IPAddressList.Name = "IPAddressList"
        Me.IPAddressList.Size = New System.Drawing.Size(137, 56)
        Me.IPAddressList.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(61, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "IP Address:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(166, 9)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(29, 13)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Port:"
        '
        'txtPort
        '
        Me.txtPort.Location = New System.Drawing.Point(169, 25)
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(86, 20)
        Me.txtPort.TabIndex = 4
        '
        'txtReceiveBufferSize
        '
        Me.txtReceiveBufferSize.Location = New System.Drawing.Point(12, 102)
        Me.txtReceiveBufferSize.Name = "txtReceiveBufferSize"
        Me.txtReceiveBufferSize.Size = New System.Drawing.Size(86, 20)
        Me.txtReceiveBufferSize.TabIndex = 6
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(9, 86)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(101, 13)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "Receive Buffer Size"
        '
        'txtMaxMessagesPerMinute
        '
        Me.txtMaxMessagesPerMinute.Location = New System.Drawing.Point(12, 146)
        Me.txtMaxMessagesPerMinute.Name = "txtMaxMessagesPerMinute"
        Me.txtMaxMessagesPerMinute.Size = New System.Drawing.Size(58, 20)
        Me.txtMaxMessagesPerMinute.TabIndex = 8
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(9, 130)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(175, 13)
        Me.Label4.TabIndex = 7
        Me.Label4.Text = "Max Messages Allowed Per Minute:"
        '
        'txtMaxConnections
        '
        Me.txtMaxConnections.Location = New System.Drawing.Point(12, 193)
        Me.txtMaxConnections.Name = "txtMaxConnections"
        Me.txtMaxConnections.Size = New System.Drawing.Size(58, 20)
        Me.txtMaxConnections.TabIndex = 10
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(9, 177)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(92, 13)
        Me.Label5.TabIndex = 9
        Me.Label5.Text = "Max Connections:"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.lblConnections)
        Me.GroupBox1.Location = New System.Drawing.Point(169, 91)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(86, 36)
        Me.GroupBox1.TabIndex = 11
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Connections:"
        '
        'lblConnections
        '
        Me.lblConnections.AutoSize = True
        Me.lblConnections.Location = New System.Drawing.Point(30, 16)
        Me.lblConnections.Name = "lblConnections"
        Me.lblConnections.Size = New System.Drawing.Size(0, 13)
        Me.lblConnections.TabIndex = 0
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(9, 226)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(101, 13)
        Me.Label6.TabIndex = 12
        Me.Label6.Text = "Welcome Message:"
        '
        'txtWelcome
        '
        Me.txtWelcome.Location = New System.Drawing.Point(12, 242)
        Me.txtWelcome.Multiline = True
        Me.txtWelcome.Name = "txtWelcome"
        Me.txtWelcome.Size = New System.Drawing.Size(243, 85)
        Me.txtWelcome.TabIndex = 13
        Me.txtWelcome.Text = "Server Running"
        '
        'Server
        '
        Me.Server.EchoDataToSender = False
        Me.Server.ListenPort = 19203
        Me.Server.MaxConnections = 100
        Me.Server.MaxMessagesPerMinute = 10000
        Me.Server.ReceiveBufferSize = 1024
        Me.Server.SynchronizingObject = Me
        Me.Server.WelcomeMessage = "Server Running" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(270, 343)
        Me.Controls.Add(Me.txtWelcome)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.txtMaxConnections)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.txtMaxMessagesPerMinute)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtReceiveBufferSize)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txtPort)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.IPAddressList)
        Me.Controls.Add(Me.StartButton)
        Me.Name = "frmMain"
        Me.Text = "Server "
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents StartButton As System.Windows.Forms.Button
    Friend WithEvents IPAddressList As System.Windows.Forms.ListBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtPort As System.Windows.Forms.TextBox
    Friend WithEvents txtReceiveBufferSize As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtMaxMessagesPerMinute As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtMaxConnections As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents lblConnections As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtWelcome As System.Windows.Forms.TextBox
    Friend WithEvents Server As ObvaTor.ChatServer

End Class
