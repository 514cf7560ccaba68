' Stand-in for the Silverlight plug-in that hosts the app: it creates the app's Application, raises
' Startup, shows RootVisual's Image in a 640x480 window and raises its Loaded, hands on key presses
' and left-button releases, runs the DispatcherTimers on its own clock and sends an exception from a
' handler to Application.UnhandledException, rethrown when no handler marks it Handled.
Imports System.Reflection
Imports System.Windows

Public Class Launcher
    ''' <summary>
    ''' The host's clock: timers fall due and tracks play by it.
    ''' </summary>
    Friend Shared Now As TimeSpan
    Private ReadOnly app As Application

    Public Sub New(ByVal appAssembly As Assembly)
        Threading.DispatcherTimer.Started.Clear()
        app = CType(Activator.CreateInstance(appAssembly.GetTypes().First(Function(t) t.IsSubclassOf(GetType(Application)))), Application)
        Dispatch(AddressOf app.RaiseStartup)
        Dispatch(AddressOf app.RootVisual.RaiseLoaded)
    End Sub

    Public Sub SendKey(ByVal key As Input.Key, ByVal down As Boolean)
        Dispatch(Sub() app.RootVisual.RaiseKey(key, down))
    End Sub

    Public Sub Click()
        Dispatch(AddressOf app.RootVisual.RaiseMouseLeftButtonUp)
    End Sub

    Public Sub Close()
        Dispatch(AddressOf app.RaiseExit)
    End Sub

    ''' <summary>
    ''' Runs the clock on by ms, raising each started timer's Tick as it falls due, in time order.
    ''' </summary>
    Public Sub Advance(ByVal ms As Double)
        Dim target = Now + TimeSpan.FromMilliseconds(ms)
        Do
            Dim timer = Threading.DispatcherTimer.Started.OrderBy(Function(t) t.Due).FirstOrDefault()
            If timer Is Nothing OrElse timer.Due > target Then Exit Do
            Now = timer.Due
            timer.Due += timer.Interval
            Dispatch(AddressOf timer.RaiseTick)
        Loop
        Now = target
    End Sub

    ''' <summary>
    ''' Runs a handler, then what it queued on the dispatcher.
    ''' </summary>
    Private Sub Dispatch(ByVal handler As Action)
        Try
            handler()
        Catch ex As Exception When app.Route(ex)
        End Try
        Dim queue = Deployment.Current.Dispatcher.Queue
        If queue.Count > 0 Then Dispatch(queue.Dequeue())
    End Sub

    ''' <summary>
    ''' Starts the app whose assembly the command line names, in a window.
    ''' </summary>
    Public Shared Sub Main(ByVal args() As String)
        Dim host As New Launcher(Assembly.LoadFrom(args(0)))
        Dim screen As New Drawing.Bitmap(640, 480, Drawing.Imaging.PixelFormat.Format32bppPArgb)
        Dim view As New Forms.PictureBox With {.Dock = Forms.DockStyle.Fill, .Image = screen}
        Dim window As New Forms.Form With {.ClientSize = New Drawing.Size(640, 480), .Text = args(0)}
        window.Controls.Add(view)
        Dim forward = Sub(code As Forms.Keys, down As Boolean)
                          Dim key As Input.Key
                          If [Enum].TryParse(code.ToString(), key) Then host.SendKey(key, down)
                      End Sub
        AddHandler window.KeyDown, Sub(s, e) forward(e.KeyCode, True)
        AddHandler window.KeyUp, Sub(s, e) forward(e.KeyCode, False)
        AddHandler view.MouseUp, Sub(s, e) If e.Button = Forms.MouseButtons.Left Then host.Click()
        AddHandler window.FormClosed, Sub() host.Close()
        Dim image = host.app.RootVisual.Names.Values.OfType(Of Controls.Image)().First()
        Dim clock = Diagnostics.Stopwatch.StartNew()
        Dim frame As New Forms.Timer With {.Interval = 10}
        AddHandler frame.Tick,
            Sub()
                host.Advance((clock.Elapsed - Now).TotalMilliseconds)
                Dim shown = TryCast(image.Source, Media.Imaging.BitmapSource)
                If shown Is Nothing Then Return
                Dim data = screen.LockBits(New Drawing.Rectangle(0, 0, 640, 480), Drawing.Imaging.ImageLockMode.WriteOnly, screen.PixelFormat)
                Runtime.InteropServices.Marshal.Copy(shown.Pixels, 0, data.Scan0, 640 * 480)
                screen.UnlockBits(data)
                view.Invalidate()
            End Sub
        frame.Start()
        Forms.Application.Run(window)
    End Sub
End Class
