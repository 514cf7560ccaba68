' What Silverlight's build generates from App.xaml.
Partial Public Class App
    Private _contentLoaded As Boolean

    Public Sub InitializeComponent()
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        System.Windows.Application.LoadComponent(Me, New System.Uri("/BallZitch;component/App.xaml", System.UriKind.Relative))
    End Sub
End Class
