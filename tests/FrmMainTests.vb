' Drives the program's window as a person would, on this host's first address.
Public Class FrmMainTests

    Private Shared Function Find(ByVal Form As Form, ByVal Name As String) As Control
        Return Form.Controls.Find(Name, True)(0)
    End Function

    <Fact>
    Public Sub StartsWithTypedSettingsShowsTheCountAndStops()
        Using form As New ChatServerTestHarness.frmMain()
            form.Show()
            Dim addresses As ListBox = CType(Find(form, "IPAddressList"), ListBox)
            Dim port As Control = Find(form, "txtPort"), count As Control = Find(form, "lblConnections")
            Dim start As Button = CType(Find(form, "StartButton"), Button)
            Assert.Equal("19203", port.Text)
            Assert.Equal("1024", Find(form, "txtReceiveBufferSize").Text)

            addresses.SelectedIndex = 0
            Dim address As IPAddress = CType(addresses.SelectedItem, IPAddress)
            port.Text = "19311"
            Find(form, "txtWelcome").Text = "Hello"
            start.PerformClick()
            Assert.Equal("Stop", start.Text)
            Assert.False(port.Enabled)
            Using client As TcpClient = ChatServerTests.Connect(address, 19311)
                Assert.Equal("Hello", ChatServerTests.Receive(client, 5))
                ChatServerTests.WaitFor(Function() count.Text = "1", Pump:=True)

                start.PerformClick()
                Assert.Equal("Start", start.Text)
                Assert.True(port.Enabled)
                Assert.Equal("0", count.Text)
                Assert.Equal("", ChatServerTests.Receive(client, 1))
            End Using

            ' Stop clicked as a client leaves, before the window has shown the new count.
            start.PerformClick()
            Using client As TcpClient = ChatServerTests.Connect(address, 19311)
                ChatServerTests.WaitFor(Function() count.Text = "1", Pump:=True)
            End Using
            ' The server's new count now waits for this thread, which does not pump; a Stop that
            ' waited for the server in turn would hang, so the watchdog interrupts it.
            Thread.Sleep(500)
            Dim window As Thread = Thread.CurrentThread
            Using watchdog As New Threading.Timer(Sub() window.Interrupt(), Nothing, 5000, Timeout.Infinite)
                start.PerformClick()
            End Using
            Assert.Equal("Start", start.Text)

            ' Closing the window stops a running server.
            start.PerformClick()
            Using client As TcpClient = ChatServerTests.Connect(address, 19311)
                Assert.Equal("Hello", ChatServerTests.Receive(client, 5))
                ChatServerTests.WaitFor(Function() count.Text = "1", Pump:=True)
                form.Close()
                Assert.Equal("", ChatServerTests.Receive(client, 1))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub NotANumberShowsItsMessageAndLeavesTheServerStopped()
        Using form As New ChatServerTestHarness.frmMain(), closer As New Windows.Forms.Timer With {.Interval = 100}
            form.Show()
            Dim shown As String = Nothing
            ' Closes the message box once it is open; Mono's keeps its text in msgbox_text.
            AddHandler closer.Tick,
                Sub()
                    For Each open As Form In Application.OpenForms
                        If open IsNot form Then
                            shown = CStr(open.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(open))
                            open.Close()
                            Exit For
                        End If
                    Next
                End Sub
            Find(form, "txtPort").Text = "19312"
            Find(form, "txtMaxConnections").Text = "many"
            closer.Start()
            CType(Find(form, "StartButton"), Button).PerformClick()

            Assert.Equal("Please enter a number for Max Connections", shown)
            Assert.Equal("Start", Find(form, "StartButton").Text)
            Assert.True(Find(form, "txtMaxConnections").Enabled)

            ' So does a number too large for an Integer.
            shown = Nothing
            Find(form, "txtMaxConnections").Text = "1e10"
            CType(Find(form, "StartButton"), Button).PerformClick()
            Assert.Equal("Please enter a number for Max Connections", shown)
            Assert.True(Find(form, "txtMaxConnections").Enabled)
            Dim address As IPAddress = CType(CType(Find(form, "IPAddressList"), ListBox).Items(0), IPAddress)
            Using client As New TcpClient(address.AddressFamily)
                Assert.Throws(Of SocketException)(Sub() client.Connect(address, 19312))
            End Using

            ' A port that another program holds shows the server's error and leaves it stopped.
            Dim holder As New TcpListener(address, 19312)
            holder.Start()
            Try
                shown = Nothing
                Find(form, "txtMaxConnections").Text = "100"
                CType(Find(form, "StartButton"), Button).PerformClick()
                Assert.NotNull(shown)
                Assert.Equal("Start", Find(form, "StartButton").Text)
                Assert.True(Find(form, "txtMaxConnections").Enabled)
            Finally
                holder.Stop()
            End Try
        End Using
    End Sub
End Class
