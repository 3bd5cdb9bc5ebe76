Imports System
Imports System.Collections.Generic
Imports System.Text
Imports System.Runtime.InteropServices

''' <summary>
''' String list to be send to the client
''' </summary>
''' <remarks></remarks>
Public MustInherit Class OutgoingList : Implements IOutgoingMessage
    Public List As List(Of String)
    Public MustOverride Function GetMessageType() As MessageType Implements INDCMessage.GetMessageType
    Public Sub New(ByVal _List As List(Of String))
        List = _List
    End Sub
    Public Sub New()
        List = New List(Of String)
    End Sub
    ''' <summary>
    ''' Layout: type byte, Int32 body length, then for each string an Int32 byte length and its
    ''' UTF-8 bytes. These ints use BitConverter's machine byte order, not ReverseBytes.
    ''' </summary>
    Public Overridable Function GetBytes() As Byte() Implements IOutgoingMessage.GetBytes
        Dim bytes As New List(Of Byte) 'holds the bytes array
        bytes.Add(GetMessageType())
        For Each element In List
            ' Length is the UTF-8 byte count, so non-ASCII text is longer than its character
            ' count.
            Dim tempBytes = Encoding.UTF8.GetBytes(element) 'specific element line
            bytes.AddRange(BitConverter.GetBytes(tempBytes.Length)) 'add length of the line
            bytes.AddRange(tempBytes) 'add string bytes
        Next
        ' Body length excludes the type byte and the length field itself. For one string "ab":
        ' 1 + 4 + 2 = 7 bytes, value 6, 11 bytes sent.
        bytes.InsertRange(1, BitConverter.GetBytes(bytes.Count - 1)) 'add message length at index 1
        Return bytes.ToArray
    End Function

    Public Function GetBytesCount() As Integer Implements IOutgoingMessage.GetBytesCount
        Return GetBytes.Length
    End Function
End Class

''' <summary>
''' Message with the addition of a selected index
''' </summary>
''' <remarks></remarks>
Public MustInherit Class OutgoingSelectionList : Inherits OutgoingList
    Public SelectedIndex As Integer = 0
    Protected Sub New() 'to deter instanciation
    End Sub
    ''' <summary>
    ''' SelectedIndex goes after the body and is not counted in the length at index 1.
    ''' </summary>
    Public Overrides Function GetBytes() As Byte()
        Dim bytes As New List(Of Byte)(MyBase.GetBytes)
        'add currently running game index
        bytes.AddRange(BitConverter.GetBytes(SelectedIndex))
        Return bytes.ToArray
    End Function
End Class
