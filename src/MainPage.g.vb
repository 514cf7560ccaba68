' What Silverlight's build generates from MainPage.xaml: a field for each x:Name.
Partial Public Class MainPage
    Friend WithEvents LayoutRoot As System.Windows.Controls.Grid
    Friend WithEvents imgBack As System.Windows.Controls.Image
    Friend WithEvents Label1 As System.Windows.Controls.Label
    Friend WithEvents meMusic As System.Windows.Controls.MediaElement

    Private _contentLoaded As Boolean

    Public Sub InitializeComponent()
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        System.Windows.Application.LoadComponent(Me, New System.Uri("/BallZitch;component/MainPage.xaml", System.UriKind.Relative))
        Me.LayoutRoot = CType(Me.FindName("LayoutRoot"), System.Windows.Controls.Grid)
        Me.imgBack = CType(Me.FindName("imgBack"), System.Windows.Controls.Image)
        Me.Label1 = CType(Me.FindName("Label1"), System.Windows.Controls.Label)
        Me.meMusic = CType(Me.FindName("meMusic"), System.Windows.Controls.MediaElement)
    End Sub
End Class
