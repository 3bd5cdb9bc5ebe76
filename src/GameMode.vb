''' <summary>
''' Outgoing message with no payload: GetBytes returns only the GameMode type code, one byte, which
''' matches the count GetBytesCount reports.
''' </summary>
Public Class GameMode : Implements IOutgoingMessage
    Function GetBytesCount() As Integer Implements INDCMessage.GetBytesCount
        Return 1
    End Function
    Function GetMessageType() As MessageType Implements INDCMessage.GetMessageType
        Return MessageType.GameMode
    End Function

    Public Function GetBytes() As Byte() Implements IOutgoingMessage.GetBytes
        Return New MessageType() {MessageType.GameMode}
    End Function
End Class
