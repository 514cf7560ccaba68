' Stand-in for the Silverlight runtime (System.Windows and the namespaces below it that hold no
' controls or drawing): only the types and members the game uses. Launcher plays the plug-in.
Imports System.Xml.Linq

Namespace System.Windows
    Public Class Application
        Public Shared Property Current As Application
        Public Property RootVisual As FrameworkElement
        Public Event Startup(ByVal sender As Object, ByVal e As StartupEventArgs)
        Public Event [Exit](ByVal sender As Object, ByVal e As EventArgs)
        Public Event UnhandledException(ByVal sender As Object, ByVal e As ApplicationUnhandledExceptionEventArgs)

        Public Sub New()
            Current = Me
        End Sub

        Friend Sub RaiseStartup()
            RaiseEvent Startup(Me, New StartupEventArgs)
        End Sub

        Friend Sub RaiseExit()
            RaiseEvent Exit(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Hands ex to UnhandledException; True when a handler marked it Handled.
        ''' </summary>
        Friend Function Route(ByVal ex As Exception) As Boolean
            Dim e As New ApplicationUnhandledExceptionEventArgs With {.ExceptionObject = ex}
            RaiseEvent UnhandledException(Me, e)
            Return e.Handled
        End Function

        ''' <summary>
        ''' The app's package is the folder of files shipped beside its assembly; Nothing for a file
        ''' that is not there.
        ''' </summary>
        Public Shared Function GetResourceStream(ByVal uriResource As Uri) As Resources.StreamResourceInfo
            Dim path = IO.Path.Combine(IO.Path.GetDirectoryName(New Uri(Current.GetType().Assembly.CodeBase).LocalPath), uriResource.OriginalString)
            If Not IO.File.Exists(path) Then Return Nothing
            Return New Resources.StreamResourceInfo(New IO.MemoryStream(IO.File.ReadAllBytes(path)))
        End Function

        ''' <summary>
        ''' Reads the .xaml carried in the component's assembly under its file name and builds each
        ''' element it names, so that the component's FindName finds it.
        ''' </summary>
        Public Shared Sub LoadComponent(ByVal component As Object, ByVal resourceLocator As Uri)
            Dim name = resourceLocator.OriginalString.Split("/"c).Last()
            Dim xaml = XDocument.Load(component.GetType().Assembly.GetManifestResourceStream(name))
            Dim root = TryCast(component, FrameworkElement)
            For Each el In xaml.Root.Descendants()
                Dim named = el.Attribute(XName.Get("Name", "http://schemas.microsoft.com/winfx/2006/xaml"))
                If root IsNot Nothing AndAlso named IsNot Nothing Then
                    ' The default namespace holds the controls; clr-namespace: names its own.
                    Dim ns = el.Name.NamespaceName
                    ns = If(ns.StartsWith("clr-namespace:"), ns.Substring(14).Split(";"c)(0), "System.Windows.Controls")
                    root.Names(named.Value) = CType(Activator.CreateInstance(GetType(Application).Assembly.GetType(ns & "." & el.Name.LocalName)), FrameworkElement)
                End If
            Next
        End Sub
    End Class

    Public Class StartupEventArgs
        Inherits EventArgs
    End Class

    Public Class ApplicationUnhandledExceptionEventArgs
        Inherits EventArgs
        Public Property ExceptionObject As Exception
        Public Property Handled As Boolean
    End Class

    Public Class RoutedEventArgs
        Inherits EventArgs
    End Class

    Public Class Deployment
        Public Shared ReadOnly Property Current As New Deployment
        Public ReadOnly Property Dispatcher As New Threading.Dispatcher
    End Class

    ''' <summary>
    ''' The element base: the events the host raises, and the names its .xaml gave.
    ''' </summary>
    Public Class FrameworkElement
        Friend ReadOnly Names As New Dictionary(Of String, FrameworkElement)
        Public Event Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Public Event KeyDown(ByVal sender As Object, ByVal e As Input.KeyEventArgs)
        Public Event KeyUp(ByVal sender As Object, ByVal e As Input.KeyEventArgs)
        Public Event MouseLeftButtonUp(ByVal sender As Object, ByVal e As Input.MouseButtonEventArgs)

        Public Function FindName(ByVal name As String) As Object
            Return If(Names.ContainsKey(name), Names(name), Nothing)
        End Function

        Friend Sub RaiseLoaded()
            RaiseEvent Loaded(Me, New RoutedEventArgs)
        End Sub

        Friend Sub RaiseKey(ByVal key As Input.Key, ByVal down As Boolean)
            Dim e As New Input.KeyEventArgs With {.Key = key}
            If down Then RaiseEvent KeyDown(Me, e) Else RaiseEvent KeyUp(Me, e)
        End Sub

        Friend Sub RaiseMouseLeftButtonUp()
            RaiseEvent MouseLeftButtonUp(Me, New Input.MouseButtonEventArgs)
        End Sub
    End Class

    Public Structure Point
        Public X, Y As Double

        Public Sub New(ByVal x As Double, ByVal y As Double)
            Me.X = x
            Me.Y = y
        End Sub
    End Structure

    Public Structure Rect
        Public X, Y, Width, Height As Double

        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal width As Double, ByVal height As Double)
            Me.X = x
            Me.Y = y
            Me.Width = width
            Me.Height = height
        End Sub
    End Structure

    Public Structure Duration
        Public ReadOnly Property TimeSpan As TimeSpan

        Public Sub New(ByVal timeSpan As TimeSpan)
            Me.TimeSpan = timeSpan
        End Sub
    End Structure
End Namespace

Namespace System.Windows.Threading
    Public Class Dispatcher
        Friend ReadOnly Queue As New Queue(Of Action)

        ''' <summary>
        ''' The call runs after the handler that is running returns: the Launcher empties the queue.
        ''' </summary>
        Public Sub BeginInvoke(ByVal d As [Delegate], ByVal ParamArray args() As Object)
            Queue.Enqueue(Sub() d.DynamicInvoke(args))
        End Sub
    End Class

    ''' <summary>
    ''' Ticks on the Launcher's clock, on the window's thread.
    ''' </summary>
    Public Class DispatcherTimer
        Friend Shared ReadOnly Started As New List(Of DispatcherTimer)
        Friend Due As TimeSpan
        Public Property Interval As TimeSpan
        Public Event Tick(ByVal sender As Object, ByVal e As EventArgs)

        Public Sub Start()
            Due = Launcher.Now + Interval
            If Not Started.Contains(Me) Then Started.Add(Me)
        End Sub

        Friend Sub RaiseTick()
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub
    End Class
End Namespace

Namespace System.Windows.Browser
    Public Class HtmlPage
        Public Shared ReadOnly Property Window As New HtmlWindow
    End Class

    Public Class HtmlWindow
        ''' <summary>
        ''' There is no browser here: the script is written to standard error.
        ''' </summary>
        Public Function Eval(ByVal code As String) As Object
            Console.Error.WriteLine(code)
            Return Nothing
        End Function
    End Class
End Namespace

Namespace System.Windows.Resources
    Public Class StreamResourceInfo
        Public ReadOnly Property Stream As IO.Stream

        Public Sub New(ByVal stream As IO.Stream)
            Me.Stream = stream
        End Sub
    End Class
End Namespace
