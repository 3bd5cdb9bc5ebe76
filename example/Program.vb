''' <summary>
''' The caller's part: serves phones on the TCP and UDP ports given as arguments and prints what
''' they send, until standard input ends; then stops listening.
''' </summary>
Module Program
    ''' <summary>
    ''' WithEvents lets the Handles clauses below receive the host's events; the field must be set
    ''' before any of them can run.
    ''' </summary>
    Private WithEvents Host As NDCHost
    ''' <summary>
    ''' Set by the StoppedListening handler so that Main can wait for shutdown to finish before the
    ''' process ends.
    ''' </summary>
    Private ReadOnly Stopped As New ManualResetEvent(False)

    Sub Main(ByVal args As String())
        ' A plain SynchronizationContext is installed on the main thread before the host is
        ' created, as the host's caller is expected to do.
        SynchronizationContext.SetSynchronizationContext(New SynchronizationContext)
        ' The first argument is the TCP port and the second the UDP port; a missing or non-numeric
        ' argument throws before anything listens.
        Host = New NDCHost(CInt(args(0)), CInt(args(1)))
        Host.StartListening()
        ' Each line of input is read and thrown away; only end of input (ReadLine giving Nothing)
        ' leads on to stopping.
        While Console.ReadLine() IsNot Nothing
        End While
        Host.StopListening()
        ' Waits at most 5000 ms for StoppedListening; if it never comes, Main returns anyway.
        Stopped.WaitOne(5000)
    End Sub

    Private Sub Host_StartedListening() Handles Host.StartedListening
        Console.WriteLine("StartedListening")
    End Sub

    Private Sub Host_ClientConnected(ByVal ID As Integer) Handles Host.ClientConnected
        Console.WriteLine("ClientConnected {0}: {1}", ID, CType(Host.ConnectedClients(ID), NDCClient).Info.Model)
    End Sub

    Private Sub Host_MessageArrived(ByVal msg As INDCMessage, ByVal ID As Integer) Handles Host.MessageArrived
        ' Reflection reads only public fields, and each value goes through Describe, so a byte
        ' array prints as {97 98}.
        Dim fields = msg.GetType.GetFields.Select(Function(f) f.Name & "=" & Describe(f.GetValue(msg)))
        Console.WriteLine("MessageArrived {0} from {1}: {2}", msg.GetMessageType, ID, String.Join(", ", fields))
    End Sub

    Private Function Describe(ByVal value As Object) As String
        ' A String is itself IEnumerable of Char, so it is excluded here to print as text rather
        ' than as {a b}.
        If TypeOf value Is IEnumerable AndAlso Not TypeOf value Is String Then
            Return "{" & String.Join(" ", CType(value, IEnumerable).Cast(Of Object)) & "}"
        End If
        Return Convert.ToString(value)
    End Function

    Private Sub Host_ClientDisconnected(ByVal ID As Integer) Handles Host.ClientDisconnected
        Console.WriteLine("ClientDisconnected {0}", ID)
    End Sub

    Private Sub Host_StoppedListening() Handles Host.StoppedListening
        Console.WriteLine("StoppedListening")
        Stopped.Set()
    End Sub
End Module
