Imports System

''' <summary>
''' TrackBall message
''' </summary>
''' <remarks></remarks>
Public Structure TrackBallEvent
    Implements INDCMessage
    ''' <summary>
    ''' Event action (Down, Up, Move, Down etc...)
    ''' </summary>
    ''' <remarks></remarks>
    Public PointerAction As PointerAction
    ''' <summary>
    ''' Relative X & Y
    ''' </summary>
    ''' <remarks></remarks>
    Public X, Y As Integer
    Public Sub New(ByVal eventAction As PointerAction, _
                   ByVal eventX As Integer, _
                   ByVal eventY As Integer)
        PointerAction = eventAction
        X = eventX
        Y = eventY
    End Sub
#Region "ReadFromBytes"
    ''' <summary>
    ''' Reads a trackball event from a NDC protocol message
    ''' </summary>
    ''' <param name="bytes">the NDC message</param>
    ''' <returns>Touch event parameters</returns>
    ''' <remarks></remarks>
    Public Shared Function FromBytes(ByVal bytes() As Byte, _
              Optional ByVal start As Integer = 0) As TrackBallEvent
        ' Layout: type byte, action byte, then relative X and Y as 4-byte ints through
        ' ReverseBytes at action + 1 and action + 5; 10 bytes in all.
        start += 1
        ' Cast without a range check; bytes above 3 pass through as undefined PointerAction
        ' values.
        Dim p As PointerAction = CType(bytes(start), PointerAction)
        Dim posX As Integer = BitConverter.ToInt32(NDCProtocol.ByteManipulator.ReverseBytes(bytes, start + 1, 4), 0)
        Dim posY As Integer = BitConverter.ToInt32(NDCProtocol.ByteManipulator.ReverseBytes(bytes, start + 5, 4), 0)
        Return New TrackBallEvent(p, posX, posY)
    End Function
#End Region
#Region "INDCMessage"
    ''' <summary>
    ''' 1 type + 1 action + 4 + 4.
    ''' </summary>
    Public Function GetBytesCount() As Integer Implements INDCMessage.GetBytesCount
        Return 10
    End Function

    Public Function GetMessageType() As MessageType _
            Implements INDCMessage.GetMessageType
        Return MessageType.TrackBallEvent
    End Function
#End Region
End Structure
