Imports System.Drawing
Imports System.Text
Public Class DeviceInfo
   Implements INDCMessage
   Public Model As String
   Public RAMSize As Integer
   Public DisplaySize As Size
   Public Server_Code As Integer
   Public Client_Code As Integer
   Public Protocol_Code As Integer
   Private BytesCount As Integer
   Public Sub New(ByVal deviceModel As String, ByVal deviceServerCode As Integer, ByVal deviceClientCode As Integer, ByVal deviceProtocolCode As Integer, ByVal deviceRAM As Integer, ByVal deviceDisplay As Size, ByVal bytesLength As Integer)
      Me.Model = deviceModel
      Me.Server_Code = deviceServerCode
      Me.Client_Code = deviceClientCode
      Me.Protocol_Code = deviceProtocolCode
      Me.RAMSize = deviceRAM
      Me.DisplaySize = deviceDisplay
      Me.BytesCount = bytesLength + 1
   End Sub

   Public Shared Function FromBytes(ByVal bytes() As Byte, Optional ByVal start As Integer = 0) As DeviceInfo
      ' Fields begin one byte past the given start, and the constructor adds that byte back to the
      ' length it records.
      start += 1
      ' The layout is a four-byte model length, the ASCII model, then server, client, protocol,
      ' RAM, width and height as big-endian four-byte integers, so at least 28 bytes must follow
      ' even when the model is empty.
      If start < 0 OrElse bytes.Length - start < 28 Then
         Return Nothing
      End If
      Dim NumOfModelBytes As Integer = BitConverter.ToInt32(ByteManipulator.ReverseBytes(bytes, start, 4), 0)
      ' Makes sure the model and all six integers fit: for a 40-byte array and start 0, 39 bytes
      ' follow, so the model may be at most 11 bytes.
      If NumOfModelBytes < 0 OrElse NumOfModelBytes > bytes.Length - start - 28 Then
         Return Nothing
      End If
      Dim Model As String = Encoding.ASCII.GetString(bytes, start + 4, NumOfModelBytes)
      Dim Server_Code As Integer = BitConverter.ToInt32(ByteManipulator.ReverseBytes(bytes, start + 4 + NumOfModelBytes, 4), 0)
      Dim Client_Code As Integer = BitConverter.ToInt32(ByteManipulator.ReverseBytes(bytes, start + 8 + NumOfModelBytes, 4), 0)
      Dim Protocol_Code As Integer = BitConverter.ToInt32(ByteManipulator.ReverseBytes(bytes, start + 12 + NumOfModelBytes, 4), 0)
      Dim RAM As Integer = BitConverter.ToInt32(ByteManipulator.ReverseBytes(bytes, start + 16 + NumOfModelBytes, 4), 0)
      ' Width is read first, then height.
      Dim DisplaySize As New Size(BitConverter.ToInt32(ByteManipulator.ReverseBytes(bytes, start + 20 + NumOfModelBytes, 4), 0), BitConverter.ToInt32(ByteManipulator.ReverseBytes(bytes, start + 24 + NumOfModelBytes, 4), 0))
      ' Passes the field length, so with a 5-byte model the message counts 28 + 5 + 1 = 34 bytes.
      Return New DeviceInfo(Model, Server_Code, Client_Code, Protocol_Code, RAM, DisplaySize, 28 + NumOfModelBytes)
   End Function

   Public Function GetBytesCount() As Integer Implements INDCMessage.GetBytesCount
      Return Me.BytesCount
   End Function

   Public Function GetMessageType() As MessageType Implements INDCMessage.GetMessageType
      Return MessageType.DeviceInfo
   End Function
End Class
