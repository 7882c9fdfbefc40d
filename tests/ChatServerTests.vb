' Each test starts its own ChatServer on a port of its own, on this host's first address, and
' talks to it through TCP clients as a chat user would.
Public Class ChatServerTests
    ''' <summary>
    ''' Holds the count from the last ConnectionChange event; -1 means none has come yet, so a
    ''' WaitFor on 0, 1 or 2 cannot pass before the first event.
    ''' </summary>
    Private lastCount As Integer = -1

    Private Function NewServer(ByVal Port As Integer) As ChatServer
        Dim server As New ChatServer()
        server.ListenPort = Port
        ' Every reported count lands in lastCount, which the tests poll with WaitFor rather than
        ' read once.
        AddHandler server.ConnectionChange, Sub(NumConnections) lastCount = NumConnections
        Return server
    End Function

    ' Connects to Port, retrying while the server's listen thread starts.
    Friend Shared Function Connect(ByVal Address As IPAddress, ByVal Port As Integer) As TcpClient
        ' Fifty tries 100 ms apart give the listen thread about five seconds before the
        ' TimeoutException.
        For attempt As Integer = 1 To 50
            Dim client As New TcpClient(Address.AddressFamily)
            ' With a receive timeout, a Read that gets no data for 5 seconds throws instead of
            ' blocking the test forever.
            client.ReceiveTimeout = 5000
            Try
                client.Connect(Address, Port)
                Return client
            Catch ex As SocketException
                ' A client whose Connect failed is closed, and the next try builds a fresh one.
                client.Close()
                Thread.Sleep(100)
            End Try
        Next
        Throw New TimeoutException("Nothing listens on port " & Port)
    End Function

    ' Reads Length bytes, or fewer when the server closes the connection.
    Friend Shared Function Receive(ByVal Client As TcpClient, ByVal Length As Integer) As String
        Dim buffer(Length - 1) As Byte
        Dim total As Integer = 0
        Do While total < Length
            Dim numReceived As Integer = Client.GetStream().Read(buffer, total, Length - total)
            ' Read returns 0 only once the remote side has closed, so a connection closed with
            ' nothing sent reads as "".
            If numReceived = 0 Then Exit Do
            total += numReceived
        Loop
        Return Encoding.ASCII.GetString(buffer, 0, total)
    End Function

    ' Connects to the server and reads the welcome message, which must come first.
    Private Shared Function ConnectGreeted(ByVal Server As ChatServer) As TcpClient
        Dim client As TcpClient = Connect(Server.IPAddress, Server.ListenPort)
        ' Reading exactly the welcome's length leaves any later bytes in the stream for the next
        ' Receive.
        Assert.Equal(Server.WelcomeMessage, Receive(client, Server.WelcomeMessage.Length))
        Return client
    End Function

    Private Shared Sub Send(ByVal Client As TcpClient, ByVal Text As String)
        Dim bytes As Byte() = Encoding.ASCII.GetBytes(Text)
        Client.GetStream().Write(bytes, 0, bytes.Length)
    End Sub

    ' Waits up to 5 seconds for Condition; Pump lets a window on this thread handle its messages.
    Friend Shared Sub WaitFor(ByVal Condition As Func(Of Boolean), Optional ByVal Pump As Boolean = False)
        ' The deadline is fixed before the first check, so a slow Condition counts against the
        ' same 5 seconds.
        Dim deadline As Date = Now.AddSeconds(5)
        Do Until Condition()
            If Now > deadline Then Throw New TimeoutException("The condition was not met in time")
            If Pump Then Application.DoEvents()
            Thread.Sleep(10)
        Loop
    End Sub

    <Fact>
    Public Sub GreetsRelaysAndCountsClients()
        Dim server As ChatServer = NewServer(19301)
        server.WelcomeMessage = "Hi" & vbCrLf
        server.StartServer()
        Try
            Using a As TcpClient = ConnectGreeted(server), b As TcpClient = ConnectGreeted(server)
                ' The count is checked only after the event reports 2, so both connections have
                ' been counted.
                WaitFor(Function() lastCount = 2)
                Assert.Equal(2, server.CurrentConnections)

                Send(a, "one")
                Assert.Equal("one", Receive(b, 3))
                ' Had "one" come back to a, a would read it here instead of "two".
                server.EchoDataToSender = True
                Send(b, "two")
                Assert.Equal("two", Receive(a, 3))
                Assert.Equal("two", Receive(b, 3))

                a.Close()
                WaitFor(Function() lastCount = 1)
                Assert.Equal(1, server.CurrentConnections)
            End Using
        Finally
            server.StopServer()
        End Try
    End Sub

    <Fact>
    Public Sub DropsMessagesPastTheLimitInAMinute()
        ' The count starts again in a later clock minute, so the test keeps clear of a change.
        If Now.Second >= 50 Then Thread.Sleep((61 - Now.Second) * 1000)
        Dim server As ChatServer = NewServer(19302)
        server.MaxMessagesPerMinute = 2
        server.StartServer()
        Try
            Using a As TcpClient = ConnectGreeted(server), b As TcpClient = ConnectGreeted(server)
                For Each message As String In {"1", "2"}
                    Send(a, message)
                    Assert.Equal(message, Receive(b, 1))
                Next
                Send(a, "3")
                ' Poll waits 500000 microseconds, half a second; false means b has nothing to
                ' read, so the third message inside the minute was dropped.
                Assert.False(b.Client.Poll(500000, SelectMode.SelectRead))
            End Using
        Finally
            server.StopServer()
        End Try
    End Sub

    <Fact>
    Public Sub ClosesConnectionsPastTheLimitWithoutWelcome()
        Dim server As ChatServer = NewServer(19303)
        server.MaxConnections = 1
        server.StartServer()
        Try
            Using a As TcpClient = ConnectGreeted(server), b As TcpClient = Connect(server.IPAddress, server.ListenPort)
                ' The server closes b without sending anything, so the read ends at once with "".
                Assert.Equal("", Receive(b, server.WelcomeMessage.Length))
                Assert.Equal(1, server.CurrentConnections)
                ' The turned-away connection never raised ConnectionChange, so the last count is
                ' still 1.
                Assert.Equal(1, lastCount)
            End Using
        Finally
            server.StopServer()
        End Try
    End Sub

    <Fact>
    Public Sub StopClosesEveryClientAndStartServesAgain()
        Dim server As ChatServer = NewServer(19304)
        server.StartServer()
        Try
            Using a As TcpClient = ConnectGreeted(server), b As TcpClient = ConnectGreeted(server)
                server.StopServer()
                ' Both reads end with "" because StopServer closed each client's connection.
                Assert.Equal("", Receive(a, 1))
                Assert.Equal("", Receive(b, 1))
                ' The stop reports a count of 0 through the event as well as through
                ' CurrentConnections.
                Assert.Equal(0, lastCount)
                Assert.Equal(0, server.CurrentConnections)
            End Using

            ' The same server object, on the same port, accepts and greets a client after a stop.
            server.StartServer()
            ConnectGreeted(server).Close()
        Finally
            server.StopServer()
        End Try
    End Sub

    <Fact>
    Public Sub TakesOnlyThisHostsAddressesAndPortsFromOne()
        Dim server As New ChatServer()
        ' Before any assignment, IPAddress is the first entry of IPAddresses.
        Assert.Equal(server.IPAddresses(0), server.IPAddress)
        ' An address outside IPAddresses is refused with InvalidExpressionException.
        Assert.Throws(Of InvalidExpressionException)(Sub() server.IPAddress = IPAddress.Parse("192.0.2.1"))
        Assert.Throws(Of NullReferenceException)(Sub() server.IPAddress = Nothing)
        server.ListenPort = 0
        ' Port 0 is accepted when assigned and only refused when StartServer runs.
        Assert.Throws(Of ApplicationException)(Sub() server.StartServer())
    End Sub
End Class
