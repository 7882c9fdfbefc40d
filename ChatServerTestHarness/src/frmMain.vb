Public Class frmMain

    '---This function is called when the program starts. It initializes the form
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        '---Set the IPAddressList ListBox up with the
        '   list of valid IP Addresses on this machine
        IPAddressList.Items.AddRange(Server.IPAddresses)

        '---Set up all the other controls with the default
        '   Server settings
        txtPort.Text = Server.ListenPort.ToString
        ' These come from the server's current values, so pressing Start without edits writes back
        ' the same settings.
        txtReceiveBufferSize.Text = Server.ReceiveBufferSize.ToString
        txtMaxMessagesPerMinute.Text = Server.MaxMessagesPerMinute.ToString
        txtMaxConnections.Text = Server.MaxConnections.ToString
        txtWelcome.Text = Server.WelcomeMessage
    End Sub

    '---This function is called when the user closes the form.  It shuts down the network server
    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' This runs whether or not the server was ever started.
        Server.StopServer()
    End Sub
    
    Private Sub StartButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StartButton.Click
        ' Inputs are locked before validation, so every failed check below must re-enable them
        ' before it returns.
        EnableControls(False)

        '---Either start or stop the server
        If StartButton.Text = "Start" Then
            ' IsInteger also accepts decimals, which CType rounds to the nearest even integer, so
            ' "12.5" becomes 12.
            If IsInteger(txtPort.Text) Then
                Server.ListenPort = CType(txtPort.Text, Integer)
            Else
                EnableControls(True)
                MsgBox("Please enter a valid port number")
                Return
            End If

            If IsInteger(txtReceiveBufferSize.Text) Then
                Server.ReceiveBufferSize = CType(txtReceiveBufferSize.Text, Integer)
            Else
                EnableControls(True)
                MsgBox("Please enter a number for the Receive Buffer Size")
                Return
            End If

            If IsInteger(txtMaxConnections.Text) Then
                Server.MaxConnections = CType(txtMaxConnections.Text, Integer)
            Else
                EnableControls(True)
                MsgBox("Please enter a number for Max Connections")
                Return
            End If

            If IsInteger(txtMaxMessagesPerMinute.Text) Then
                Server.MaxMessagesPerMinute = CType(txtMaxMessagesPerMinute.Text, Integer)
            Else
                EnableControls(True)
                MsgBox("Please enter a number for Max Messages Per Minute")
                Return
            End If

            Server.WelcomeMessage = txtWelcome.Text

            '---Start Accepting Connections
            Try
                Server.StartServer()
            Catch ex As Exception
                EnableControls(True)
                MsgBox(ex.Message)
                Return
            End Try
            StartButton.Text = "Stop"
            ' Only the button comes back while running; the settings stay locked until the server
            ' is stopped.
            StartButton.Enabled = True

        Else
            '---Close all connections and stop accepting new connections
            Server.StopServer()
            StartButton.Text = "Start"
            EnableControls(True)

        End If

    End Sub

    ''' <summary>
    ''' The index maps to Server.IPAddresses only because the list was filled from that same array,
    ''' in the same order, at load.
    ''' </summary>
    Private Sub IPAddressList_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles IPAddressList.SelectedIndexChanged
        '---Let the server know which address to listen on
        Server.IPAddress = Server.IPAddresses(IPAddressList.SelectedIndex)
    End Sub

    '---IsNumeric also passes numbers that do not fit in an Integer, such as "1e10", on which
    '   CType would throw
    Private Function IsInteger(ByVal Text As String) As Boolean
        Return IsNumeric(Text) AndAlso CDbl(Text) >= Integer.MinValue AndAlso CDbl(Text) <= Integer.MaxValue
    End Function

    Private Sub EnableControls(ByVal Enabled As Boolean)

        StartButton.Enabled = Enabled
        IPAddressList.Enabled = Enabled
        txtPort.Enabled = Enabled
        txtMaxMessagesPerMinute.Enabled = Enabled
        txtReceiveBufferSize.Enabled = Enabled
        txtMaxConnections.Enabled = Enabled
        txtWelcome.Enabled = Enabled

    End Sub


    Private Sub Server_ConnectionChange(ByVal NumConnections As Integer) Handles Server.ConnectionChange
        lblConnections.Text = NumConnections.ToString
    End Sub
End Class
