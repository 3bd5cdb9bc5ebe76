''' <summary>
''' Copies a run of a byte array in order or reversed; reversing four bytes lets BitConverter on a
''' little-endian machine read them as a big-endian integer.
''' </summary>
Public Class ByteManipulator
    Public Shared Function GetBytes(ByVal bytes As Byte(), ByVal start As Integer, ByVal length As Integer) As Byte()
        Dim bData(length - 1) As Byte
        For i As Integer = start To start + length - 1
            bData(i - start) = bytes(i)
        Next
        Return bData
    End Function
    Public Shared Function ReverseBytes(ByVal bytes As Byte(), ByVal start As Integer, ByVal length As Integer) As Byte()
        Dim bData(length - 1) As Byte
        For i As Integer = start + length - 1 To start Step -1
            ' With start 2 and length 3, bytes 4, 3 and 2 fill positions 0, 1 and 2.
            bData(start + length - 1 - i) = bytes(i)
        Next
        Return bData
    End Function
End Class
