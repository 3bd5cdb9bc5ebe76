' Defines the NDC message contracts, the type codes and the dispatcher that decodes incoming
' messages. Every message reports its size and type through INDCMessage, and outgoing messages
' also build their own bytes through IOutgoingMessage. NDCMessage.FromBytes reads the byte at
' start as a MessageType and passes the whole array and the same start to the matching decoder,
' and each decoder skips that type byte itself.
Imports System
Imports System.Runtime.InteropServices

Public Interface INDCMessage
    Function GetBytesCount() As Integer
    Function GetMessageType() As MessageType
End Interface

Public Interface IOutgoingMessage
    Inherits INDCMessage
    Function GetBytes() As Byte()
End Interface

''' <summary>
''' NDC Messages Enumeration
''' </summary>
''' <remarks></remarks>
Public Enum MessageType As Byte
    ''' <summary>
    ''' TouchEvent is 1 and each following member counts up by one, so MouseMoveEvent is 16; these
    ''' are wire codes, so reordering members changes the protocol.
    ''' </summary>
    TouchEvent = 1
    MouseEvent
    WindowMessage
    DeviceSettings
    JoystickEvent
    MediaControl
    TrackBallEvent
    GameList
    LaunchGame
    GameMode
    SystemMode
    PlayerKeysList
    SelectPlayer
    WindowsList
    SelectWindow
    MouseMoveEvent
    ''' <summary>
    ''' DeviceInfo and Discovery are set outside the counted sequence.
    ''' </summary>
    DeviceInfo = 100
    Discovery = 255
End Enum


''' <summary>
''' NDC decoding
''' </summary>
''' <remarks></remarks>
Public Class NDCMessage
    Public Shared Function FromBytes(ByVal bytes() As Byte, _
        Optional ByVal start As Integer = 0) As INDCMessage
        ' Codes with no case here, including Discovery, GameMode and SystemMode, fall to Case Else
        ' and return Nothing, so callers must check for it.
        Select Case CType(bytes(start), MessageType)
            Case MessageType.DeviceSettings
                Return DeviceSettings.FromBytes(bytes, start)
            Case MessageType.DeviceInfo
                Return DeviceInfo.FromBytes(bytes, start)
            Case MessageType.JoystickEvent
                Return JoystickEvent.FromBytes(bytes, start)
            Case MessageType.MediaControl
                Return MediaControl.FromBytes(bytes, start)
            Case MessageType.MouseEvent
                Return MouseEvent.FromBytes(bytes, start)
            Case MessageType.TouchEvent
                Return TouchEvent.FromBytes(bytes, start)
            Case MessageType.WindowMessage
                Return WindowMessage.FromBytes(bytes, start)
            Case MessageType.TrackBallEvent
                Return TrackBallEvent.FromBytes(bytes, start)
            ' List requests are decoded without reading any payload; a new empty list object is
            ' returned.
            Case MessageType.GameList
                Return New GameList
            Case MessageType.LaunchGame
                Return LaunchGame.FromBytes(bytes, start)
            Case MessageType.PlayerKeysList
                Return New PlayerKeysList
            Case MessageType.SelectPlayer
                Return SelectPlayerKeys.FromBytes(bytes, start)
            Case MessageType.WindowsList
                Return New WindowsList
            Case MessageType.SelectWindow
                Return SelectWindow.FromBytes(bytes, start)
            Case MessageType.MouseMoveEvent
                Return MouseMoveEvent.FromBytes(bytes, start)
            Case Else
                Return Nothing
        End Select
    End Function
End Class
