Imports System
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>
''' meta button code
''' </summary>
''' <remarks></remarks>
Public Enum MediaControls As Byte
    ''' <summary>
    ''' Wire codes sent after the press byte.
    ''' </summary>
    MediaPrevious = 0
    MediaNext = 1
    MediaPlay = 2
End Enum

''' <summary>
''' Media Control message
''' </summary>
''' <remarks></remarks>
Public Structure MediaControl : Implements INDCMessage
    ''' <summary>
    ''' button press status
    ''' </summary>
    ''' <remarks></remarks>
    Public Down As Boolean
    ''' <summary>
    ''' meta button code
    ''' </summary>
    ''' <remarks></remarks>
    Public Control As MediaControls
    Public Sub New(ByVal isDown As Boolean, _
                   ByVal mediaControl As MediaControls)
        Down = isDown
        Control = mediaControl
    End Sub
    ''' <summary>
    ''' Reads a media control from a NDC protocol message
    ''' </summary>
    ''' <param name="bytes">the NDC message</param>
    ''' <returns>Depending on the message</returns>
    ''' <remarks></remarks>
    Public Shared Function FromBytes(ByVal bytes() As Byte, _
            Optional ByVal start As Integer = 0) As MediaControl
        ' Layout: type byte, press byte (nonzero means down), control code; 3 bytes in all.
        ' The code is cast without a range check.
        start += 1
        Return New MediaControl(bytes(start), CType(bytes(start + 1), MediaControls))
    End Function

    ''' <summary>
    ''' Maps each control to a Windows Forms media key; any code outside MediaControls yields
    ''' Keys.None.
    ''' </summary>
    Public Shared Function GetAssociatedControlKey(ByVal mControl As MediaControls) As Keys
        Select Case mControl
            Case MediaControls.MediaPrevious
                Return Keys.MediaPreviousTrack
            Case MediaControls.MediaNext
                Return Keys.MediaNextTrack
            Case MediaControls.MediaPlay
                Return Keys.MediaPlayPause
            Case Else
                Return Keys.None
        End Select
    End Function

#Region "INDCMessage"
    ''' <summary>
    ''' 1 type byte + press byte + control byte.
    ''' </summary>
    Public Function GetBytesCount() As Integer Implements INDCMessage.GetBytesCount
        Return 3
    End Function

    Public Function GetMessageType() As MessageType _
                Implements INDCMessage.GetMessageType
        Return MessageType.MediaControl
    End Function
#End Region

End Structure
