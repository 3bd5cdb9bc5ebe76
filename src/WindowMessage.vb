' Decodes a window command message made of a command byte, a four-byte argument length and then
' that many argument bytes. FromBytes checks the declared length against the bytes left in the
' array before copying. GetBytesCount rebuilds the total size from the argument size.
Imports System
Imports System.Runtime.InteropServices

''' <summary>
''' Members have no explicit values and count up from 0, so their order is the command byte value.
''' </summary>
Public Enum WindowsMessages As Byte
    TypeKeyboard
    CloseWindow
    MaxRestoreWindow
    MinimizeWindow
    GoToDesktop
    Run
    MyComputer
    Documents
    Website
    Magnify
    Utilities
    MonitorOff
End Enum
''' <summary>
''' Window message
''' </summary>
''' <remarks></remarks>
Public Structure WindowMessage
    Implements INDCMessage
    Public Message As WindowsMessages
    Public Argument As Byte()
    Public Sub New(ByVal msg As Integer, _
                   ByVal arg As Byte())
        Message = CType(msg, WindowsMessages)
        Argument = arg
    End Sub
#Region "FromBytes"
    Public Shared Function FromBytes(ByVal bytes() As Byte, _
                Optional ByVal start As Integer = 0) As WindowMessage
        start += 1
        ' The length follows the command byte; with start = 0 the command is byte 1, the length is
        ' bytes 2–5 and the argument starts at byte 6.
        Dim argLen = BitConverter.ToInt32(NDCProtocol.ByteManipulator.ReverseBytes(bytes, start + 1, 4), 0)
        ' Rejects a declared length larger than the bytes remaining after the header, before any
        ' array is allocated.
        If argLen > bytes.Length - (start + 1 + 4) Then
            Throw New ArgumentOutOfRangeException("bytes", "Argument length exceeds the message size.")
        End If

        ' An argLen of 0 declares arg(-1), an empty array, so Argument is set even when no
        ' argument bytes exist.
        Dim arg(argLen - 1) As Byte
        If argLen > 0 Then
            Array.ConstrainedCopy(bytes, start + 1 + 4, arg, 0, argLen)
        End If
        Return New WindowMessage(bytes(start), arg)
    End Function
#End Region
#Region "INDCMessage"
    Public Function GetBytesCount() As Integer Implements INDCMessage.GetBytesCount
        ' 6 counts the type byte, the command byte and the four length bytes.
        Return 6 + Argument.Length
    End Function

    Public Function GetMessageType() As MessageType _
            Implements INDCMessage.GetMessageType
        Return MessageType.WindowMessage
    End Function
#End Region
End Structure
