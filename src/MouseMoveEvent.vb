Imports System

''' <summary>
''' Mouse Relative Move Message
''' </summary>
''' <remarks></remarks>
Public Class MouseMoveEvent
    Implements INDCMessage
    ''' <summary>
    ''' How much pixels the mouse moved
    ''' </summary>
    ''' <remarks></remarks>
    Public X, Y As Integer
    Public Sub New(ByVal pointX As Integer, _
                   ByVal pointY As Integer)
        X = pointX
        Y = pointY
    End Sub
    ''' <summary>
    ''' Reads a mouse move event from a NDC protocol message
    ''' </summary>
    ''' <param name="bytes">the NDC message</param>
    ''' <returns>Mouse move event parameters</returns>
    ''' <remarks></remarks>
    Public Shared Function FromBytes(ByVal bytes() As Byte, _
                Optional ByVal start As Integer = 0)
        ' Layout: type byte, then X and Y deltas as 4-byte signed ints read through
        ' ReverseBytes; 9 bytes in all. Deltas may be negative.
        start += 1
        Dim moveX = BitConverter.ToInt32(NDCProtocol.ByteManipulator.ReverseBytes(bytes, start, 4), 0)
        ' Y starts 4 bytes after X.
        start += 4
        Dim moveY = BitConverter.ToInt32(NDCProtocol.ByteManipulator.ReverseBytes(bytes, start, 4), 0)
        Return New MouseMoveEvent(moveX, moveY)
    End Function
#Region "INDCMessage"
    ''' <summary>
    ''' 1 type byte + 4 + 4.
    ''' </summary>
    Public Function GetBytesCount() As Integer Implements INDCMessage.GetBytesCount
        Return 9
    End Function

    Public Function GetMessageType() As MessageType _
                    Implements INDCMessage.GetMessageType
        Return MessageType.MouseMoveEvent
    End Function
#End Region
End Class
