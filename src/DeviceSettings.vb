' Holds the mouse and scroll sensitivity values carried by a DeviceSettings message and decodes
' them from a received byte array. FromBytes skips the type byte, then reads a four-byte single
' and a four-byte integer, passing each slice through NDCProtocol.ByteManipulator.ReverseBytes
' before BitConverter decodes it.
Imports System

Public Class DeviceSettings
    Implements INDCMessage
    ''' <summary>
    ''' mouse movement sensitivity
    ''' </summary>
    ''' <remarks></remarks>
    Public MouseSensitivity As Single
    ''' <summary>
    ''' scroll wheel sensitivity
    ''' </summary>
    ''' <remarks></remarks>
    Public ScrollSensitivity As Integer
    Public Sub New(ByVal mouseSens As Single, _
                   ByVal scrollSens As Integer)
        MouseSensitivity = mouseSens
        ScrollSensitivity = scrollSens
    End Sub
    Public Shared Function FromBytes(ByVal bytes() As Byte, _
                                     Optional ByVal start As Integer = 0) As DeviceSettings
        ' The caller's start points at the type byte, as NDCMessage.FromBytes passes it, so with
        ' start = 0 the mouse value comes from bytes 1–4 and the scroll value from bytes 5–8.
        start += 1 'Skip message type byte
        Return New DeviceSettings( _
            BitConverter.ToSingle(NDCProtocol.ByteManipulator.ReverseBytes(bytes, start, 4), 0), _
            BitConverter.ToInt32(NDCProtocol.ByteManipulator.ReverseBytes(bytes, start + 4, 4), 0))
    End Function
    Public Shared Function GetDefaults()
        'touchpad sensitivity & scroll wheel sensitivity
        Return New DeviceSettings(1.7F, 75)
    End Function
#Region "INDCMessage"
    Public Function GetBytesCount() As Integer Implements INDCMessage.GetBytesCount
        ' One type byte plus two four-byte fields.
        Return 9
    End Function
    Public Function GetMessageType() As MessageType Implements INDCMessage.GetMessageType
        Return MessageType.DeviceSettings
    End Function
#End Region
End Class
