' Draws one frame of a sprite sheet onto the shared back buffer `globals.wbmpBackBuffer` at the
' sprite's position. `SetCell` and `FramesPerRow` must be set before `Draw`, which finds the
' frame's cell row by row.
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging


Public Class Sprite

    Protected mIndex As Long
    Public Property Index() As Long
        Get
            Return mIndex
        End Get
        Set(ByVal value As Long)
            ' Negative indexes are clamped to zero instead of rejected.
            If value < 0 Then value = 0
            mIndex = value
        End Set
    End Property
    Public Property x As Double
    Public Property y As Double
    Protected rectCell As Rect
    Protected mFrame As Long = 0
    Public Property FramesPerRow() As Long
    Public Property MaxFrames() As Long

    Public Sub New()
        mIndex = 0
    End Sub

    Public Sub SetCell(width As Double, height As Double)
        rectCell.Width = width
        rectCell.Height = height
    End Sub

    Public Sub Draw(ByRef wbmp As WriteableBitmap)

        ' Frames run left to right, then wrap to the next row; e.g. frame 5 with 4 per row and
        ' 32-wide cells gives X=32 and row 1.
        rectCell.X = (mFrame Mod FramesPerRow) * rectCell.Width
        rectCell.Y = (mFrame \ FramesPerRow) * rectCell.Height
        ' The parameter is the source sheet; pixels land on the global back buffer, alpha-blended.
        globals.wbmpBackBuffer.Blit(New Point(x, y), wbmp, rectCell, Colors.White, WriteableBitmapExtensions.BlendMode.Alpha)
    End Sub

End Class
