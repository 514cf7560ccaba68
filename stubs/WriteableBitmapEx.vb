' Stand-in for the WriteableBitmapEx library: Blit and DrawLine, drawing into WriteableBitmap pixels.
Imports System.Runtime.CompilerServices

Namespace System.Windows.Media.Imaging
    Public Module WriteableBitmapExtensions
        Public Enum BlendMode
            Alpha
        End Enum

        ''' <summary>
        ''' Copies sourceRect of source to destPosition, tinted by color (White leaves it as it is) and
        ''' laid over what is there by its alpha. What falls outside either bitmap is left out.
        ''' </summary>
        <Extension()>
        Public Sub Blit(ByVal bmp As WriteableBitmap, ByVal destPosition As Point, ByVal source As WriteableBitmap, ByVal sourceRect As Rect, ByVal color As Color, ByVal blendMode As BlendMode)
            Dim tint() As Integer = {color.B, color.G, color.R, 255}
            Dim dx = CInt(destPosition.X - sourceRect.X)
            Dim dy = CInt(destPosition.Y - sourceRect.Y)
            For sy = Math.Max(CInt(sourceRect.Y), 0) To Math.Min(CInt(sourceRect.Y + sourceRect.Height), source.PixelHeight) - 1
                For sx = Math.Max(CInt(sourceRect.X), 0) To Math.Min(CInt(sourceRect.X + sourceRect.Width), source.PixelWidth) - 1
                    Dim x = sx + dx
                    Dim y = sy + dy
                    If x >= 0 AndAlso y >= 0 AndAlso x < bmp.PixelWidth AndAlso y < bmp.PixelHeight Then
                        Dim s = source.Pixels(sy * source.PixelWidth + sx)
                        Dim d = bmp.Pixels(y * bmp.PixelWidth + x)
                        Dim a = ((s >> 24) And 255) * color.A \ 255
                        Dim p = 0
                        For c = 0 To 3
                            Dim sc = (((s >> (8 * c)) And 255) * tint(c) \ 255) * color.A \ 255
                            p = p Or ((sc + ((d >> (8 * c)) And 255) * (255 - a) \ 255) << (8 * c))
                        Next
                        bmp.Pixels(y * bmp.PixelWidth + x) = p
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' Sets each pixel on the line from (x1, y1) to (x2, y2) that lies inside the bitmap.
        ''' </summary>
        <Extension()>
        Public Sub DrawLine(ByVal bmp As WriteableBitmap, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal color As Color)
            Dim argb = (CInt(color.A) << 24) Or (CInt(color.R) << 16) Or (CInt(color.G) << 8) Or color.B
            Dim steps = Math.Max(Math.Max(Math.Abs(x2 - x1), Math.Abs(y2 - y1)), 1)
            For i = 0 To steps
                Dim x = x1 + CInt((x2 - x1) * i / steps)
                Dim y = y1 + CInt((y2 - y1) * i / steps)
                If x >= 0 AndAlso y >= 0 AndAlso x < bmp.PixelWidth AndAlso y < bmp.PixelHeight Then bmp.Pixels(y * bmp.PixelWidth + x) = argb
            Next
        End Sub
    End Module
End Namespace
