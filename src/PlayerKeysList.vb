''' <summary>
''' Outgoing selection list tagged PlayerKeysList; OutgoingSelectionList appends SelectedIndex after
''' the strings.
''' </summary>
Public Class PlayerKeysList : Inherits OutgoingSelectionList

    Public Sub New()
        MyBase.New()
    End Sub
    Public Overrides Function GetMessageType() As MessageType
        Return MessageType.PlayerKeysList
    End Function
End Class
