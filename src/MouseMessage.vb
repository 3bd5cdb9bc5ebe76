Imports System

''' <summary>
''' Flag values. A MouseEvent reads a single byte, so Absolute (&amp;H8000) and Wheel
''' (&amp;H800) can never arrive through it.
''' </summary>
Public Enum MouseButtons As Integer
    LeftDown = &H2
    LeftUp = &H4
    RightDown = &H8
    RightUp = &H10
    MiddleDown = &H20
    MiddleUp = &H40
    Absolute = &H8000
    Wheel = &H800
End Enum

''' <summary>
''' Mouse Message
''' </summary>
''' <remarks></remarks>
Public Structure MouseEvent
    Implements INDCMessage
    ''' <summary>
    ''' Message type (Down, Up, Move, Down etc...)
    ''' </summary>
    ''' <remarks></remarks>
    Public MouseMessage As MouseButtons
    Public Sub New(ByVal mouseMsg As MouseButtons)
        MouseMessage = mouseMsg
    End Sub
    ''' <summary>
    ''' Reads a mouse event from a NDC protocol message
    ''' </summary>
    ''' <param name="bytes">the NDC message</param>
    ''' <returns>Mouse event parameters</returns>
    ''' <remarks></remarks>
    Public Shared Function FromBytes(ByVal bytes() As Byte, _
                Optional ByVal start As Integer = 0) As MouseEvent
        ' Layout: type byte then one flags byte, 2 bytes in all. The byte is cast without a
        ' range check.
        start += 1
        Return New MouseEvent(CType(bytes(start), MouseButtons))
    End Function
#Region "INDCMessage"
    Public Function GetBytesCount() As Integer Implements INDCMessage.GetBytesCount
        Return 2
    End Function

    Public Function GetMessageType() As MessageType _
                    Implements INDCMessage.GetMessageType
        Return MessageType.MouseEvent
    End Function
#End Region
End Structure
