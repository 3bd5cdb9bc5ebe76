Imports System.Net.Sockets

''' <summary>
''' Serves one accepted TCP connection. A background thread reads it and hands the bytes to
''' AnalyzeData, which keeps device settings, device info and touch pointers and raises
''' MessageArrived on the calling thread. Connected and Disconnected are posted to the context given
''' at construction.
''' </summary>
Public Class NDCClient
    Implements IDisposable
    Public Client As TcpClient
    Private ID As Integer
    Private netStream As NetworkStream
    Private IsConnected As Boolean
    Private Context As Threading.SynchronizationContext
    Private DeviceInformation As DeviceInfo
    Private DeviceSettings As DeviceSettings
    ''' <summary>
    ''' Touch pointers keyed by pointer ID and locked during each update; GetTouchPointers hands out
    ''' this same table.
    ''' </summary>
    Private TouchPointers As New Hashtable
    Public JoystickMap As PlayerKeyDictionary
    Public PlayerID As Integer = 1
    Public Tag As Object

    Sub New(ByVal Connection As TcpClient, ByVal ClientID As Integer, ByVal MainContext As Threading.SynchronizationContext)
        Me.Client = Connection
        Me.ID = ClientID
        Me.netStream = Me.Client.GetStream
        Me.Context = MainContext
        Me.JoystickMap = PlayerKeyDictionary.GetDefaults
        Me.DeviceSettings = NDCProtocol.DeviceSettings.GetDefaults
        ' Reading starts as soon as the object is built, on a background thread that does not keep
        ' the process alive.
        Dim myThread As New Threading.Thread(AddressOf Main)
        myThread.Priority = Threading.ThreadPriority.Highest
        myThread.IsBackground = True
        myThread.Start()
    End Sub

    Public Event MessageArrived(ByVal msg As INDCMessage, ByVal ID As Integer)
    Public Event Connected(ByVal ID As Integer)
    Public Event Disconnected(ByVal ID As Integer)

    Private Sub Main()
        Me.IsConnected = True
        Dim Pending() As Byte = {}
        ' Runs until Disconnect clears the flag, the socket drops, a read returns zero because the
        ' remote side closed, or anything throws.
        While Me.IsConnected And Me.Client.Connected
            Try
                Dim Data(Me.Client.ReceiveBufferSize) As Byte
                If Me.netStream.CanRead Then
                    Dim numberOfBytesRead As Integer = Me.netStream.Read(Data, 0, Me.Client.ReceiveBufferSize)
                    If numberOfBytesRead = 0 Then
                        Exit While
                    End If
                    ' Only the bytes read count, behind those of a message that the last read cut off.
                    Data = Pending.Concat(Data.Take(numberOfBytesRead)).ToArray
                End If
                ' Bytes from AnalyzeData's returned index on are kept for the next pass: if a
                ' message in a 10-byte buffer is cut off at index 7, the last 3 bytes go in front
                ' of the next read.
                Pending = Data.Skip(Me.AnalyzeData(Data)).ToArray
                Data = Nothing
            Catch ex As Exception
                Exit While
            End Try
        End While
        Me.IsConnected = False
        Me.Client.Close()
       ' Disconnected is posted rather than raised, so the host removes and disposes this client
       ' on the context thread.
       Me.Context.Post(AddressOf RaiseDisconnected, Nothing)
    End Sub

    ''' <summary>
    ''' Decodes the messages in Data and returns how many bytes they take; a message cut off by
    ''' the end of Data starts at the returned index.
    ''' </summary>
    Public Function AnalyzeData(ByVal Data() As Byte) As Integer
        ' Tries to decode at every offset, and moves on one byte wherever no message decodes.
        For i As Integer = 0 To Data.Length - 1
            Dim Msg As INDCMessage
            Try
                Msg = NDCMessage.FromBytes(Data, i)
            Catch ex As IndexOutOfRangeException
                ' A message running past the end of Data throws here, so i marks where the
                ' leftover bytes begin.
                Return i
            End Try
            If Msg IsNot Nothing Then
                Dim raiseEvent_ As Boolean = True
                Select Case Msg.GetMessageType
                    Case MessageType.DeviceSettings
                        Me.DeviceSettings = Msg
                        raiseEvent_ = False
                    Case MessageType.DeviceInfo
                        DeviceInformation = Msg
                        raiseEvent_ = False
                        ' Connected is raised only once the device info message arrives, not when
                        ' the socket is accepted.
                        Me.Context.Post(AddressOf RaiseClientConnected, Nothing)
                    Case MessageType.TouchEvent
                        Dim Touch As TouchEvent = CType(Msg, TouchEvent)
                        SyncLock Me.TouchPointers
                            ' A Down records a pointer only for an unseen ID, with its position
                            ' and tick count, and an Up drops it. Other actions leave the table
                            ' unchanged, and the event is raised in every case.
                            If Touch.PointerAction = PointerAction.Down Then
                                If Me.TouchPointers.ContainsKey(Touch.ID) = False Then
                                    Me.TouchPointers.Add(Touch.ID, New TouchPointer(CInt(Touch.X), CInt(Touch.Y), My.Computer.Clock.TickCount, Touch.ID))
                                End If
                            ElseIf Touch.PointerAction = PointerAction.Up Then
                                If Me.TouchPointers.ContainsKey(Touch.ID) Then
                                    Me.TouchPointers.Remove(Touch.ID)
                                End If
                            End If
                        End SyncLock
                        Touch = Nothing
                End Select
                If raiseEvent_ Then
                    RaiseEvent MessageArrived(Msg, Me.ID)
                End If
                ' Skips the rest of this message; subtracting one makes up for the For loop's own
                ' step.
                i += Msg.GetBytesCount - 1
                raiseEvent_ = False
            End If
            Msg = Nothing
        Next
        Return Data.Length
    End Function

    Private isDisposed As Boolean
    Public ReadOnly Property Disposed
        Get
            Return Me.isDisposed
        End Get

    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Only the first call acts, and Disposing is not consulted. It closes the socket and stream
    ''' and clears every field, so later reads see Nothing or zero.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal Disposing As Boolean)
        If Not Me.Disposed Then
            Me.Client.Close()
            Me.netStream.Close()
            Me.Client = Nothing
            Me.ID = Nothing
            Me.netStream = Nothing
            Me.IsConnected = Nothing
            Me.Context = Nothing
            Me.DeviceInformation = Nothing
            Me.DeviceSettings = Nothing
            Me.TouchPointers = Nothing
            Me.JoystickMap = Nothing
            Me.PlayerID = Nothing
            Me.Tag = Nothing
            Me.isDisposed = True
        End If
    End Sub


    Public ReadOnly Property Info() As DeviceInfo
        Get
            Return Me.DeviceInformation
        End Get
    End Property

    Public ReadOnly Property Settings() As DeviceSettings
        Get
            Return Me.DeviceSettings
        End Get
    End Property

    Public Function GetTouchPointers() As Hashtable
        Return Me.TouchPointers
    End Function

    Public Sub Disconnect()
        ' Ends the reading loop, which then closes the socket again and posts Disconnected.
        Me.IsConnected = False
        Me.Client.Close()
    End Sub

    Public Sub SendBytes(ByVal bytes() As Byte)
        ' A failed write disconnects the client instead of throwing to the caller.
        Try
            Me.netStream.Write(bytes, 0, bytes.Length)
        Catch ex As Exception
            Me.Disconnect()
        End Try
    End Sub

    Public Function GetID() As Integer
        Return Me.ID
    End Function


    Private Sub RaiseClientConnected()
        RaiseEvent Connected(Me.ID)
    End Sub

    Private Sub RaiseMessageArrived(ByVal msg As INDCMessage)
        RaiseEvent MessageArrived(msg, Me.ID)
    End Sub

    Private Sub RaiseDisconnected()
        RaiseEvent Disconnected(Me.ID)
    End Sub

End Class
