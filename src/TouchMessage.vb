Imports System
''' <summary>
''' each touch point on screen- ID & coordinates
''' </summary>
''' <remarks></remarks>
Public Class TouchPointer
    ''' <summary>
    ''' X and Y hold the current position and are public for updates. StartingX and StartingY
    ''' keep the first position unless reassigned.
    ''' </summary>
    Public X, Y, Counter, LastDeltaY As Integer 'extrapone to prevent cancels
    Private startX, startY, pointerID As Integer
    Public LastTouchTime As Single
    Public Property StartingX() As Integer
        Get
            Return startX
        End Get
        Set(ByVal value As Integer)
            startX = value
        End Set
    End Property
    Public Property StartingY() As Integer
        Get
            Return startY
        End Get
        Set(ByVal value As Integer)
            startY = value
        End Set
    End Property
    Public ReadOnly Property ID() As Integer
        Get
            Return pointerID
        End Get
    End Property
    ''' <summary>
    ''' The starting position is copied from the initial X and Y, and ID is fixed after
    ''' construction.
    ''' </summary>
    Public Sub New(ByVal touchX As Integer, _
          ByVal touchY As Integer, _
          ByVal touchTime As Single, _
          ByVal touchID As Integer)
        X = touchX
        Y = touchY
        LastTouchTime = touchTime
        startX = X
        startY = Y
        pointerID = touchID
    End Sub
End Class

''' <summary>
''' Multitouch event message
''' </summary>
''' <remarks></remarks>
Public Structure TouchEvent
    Implements INDCMessage
    ''' <summary>
    ''' Event action (Down, Up, Move, Down etc...)
    ''' </summary>
    ''' <remarks></remarks>
    Public PointerAction As PointerAction
    ''' <summary>
    ''' Touch Event ID (Multitouch)
    ''' </summary>
    ''' <remarks></remarks>
    Public ID As Integer
    ''' <summary>
    ''' current X & Y position
    ''' </summary>
    ''' <remarks></remarks>
    Public X, Y As Single
    ''' <summary>
    ''' Integer coordinates are stored into Single fields, so positions from FromBytes are
    ''' always whole numbers.
    ''' </summary>
    Public Sub New(ByVal eventAction As PointerAction, _
                   ByVal eventID As Integer, _
                   ByVal eventX As Integer, _
                   ByVal eventY As Integer)
        PointerAction = eventAction
        ID = eventID
        X = eventX
        Y = eventY
    End Sub
    ''' <summary>
    ''' Reads a touch event from  a NDC protocol message
    ''' </summary>
    ''' <param name="bytes">the NDC message</param>
    ''' <returns>Depending on point</returns>
    ''' <remarks></remarks>
    Public Shared Function FromBytes(ByVal bytes() As Byte, _
               Optional ByVal start As Integer = 0) As TouchEvent
        ' Layout: type byte, action byte, 4-byte pointer ID, then X and Y as 4-byte Singles,
        ' all through ReverseBytes; 14 bytes in all.
        start += 1
        Dim p As PointerAction = CType(bytes(start), PointerAction)
        Dim i As Integer = BitConverter.ToInt32(NDCProtocol.ByteManipulator.ReverseBytes(bytes, start + 1, 4), 0)
        ' Assigning the Single to an Integer rounds half to even: 12.5 becomes 12 and 13.5
        ' becomes 14. Values beyond Int32 range throw OverflowException.
        Dim posX As Integer = BitConverter.ToSingle(NDCProtocol.ByteManipulator.ReverseBytes(bytes, start + 5, 4), 0)
        Dim posY As Integer = BitConverter.ToSingle(NDCProtocol.ByteManipulator.ReverseBytes(bytes, start + 9, 4), 0)
        Return New TouchEvent(p, i, posX, posY)
    End Function
#Region "INDCMessage"
    ''' <summary>
    ''' 1 type + 1 action + 4 ID + 4 X + 4 Y.
    ''' </summary>
    Public Function GetBytesCount() As Integer Implements INDCMessage.GetBytesCount
        Return 14
    End Function
    Public Function GetMessageType() As MessageType _
                    Implements INDCMessage.GetMessageType
        Return MessageType.TouchEvent
    End Function
#End Region
End Structure
