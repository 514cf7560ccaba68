' Stand-in for Silverlight's System.Windows.Media and its Imaging: colours and bitmaps, whose
' pixels are ARGB integers premultiplied by alpha, row by row.

Namespace System.Windows.Media
    ''' <summary>
    ''' A bitmap's Pixels array is sized and filled when the bitmap is made: SetSource decodes the
    ''' stream through System.Drawing, and a WriteableBitmap starts blank or copies another bitmap's
    ''' pixels.
    ''' </summary>
    Public Structure Color
        Public A, R, G, B As Byte
    End Structure

    Public Class Colors
        Public Shared ReadOnly Property White As New Color With {.A = 255, .R = 255, .G = 255, .B = 255}
        Public Shared ReadOnly Property Black As New Color With {.A = 255}
    End Class

    Public MustInherit Class ImageSource
    End Class
End Namespace

Namespace System.Windows.Media.Imaging
    Public Enum BitmapCreateOptions
        None
    End Enum

    Public MustInherit Class BitmapSource
        Inherits ImageSource
        Public Property PixelWidth As Integer
        Public Property PixelHeight As Integer
        Public Property Pixels As Integer()
    End Class

    Public Class BitmapImage
        Inherits BitmapSource
        Public Property CreateOptions As BitmapCreateOptions

        ''' <summary>
        ''' Decodes the image (PNG) at once.
        ''' </summary>
        Public Sub SetSource(ByVal streamSource As IO.Stream)
            Using bmp As New Drawing.Bitmap(streamSource)
                PixelWidth = bmp.Width
                PixelHeight = bmp.Height
                Pixels = New Integer(PixelWidth * PixelHeight - 1) {}
                Dim data = bmp.LockBits(New Drawing.Rectangle(0, 0, PixelWidth, PixelHeight), Drawing.Imaging.ImageLockMode.ReadOnly, Drawing.Imaging.PixelFormat.Format32bppPArgb)
                Runtime.InteropServices.Marshal.Copy(data.Scan0, Pixels, 0, Pixels.Length)
                bmp.UnlockBits(data)
            End Using
        End Sub
    End Class

    Public Class WriteableBitmap
        Inherits BitmapSource

        Public Sub New(ByVal pixelWidth As Integer, ByVal pixelHeight As Integer)
            Me.PixelWidth = pixelWidth
            Me.PixelHeight = pixelHeight
            Pixels = New Integer(pixelWidth * pixelHeight - 1) {}
        End Sub

        Public Sub New(ByVal source As BitmapSource)
            Me.New(source.PixelWidth, source.PixelHeight)
            source.Pixels.CopyTo(Pixels, 0)
        End Sub
    End Class
End Namespace
