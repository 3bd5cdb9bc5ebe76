Imports System


''' <summary>
''' Joystick message
''' </summary>
''' <remarks></remarks>
Public Structure JoystickEvent
    Implements INDCMessage
    ''' <summary>
    ''' button press status
    ''' </summary>
    ''' <remarks></remarks>
    Public Down As Boolean
    ''' <summary>
    ''' meta button code
    ''' </summary>
    ''' <remarks></remarks>
    Public JoystickButton As JoystickButton
    Public Sub New(ByVal isDown As Boolean, _
                   ByVal buttonCode As JoystickButton)
        Down = isDown
        JoystickButton = buttonCode
    End Sub
    ''' <summary>
    ''' Reads a joystick event from a NDC protocol message
    ''' </summary>
    ''' <param name="bytes">the NDC message</param>
    ''' <returns>Depending on the message</returns>
    ''' <remarks></remarks>
    Public Shared Function FromBytes(ByVal bytes() As Byte, _
                                     Optional ByVal start As Integer = 0) As JoystickEvent
        ' Layout: type byte, press byte (any nonzero value means down), button code; 3 bytes
        ' in all. The code is cast without a range check, so unknown values pass through.
        start += 1
        Return New JoystickEvent(bytes(start), CType(bytes(start + 1), JoystickButton))
    End Function
#Region "INDCMessage"
    ''' <summary>
    ''' 1 type byte + press byte + button byte.
    ''' </summary>
    Public Function GetBytesCount() As Integer Implements INDCMessage.GetBytesCount
        Return 3
    End Function

    Public Function GetMessageType() As MessageType _
                Implements INDCMessage.GetMessageType
        Return MessageType.JoystickEvent
    End Function
#End Region

End Structure
