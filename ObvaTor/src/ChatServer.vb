Imports System.Net.Sockets
Imports System.Net
Imports System.Threading
Imports System.Text
Imports System.Collections
Imports RalnodorChatClientContext


Public Class ChatServer
    Inherits BackgroundComponent.Component
    ' Private member variables
    Private listener As TcpListener = Nothing
    Private listenThread As Thread = Nothing
    Private clients As New ArrayList
    Private stopFlag As Boolean  ' Flag for when we stop the server
    Private stopSyncObj As New Object  'Used to synchronize access to stopFlag and EchoDataToSender
    Private welcome As Byte()
    Private plugins As New ArrayList

    Public Sub New()
        ' The wrapper synchronizes single calls such as Add, Remove and Count. Enumerating the
        ' list is not covered by it, so every loop over clients also holds SyncLock clients on
        ' this same wrapper object.
        clients = ArrayList.Synchronized(clients)
    End Sub

    ' Private class variables
    Private _echoDataToSender As Boolean = False
    Private _welcomeMessage As String = "Server Running" & ControlChars.CrLf
    Private _ipAddress As IPAddress
    Private _listenPort As Integer = 19203
    Private _receiveBufferSize As Integer = 1024
    Private _maxMessagesPerMinute As Integer = 10000
    Private _maxConnections As Integer = 100
    Private _currentConnections As Integer

    ' Events
    Public Event ConnectionChange(ByVal NumConnections As Integer)
    ''' <summary>
    ''' With a synchronizing object set, the event is raised through its Invoke instead of directly
    ''' on the calling worker thread.
    ''' </summary>
    Protected Sub SafeOnConnectionChange(ByVal NumConnections As Integer)
        If Me.SynchronizingObject Is Nothing Then
            OnConnectionChange(NumConnections)
        Else
            SynchronizingObject.Invoke(New OnConnectionChangeCallback(AddressOf OnConnectionChange), New Object() {NumConnections})
        End If
    End Sub

    Protected Sub OnConnectionChange(ByVal NumConnections As Integer)
        RaiseEvent ConnectionChange(NumConnections)
    End Sub

    ' Holds method parameters
    Protected Delegate Sub OnConnectionChangeCallback(ByVal NumConnections As Integer)


    '_______________IPAddresses___________________________________________
    ' Returns an array of valid IPAddresses on the machine
    '---------------------------------------------------------------------
    Public ReadOnly Property IPAddresses() As IPAddress()
        Get
            ' Get the IPAddress of the local machine
            Return Dns.GetHostEntry(My.Computer.Name).AddressList
        End Get
    End Property

    '_______________EchoDataToSender_______________________________________
    ' When this is TRUE, then the Sender receives a copy of every message
    ' they send.
    '  
    '---------------------------------------------------------------------
    Public Property EchoDataToSender() As Boolean
        Get
            Return _echoDataToSender
        End Get
        Set(ByVal Value As Boolean)
            _echoDataToSender = Value
        End Set
    End Property

    '_______________WelcomeMessage_________________________________________
    '   Once the connection is established, the client gets this message
    '---------------------------------------------------------------------
    Public Property WelcomeMessage() As String
        Get
            Return _welcomeMessage
        End Get
        Set(ByVal Value As String)
            _welcomeMessage = Value
        End Set
    End Property

    '_______________IPAddress_____________________________________________
    '   The IP address for this server.
    '---------------------------------------------------------------------
    Public Property IPAddress() As IPAddress
        Get
            ' Defaults lazily to the first address of the host entry. It stays Nothing if the host
            ' has none, which StartServer rejects.
            If _ipAddress Is Nothing Then
                Dim addresses As IPAddress() = IPAddresses

                If addresses.Length > 0 Then _ipAddress = addresses(0)
            End If

            Return _ipAddress
        End Get
        Set(ByVal Value As IPAddress)
            ' Raise exceptions if values not valid
            If Not (Value Is Nothing) Then

                ' Validate Value is in the list of Addresses 
                Dim found As Boolean = False

                For Each ipAdd As IPAddress In IPAddresses
                    ' Addresses are compared by their string form, not by reference.
                    If (ipAdd.ToString() = Value.ToString()) Then
                        found = True

                        Exit For
                    End If
                Next ipAdd


                If found Then
                    _ipAddress = Value
                Else
                    Throw New InvalidExpressionException("The IPAddress passed is not valid")
                End If
            Else
                Throw New NullReferenceException("Please specify an IPAddress")
            End If
        End Set
    End Property

    '_______________ListenPort__________________________________________
    '   The Port number on which to listen for new connections
    '------------------------------------------------------------------
    Public Property ListenPort() As Integer
        Get
            Return _listenPort
        End Get
        Set(ByVal Value As Integer)
            _listenPort = Value
        End Set
    End Property

    '_______________ReceiveBufferSize____________________________________
    '   Gets/sets the size of the receive buffer
    '------------------------------------------------------------------
    Public Property ReceiveBufferSize() As Integer
        Get
            Return _receiveBufferSize
        End Get
        Set(ByVal Value As Integer)
            _receiveBufferSize = Value
        End Set
    End Property

    '_______________MaxMessagesPerMinute_________________________________
    ' Set this to prevent a Client from flooding the Chat server.
    ' If set to 100, then only the first 100 chat messages per minute
    ' will be allowed through.
    '
    ' Each client of the Chat server gets their own count, so multiple
    ' clients will each be allowed to send up to 100 messages per minute
    '------------------------------------------------------------------
    Public Property MaxMessagesPerMinute() As Integer
        Get
            Return _maxMessagesPerMinute
        End Get
        Set(ByVal Value As Integer)
            _maxMessagesPerMinute = Value
        End Set
    End Property

    '_______________MaxConnections_______________________________________
    ' Maximum number of simultaneous client connections allowed
    '------------------------------------------------------------------
    Public Property MaxConnections() As Integer
        Get
            Return _maxConnections
        End Get
        Set(ByVal Value As Integer)
            _maxConnections = Value
        End Set
    End Property

    '_______________CurrentConnections___________________________________
    ' Current # of client connections to the Chat server
    '------------------------------------------------------------------
    Public ReadOnly Property CurrentConnections() As Integer
        Get
            SyncLock clients
                ' Read under the lock so the count matches a moment when no add or cleanup pass is
                ' in progress.
                Return clients.Count
            End SyncLock
        End Get
    End Property

    '_______________StartServer_________________________________________
    ' Starts the thread which listens for and accepts pending client
    ' connections.
    '
    ' THIS IS NON-Blocking
    '------------------------------------------------------------------
    Public Sub StartServer()
        ' Do nothing if both IPAddress and ListenPort are not set
        If IPAddress Is Nothing Or ListenPort < 1 Then
            ' Or evaluates both operands, so ListenPort is read even when IPAddress is Nothing.
            Throw New ApplicationException("Please set the IPAddress and Port properties before calling StartServer")
        End If

        ' Stop the Server if its currently running
        If (Not listener Is Nothing) Then
            ' StopServer clears stopFlag before returning, so the new queue thread below is not
            ' stopped by this call.
            StopServer()
        End If

        ' Start the listener up here, so that a port already in use throws to the caller
        Try
            listener = New TcpListener(IPAddress, ListenPort)
            listener.Start()
        Catch ex As Exception
            Throw ex
        End Try

        ' Initialize and start the listen thread
        listenThread = New Thread(AddressOf Me._listen)
        listenThread.Start()

        ' Initializes and starts the thread that sends/receives data
        ' to/from the clients
        '
        Dim queueThread As New Thread(AddressOf Me._processQueues)
        queueThread.Start()
    End Sub

    '_______________StopServer__________________________________________
    ' Stops the chat server from listenting for new connections. Also
    ' closes all current connections.
    '
    ' NON-BLOCKING
    '------------------------------------------------------------------
    Public Sub StopServer()
        ' Tell processQueues to abort
        SyncLock stopSyncObj
            stopFlag = True
        End SyncLock

        ' Stop listening for new clients
        If Not listener Is Nothing Then
            Try
                listener.Stop()
            Catch
            End Try
        End If


        ' Sleep for a 1/10th of a second to allow any other threads 
        ' to stop gracefully 
        Thread.Sleep(100)

        SyncLock clients
            Dim client As ClientContext
            For Each client In clients
                Try
                    ' Each client costs a 100 ms sleep while the lock is held. Closing 100 clients
                    ' takes about 10 seconds.
                    client.Socket.Shutdown(SocketShutdown.Both)
                    Thread.Sleep(100)
                    client.Socket.Close()
                Catch
                End Try
            Next client
        End SyncLock

        clients.Clear()

        listener = Nothing
        listenThread = Nothing

        ' Cleared so that the queue thread started by a following StartServer keeps running. The
        ' old queue thread exits only on a check that saw True before this point.
        stopFlag = False

        SafeOnConnectionChange(0)
    End Sub

    '_______________listen______________________________________________
    ' Runs on a separate thread, this method monitors for and accepts
    ' pending client connections and then adds them to the client 
    ' collection.
    '------------------------------------------------------------------
    Private Sub _listen()
        ' Encode the welcome message
        welcome = Encoding.ASCII.GetBytes(WelcomeMessage)

        Dim client As ClientContext
        Dim connections As Integer
        Try
            While True
                Dim clientSocket As Socket

                ' Blocks until a connection arrives. listener.Stop in StopServer makes this call
                ' throw, which ends the loop through the outer Catch.
                clientSocket = listener.AcceptSocket()

                If Not clientSocket Is Nothing Then
                    ' Initialize ClientCount
                    connections = -1

                    ' connections stays -1 when the client is rejected, so the event is raised
                    ' only for an accepted client, and after the lock is released.
                    SyncLock clients
                        If clients.Count < MaxConnections Then
                            client = New ClientContext(clientSocket)
                            ' Queued before the client is added to clients, so the welcome is the
                            ' first item in its queue, ahead of any broadcast. It is the same
                            ' array for every client, encoded as ASCII when the listen thread
                            ' started. Characters outside ASCII become "?", and a later
                            ' WelcomeMessage change applies only after a restart.
                            client.SendQueue.Enqueue(welcome)

                            clients.Add(client)
                            connections = clients.Count
                        Else
                            ' Close the socket immediately
                            Try
                                clientSocket.Shutdown(SocketShutdown.Both)
                                Thread.Sleep(100)
                                clientSocket.Close()
                            Catch
                            End Try
                        End If
                    End SyncLock

                    ' Notify listeners about new total # of connections
                    If (connections > -1) Then SafeOnConnectionChange(connections)
                End If
            End While
        Catch
            ' if the server is told to stop, this will catch the exception
        End Try
    End Sub

    '______________broadcast____________________________________________
    ' Broadcasts the message to all personas but sender.  If ECHO is TRUE 
    ' then it gets echo'd to sender
    '
    '------------------------------------------------------------------
    Private Sub _broadcast(ByVal buffer As [Byte](), ByVal sender As ClientContext, ByVal Echo As Boolean)
        ' The same array is queued to every receiver, and the queue thread locks that array before
        ' dequeuing it. Holding it here stops any client from sending it until every queue has its
        ' reference. Callers must already hold SyncLock clients, because clients is enumerated
        ' here without taking it.
        SyncLock buffer
            ' Send to everyone but the sender
            Dim client As ClientContext
            For Each client In clients
                If Not client Is sender Then
                    client.SendQueue.Enqueue(buffer)
                End If
            Next client


            If Echo Then
                sender.SendQueue.Enqueue(buffer)
            End If
        End SyncLock
    End Sub

    Private Sub _processQueues()
        ' This loop checks the client collection for 1) new SendQueue
        ' data and 2) new ReceiveQueue data. If a new SendQueue data is
        ' found, the data is sent to the appropriate clients. If new 
        ' ReceiveQueue data is found, the data is broadcast to all 
        ' clients
        '
        Dim buffer(ReceiveBufferSize - 1) As Byte

        ' Loop until stopFlag is true
        While True

            Dim numReceived As Integer
            SyncLock clients
                Dim client As ClientContext
                For Each client In clients
                    ' If client is no longer connected, mark it for removal
                    If client.IsConnected() = False Then
                        client.RemoveFlag = True

                        ' Don't want to proceed any further
                    Else
                        ' Process SendQueue for the current client if necessary
                        If client.SendQueue.Count > 0 Then
                            ' Locks the array that _broadcast also locks. Only one queued message
                            ' is sent per client on each pass.
                            SyncLock client.SendQueue.Peek()
                                ' NOTE: I don't dequeue the Sender until I actually send
                                '   the message.  For one thing, I need to know the size
                                '   of the message before I try to send it
                                Dim message As Byte() = client.SendQueue.Dequeue()

                                Try
                                    ' The message is already dequeued, so it is not retried if the
                                    ' send fails.
                                    client.Socket.Send(message, message.Length, SocketFlags.None)
                                Catch ex As SocketException
                                    ' This client went bad, mark it for removal
                                    client.RemoveFlag = True
                                End Try
                            End SyncLock
                        End If

                        ' If stopFlag set to TRUE by owning ChatServer, don't
                        ' bother processing any more data
                        ' This can double as a "Don't bother processing any more 
                        ' data" by the ChatServer by ReceiveQueue
                        '
                        SyncLock stopSyncObj
                            ' Leaving the Sub also releases both SyncLocks. StopServer sleeps 100
                            ' ms after setting the flag so that a check like this one can see it.
                            If stopFlag Then Exit Sub
                        End SyncLock

                        ' Poll also reports readable when the remote side has closed. Receive then
                        ' returns 0, which the numReceived > 0 test skips.
                        If (client.RemoveFlag = False) AndAlso Not client.Socket Is Nothing AndAlso _
                            client.Socket.Poll(10, SelectMode.SelectRead) Then
                            ' Check for data on each client.
                            Try
                                ' This statement will throw an exception when the remote
                                ' connection is closed
                                numReceived = client.Socket.Receive(buffer, buffer.Length, SocketFlags.None)

                                If numReceived > 0 Then
                                    ' Add some work to a broadcast queue.
                                    '
                                    ' If this is the first time sending data or its been longer
                                    ' than a minute since we last sent data, reset the
                                    ' TimeStamp and count this message as the first of the minute
                                    Dim AllowMsg As Boolean

                                    ' DateDiff with DateInterval.Minute counts clock-minute
                                    ' boundaries crossed, not 60 elapsed seconds. From 10:00:59 to
                                    ' 10:01:00 it returns 1. Because TimeStamp is also set after
                                    ' every allowed message, the count restarts only when a
                                    ' message arrives in a later clock minute than the last
                                    ' allowed one.
                                    If DateDiff(DateInterval.Minute, client.TimeStamp, Now()) >= 1 Then
                                        client.TimeStamp = Now
                                        client.NumMessagesSentAtLastTimeStamp = 1

                                        AllowMsg = True
                                    Else
                                        ' Increment the number of chat messages this client has sent
                                        If (client.NumMessagesSentAtLastTimeStamp < MaxMessagesPerMinute) Then
                                            client.NumMessagesSentAtLastTimeStamp += 1

                                            AllowMsg = True
                                        Else
                                            AllowMsg = False
                                        End If
                                    End If

                                    If AllowMsg Then
                                        ' The receive buffer is reused for every client, so the
                                        ' bytes must be copied out before the next Receive. For
                                        ' example, 5 bytes received gives New Byte(4), an array of
                                        ' length 5.
                                        Dim received As Byte() = New [Byte](numReceived - 1) {}
                                        Array.Copy(buffer, received, numReceived)

                                        _broadcast(received, client, EchoDataToSender)

                                        ' Stamp this client as active
                                        client.TimeStamp = Now
                                    End If
                                End If
                            Catch ex As SocketException
                                ' This client went bad, mark it for removal
                                client.RemoveFlag = True

                            End Try
                        End If

                        ' If stopFlag set to TRUE by owning ChatServer, don't
                        ' bother processing any more data
                        ' This can double as a "Don't bother processing any more 
                        ' data" by the ChatServer by ReceiveQueue
                        '
                        SyncLock stopSyncObj
                            If stopFlag Then Exit Sub
                        End SyncLock
                    End If

                    ' The sleep happens while the clients lock is held. With 100 clients, one pass
                    ' takes at least a second, and the accept thread waits for the lock during
                    ' that time.
                    Thread.Sleep(10)
                Next client
            End SyncLock

            ' Check the clients collection for clients that 
            ' need to be removed
            Dim connections As Integer = -1
            SyncLock clients
                Dim preCleanUp As Integer

                preCleanUp = clients.Count

                Dim dirty As Boolean
                Dim i As Integer
                ' Remove shifts later items down, and the For bound is evaluated only once. The
                ' scan therefore restarts from index 0 after each removal.
                Do
                    dirty = False

                    For i = 0 To clients.Count - 1
                        If CType(clients(i), ClientContext).RemoveFlag Then
                            CType(clients(i), ClientContext).Socket.Close()
                            clients.Remove(clients(i))

                            dirty = True

                            Exit For
                        End If
                    Next i
                Loop While dirty = True

                ' Raised only when the count changed, and after the lock is released: a handler
                ' run through the synchronizing object may itself wait for the clients lock.
                If clients.Count <> preCleanUp Then
                    connections = clients.Count
                End If
            End SyncLock
            If (connections > -1) Then SafeOnConnectionChange(connections)

            ' If stopFlag set to TRUE by owning ChatServer, don't
            ' bother processing any more data
            SyncLock stopSyncObj
                If stopFlag Then Exit While
            End SyncLock


            Thread.Sleep(10)
        End While
    End Sub
End Class
