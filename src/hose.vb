' Poses the hose sprite for a cannon position: the frame equals the position, and positions 6 to 9
' get their own y offset while all others use 11.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Ink
Imports System.Windows.Media.Animation
Public Class hose
    Inherits Sprite


    Sub move(ByVal CannonPos As Long)
        mFrame = CannonPos
        Select Case mFrame
            Case 6
                y = 20
            Case 7
                y = 54
            Case 8
                y = 72
            Case 9
                y = 88
            Case Else
                y = 11
        End Select
    End Sub
End Class
