Imports System.Windows
Imports System.Windows.Input
Imports Xunit

''' <summary>
''' The game, played through App and MainPage in the Launcher: frames, ticks, keys and clicks come
''' from the launcher's calls, and what the game shows is read from the back buffer, whose
''' placeholder art has one colour a file.
''' </summary>
Public Class GameTests
    Const SPLASH = &HFF401040, GAMEOVER = &HFF601010, LEVELSCREEN = &HFF105030, BOARDBACK = &HFF203060
    Const BALL = &HFF20C0D0, CANNON = &HFFC03030, BALLSINBIN = &HFFE09020, HOSE = &HFF30A040, FONT = &HFFF0F080
    ReadOnly host As New Launcher(GetType(App).Assembly)
    ReadOnly page As MainPage = CType(Application.Current.RootVisual, MainPage)

    Public Sub New()
        ' The balls' colours come from Rnd: one seed keeps every run alike.
        Rnd(-1)
        Randomize(3)
        globals.score = 0
    End Sub

    Private Sub Frames(ByVal n As Integer)
        host.Advance(33 * n)
    End Sub

    Private Function Pixel(ByVal x As Integer, ByVal y As Integer) As Integer
        Return globals.wbmpBackBuffer.Pixels(y * 640 + x)
    End Function

    Private Sub Tap(ByVal k As Key)
        host.SendKey(k, True)
        Frames(1)
        host.SendKey(k, False)
        Frames(1)
    End Sub

    ''' <summary>
    ''' Clicks the splash away and plays the level screen, the opening blast sweep and one frame more.
    ''' </summary>
    Private Sub StartGame()
        Frames(1)
        host.Click()
        Frames(100 + 31 + 1)
    End Sub

    ''' <summary>
    ''' The first y where the colour stands at x.
    ''' </summary>
    Private Function TopOf(ByVal colour As Integer, ByVal x As Integer) As Integer
        Return Enumerable.Range(0, 480).First(Function(y) Pixel(x, y) = colour)
    End Function

    Private Function CannonRow() As Integer
        Return (TopOf(CANNON, 268) - 7) \ 32
    End Function

    Private Function BallsInRow(ByVal r As Integer) As Integer
        Return Enumerable.Range(0, 10).Count(Function(c) Pixel(296 + c * 32, 25 + r * 32) = BALL)
    End Function

    Private Sub MoveCannonTo(ByVal row As Integer)
        While CannonRow() <> row
            Tap(If(CannonRow() > row, Key.Right, Key.Left))
        End While
    End Sub

    ''' <summary>
    ''' Waits until the meter is inside its window, fires, and lets the ball roll home.
    ''' </summary>
    Private Sub Fire()
        Frames(10)
        Tap(Key.Space)
        Frames(10)
    End Sub

    ''' <summary>
    ''' Fires as soon as the meter allows, into each row in turn when everyRow (else into the
    ''' cannon's), until the screen turns to screen or limit shots are spent; gives the shots.
    ''' </summary>
    Private Function ShootUntil(ByVal screen As Integer, ByVal limit As Integer, ByVal everyRow As Boolean) As Integer
        Dim shots = 0
        While Pixel(5, 5) <> screen AndAlso shots < limit
            If everyRow Then MoveCannonTo(9 - shots Mod 10)
            Frames(8)
            Tap(Key.Space)
            shots += 1
        End While
        Return shots
    End Function

    ''' <summary>
    ''' The width of the text drawn with the font on line y between x0 and x1.
    ''' </summary>
    Private Function TextWidth(ByVal x0 As Integer, ByVal x1 As Integer, ByVal y As Integer) As Integer
        Dim xs = Enumerable.Range(x0, x1 - x0).Where(Function(i) Pixel(i, y) = FONT).ToList()
        Return If(xs.Count = 0, 0, xs.Max() - xs.Min() + 1)
    End Function

    <Fact>
    Sub StartShowsTheSplash()
        Frames(1)
        Assert.Equal(SPLASH, Pixel(320, 240))
    End Sub

    <Fact>
    Sub NewGameShowsTheLevelScreenThenLevelOne()
        Frames(1)
        host.Click()
        Frames(1)
        Assert.Equal(LEVELSCREEN, Pixel(5, 5))
        Assert.NotEqual(0, TextWidth(0, 640, 215))
        Frames(99)
        Assert.Equal(LEVELSCREEN, Pixel(5, 5))
        Frames(1)
        Assert.Equal(BOARDBACK, Pixel(5, 5))
        Assert.EndsWith("song0.wav", page.meMusic.Source.OriginalString)
        Frames(30)
        ' The opening sweep spawned 20 of the level's 75 balls: 55 left put the bin's top at 121 - 11.
        Assert.Equal(110, TopOf(BALLSINBIN, 40))
        Assert.Equal(9, CannonRow())
    End Sub

    <Fact>
    Sub ArrowsMoveCannonAndHoseAndClampAtTheEnds()
        StartGame()
        Tap(Key.Right)
        Assert.Equal(8, CannonRow())
        Assert.Equal(HOSE, Pixel(150, 72))
        Assert.NotEqual(HOSE, Pixel(150, 71))
        Tap(Key.Left)
        Tap(Key.Left)
        Assert.Equal(9, CannonRow())
        For i = 1 To 10
            Tap(Key.Right)
        Next
        Assert.Equal(0, CannonRow())
        Assert.Equal(HOSE, Pixel(150, 11))
    End Sub

    <Fact>
    Sub SpaceFiresIntoTheCannonRowOnlyInsideTheMeterWindow()
        StartGame()
        Dim before = BallsInRow(9)
        ' The meter has just been reset by the sweep: a press now is refused, and holding the key
        ' does not retry.
        host.SendKey(Key.Space, True)
        Frames(20)
        host.SendKey(Key.Space, False)
        Frames(1)
        Assert.Equal(before, BallsInRow(9))
        Fire()
        Assert.Equal(before + 1, BallsInRow(9))
    End Sub

    ''' <summary>
    ''' The top of the black needle drawn about (cx, 407).
    ''' </summary>
    Private Function NeedleTop(ByVal cx As Integer) As Integer
        Return Enumerable.Range(370, 38).First(Function(y) Enumerable.Range(cx - 31, 62).Any(Function(x) Pixel(x, y) = &HFF000000))
    End Function

    <Fact>
    Sub MeterSweepsAndAutofiresWhenFull()
        StartGame()
        Dim before = BallsInRow(9)
        Assert.InRange(NeedleTop(78), 390, 393)
        Frames(50)
        Assert.InRange(NeedleTop(78), 376, 380)
        Frames(50)
        Assert.Equal(before, BallsInRow(9))
        Frames(20)
        Assert.Equal(before + 1, BallsInRow(9))
    End Sub

    <Fact>
    Sub TenthOverflowInARowBlasts()
        StartGame()
        For i = 1 To 9
            Tap(Key.Right)
            Frames(107)
        Next
        Frames(10)
        ' Nine overflows: the second needle stands at 208 + 9 * 13 degrees.
        Assert.Equal(390, NeedleTop(170))
        Dim top = TopOf(BALLSINBIN, 40)
        Frames(100 + 31)
        Assert.Equal(393, NeedleTop(170))
        Assert.InRange(TopOf(BALLSINBIN, 40) - top, 3, 5)
    End Sub

    <Fact>
    Sub BallsRollAndFourOfAColourClearAndScore()
        StartGame()
        Frames(10)
        Tap(Key.Space)
        Assert.Equal(BALL, Pixel(296 + 2 * 32, 25 + 9 * 32))
        Assert.NotEqual(BALL, Pixel(296 + 3 * 32, 25 + 9 * 32))
        Frames(1)
        Assert.Equal(BALL, Pixel(296 + 3 * 32, 25 + 9 * 32))
        Assert.NotEqual(BALL, Pixel(296 + 2 * 32, 25 + 9 * 32))
        ' The balls' colours are random: every ball still to come is made colour 3, so four shots
        ' into one row make a four.
        Dim balls = CType(GetType(MainPage).GetField("TheBalls", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(page), Long())
        For i = 0 To 499
            balls(i) = 3
        Next
        For i = 1 To 3
            Fire()
        Next
        Assert.Equal(0L, globals.score)
        Fire()
        Assert.Equal(10L, globals.score)
        ' "score:000010": the advances of its first eleven glyphs (pitch plus one) and a last cell.
        Assert.Equal(161 + 24, TextWidth(395, 640, 380))
    End Sub

    <Fact>
    Sub ScreenShowsNextBallsLoadedBallLevelAndTip()
        StartGame()
        For x = 1 To 4
            Assert.Equal(BALL, Pixel(90, 265 - x * 32))
        Next
        Assert.Equal(BALL, Pixel(210, 24 + 9 * 32 + 2))
        ' "level: 1"
        Assert.Equal(80 + 24, TextWidth(230, 395, 380))
        Assert.NotEqual(0, TextWidth(230, 640, 425))
    End Sub

    <Fact>
    Sub LevelEndsWhenTheBallsRunOut()
        StartGame()
        Assert.InRange(ShootUntil(LEVELSCREEN, 80, True), 55, 60)
        Assert.Equal(LEVELSCREEN, Pixel(5, 5))
        Frames(100 + 31)
        ' Level 2 holds 125 to 175 balls, 20 of them spent by the sweep.
        Assert.InRange(TopOf(BALLSINBIN, 40), 121 - 155 \ 5, 121 - 105 \ 5)
        Assert.EndsWith("song0.wav", page.meMusic.Source.OriginalString)
    End Sub

    <Fact>
    Sub CheatKeyEndsTheLevel()
        StartGame()
        Tap(Key.L)
        Assert.Equal(LEVELSCREEN, Pixel(5, 5))
        Frames(99 + 31)
        Assert.Equal(BOARDBACK, Pixel(5, 5))
        Assert.InRange(TopOf(BALLSINBIN, 40), 121 - 155 \ 5, 121 - 105 \ 5)
    End Sub

    <Fact>
    Sub FullRowEndsTheGameAndAClickStartsOverAtLevelOne()
        StartGame()
        ShootUntil(GAMEOVER, 30, False)
        Assert.Equal(GAMEOVER, Pixel(5, 5))
        Assert.Equal(TimeSpan.Zero, page.meMusic.Position)
        host.Click()
        Frames(1)
        Assert.Equal(SPLASH, Pixel(5, 5))
        StartGame()
        Assert.Equal(110, TopOf(BALLSINBIN, 40))
    End Sub

    <Fact>
    Sub MusicLoopsStopsAndRestartsAndFollowsTheLevel()
        StartGame()
        Frames(45)
        ' The tracks last a second: one that ended has started over.
        Assert.InRange(page.meMusic.Position, TimeSpan.FromMilliseconds(1), TimeSpan.FromSeconds(1.04))
        Tap(Key.M)
        Frames(10)
        Assert.Equal(TimeSpan.Zero, page.meMusic.Position)
        Tap(Key.M)
        Frames(10)
        Assert.InRange(page.meMusic.Position, TimeSpan.FromMilliseconds(300), TimeSpan.FromMilliseconds(400))
        For level = 2 To 6
            Tap(Key.L)
            Frames(100)
            If level = 5 Then Assert.EndsWith("song2.wav", page.meMusic.Source.OriginalString)
        Next
        Assert.EndsWith("song1.wav", page.meMusic.Source.OriginalString)
    End Sub

    <Fact>
    Sub MusicTurnedOffStaysOffIntoTheNextLevel()
        StartGame()
        Tap(Key.M)
        Tap(Key.L)
        Frames(100 + 31)
        Assert.Equal(TimeSpan.Zero, page.meMusic.Position)
        Tap(Key.M)
        Frames(10)
        Assert.NotEqual(TimeSpan.Zero, page.meMusic.Position)
    End Sub

    <Fact>
    Sub HandlerExceptionIsReportedAndTheGameGoesOn()
        Dim report As New IO.StringWriter
        Dim stderr = Console.Error
        Console.SetError(report)
        Try
            AddHandler page.KeyDown, Sub() Throw New InvalidOperationException("boom")
            host.SendKey(Key.M, True)
        Finally
            Console.SetError(stderr)
        End Try
        Assert.StartsWith("throw new Error(""Unhandled Error in Silverlight Application boom", report.ToString())
        Frames(1)
        Assert.Equal(SPLASH, Pixel(5, 5))
    End Sub
End Class
