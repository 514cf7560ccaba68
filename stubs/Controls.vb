' Stand-in for Silverlight's controls and input types: only what the game and its .xaml use.

Namespace System.Windows.Controls
    Public Class UserControl
        Inherits FrameworkElement
    End Class

    Public Class Grid
        Inherits FrameworkElement
    End Class

    Public Class Label
        Inherits FrameworkElement
    End Class

    Public Class Image
        Inherits FrameworkElement
        Public Property Source As Media.ImageSource
    End Class

    ''' <summary>
    ''' There is no sound device here: a track is opened to learn its length, and Position runs with
    ''' the Launcher's clock while it plays.
    ''' </summary>
    Public Class MediaElement
        Inherits FrameworkElement
        Private mSource As Uri
        Private mNaturalDuration As Duration
        Private mPosition As TimeSpan
        Private playStart As TimeSpan
        Private playing As Boolean
        Public Property AutoPlay As Boolean = True
        Public Event MediaOpened(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Public ReadOnly Property NaturalDuration As Duration
            Get
                Return mNaturalDuration
            End Get
        End Property

        ''' <summary>
        ''' Opens a WAV file of the app's package; MediaOpened follows once the caller returns.
        ''' </summary>
        Public Property Source As Uri
            Get
                Return mSource
            End Get
            Set(ByVal value As Uri)
                mSource = value
                [Stop]()
                ' Bytes 28 to 31 of the header hold the bytes per second; the samples follow its 44 bytes.
                Dim s = Application.GetResourceStream(value).Stream
                s.Position = 28
                mNaturalDuration = New Duration(TimeSpan.FromSeconds((s.Length - 44) / New IO.BinaryReader(s).ReadInt32()))
                Deployment.Current.Dispatcher.Queue.Enqueue(
                    Sub()
                        If AutoPlay Then Play()
                        RaiseEvent MediaOpened(Me, New RoutedEventArgs)
                    End Sub)
            End Set
        End Property

        Public Property Position As TimeSpan
            Get
                Return If(playing, mPosition + Launcher.Now - playStart, mPosition)
            End Get
            Set(ByVal value As TimeSpan)
                mPosition = value
                playStart = Launcher.Now
            End Set
        End Property

        Public Sub Play()
            If playing Then Return
            playStart = Launcher.Now
            playing = True
        End Sub

        Public Sub [Stop]()
            playing = False
            mPosition = TimeSpan.Zero
        End Sub
    End Class
End Namespace

Namespace System.Windows.Input
    Public Enum Key
        Space
        Left
        Right
        L
        M
    End Enum

    Public Class KeyEventArgs
        Inherits RoutedEventArgs
        Public Property Key As Key
    End Class

    Public Class MouseButtonEventArgs
        Inherits RoutedEventArgs
    End Class
End Namespace
