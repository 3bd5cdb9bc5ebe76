''' <summary>
''' Protocol code that ends each discovery datagram the host sends.
''' </summary>
Public Class Information
    Public Const Protocol_Code As Integer = 7
End Class
