''' <summary>
''' The jobs of NDCHost and NDCClient, with a phone on 127.0.0.1. Each test has its own ports.
''' </summary>
Public Class HostTests

    <Fact>
    Public Sub ServesAPhoneWithItsInfoAndSettings()
        ' Each test has its own port pair, so no two hosts bind the same ports.
        Using h As New HostHarness(42110, 42111)
            Dim phone = h.ConnectPhone()
            Dim client As NDCClient = h.Host.ConnectedClients(phone.ID)
            Dim info As DeviceInfo = client.Info
            ' The expected text is Model, Server_Code, Client_Code, Protocol_Code, RAMSize, width
            ' and height, as sent by ConnectPhone.
            Assert.Equal("Nexus 1 2 7 512 480 800", String.Join(" ", info.Model, info.Server_Code, info.Client_Code,
                info.Protocol_Code, info.RAMSize, info.DisplaySize.Width, info.DisplaySize.Height))
            ' DeviceSettings raises no event: the MouseEvent behind it is the next to arrive.
            HostHarness.Send(phone.Phone, MessageType.DeviceSettings, 2.5F, 40, MessageType.MouseEvent, CByte(MouseButtons.LeftDown))
            ' 2.5 and 40 are the mouse and scroll sensitivity; they are checked only after the
            ' MouseEvent behind them has arrived, because both were sent in the same write.
            Assert.Equal(MouseButtons.LeftDown, h.NextMessage(Of MouseEvent)(phone.ID).MouseMessage)
            Assert.Equal(2.5F, client.Settings.MouseSensitivity)
            Assert.Equal(40, client.Settings.ScrollSensitivity)
        End Using
    End Sub

    <Fact>
    Public Sub DecodesEveryInputMessageInOrder()
        Using h As New HostHarness(42120, 42121)
            Dim phone = h.ConnectPhone()
            Dim client As NDCClient = h.Host.ConnectedClients(phone.ID)
            ' One write: the WindowMessage in the middle must not swallow the JoystickEvent behind it.
            HostHarness.Send(phone.Phone, MessageType.TouchEvent, PointerAction.Down, 3, 10.0F, 20.0F,
                             MessageType.WindowMessage, WindowsMessages.CloseWindow, 2, "ab",
                             MessageType.JoystickEvent, CByte(1), JoystickButton.Up)
            ' Messages must come out in the order they were written, and NextMessage fails if a
            ' different type arrives first.
            Dim touch = h.NextMessage(Of TouchEvent)(phone.ID)
            Assert.Equal("Down 3 10 20", String.Join(" ", touch.PointerAction, touch.ID, touch.X, touch.Y))
            ' A Down for pointer 3 adds it to the client's touch pointers, and the Up sent later
            ' removes it.
            Assert.True(client.GetTouchPointers.ContainsKey(3))
            Dim window = h.NextMessage(Of WindowMessage)(phone.ID)
            Assert.Equal(WindowsMessages.CloseWindow, window.Message)
            ' "ab" is sent after its length 2 and arrives as its ASCII bytes 97 and 98.
            Assert.Equal(New Byte() {97, 98}, window.Argument)
            Dim joystick = h.NextMessage(Of JoystickEvent)(phone.ID)
            Assert.True(joystick.Down)
            Assert.Equal(JoystickButton.Up, joystick.JoystickButton)
            ' A message cut by the end of a read is decoded whole when its rest arrives.
            Dim cut As Byte() = HostHarness.Encode(MessageType.TouchEvent, PointerAction.Move, 3, 12.0F, 22.0F)
            ' The first 5 bytes are the type byte, the PointerAction byte and three of the four
            ' bytes of pointer ID 3, so the ID itself is split across the two writes.
            phone.Phone.GetStream.Write(cut, 0, 5)
            ' The pause lets the host read the first part on its own before the rest is sent.
            Thread.Sleep(200)
            phone.Phone.GetStream.Write(cut, 5, cut.Length - 5)
            touch = h.NextMessage(Of TouchEvent)(phone.ID)
            Assert.Equal("Move 3 12 22", String.Join(" ", touch.PointerAction, touch.ID, touch.X, touch.Y))
            ' With start and count both 2, the result is the last two bytes, 3 and 4.
            Assert.Equal(New Byte() {3, 4}, ByteManipulator.GetBytes(New Byte() {1, 2, 3, 4}, 2, 2))

            ' A single write mixes fixed-length bodies with a variable WindowMessage; each message
            ' must still come out as its own event, in order.
            HostHarness.Send(phone.Phone, MessageType.MouseMoveEvent, -5, 7,
                             MessageType.TrackBallEvent, PointerAction.Move, 1, -2,
                             MessageType.MediaControl, CByte(0), MediaControls.MediaNext,
                             MessageType.WindowMessage, WindowsMessages.MinimizeWindow, 0,
                             MessageType.LaunchGame, 6, MessageType.SelectPlayer, 2, MessageType.SelectWindow, 4,
                             MessageType.TouchEvent, PointerAction.Up, 3, 11.0F, 21.0F)
            Dim move = h.NextMessage(Of MouseMoveEvent)(phone.ID)
            Assert.Equal("-5 7", String.Join(" ", move.X, move.Y))
            Dim ball = h.NextMessage(Of TrackBallEvent)(phone.ID)
            Assert.Equal("Move 1 -2", String.Join(" ", ball.PointerAction, ball.X, ball.Y))
            Dim media = h.NextMessage(Of MediaControl)(phone.ID)
            ' CByte(0) decodes as Down being False.
            Assert.Equal("False MediaNext", String.Join(" ", media.Down, media.Control))
            window = h.NextMessage(Of WindowMessage)(phone.ID)
            Assert.Equal(WindowsMessages.MinimizeWindow, window.Message)
            ' An argument length of 0 gives an empty Argument array.
            Assert.Empty(window.Argument)
            Assert.Equal(6, h.NextMessage(Of LaunchGame)(phone.ID).GameIndex)
            Assert.Equal(2, h.NextMessage(Of SelectPlayerKeys)(phone.ID).PlayerIndex)
            Assert.Equal(4, h.NextMessage(Of SelectWindow)(phone.ID).WindowIndex)
            Assert.Equal(PointerAction.Up, h.NextMessage(Of TouchEvent)(phone.ID).PointerAction)
            ' The Up at the end of the batch has removed pointer 3.
            Assert.False(client.GetTouchPointers.ContainsKey(3))

            ' A list request is sent alone: its decoded list counts more bytes than its type byte.
            HostHarness.Send(phone.Phone, MessageType.GameList)
            ' Only the type of the returned list is checked; its contents are not.
            h.NextMessage(Of GameList)(phone.ID)
            HostHarness.Send(phone.Phone, MessageType.PlayerKeysList)
            h.NextMessage(Of PlayerKeysList)(phone.ID)
            HostHarness.Send(phone.Phone, MessageType.WindowsList)
            h.NextMessage(Of WindowsList)(phone.ID)
        End Using
    End Sub

    <Fact>
    Public Sub DecodesUdpInputFromAConnectedPhoneAndIgnoresDiscovery()
        Using h As New HostHarness(42130, 42131), udp As New UdpClient
            Dim phone = h.ConnectPhone()
            ' Were it not ignored, the discovery datagram would decode as a MouseEvent after its first
            ' byte. An empty datagram must not end the UDP thread.
            For Each datagram In {New Byte() {}, HostHarness.Encode(MessageType.Discovery, MessageType.MouseEvent, CByte(MouseButtons.LeftDown)),
                                  HostHarness.Encode(MessageType.MouseMoveEvent, 4, -4)}
                ' Every datagram goes to the host's UDP port, 42131, but only the third one may
                ' raise an event.
                udp.Send(datagram, datagram.Length, "127.0.0.1", 42131)
            Next
            ' The UDP MouseMoveEvent is reported with the ID of the phone connected over TCP.
            Dim move = h.NextMessage(Of MouseMoveEvent)(phone.ID)
            Assert.Equal("4 -4", String.Join(" ", move.X, move.Y))
        End Using
    End Sub

    <Fact>
    Public Sub SendsListsAndModesToPhones()
        Using h As New HostHarness(42140, 42141)
            Dim phone = h.ConnectPhone()
            Dim games As New GameList
            games.List.Add("ab")
            Dim players As New PlayerKeysList With {.SelectedIndex = 1}
            players.List.Add("p1")
            Dim windows As New WindowsList With {.SelectedIndex = 2}
            windows.List.Add("w")
            ' GameList is sent to this one client; the remaining messages go through Broadcast,
            ' which here reaches the same single phone.
            CType(h.Host.ConnectedClients(phone.ID), NDCClient).SendBytes(games.GetBytes)
            For Each message As IOutgoingMessage In New IOutgoingMessage() {players, windows, New GameMode, New SystemMode}
                h.Host.Broadcast(message.GetBytes)
            Next
            ' Type byte, body length, then each string's length and UTF-8 bytes, in machine byte
            ' order; the selection lists add SelectedIndex.
            Dim expected As Byte() = {8, 6, 0, 0, 0, 2, 0, 0, 0, 97, 98,
                                      12, 6, 0, 0, 0, 2, 0, 0, 0, 112, 49, 1, 0, 0, 0,
                                      14, 5, 0, 0, 0, 1, 0, 0, 0, 119, 2, 0, 0, 0,
                                      10, 11}
            ' The body length counts only the strings. For players, 4 length bytes plus "p1" make
            ' 6, and the four bytes of SelectedIndex follow outside that count. GameMode and
            ' SystemMode are a single byte each.
            Assert.Equal(expected, HostHarness.Receive(phone.Phone, expected.Length))
        End Using
    End Sub

    <Fact>
    Public Sub DiscoverySendsTheProtocolCodeUntilTurnedOff()
        Using h As New HostHarness(42150, 42151), listener As New UdpClient
            ' The host's own socket binds the UDP port with SO_REUSEADDR, so this one can bind
            ' 127.0.0.1 there and gets what is sent to that address.
            listener.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            listener.Client.Bind(New IPEndPoint(IPAddress.Loopback, 42151))
            listener.Client.ReceiveTimeout = HostHarness.Timeout
            h.Host.DiscoverAddress = IPAddress.Loopback
            h.Host.DiscoverTimer = 100
            h.Host.Discoverable = True
            Dim from As IPEndPoint = Nothing
            For Each time In {1, 2}
                ' Receiving two packets shows that discovery repeats; each packet is three 255
                ' bytes followed by the protocol code.
                Assert.Equal(New Byte() {255, 255, 255, Information.Protocol_Code}, listener.Receive(from))
            Next
            h.Host.Discoverable = False
            ' Clears out packets that were queued before Discoverable was turned off.
            While listener.Available > 0
                listener.Receive(from)
            End While
            listener.Client.ReceiveTimeout = 5 * h.Host.DiscoverTimer
            ' With no packet within five periods (500 ms), Receive times out with a
            ' SocketException.
            Assert.Throws(Of SocketException)(Function() listener.Receive(from))
        End Using
    End Sub

    <Fact>
    Public Sub DisconnectsWhenThePhoneClosesOnDisconnectClientAndOnStop()
        Using h As New HostHarness(42160, 42161)
            ' Each ConnectPhone waits for its own ClientConnected, so the three IDs belong to the
            ' three phones in this order.
            Dim closing = h.ConnectPhone(), dropped = h.ConnectPhone(), staying = h.ConnectPhone()
            ' Closing from the phone's side must be noticed by the host.
            closing.Phone.Close()
            h.ExpectDisconnected(closing.ID)
            h.Host.DisconnectClient(dropped.ID)
            h.ExpectDisconnected(dropped.ID)
            h.Host.StopListening()
            ' StopListening also raises ClientDisconnected for the phone that is still connected.
            h.ExpectDisconnected(staying.ID)
            Assert.True(h.Stopped.Wait(HostHarness.Timeout), "StoppedListening")
        End Using
    End Sub

    <Fact>
    Public Sub RejectsMalformedMessages()
        ' A DeviceInfo shorter than its fixed part decodes to Nothing.
        Assert.Null(NDCMessage.FromBytes(HostHarness.Encode(MessageType.DeviceInfo, 0, 1, 2)))
        ' A WindowMessage whose argument passes the buffer throws, and its phone is disconnected.
        Dim window As Byte() = HostHarness.Encode(MessageType.WindowMessage, WindowsMessages.Run, Integer.MaxValue)
        ' Integer.MaxValue as the argument length runs past the buffer, so decoding the message
        ' alone throws.
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() NDCMessage.FromBytes(window))
        Using h As New HostHarness(42170, 42171)
            Dim phone = h.ConnectPhone()
            ' The same bytes over TCP must cost only this phone its connection, not stop the host.
            phone.Phone.GetStream.Write(window, 0, window.Length)
            h.ExpectDisconnected(phone.ID)
        End Using
    End Sub
End Class
