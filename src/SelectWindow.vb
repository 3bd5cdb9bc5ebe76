' Decodes a SelectWindow message whose payload is a four-byte window index after the type byte.
Imports System
Imports System.Runtime.InteropServices

Public Class SelectWindow : Implements INDCMessage
    Public WindowIndex As Integer = 0
    Public Sub New(ByVal wIndex As Integer)
        WindowIndex = wIndex
    End Sub
    Public Shared Function FromBytes(ByVal bytes() As Byte, _
                Optional ByVal start As Integer = 0)
        ' The type byte is skipped, so the index occupies bytes start+1 to start+4, five bytes in
        ' total as reported below.
        start += 1
        Return New SelectWindow(BitConverter.ToInt32(NDCProtocol.ByteManipulator.ReverseBytes(bytes, start, 4), 0))
    End Function
    Function GetBytesCount() As Integer Implements INDCMessage.GetBytesCount
        Return 5
    End Function

    Function GetMessageType() As MessageType Implements INDCMessage.GetMessageType
        Return MessageType.SelectWindow
    End Function
End Class
