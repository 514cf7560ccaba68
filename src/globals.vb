' Shares the running score and the 640 by 480 bitmap that BmpFont and board blit into.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Ink
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging

Module globals
    Public score As Long
    Public wbmpBackBuffer As WriteableBitmap = New WriteableBitmap(640, 480)
End Module
