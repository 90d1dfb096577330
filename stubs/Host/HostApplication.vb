' Stand-in for the host planning program's application object, which cannot be had here: it is
' visible unless the host program was started with --hidden, and its message window is
' standard output.
Public Class HostApplication

    Public Property Visible As Boolean = True

    Public Sub Msg(ByVal text As String)
        Console.WriteLine(text)
    End Sub

End Class
