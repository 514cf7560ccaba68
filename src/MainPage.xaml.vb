' Runs a cannon-and-ball game on a Silverlight page. It loads bitmaps and song URIs, sets up the
' font widths and level texts, and then starts two DispatcherTimers. GameLoop runs about every 33
' ms: it reads keys, moves and draws everything into the shared back buffer, and changes
' GameState. SectCount runs every 100 ms: it advances the autofire clock and the blast counter.
' Both timers, ChangeLevel and the mouse handler read and write the same fields on the UI thread.
' A game moves from splash to a new-level screen to playing, then back to a new level or on to
' game over, and clicks move on from splash and game over.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Partial Public Class MainPage
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' One bitmap per store, sized to 11 in IsLoaded. Each sprite's Index and every literal index
    ''' passed to Draw or Blit select a bitmap here, so a new sheet must be added both to this array
    ''' and to the art list in IsLoaded.
    ''' </summary>
    Private wbmpStores() As WriteableBitmap
    Dim surBoardBack As Sprite
    Dim surBallBin As Sprite
    Dim surCannon As Sprite
    Dim surBallsInBin As Sprite
    Dim surBallView As Sprite
    Dim surTitle As Sprite
    Dim surHose As hose
    Dim fntFont As BmpFont

    ''' <summary>
    ''' The numeric order matters only for the default value: an unset GameState is GSPLAYING (0).
    ''' GSMENU and GSHELP have empty cases in GameLoop, so nothing is drawn in them.
    ''' </summary>
    Private Enum gsGameState
        GSPLAYING
        GSMENU
        GSSPLASH
        GSHELP
        GSGAMEOVER
        GSNEWLEVEL
    End Enum

    ''' <summary>
    ''' Sized to 95 entries in IsLoaded before InitFont fills it. It is then handed as a whole to
    ''' the font through SetPitch.
    ''' </summary>
    Dim Pitch() As Int64
    ''' <summary>
    ''' Must run after fntFont is created and before BuildLevelMessages, because the x offsets there
    ''' come from GetStringWidth, which is called after these pitches are set.
    ''' </summary>
    Private Sub InitFont()
        Pitch(0) = 5
        Pitch(1) = 10
        Pitch(2) = 12
        Pitch(3) = 17
        Pitch(4) = 12
        Pitch(5) = 13
        Pitch(6) = 18
        Pitch(7) = 13
        Pitch(8) = 12
        Pitch(9) = 12
        Pitch(10) = 7
        Pitch(11) = 10
        Pitch(12) = 10
        Pitch(13) = 13
        Pitch(14) = 7
        Pitch(15) = 13
        Pitch(16) = 17
        Pitch(17) = 14
        Pitch(18) = 15
        Pitch(19) = 14
        Pitch(20) = 13
        Pitch(21) = 14
        Pitch(22) = 16
        Pitch(23) = 13
        Pitch(24) = 15
        Pitch(25) = 15
        Pitch(26) = 7
        Pitch(27) = 7
        Pitch(28) = 9
        Pitch(29) = 12
        Pitch(30) = 9
        Pitch(31) = 15
        Pitch(32) = 14
        Pitch(33) = 21
        Pitch(34) = 19
        Pitch(35) = 17
        Pitch(36) = 19
        Pitch(37) = 16
        Pitch(38) = 19
        Pitch(39) = 18
        Pitch(40) = 17
        Pitch(41) = 13
        Pitch(42) = 13
        Pitch(43) = 16
        Pitch(44) = 14
        Pitch(45) = 21
        Pitch(46) = 18
        Pitch(47) = 15
        Pitch(48) = 18
        Pitch(49) = 16
        Pitch(50) = 21
        Pitch(51) = 13
        Pitch(52) = 17
        Pitch(53) = 14
        Pitch(54) = 18
        Pitch(55) = 21
        Pitch(56) = 19
        Pitch(57) = 18
        Pitch(58) = 21
        Pitch(59) = 11
        Pitch(60) = 13
        Pitch(61) = 9
        Pitch(62) = 9
        Pitch(63) = 21
        Pitch(64) = 8
        Pitch(65) = 12
        Pitch(66) = 14
        Pitch(67) = 11
        Pitch(68) = 14
        Pitch(69) = 14
        Pitch(70) = 16
        Pitch(71) = 15
        Pitch(72) = 15
        Pitch(73) = 6
        Pitch(74) = 9
        Pitch(75) = 13
        Pitch(76) = 10
        Pitch(77) = 16
        Pitch(78) = 14
        Pitch(79) = 12
        Pitch(80) = 14
        Pitch(81) = 13
        Pitch(82) = 13
        Pitch(83) = 11
        Pitch(84) = 12
        Pitch(85) = 12
        Pitch(86) = 13
        Pitch(87) = 15
        Pitch(88) = 14
        Pitch(89) = 15
        Pitch(90) = 13
        Pitch(91) = 14
        Pitch(92) = 13
        Pitch(93) = 12
        Pitch(94) = 9
        ' The full array is passed in one call once every slot is filled, so the font never sees a
        ' partly filled table.
        fntFont.SetPitch(Pitch)
    End Sub
    ''' <summary>
    ''' Fills all 21 level messages and the 21 tips. Each message has up to three lines, and each
    ''' line's x is precomputed so it is centred on the 640-pixel-wide screen. GameLoop later adds a
    ''' random jitter to these x values.
    ''' </summary>
    Public Sub BuildLevelMessages()
        Dim l As Integer
        For l = 0 To UBound(Messages)
            Messages(l) = New levelmessage
        Next
        ' start messages -----------------------------------------------------------
        Messages(0).x1 = (320 - fntFont.GetStringWidth("use arrow keys to move the cannon") / 2)
        Messages(0).x2 = (320 - fntFont.GetStringWidth("(left) for down (right) for up") / 2)
        Messages(0).x3 = (320 - fntFont.GetStringWidth("mash (space) to fire cannon") / 2)
        Messages(0).str1 = "Use arrow keys to move the cannon"
        Messages(0).str2 = "(left) for down (right) for up."
        Messages(0).str3 = "Mash (space) to fire cannon."
        ' -----------------------------------------------------------------------------
        Messages(1).x1 = (320 - fntFont.GetStringWidth("try to get four same colored balls in a row") / 2)
        Messages(1).x2 = (320 - fntFont.GetStringWidth("vertically or horizontally") / 2)
        Messages(1).x3 = (320 - fntFont.GetStringWidth("You can cheat with (L).") / 2)
        Messages(1).str1 = "Try to get four same colored balls in a row,"
        Messages(1).str2 = "vertically or horizontally."
        Messages(1).str3 = "You can cheat with (L)."
        ' -----------------------------------------------------------------------------
        Messages(2).x1 = (320 - fntFont.GetStringWidth("if the meter on the left") / 2)
        Messages(2).x2 = (320 - fntFont.GetStringWidth("is full, the cannon will") / 2)
        Messages(2).x3 = (320 - fntFont.GetStringWidth("autofire") / 2)
        Messages(2).str1 = "If the meter on the left"
        Messages(2).str2 = "is full, the cannon will"
        Messages(2).str3 = "autofire."
        ' -----------------------------------------------------------------------------
        Messages(3).x1 = (320 - fntFont.GetStringWidth("if the cannon autofires 9 times") / 2)
        Messages(3).x2 = (320 - fntFont.GetStringWidth("then the cannon will blast") / 2)
        Messages(3).x3 = (320 - fntFont.GetStringWidth("a bunch of balls") / 2)
        Messages(3).str1 = "If the cannon autofires 9 times"
        Messages(3).str2 = "then the cannon will blast"
        Messages(3).str3 = "a bunch of balls."
        ' -----------------------------------------------------------------------------
        Messages(6).x1 = (320 - fntFont.GetStringWidth("look at the base of the hose") / 2)
        Messages(6).x2 = (320 - fntFont.GetStringWidth("to see the next 5 balls") / 2)
        Messages(6).x3 = (320 - fntFont.GetStringWidth("also the cannon shows what color is loaded") / 2)
        Messages(6).str1 = "Look at the base of the hose"
        Messages(6).str2 = "to see the next 5 balls."
        Messages(6).str3 = "Also, the cannon shows what color is loaded."
        ' -----------------------------------------------------------------------------
        Messages(7).x1 = (320 - fntFont.GetStringWidth("watch the balls in the bin") / 2)
        Messages(7).x2 = (320 - fntFont.GetStringWidth("to know how many are left") / 2)
        ' A blank third line needs no centring, so x3 is just 0 and the empty string is drawn
        ' there.
        Messages(7).x3 = 0
        Messages(7).str1 = "Watch the balls in the bin"
        Messages(7).str2 = "to know how many are left."
        Messages(7).str3 = ""
        ' -----------------------------------------------------------------------------
        Messages(4).x1 = (320 - fntFont.GetStringWidth("ok you are doing good") / 2)
        Messages(4).x2 = (320 - fntFont.GetStringWidth("here is a preview") / 2)
        Messages(4).x3 = (320 - fntFont.GetStringWidth("get ready") / 2)
        Messages(4).str1 = "Ok. You are doing good."
        Messages(4).str2 = "Here is a preview."
        Messages(4).str3 = "Get ready."
        ' -----------------------------------------------------------------------------
        Messages(5).x1 = (320 - fntFont.GetStringWidth("ok. that's what it will be like later") / 2)
        Messages(5).x2 = (320 - fntFont.GetStringWidth("but we'll slow it back down now") / 2)
        Messages(5).x3 = 0
        Messages(5).str1 = "Ok. That`s what it will be like later."
        Messages(5).str2 = "But, we`ll slow it back down now."
        Messages(5).str3 = ""
        ' -----------------------------------------------------------------------------
        Messages(8).x1 = (320 - fntFont.GetStringWidth("do you feel lucky?") / 2)
        Messages(8).x2 = (320 - fntFont.GetStringWidth("well do ya punk") / 2)
        ' Here the empty third line is measured instead of set to 0, so x3 is 320 minus half the
        ' width the font reports for an empty string.
        Messages(8).x3 = (320 - fntFont.GetStringWidth("") / 2)
        Messages(8).str1 = "Do you feel lucky?"
        Messages(8).str2 = "Well, do ya punk?"
        Messages(8).str3 = ""
        ' -----------------------------------------------------------------------------
        Messages(9).x1 = (320 - fntFont.GetStringWidth("my next game will be") / 2)
        Messages(9).x2 = (320 - fntFont.GetStringWidth("alien autopsy") / 2)
        Messages(9).x3 = (320 - fntFont.GetStringWidth("(or somthing like that)") / 2)
        Messages(9).str1 = "My next game will be"
        Messages(9).str2 = "Alien Autopsy"
        Messages(9).str3 = "(or somthing like that)."
        ' -----------------------------------------------------------------------------
        Messages(10).x1 = (320 - fntFont.GetStringWidth("you made it past level 10") / 2)
        Messages(10).x2 = (320 - fntFont.GetStringWidth("maybe you should get a hobby") / 2)
        Messages(10).x3 = (320 - fntFont.GetStringWidth("i hear stamp collecting is fun") / 2)
        Messages(10).str1 = "You made it past level 10."
        Messages(10).str2 = "Maybe you should get a hobby."
        Messages(10).str3 = "I hear stamp collecting is fun."
        ' -----------------------------------------------------------------------------
        Messages(11).x1 = (320 - fntFont.GetStringWidth("if you make it past level 20") / 2)
        Messages(11).x2 = (320 - fntFont.GetStringWidth("i will tell you the secrets") / 2)
        Messages(11).x3 = (320 - fntFont.GetStringWidth("of life") / 2)
        Messages(11).str1 = "If you make it past level 20"
        Messages(11).str2 = "i will tell you the secrets"
        Messages(11).str3 = "of life."
        ' -----------------------------------------------------------------------------
        Messages(12).x1 = (320 - fntFont.GetStringWidth("que?") / 2)
        Messages(12).x2 = 0
        Messages(12).x3 = 0
        Messages(12).str1 = "QUE?"
        Messages(12).str2 = ""
        Messages(12).str3 = ""
        ' -----------------------------------------------------------------------------
        Messages(13).x1 = (320 - fntFont.GetStringWidth("wow. you really have to think fast") / 2)
        Messages(13).x2 = (320 - fntFont.GetStringWidth("i made this game irritating") / 2)
        Messages(13).x3 = (320 - fntFont.GetStringWidth("cause i think its funny") / 2)
        Messages(13).str1 = "Wow. You really have to think fast."
        Messages(13).str2 = "I made this game irritating"
        Messages(13).str3 = "`cause i think its funny."

        ' -----------------------------------------------------------------------------
        Messages(14).x1 = (320 - fntFont.GetStringWidth("i composed all the music") / 2)
        Messages(14).x2 = (320 - fntFont.GetStringWidth("Yep. I`m that good, baby.") / 2)
        Messages(14).x3 = (320 - fntFont.GetStringWidth("(Oh, be nice. I`m not mozart.)") / 2)
        Messages(14).str1 = "I composed all the music"
        Messages(14).str2 = "Yep. I`m that good, baby."
        Messages(14).str3 = "(Oh, be nice. I`m not mozart.)"

        ' -----------------------------------------------------------------------------
        Messages(15).x1 = (320 - fntFont.GetStringWidth("Do you really think a change") / 2)
        Messages(15).x2 = (320 - fntFont.GetStringWidth("is coming 21DEC12.") / 2)
        Messages(15).x3 = (320 - fntFont.GetStringWidth("I`m hoping for a zombie apocalypse.") / 2)
        Messages(15).str1 = "Do you really think a change"
        Messages(15).str2 = "is coming 21DEC12."
        Messages(15).str3 = "I`m hoping for a zombie apocalypse."

        ' -----------------------------------------------------------------------------
        Messages(16).x1 = (320 - fntFont.GetStringWidth("No.") / 2)
        Messages(16).x2 = (320 - fntFont.GetStringWidth("Really. I am.") / 2)
        Messages(16).x3 = 0
        Messages(16).str1 = "No."
        Messages(16).str2 = "Really. I am."
        Messages(16).str3 = ""

        ' -----------------------------------------------------------------------------
        Messages(17).x1 = (320 - fntFont.GetStringWidth("Boy. You`re about") / 2)
        Messages(17).x2 = (320 - fntFont.GetStringWidth("about to learn somthing") / 2)
        Messages(17).x3 = (320 - fntFont.GetStringWidth("really, really, important.") / 2)
        Messages(17).str1 = "Boy. You`re about"
        Messages(17).str2 = "about to learn somthing"
        Messages(17).str3 = "really, really, important."

        ' -----------------------------------------------------------------------------
        Messages(18).x1 = (320 - fntFont.GetStringWidth("No.") / 2)
        Messages(18).x2 = (320 - fntFont.GetStringWidth("Really. You are.") / 2)
        Messages(18).x3 = (320 - fntFont.GetStringWidth("I promise.") / 2)
        Messages(18).str1 = "No."
        Messages(18).str2 = "Really. You are."
        Messages(18).str3 = "I promise."

        ' -----------------------------------------------------------------------------
        Messages(19).x1 = (320 - fntFont.GetStringWidth("as promised") / 2)
        Messages(19).x2 = (320 - fntFont.GetStringWidth("i will tell you the secret of life") / 2)
        Messages(19).x3 = (320 - fntFont.GetStringWidth("just as soon as you beat this level") / 2)
        Messages(19).str1 = "As promised"
        Messages(19).str2 = "I will tell you the secret of life."
        Messages(19).str3 = "Just as soon as you beat this level."

        ' -----------------------------------------------------------------------------
        Messages(20).x1 = (320 - fntFont.GetStringWidth("Ok. The secret is: Don`t believe anyone") / 2)
        Messages(20).x2 = (320 - fntFont.GetStringWidth("who says they know the secret of life.") / 2)
        Messages(20).x3 = (320 - fntFont.GetStringWidth("Live. And figure it out yourself.") / 2)
        Messages(20).str1 = "Ok. The secret is: Don`t believe anyone"
        Messages(20).str2 = "who says they know the secret of life."
        Messages(20).str3 = "Live. And figure it out yourself."

        ' One tip is picked per level in ChangeLevel and drawn every frame while playing. Adding
        ' tips needs a larger ReDim in IsLoaded, because the pick uses UBound(Tips).
        Tips(0) = "press (space) to fire cannon"
        Tips(1) = "press (m) to play/pause music"
        Tips(2) = "be sure to click an ad"
        Tips(3) = "music by dana hollis"
        Tips(4) = "artwork by dana hollis"
        Tips(5) = "programming by dana hollis"
        Tips(6) = "tool: gimp.org"
        Tips(7) = "tool: vb 2010 (r)microsoft"
        Tips(8) = "(c)2004-2007 dana hollis"
        Tips(9) = "original made with freebasic"
        Tips(10) = "fur mira"
        Tips(11) = "follow the facebook link"
        Tips(12) = "hello world"
        Tips(13) = "my first silverlight game"
        Tips(14) = "alien autopsy(next game)"
        Tips(15) = "omg wtf"
        Tips(16) = "cood try apologizing/leaving"
        Tips(17) = "butter makes you fat"
        Tips(18) = "caffeine makes you thin"
        Tips(19) = "very pestiferous game"
        Tips(20) = "am i here to make you laugh"

    End Sub
    ''' <summary>
    ''' Reads a PNG packed as an application resource and returns a WriteableBitmap that Blit calls
    ''' can copy from.
    ''' </summary>
    Public Function LoadBitmap(ByVal path As String) As WriteableBitmap
        Dim bmp As New BitmapImage()
        ' BitmapCreateOptions.None turns off delayed creation, so SetSource decodes the image at
        ' once and the WriteableBitmap built from it has its pixels.
        bmp.CreateOptions = BitmapCreateOptions.None
        ' GetResourceStream gives Nothing when the relative path is not in the package, and
        ' reading .Stream on it then throws.
        Dim s As Stream = Application.GetResourceStream(New Uri(path, UriKind.Relative)).Stream
        bmp.SetSource(s)
        Return New WriteableBitmap(bmp)
    End Function

    ''' <summary>
    ''' Tick handler on the 100 ms timer; it does work only while playing. TimeCounter counts ticks
    ''' since the last shot. When it passes MaxTime the cannon fires on its own and BlastCounter
    ''' goes up by one.
    ''' </summary>
    Private Sub SectCount(ByVal sender As Object, ByVal e As System.EventArgs)
        ' gamestate
        If GameState = gsGameState.GSPLAYING Then
            TimeCounter += 1
            ' Autofire happens when TimeCounter reaches MaxTime + 1. With MaxTime 35 that is 36
            ' ticks, about 3.6 seconds without a shot.
            If TimeCounter > MaxTime Then
                TimeCounter = 0
                BlastCounter += 1
                ' After nine autofires the tenth overflow starts a blast instead of a normal shot.
                ' GameLoop then runs the sweep and clears BlastBalls when it ends.
                If BlastCounter > 9 Then
                    BlastCounter = 0
                    BlastBalls = True
                Else
                    ' A True result from SpawnBall ends the game. Music is stopped first so the
                    ' game-over screen is silent.
                    If TheBoard.SpawnBall(CurrentBall, CannonPosition, TheBalls(CurrentBall)) = True Then
                        meMusic.Stop()
                        GameState = gsGameState.GSGAMEOVER
                    End If
                End If
            End If
            ' Maps the clock onto the meter angle from 208 to 329. For TimeCounter 17 and MaxTime
            ' 35: 17 / 35 * 121 ≈ 58.8, so the angle is about 266.8, which is rounded to 267 when
            ' stored in the Int64.
            TimeMeterAngle = 208 + (TimeCounter / MaxTime * 121)
        End If
    End Sub

    ''' <summary>
    ''' Polled every frame; each key below is checked together with a Released flag.
    ''' </summary>
    Dim Keys As KeyHandler
    ''' <summary>
    ''' Each Released flag allows one action per key press. An action runs only while the flag is
    ''' True and clears it, and the flag is set again only on a frame where the key is up, so
    ''' holding a key does not repeat.
    ''' </summary>
    Dim KeyUpReleased As Boolean
    Dim KeyDownReleased As Boolean
    Dim KeySpaceReleased As Boolean
    Dim KeyMReleased As Boolean
    Dim KeyLReleased As Boolean
    ''' <summary>
    ''' Cannon row from 0 to 9. Every change to it is clamped to that range, and it sets the
    ''' cannon's y, the loaded ball's y and the row passed to SpawnBall.
    ''' </summary>
    Dim CannonPosition As Int64
    ''' <summary>
    ''' Index into TheBalls of the ball now loaded. BallsLeft is MaxBalls minus this, so the level
    ''' ends once it reaches MaxBalls.
    ''' </summary>
    Dim CurrentBall As Int64
    Dim MaxBalls As Int64
    Dim BallsLeft As Int64
    ''' <summary>
    ''' Colour index for each ball in a level, 500 slots filled by InitBalls. MaxBalls is never set
    ''' above 250 here, so lookups up to CurrentBall + 4 stay inside the array.
    ''' </summary>
    Dim TheBalls() As Int64
    Dim Level As Int64
    Dim TheBoard As board
    Dim TimeCounter As Int64
    Dim MaxTime As Int64
    Dim TimeMeterAngle As Int64
    Dim BlastCounter As Int64
    ''' <summary>
    ''' Counts 33 ms frames during a blast; the blast stops once it passes 30.
    ''' </summary>
    Dim BlastTime As Int64
    Dim BlastBalls As Boolean
    ''' <summary>
    ''' Direction of the blast sweep: True moves the cannon toward row 0, False toward row 9.
    ''' </summary>
    Dim Blastup As Boolean
    ''' <summary>
    ''' Frames spent on the new-level screen; after 100 of them ChangeLevel starts play.
    ''' </summary>
    Dim LevelChangeCounter As Int64
    ''' <summary>
    ''' Frame handler on the 33 ms timer. While playing, it runs either the blast sweep or normal
    ''' key input, then handles the music and cheat keys. After that it moves and draws everything
    ''' into globals.wbmpBackBuffer and shows it. The other states only draw a full-screen picture,
    ''' and the new-level state also draws messages and counts frames toward ChangeLevel.
    ''' </summary>
    Private Sub GameLoop(ByVal sender As Object, ByVal e As System.EventArgs)

        Select Case GameState

            Case gsGameState.GSPLAYING

                ' While a blast runs, arrow keys and space are ignored, but the M and L keys below
                ' still work.
                If BlastBalls = True Then
                    BlastTime += 1
                    If BlastTime > 30 Then
                        BlastTime = 0
                        BlastBalls = False
                        Blastup = True
                        TimeCounter = 0
                    Else
                        ' Going up, a ball is fired only when the cannon hits row 0, and that
                        ' turns the sweep downward. Going down, a ball is fired at each new row
                        ' from 1 to 9, and the sweep turns back up at row 9.
                        If Blastup = True Then
                            CannonPosition -= 1
                            ' ChangeLevel starts every level with BlastBalls and Blastup True at
                            ' row 0. On the first frame the cannon goes to -1, is clamped back to
                            ' 0, fires there, and then sweeps down.
                            If CannonPosition < 0 Then
                                CannonPosition = 0
                                TimeCounter = 0
                                'spawn a ball here
                                If TheBoard.SpawnBall(CurrentBall, CannonPosition, TheBalls(CurrentBall)) = True Then
                                    meMusic.Stop()
                                    GameState = gsGameState.GSGAMEOVER
                                End If
                                Blastup = False
                            End If
                        Else
                            CannonPosition += 1
                            ' Hitting the bottom fires nothing on this frame; it only reverses the
                            ' sweep.
                            If CannonPosition > 9 Then
                                CannonPosition = 9
                                Blastup = True
                            Else
                                TimeCounter = 0
                                'spawn a ball here
                                If TheBoard.SpawnBall(CurrentBall, CannonPosition, TheBalls(CurrentBall)) = True Then
                                    meMusic.Stop()
                                    GameState = gsGameState.GSGAMEOVER
                                End If
                            End If
                        End If
                    End If
                Else
                    ' check arrow keys here.......
                    If Keys.IsKeyPressed(Key.Right) And KeyUpReleased Then
                        ' The Right arrow lowers CannonPosition, which moves the cannon toward the
                        ' top row.
                        KeyUpReleased = False
                        CannonPosition -= 1
                        If CannonPosition < 0 Then
                            CannonPosition = 0
                        End If
                    End If
                    If Keys.IsKeyPressed(Key.Right) = False Then
                        KeyUpReleased = True
                    End If

                    ' The Left arrow raises CannonPosition, toward row 9.
                    If Keys.IsKeyPressed(Key.Left) And KeyDownReleased Then
                        KeyDownReleased = False
                        CannonPosition += 1
                        If CannonPosition > 9 Then
                            CannonPosition = 9
                        End If
                    End If
                    If Keys.IsKeyPressed(Key.Left) = False Then
                        KeyDownReleased = True
                    End If

                    ' check space key for fire.......
                    If Keys.IsKeyPressed(Key.Space) And KeySpaceReleased Then
                        KeySpaceReleased = False
                        ' A manual shot is accepted only when the clock is neither just reset nor
                        ' about to autofire. With MaxTime 35, TimeCounter must be between 2 and
                        ' 33. A refused press still uses up the press.
                        If MaxTime - TimeCounter > 1 And TimeCounter > 1 Then
                            'spawn a ball here
                            If TheBoard.SpawnBall(CurrentBall, CannonPosition, TheBalls(CurrentBall)) = True Then
                                meMusic.Stop()
                                GameState = gsGameState.GSGAMEOVER
                            End If
                            ' A manual shot resets the autofire clock, so steady firing keeps the
                            ' meter from filling. Only autofires advance BlastCounter.
                            TimeCounter = 0
                        End If
                    End If
                    If Keys.IsKeyPressed(Key.Space) = False Then
                        KeySpaceReleased = True
                    End If

                End If

                'check for music pause
                If Keys.IsKeyPressed(Key.M) And KeyMReleased Then
                    ' Turning music on calls Stop before Play so playback starts again from the
                    ' beginning instead of resuming.
                    If boolMusic = True Then
                        meMusic.Stop()
                        boolMusic = False
                    Else
                        meMusic.Stop()
                        meMusic.Play()
                        boolMusic = True
                    End If
                    KeyMReleased = False
                End If
                If Keys.IsKeyPressed(Key.M) = False Then
                    KeyMReleased = True
                End If

                ' check for cheat key
                If Keys.IsKeyPressed(Key.L) And KeyLReleased Then
                    ' Jumps straight to the new-level screen. ChangeLevel then raises Level as if
                    ' the level had been cleared.
                    KeyLReleased = False
                    GameState = gsGameState.GSNEWLEVEL
                    meMusic.Stop()
                End If
                If Keys.IsKeyPressed(Key.L) = False Then
                    KeyLReleased = True
                End If

                ' move things
                TheBoard.Move()
                ' The hose gets the cannon row each frame to pick its frame and position.
                surHose.move(CannonPosition)
                ' Rows are 32 pixels apart: row 0 puts the cannon at y 7 and row 9 at y 295.
                surCannon.y = 7 + (CannonPosition * 32)

                ' determine balls left
                BallsLeft = MaxBalls - CurrentBall
                ' Checked after the shots of this frame, so the last ball fired still takes effect
                ' before the level ends.
                If BallsLeft <= 0 Then
                    GameState = gsGameState.GSNEWLEVEL
                    meMusic.Stop()
                End If

                ' DRAW STUFF ================================================================
                Dim pntBall As Point
                Dim rectBall As Rect
                surBoardBack.Draw(wbmpStores(surBoardBack.Index))
                TheBoard.Draw(wbmpStores(7))
                ' One pixel per five balls left, using integer division. With 75 balls the pile's
                ' y is 121 - 15 = 106, and it sinks to 121 when none are left.
                surBallsInBin.y = 121 - (BallsLeft \ 5)
                surBallsInBin.Draw(wbmpStores(surBallsInBin.Index))
                surBallBin.Draw(wbmpStores(surBallBin.Index))
                DrawNextFive()
                surBallView.Draw(wbmpStores(surBallView.Index))
                pntBall = New Point(206, 24 + (CannonPosition * 32))
                ' Store 7 is a strip of 32×32 ball frames, and the colour index picks the column:
                ' colour 3 is the cell starting at x 96.
                rectBall = New Rect(TheBalls(CurrentBall) * 32, 0, 32, 32)
                globals.wbmpBackBuffer.Blit(pntBall, wbmpStores(7), rectBall, Colors.White, WriteableBitmapExtensions.BlendMode.Alpha)
                surCannon.Draw(wbmpStores(surCannon.Index))
                surHose.Draw(wbmpStores(surHose.Index))
                ' Time meter needle: 30 pixels long from (78, 407), at the angle SectCount
                ' computes.
                globals.wbmpBackBuffer.DrawLine(78, 407, 78 + (Trig.My_Cos(TimeMeterAngle) * 30), 407 + (Trig.My_Sin(TimeMeterAngle) * 30), Colors.Black)
                ' Blast meter needle from (170, 407). It moves 13 units per autofire, from 208 at
                ' zero to 325 at nine.
                globals.wbmpBackBuffer.DrawLine(170, 407, 170 + (Trig.My_Cos(208 + (BlastCounter * 13))) * 30, 407 + (Trig.My_Sin(208 + (BlastCounter * 13))) * 30, Colors.Black)

                ' Each text position gets a new random offset every frame.
                fntFont.x = 240 + Trig.rndRange(0, 5)
                fntFont.y = 365 + Trig.rndRange(0, 5)
                fntFont.DrawText(wbmpStores(fntFont.Index), "level: " & Level)

                fntFont.x = 400 + Trig.rndRange(0, 5)
                fntFont.y = 365 + Trig.rndRange(0, 5)
                ' The "0#####" format pads the score with zeros to at least six digits.
                fntFont.DrawText(wbmpStores(fntFont.Index), "score:" & Format(globals.score, "0#####"))

                fntFont.x = 240 + Trig.rndRange(0, 5)
                fntFont.y = 410 + Trig.rndRange(0, 5)
                fntFont.DrawText(wbmpStores(fntFont.Index), Tips(RandomTip))


                ' The back buffer is assigned to the Image again every frame to show the frame
                ' just drawn.
                imgBack.Source = globals.wbmpBackBuffer
                ' The board is checked after it is drawn, so any change the check makes shows up
                ' on the next frame.
                TheBoard.CheckBoard()

                'loop audio
                If boolMusic = True Then
                    ' durMusic is set only when the media opens, in LoopMusic. This check restarts
                    ' the song by hand once its position reaches that length.
                    If meMusic.Position >= durMusic.TimeSpan Then
                        ' you have to re-set the position to zero and then play
                        meMusic.Position = TimeSpan.FromSeconds(0)
                        meMusic.Play()
                    End If
                End If


            Case gsGameState.GSMENU

            Case gsGameState.GSSPLASH
                ' Store 8 is the splash picture. A click moves on to the new-level screen.
                surTitle.Draw(wbmpStores(8))
                imgBack.Source = globals.wbmpBackBuffer

            Case gsGameState.GSHELP

            ' Runs on every frame while the game is over, so Level, TimeCounter and the board are
            ' reset again and again until a click goes back to the splash.
            Case gsGameState.GSGAMEOVER
                surTitle.Draw(wbmpStores(9))
                imgBack.Source = globals.wbmpBackBuffer
                ' Level 0 makes the next new-level screen show the first message, and ChangeLevel
                ' then raises it to 1.
                Level = 0
                TimeCounter = 0
                TheBoard.Clear()

            Case gsGameState.GSNEWLEVEL
                LevelChangeCounter += 1
                surTitle.Draw(wbmpStores(10))
                imgBack.Source = globals.wbmpBackBuffer
                TimeCounter = 0
                ' Messages 0 to 19 belong to one level each. From Level 20 on, the last message is
                ' shown every time.
                If Level < 20 Then
                    With fntFont
                        .x = Messages(Level).x1 + Trig.rndRange(0, 10)
                        .y = 204 + Trig.rndRange(0, 5)
                        .DrawText(wbmpStores(fntFont.Index), Messages(Level).str1)
                        .x = Messages(Level).x2 + Trig.rndRange(0, 10)
                        .y = 238 + Trig.rndRange(0, 5)
                        .DrawText(wbmpStores(fntFont.Index), Messages(Level).str2)
                        .x = Messages(Level).x3 + Trig.rndRange(0, 10)
                        .y = 272 + Trig.rndRange(0, 5)
                        .DrawText(wbmpStores(fntFont.Index), Messages(Level).str3)
                    End With
                Else
                    With fntFont
                        .x = Messages(20).x1 + Trig.rndRange(0, 10)
                        .y = 204 + Trig.rndRange(0, 5)
                        .DrawText(wbmpStores(fntFont.Index), Messages(20).str1)
                        .x = Messages(20).x2 + Trig.rndRange(0, 10)
                        .y = 238 + Trig.rndRange(0, 5)
                        .DrawText(wbmpStores(fntFont.Index), Messages(20).str2)
                        .x = Messages(20).x3 + Trig.rndRange(0, 10)
                        .y = 272 + Trig.rndRange(0, 5)
                        .DrawText(wbmpStores(fntFont.Index), Messages(20).str3)
                    End With
                End If
                ' About 100 frames at 33 ms, roughly 3.3 seconds, before the next level starts.
                If LevelChangeCounter > 99 Then
                    LevelChangeCounter = 0
                    ChangeLevel()
                End If

        End Select

    End Sub
    ''' <summary>
    ''' Gives all 500 slots a new random colour for each level, even though a level uses at most
    ''' MaxBalls of them.
    ''' </summary>
    Private Sub InitBalls()
        Dim c As Int64
        For c = 0 To 499
            TheBalls(c) = Trig.rndRange(0, 8)
        Next
    End Sub
    ''' <summary>
    ''' Draws up to four queued balls, CurrentBall + 1 to + 4, in a column at x 88 over the ball
    ''' view. The loaded ball itself is drawn at the cannon.
    ''' </summary>
    Private Sub DrawNextFive()

        ' Ball x is drawn at y 263 - x * 32: the next ball at 231 and the fourth at 135. Slots at
        ' or past MaxBalls are skipped, so the column empties near the end of a level.
        For x As Int64 = 4 To 1 Step -1
            If CurrentBall + x < MaxBalls Then
                Dim pntBall As Point = New Point(88, 263 - (x * 32))
                Dim rectBall As Rect = New Rect(TheBalls(CurrentBall + x) * 32, 0, 32, 32)
                globals.wbmpBackBuffer.Blit(pntBall, wbmpStores(7), rectBall, Colors.White, WriteableBitmapExtensions.BlendMode.Alpha)
            End If
        Next

    End Sub
    ''' <summary>
    ''' Sized in IsLoaded and filled once by BuildLevelMessages; all three arrays stay the same size
    ''' after that.
    ''' </summary>
    Dim Messages() As levelmessage
    Dim Tips() As String
    Dim RandomTip As Int64
    ''' <summary>
    ''' Starts the next level. It raises Level, resets the cannon, clock, counters and board, picks
    ''' a tip, and draws new ball colours. It then sets ball count, autofire time and song for the
    ''' level, and switches to GSPLAYING.
    ''' </summary>
    Private Sub ChangeLevel()
        Level += 1
        CannonPosition = 0
        ' Setting BlastBalls and Blastup makes every level open with a blast sweep that fires a
        ' row of balls.
        BlastBalls = True
        Blastup = True
        BlastCounter = 0
        BlastTime = 0
        TimeCounter = 0
        TheBoard.Clear()
        ' UBound(Tips) is 20, so the range covers every tip slot.
        RandomTip = Trig.rndRange(0, UBound(Tips))
        CurrentBall = 0
        InitBalls()
        ' Lower MaxTime means faster autofire, since SectCount ticks every 100 ms. Level 1
        ' autofires after 3.6 s; level 5 after 1.6 s.
        Select Case Level
            Case 1
                'set difficulty for first level
                MaxBalls = 75
                MaxTime = 35
                meMusic.Source = strmSongs(0)
            Case 2, 3, 4
                'set difficulty for level 2 through 4
                MaxBalls = Trig.rndRange(125, 175)
                MaxTime = Trig.rndRange(25, 35)
                meMusic.Source = strmSongs(0)
            Case 5
                'set difficulty for level 5 for intro to the cannon blast
                MaxBalls = 100
                MaxTime = 15
                meMusic.Source = strmSongs(2)
            Case 6 To 13
                'set difficulty for level 6 through 13
                MaxBalls = Trig.rndRange(150, 225)
                MaxTime = Trig.rndRange(15, 25)
                meMusic.Source = strmSongs(1)
            Case Else
                'set difficulty for level 14+
                MaxBalls = Trig.rndRange(200, 250)
                MaxTime = Trig.rndRange(10, 20)
                meMusic.Source = strmSongs(2)
        End Select
        ' The song is not started here. Changing Source opens the media again, and the MediaOpened
        ' handler LoopMusic starts it if music is on.
        meMusic.AutoPlay = False
        GameState = gsGameState.GSPLAYING
    End Sub
    ''' <summary>
    ''' Runs once when the page loads and builds everything the timers use. The timers are started
    ''' last, so GameLoop and SectCount never run against arrays or sprites that are not yet set up.
    ''' </summary>
    Private Sub IsLoaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Trig's tables are built first, because rndRange, My_Cos and My_Sin are used in every
        ' frame.
        Trig.BuildTables()
        Randomize()
        ' ReDim gives the upper bound, so these give 95 pitches, 21 messages, 21 tips, 500 balls,
        ' 11 bitmap stores and 3 songs.
        ReDim Pitch(94)
        ReDim Messages(20)
        ReDim Tips(20)
        ReDim TheBalls(499)
        ReDim wbmpStores(10)
        ReDim strmSongs(2)

        ' The font draws from store 6, in 24×24 cells with 16 per row.
        fntFont = New BmpFont With {.Index = 6, .w = 24, .h = 24, .FramesPerRow = 16, .exists = True}
        InitFont()
        BuildLevelMessages()

        ' The stores in order: 0 to 6 hold the sprites' sheets, 7 the ball frames, 8 the splash,
        ' 9 the game over and 10 the level screen.
        Dim art() As String = {"boardback", "ballbin", "cannon", "ballsinbin", "ballview", "hose", "font", "balls", "splash", "gameover", "levelscreen"}
        ' Loads the stores in the order of the art array, so a store's position there must match
        ' the Index given to its sprite below.
        For i As Integer = 0 To 10
            wbmpStores(i) = LoadBitmap("art/" & art(i) & ".png")
        Next
        For i As Integer = 0 To 2
            strmSongs(i) = New Uri("music/song" & i & ".wav", UriKind.Relative)
        Next

        ' Each sprite's Index must match its store in wbmpStores, and SetCell gives the size in
        ' pixels of one frame. The hose sheet has 10 frames per row, one for each cannon row.
        surBoardBack = New Sprite With {.Index = 0, .FramesPerRow = 1}
        surBoardBack.SetCell(640, 480)
        surBallBin = New Sprite With {.Index = 1, .FramesPerRow = 1, .x = 20, .y = 20}
        surBallBin.SetCell(8, 160)
        surCannon = New Sprite With {.Index = 2, .FramesPerRow = 1, .x = 240}
        surCannon.SetCell(56, 32)
        surBallsInBin = New Sprite With {.Index = 3, .FramesPerRow = 1, .x = 30}
        surBallsInBin.SetCell(48, 60)
        surBallView = New Sprite With {.Index = 4, .FramesPerRow = 1, .x = 84, .y = 264}
        surBallView.SetCell(40, 16)
        surHose = New hose With {.Index = 5, .FramesPerRow = 10, .x = 120}
        surHose.SetCell(86, 120)
        ' surTitle covers the whole 640×480 screen. The splash, game-over and new-level code pass
        ' store 8, 9 or 10 to its Draw call directly.
        surTitle = New Sprite With {.Index = 8, .FramesPerRow = 1}
        surTitle.SetCell(640, 480)
        TheBoard = New board

        ' Passing the page lets the handler follow its key events.
        Keys = New KeyHandler(Me)
        AddHandler meMusic.MediaOpened, AddressOf LoopMusic
        boolMusic = True
        ' The first state is the splash, so no level exists until the player clicks.
        GameState = gsGameState.GSSPLASH

        ' Both timers are DispatcherTimers, so their ticks run one at a time on the UI thread and
        ' never run in parallel with each other or with the event handlers.
        Dim tmrGame As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(33)}
        AddHandler tmrGame.Tick, AddressOf GameLoop
        tmrGame.Start()
        Dim tmrSect As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(100)}
        AddHandler tmrSect.Tick, AddressOf SectCount
        tmrSect.Start()
    End Sub
    ''' <summary>
    ''' Length of the song now loaded. It is set only in LoopMusic and used by the frame loop's
    ''' check for the end of the song.
    ''' </summary>
    Dim durMusic As Duration
    Dim boolMusic As Boolean
    Dim strmSongs() As Uri
    Dim rectBackBuffer As Rect
    Dim GameState As gsGameState
    ''' <summary>
    ''' Runs each time a song's media opens. If music is on it starts the song from zero, and it
    ''' always records the song's length for the check in GameLoop.
    ''' </summary>
    Private Sub LoopMusic(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If boolMusic = True Then
            meMusic.Position = TimeSpan.FromSeconds(0)
            meMusic.Play()
        End If
        durMusic = meMusic.NaturalDuration
    End Sub

    ''' <summary>
    ''' The two checks are in this order so that one click moves only one step. A click on the
    ''' splash goes to a new level, and the game-over check then no longer matches. In the other
    ''' order, a click on game over would go to the splash and on to a new level at once.
    ''' </summary>
    Private Sub MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.MouseLeftButtonUp
        If GameState = gsGameState.GSSPLASH Then GameState = gsGameState.GSNEWLEVEL
        If GameState = gsGameState.GSGAMEOVER Then GameState = gsGameState.GSSPLASH
    End Sub
End Class
