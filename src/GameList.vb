''' <summary>
''' Outgoing string list tagged GameList; the bytes come from OutgoingList.GetBytes.
''' </summary>
Public Class GameList : Inherits OutgoingList
    Public Sub New()
        MyBase.New()
    End Sub
    Public Overrides Function GetMessageType() As MessageType
        Return MessageType.GameList
    End Function
End Class
