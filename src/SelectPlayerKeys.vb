' Decodes a SelectPlayer message whose only payload is a four-byte player index after the type
' byte.
Imports System
Imports System.Runtime.InteropServices

Public Class SelectPlayerKeys : Implements INDCMessage
    Public PlayerIndex As Integer = 0
    Public Sub New(ByVal pIndex As Integer)
        PlayerIndex = pIndex
    End Sub
    Public Shared Function FromBytes(ByVal bytes() As Byte, _
                Optional ByVal start As Integer = 0)
        ' With start = 0, the index is read from bytes 1–4 through ReverseBytes, which gives the
        ' five-byte size that GetBytesCount reports.
        start += 1
        Return New SelectPlayerKeys(BitConverter.ToInt32(NDCProtocol.ByteManipulator.ReverseBytes(bytes, start, 4), 0))
    End Function
    Function GetBytesCount() As Integer Implements INDCMessage.GetBytesCount
        Return 5
    End Function

    Function GetMessageType() As MessageType Implements INDCMessage.GetMessageType
        Return MessageType.SelectPlayer
    End Function
End Class
