Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
''' <summary>
''' Accepts TCP connections as NDCClient objects keyed by integer ID. It feeds UDP datagrams to the
''' client whose remote address sent them, can repeat a discovery datagram, and relays client events
''' as its own.
''' </summary>
Public Class NDCHost
    Private Server As TcpListener
    Private UDPListener As UdpClient
    Private Listening As Boolean
   Private TCPListenPort As Integer
   Private UDPListenPort As Integer
    Private Context As Threading.SynchronizationContext
    ''' <summary>
    ''' Synchronized map of ID to NDCClient, used by the accept thread, the UDP thread and the
    ''' context thread.
    ''' </summary>
    Private WithEvents Clients As Hashtable
    Public DiscoverTimer As Integer = 3000
    Public DiscoverAddress As IPAddress = IPAddress.Broadcast
    Private AllowDiscover As Boolean = False

    Public Sub New(ByVal TCPPort As Integer, ByVal UDPPort As Integer)
        ' Events are posted to the context current here, so the host should be built on the thread
        ' meant to handle them.
        Context = SynchronizationContext.Current
        Me.TCPListenPort = TCPPort
        Me.UDPListenPort = UDPPort
        Me.Server = New TcpListener(IPAddress.Any, Me.TCPListenPort)
        Me.Clients = Hashtable.Synchronized(New Hashtable)
        ' Bound now to the UDP port, which serves both for receiving and as the target port of
        ' discovery sends.
        Me.UDPListener = New UdpClient(Me.UDPListenPort)
    End Sub
    Public Property SendBufferSize() As Integer
        Get
            ' These socket options act on the listening socket, and each accepted client is given
            ' the same send and receive buffer sizes.
            Return Me.Server.Server.SendBufferSize
        End Get
        Set(ByVal value As Integer)
            Me.Server.Server.SendBufferSize = value
        End Set
    End Property

    Public Property ReceiveBufferSize() As Integer
        Get
            Return Me.Server.Server.ReceiveBufferSize
        End Get
        Set(ByVal value As Integer)
            Me.Server.Server.ReceiveBufferSize = value
        End Set
    End Property
    Public Property NoDelay() As Boolean
        Get
            ' Accepted clients get NoDelay set to True whatever this value is.
            Return Me.Server.Server.NoDelay
        End Get
        Set(ByVal value As Boolean)
            Me.Server.Server.NoDelay = value
        End Set
    End Property

    Public ReadOnly Property IsListening() As Boolean
        Get
            Return Me.Listening
        End Get
    End Property
    Public Property Discoverable As Boolean
        Get
            Return Me.AllowDiscover
        End Get
        Set(ByVal value As Boolean)
            ' Only a switch to True starts a sender thread; switching to False lets that thread
            ' end after its current sleep.
            If Me.AllowDiscover <> value Then
                Me.AllowDiscover = value
                If Me.AllowDiscover Then
                    Me.UDPListener.EnableBroadcast = True
                    Dim DiscoverThread As New System.Threading.Thread(AddressOf Me.Discover_Thread)
                    DiscoverThread.IsBackground = True
                    DiscoverThread.Start()
                End If
            End If
        End Set
    End Property

    Private Sub Discover_Thread()
        While Me.AllowDiscover
            ' Three 255 bytes then the protocol code, sent to DiscoverAddress every DiscoverTimer
            ' milliseconds, which by default is a broadcast every 3000.
            Dim Server_ID() As Byte = {255, 255, 255, NDCProtocol.Information.Protocol_Code}
            Me.UDPListener.Send(Server_ID, 4, New System.Net.IPEndPoint(Me.DiscoverAddress, Me.UDPListenPort))
            System.Threading.Thread.Sleep(Me.DiscoverTimer)

        End While
    End Sub

    Public Sub StartListening()
        ' The flag is set before the threads start so both loops run, and the accept thread starts
        ' the listener itself.
        Me.Listening = True
        Dim ServerThread As New Thread(AddressOf Me.ServerListenThread)
        ServerThread.Priority = ThreadPriority.Highest
        ServerThread.IsBackground = True
        ServerThread.Start()
        Dim UDPlistenThread As New Thread(AddressOf Me.UDPListenThread)
        UDPlistenThread.Priority = ThreadPriority.Highest
        UDPlistenThread.IsBackground = True
        UDPlistenThread.Start()

    End Sub

    Public Sub StopListening()
        Me.Listening = False
        ' Stopping the listener makes AcceptTcpClient throw, which ends the accept loop. Clients
        ' are walked over a copy because each one's Disconnected handler removes it from the map.
        Me.Server.Stop()
        For Each Client As NDCClient In New ArrayList(Me.Clients.Values)
            Client.Disconnect()
        Next
    End Sub

    Public ReadOnly Property ConnectedClients() As Hashtable
        Get
            Return Me.Clients
        End Get
    End Property

    Public Sub DisconnectClient(ByVal ID As Integer)
        ' The client leaves the map later, when its posted Disconnected event reaches
        ' Client_Disconnected.
        Me.Clients(ID).Disconnect()
    End Sub

    Public Sub Broadcast(ByVal bytes() As Byte)
        For Each Client As NDCClient In Me.Clients.Values
            ' A send that fails disconnects only that client.
            Client.SendBytes(bytes)
        Next
    End Sub

    Private Sub Client_MessageArrived(ByVal msg As INDCMessage, ByVal ID As Integer)
        RaiseEvent MessageArrived(msg, ID)
    End Sub

    Private Sub Client_Connected(ByVal ID As Integer)
        RaiseEvent ClientConnected(ID)
    End Sub

    Private Sub Client_Disconnected(ByVal ID As Integer)
        Dim NDCClient As NDCClient = Me.Clients(ID)
        ' Handlers are detached before Dispose so no further event from this client reaches the
        ' host; then it is removed and the event is raised.
        RemoveHandler NDCClient.MessageArrived, AddressOf Me.Client_MessageArrived
        RemoveHandler NDCClient.Connected, AddressOf Me.Client_Connected
        RemoveHandler NDCClient.Disconnected, AddressOf Me.Client_Disconnected
        NDCClient.Dispose()
        Me.Clients.Remove(ID)
        RaiseEvent ClientDisconnected(ID)
    End Sub

    Private Sub UDPListenThread()

        While Me.Listening
            Try
                Dim IP As New IPEndPoint(IPAddress.Any, Me.UDPListenPort)
                Dim Data() As Byte = Me.UDPListener.Receive(IP)
                ' Datagrams whose first byte is the Discovery type are ignored; any other is
                ' decoded by each client whose remote IP address matches the sender's.
                If Data(0) <> MessageType.Discovery Then
                    For Each Client As NDCClient In New ArrayList(Me.ConnectedClients.Values)
                        Dim ClientIP As String = Client.Client.Client.RemoteEndPoint.ToString
                        ' Drops the port, the text from the first colon on, so only the address
                        ' part is compared.
                        ClientIP = ClientIP.Remove(ClientIP.IndexOf(":"))
                        If ClientIP = IP.Address.ToString Then
                            Client.AnalyzeData(Data)
                        End If
                    Next
                End If

                Data = Nothing
                IP = Nothing
            Catch ex As Exception
                ' An empty or bad datagram, a socket error, or a phone disposed meanwhile ends
                ' only this datagram, not the thread.
            End Try
        End While
    End Sub

    Private Sub ServerListenThread()
        Me.Server.Start()
        Me.Context.Post(AddressOf RaiseStartedListening, Nothing)
        While Me.Listening
            Try
                Dim Client As TcpClient = Me.Server.AcceptTcpClient
                ' Picks an ID by starting at the count, walking down while taken, then up while
                ' taken: with 0, 1 and 3 in use it tries 3 and takes 2; with 0, 1 and 2 in use it
                ' takes 3.
                Dim ID As Integer = Me.Clients.Count
                While (Me.Clients.ContainsKey(ID) AndAlso ID > 0)
                    ID -= 1
                End While
                While (Me.Clients.ContainsKey(ID))
                    ID += 1
                End While
                ' The client starts reading inside its constructor, before it is added to the map
                ' and its handlers are attached.
                Dim NDCClient As New NDCClient(Client, ID, Me.Context)
                NDCClient.Client.SendBufferSize = Me.SendBufferSize
                NDCClient.Client.ReceiveBufferSize = Me.ReceiveBufferSize
                NDCClient.Client.NoDelay = True
                Me.Clients.Add(ID, NDCClient)
                AddHandler NDCClient.MessageArrived, AddressOf Me.Client_MessageArrived
                AddHandler NDCClient.Connected, AddressOf Me.Client_Connected
                AddHandler NDCClient.Disconnected, AddressOf Me.Client_Disconnected
            Catch ex As Exception
                Exit While
            End Try
        End While
        ' Any failure, including the one Stop causes, ends accepting and marks the host as not
        ' listening.
        Me.Listening = False
        Me.Context.Post(AddressOf RaiseStoppedListening, Nothing)
    End Sub


    Public Event ClientConnected(ByVal ID As Integer)
    Public Event ClientDisconnected(ByVal ID As Integer)
    Public Event MessageArrived(ByVal msg As INDCMessage, ByVal ID As Integer)
    Public Event StartedListening()
    Public Event StoppedListening()

    Private Sub RaiseClientConnected(ByVal ID As Integer)
        RaiseEvent ClientConnected(ID)
    End Sub


    Private Sub RaiseStartedListening()
        RaiseEvent StartedListening()
    End Sub

    Private Sub RaiseStoppedListening()
        RaiseEvent StoppedListening()
    End Sub


End Class
