''' <summary>
''' Joins an NDCHost as its caller does (a SynchronizationContext set first), collects its
''' events, and plays the phone from 127.0.0.1 with numbers big-endian as the decoders read them.
''' </summary>
Friend Class HostHarness
    Implements IDisposable
    ''' <summary>
    ''' Milliseconds for every wait in the harness: startup, taking events, polling and socket
    ''' reads.
    ''' </summary>
    Public Const Timeout As Integer = 5000
    Public WithEvents Host As NDCHost
    Public ReadOnly Connected As New BlockingCollection(Of Integer)
    Public ReadOnly Disconnected As New BlockingCollection(Of Integer)
    ''' <summary>
    ''' The event handlers fill these collections and tests drain them through NextOf, so a test
    ''' blocks until the event it expects arrives.
    ''' </summary>
    Public ReadOnly Messages As New BlockingCollection(Of Tuple(Of INDCMessage, Integer))
    Public ReadOnly Stopped As New ManualResetEventSlim
    Private ReadOnly Started As New ManualResetEventSlim
    Private ReadOnly TCPPort As Integer
    ''' <summary>
    ''' Holds every phone that ConnectPhone opens, so that Dispose can close them all.
    ''' </summary>
    Private ReadOnly Phones As New List(Of TcpClient)

    Public Sub New(ByVal tcpPort As Integer, ByVal udpPort As Integer)
        SynchronizationContext.SetSynchronizationContext(New SynchronizationContext)
        Me.TCPPort = tcpPort
        Host = New NDCHost(tcpPort, udpPort)
        Host.StartListening()
        ' Construction fails the test if StartedListening is not raised within Timeout.
        Assert.True(Started.Wait(Timeout), "StartedListening")
    End Sub

    ''' <summary>
    ''' Encodes Strings as ASCII, Integers and Singles as 4 bytes big-endian, anything else as one byte.
    ''' </summary>
    Public Shared Function Encode(ByVal ParamArray parts As Object()) As Byte()
        Dim result As New List(Of Byte)
        For Each part In parts
            If TypeOf part Is String Then
                result.AddRange(Text.Encoding.ASCII.GetBytes(part))
            ElseIf TypeOf part Is Integer OrElse TypeOf part Is Single Then
                ' BitConverter gives machine byte order, and reversing it gives big-endian on a
                ' little-endian machine: 512 comes out as 00 00 02 00.
                Dim number As Byte() = BitConverter.GetBytes(part)
                Array.Reverse(number)
                result.AddRange(number)
            Else
                ' Enums and Bytes take this path as one byte each; a value above 255 makes CByte
                ' throw OverflowException.
                result.Add(CByte(part))
            End If
        Next
        Return result.ToArray
    End Function

    ''' <summary>
    ''' Connects a phone, sends its DeviceInfo and returns it with the ID that ClientConnected gives.
    ''' </summary>
    Public Function ConnectPhone() As (Phone As TcpClient, ID As Integer)
        ' The count is taken before connecting, so the wait below sees exactly this phone's accept
        ' even when others are already connected.
        Dim accepted As Integer = Host.ConnectedClients.Count
        Dim phone As New TcpClient("127.0.0.1", TCPPort)
        Phones.Add(phone)
        WaitUntil(Function() Host.ConnectedClients.Count > accepted, "the host accepts the phone")
        ' The 5 is the length of "Nexus"; the numbers after it become the Server_Code,
        ' Client_Code, Protocol_Code, RAMSize and display width and height that the first test
        ' reads back.
        Send(phone, MessageType.DeviceInfo, 5, "Nexus", 1, 2, Information.Protocol_Code, 512, 480, 800)
        ' The ID is taken from the next ClientConnected event, so two ConnectPhone calls must not
        ' run at the same time.
        Return (phone, NextOf(Connected))
    End Function

    Public Shared Sub Send(ByVal phone As TcpClient, ByVal ParamArray parts As Object())
        Dim data As Byte() = Encode(parts)
        phone.GetStream.Write(data, 0, data.Length)
    End Sub

    Public Shared Function Receive(ByVal phone As TcpClient, ByVal count As Integer) As Byte()
        ' The buffer is exactly count bytes; the loop is needed because a single stream Read may
        ' return fewer.
        Dim data(count - 1) As Byte, read As Integer = 0
        ' If nothing arrives, a read throws after Timeout instead of hanging the test.
        phone.ReceiveTimeout = Timeout
        While read < count
            Dim n As Integer = phone.GetStream.Read(data, read, count - read)
            ' A read of 0 means the host closed the connection before count bytes arrived.
            Assert.NotEqual(0, n)
            read += n
        End While
        Return data
    End Function

    Public Shared Function NextOf(Of T)(ByVal events As BlockingCollection(Of T)) As T
        Dim value As T = Nothing
        ' On timeout TryTake leaves value as its default and the assertion fails.
        Assert.True(events.TryTake(value, Timeout), "an event within the timeout")
        Return value
    End Function

    ''' <summary>
    ''' Takes the next MessageArrived, checks the phone it came from, and returns it as a T.
    ''' </summary>
    Public Function NextMessage(Of T)(ByVal phoneID As Integer) As T
        Dim arrived = NextOf(Messages)
        Assert.Equal(phoneID, arrived.Item2)
        ' IsType needs the exact type and returns the message already cast to T.
        Return Assert.IsType(Of T)(arrived.Item1)
    End Function

    Public Sub ExpectDisconnected(ByVal phoneID As Integer)
        Assert.Equal(phoneID, NextOf(Disconnected))
        ' By the time ClientDisconnected is taken, the client must already be gone from
        ' ConnectedClients.
        Assert.False(Host.ConnectedClients.ContainsKey(phoneID))
    End Sub

    Public Shared Sub WaitUntil(ByVal condition As Func(Of Boolean), ByVal what As String)
        Dim watch As Stopwatch = Stopwatch.StartNew
        While Not condition()
            ' The condition is polled every 10 ms; the test fails with the given description once
            ' Timeout has passed.
            Assert.True(watch.ElapsedMilliseconds < Timeout, what)
            Thread.Sleep(10)
        End While
    End Sub

    Private Sub Host_StartedListening() Handles Host.StartedListening
        Started.Set()
    End Sub

    Private Sub Host_StoppedListening() Handles Host.StoppedListening
        Stopped.Set()
    End Sub

    Private Sub Host_ClientConnected(ByVal ID As Integer) Handles Host.ClientConnected
        Connected.Add(ID)
    End Sub

    Private Sub Host_ClientDisconnected(ByVal ID As Integer) Handles Host.ClientDisconnected
        Disconnected.Add(ID)
    End Sub

    Private Sub Host_MessageArrived(ByVal msg As INDCMessage, ByVal ID As Integer) Handles Host.MessageArrived
        Messages.Add(Tuple.Create(msg, ID))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops only a host that is still listening, so tests that already called StopListening do
        ' not stop it twice.
        If Host.IsListening Then Host.StopListening()
        For Each phone In Phones
            phone.Close()
        Next
    End Sub
End Class
