Imports System.Windows
Imports System.Windows.Input

''' <summary>
''' Follows an element's KeyDown and KeyUp: IsKeyPressed is True while that key is held.
''' </summary>
Public Class KeyHandler
    Dim KeysDown As New HashSet(Of Key)

    Public Sub New(ByVal element As FrameworkElement)
        AddHandler element.KeyDown, Sub(sender, e) KeysDown.Add(e.Key)
        AddHandler element.KeyUp, Sub(sender, e) KeysDown.Remove(e.Key)
    End Sub

    Public Function IsKeyPressed(ByVal k As Key) As Boolean
        Return KeysDown.Contains(k)
    End Function
End Class
