' Draws text from a bitmap font sheet onto the shared back buffer and measures it. Glyphs sit in a
' grid of w by h cells, FramesPerRow to a row, and the per-character widths set through SetPitch
' decide how far each next character advances.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Public Class BmpFont
#Region "vars"
    Protected mIndex As Long

    Public Property Index As Long
        Get
            Return mIndex
        End Get
        Set(ByVal value As Long)
            If value < 0 Then value = 0
            mIndex = value
        End Set
    End Property


    Public Property x As Double
    Public Property y As Double
    Public Property w As Double
    Public Property h As Double
    Public Property FramesPerRow As Long
    Public Property exists As Boolean
    ''' <summary>
    ''' One advance width per printable ASCII character from space to tilde, indexed by character
    ''' code minus 32.
    ''' </summary>
    Protected pitch(94) As Long
#End Region
#Region "methods"
    Public Sub SetPitch(ByRef p() As Long)
        For i As Long = 0 To 94
            pitch(i) = p(i)
        Next
    End Sub
    Public Sub DrawText(ByRef wbmp As System.Windows.Media.Imaging.WriteableBitmap, _
                        ByVal sText As String)

        Dim l As Integer
        Dim lastglyph As Integer
        Dim charpos As Integer
        Dim glyph As Integer
        Dim pos As System.Windows.Point
        Dim rct As Rect
        If sText = "" Then

            'Displays
        ElseIf exists Then
            For charpos = 1 To Len(sText)
                ' Each character starts pitch+1 pixels after the one before it. Its sheet cell is
                ' at column glyph Mod FramesPerRow and row glyph \ FramesPerRow. For example, 'A'
                ' is glyph 33, so with 16 frames per row it reads column 1, row 2.
                glyph = AscW(Mid$(sText, charpos, 1)) - 32
                If charpos = 1 Then
                    l = CInt(x)
                Else
                    l = l + pitch(lastglyph) + 1
                End If
                lastglyph = glyph
                pos = New System.Windows.Point(l, y)
                rct = New Rect((glyph Mod FramesPerRow) * w, (glyph \ FramesPerRow) * h + 1, w, h)
                wbmpBackBuffer.Blit(pos, wbmp, rct, Colors.White, WriteableBitmapExtensions.BlendMode.Alpha)
            Next
        End If

    End Sub

    Public Function GetStringWidth(ByVal sText As String) As Long

        Dim charpos As Integer
        Dim glyph As Integer

        Dim sum As Integer = 0
        ' Adds pitch+1 for every character, so "AB" measures pitch(33)+pitch(34)+2.
        For charpos = 1 To Len(sText)
            glyph = AscW(Mid$(sText, charpos, 1)) - 32
            If charpos = 1 Then
                sum = pitch(glyph) + 1
            Else
                sum = sum + pitch(glyph) + 1
            End If
        Next
        Return sum
    End Function

#End Region
End Class
