Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The rules that need no start: board, BmpFont, Sprite and hose, Trig.
''' </summary>
Public Class RulesTests
    ''' <summary>
    ''' A sheet whose every pixel has its own opaque colour: its index plus one.
    ''' </summary>
    Private Shared Function Sheet(ByVal width As Integer, ByVal height As Integer) As WriteableBitmap
        Dim bmp As New WriteableBitmap(width, height)
        For i = 0 To bmp.Pixels.Length - 1
            bmp.Pixels(i) = &HFF000000 Or (i + 1)
        Next
        Return bmp
    End Function

    Private Shared Function Pixel(ByVal x As Integer, ByVal y As Integer) As Integer
        Return globals.wbmpBackBuffer.Pixels(y * 640 + x)
    End Function

    ''' <summary>
    ''' Draws the board from a strip whose frame n is n + 1 at its corner and reads row r: a digit a
    ''' ball, "." an empty cell.
    ''' </summary>
    Private Shared Function Row(ByVal b As board, ByVal r As Integer) As String
        Dim strip = Sheet(288, 32)
        globals.wbmpBackBuffer = New WriteableBitmap(640, 480)
        b.Draw(strip)
        Dim s = ""
        For c = 0 To 9
            Dim p = Pixel(296 + c * 32, 25 + r * 32)
            s &= If(p = 0, ".", CStr(((p And &HFFFFFF) - 1) \ 32))
        Next
        Return s
    End Function

    ''' <summary>
    ''' Fills a board through SpawnBall and Move: rows(r) reads row r from column 0, "." an empty cell.
    ''' </summary>
    Private Shared Function NewBoard(ByVal ParamArray rows() As String) As board
        Dim b As New board
        b.Clear()
        For k = rows.Max(Function(r) r.Length) - 1 To 0 Step -1
            b.Move()
            For r = 0 To rows.Length - 1
                If k < rows(r).Length AndAlso rows(r)(k) <> "."c Then b.SpawnBall(0, r, CLng(CStr(rows(r)(k))))
            Next
        Next
        Return b
    End Function

    <Fact>
    Sub BoardSpawnEntersOnlyAnEmptyEntryAndDrawsAtItsCell()
        Dim b As New board
        b.Clear()
        Dim current As Long = 0
        Assert.False(b.SpawnBall(current, 3, 5))
        Assert.Equal(1L, current)
        Assert.True(b.SpawnBall(current, 3, 6))
        Assert.Equal(1L, current)
        Assert.Equal("5.........", Row(b, 3))
        Assert.Equal(&HFF000000 Or (5 * 32 + 1), Pixel(296, 121))
        Assert.Equal(0, Pixel(295, 121))
        Assert.Equal("..........", Row(b, 2))
    End Sub

    <Fact>
    Sub BoardMoveRollsEachBallOneStepUntilTheRowEnd()
        Dim b = NewBoard("", "", "21")
        Assert.Equal("21........", Row(b, 2))
        b.Move()
        Assert.Equal(".21.......", Row(b, 2))
        For i = 1 To 9
            b.Move()
        Next
        Assert.Equal("........21", Row(b, 2))
    End Sub

    <Fact>
    Sub BoardCheckClearsFourInARowOrColumnAndScoresTenEach()
        globals.score = 0
        Dim b = NewBoard("44444", "2", "2", "2", "2", "3444")
        b.CheckBoard()
        Assert.Equal(20L, globals.score)
        ' A run of five scores once and leaves its lowest ball; three of a colour stay.
        Assert.Equal("4.........", Row(b, 0))
        Assert.Equal("..........", Row(b, 1))
        Assert.Equal("..........", Row(b, 4))
        Assert.Equal("3444......", Row(b, 5))
    End Sub

    <Fact>
    Sub FontMeasuresAndDrawsGlyphCellsWithTheirAdvance()
        Dim pitch(94) As Long
        pitch(0) = 7
        pitch(1) = 8
        pitch(33) = 10
        Dim font As New BmpFont With {.w = 4, .h = 4, .FramesPerRow = 16, .x = 10, .y = 20}
        font.SetPitch(pitch)
        Assert.Equal(17L, font.GetStringWidth(" !"))
        Dim glyphs = Sheet(64, 25)
        globals.wbmpBackBuffer = New WriteableBitmap(640, 480)
        font.DrawText(glyphs, "A!")
        Assert.Equal(0, Pixel(10, 20))
        font.exists = True
        font.DrawText(glyphs, "A!")
        ' "A" is glyph 33: column 1, row 2, one pixel down; "!" follows after A's pitch and a gap.
        Assert.Equal(glyphs.Pixels((2 * 4 + 1) * 64 + 4), Pixel(10, 20))
        Assert.Equal(glyphs.Pixels((0 * 4 + 1) * 64 + 4), Pixel(21, 20))
        Assert.Equal(glyphs.Pixels((0 * 4 + 1) * 64 + 7), Pixel(24, 20))
    End Sub

    <Fact>
    Sub HoseTakesTheCannonRowsFrameAndHeight()
        Dim h As New hose With {.FramesPerRow = 4, .x = 5}
        h.SetCell(2, 3)
        For Each pair In {({0L, 11}), ({5L, 11}), ({6L, 20}), ({7L, 54}), ({8L, 72}), ({9L, 88})}
            h.move(pair(0))
            Assert.Equal(CDbl(pair(1)), h.y)
        Next
        h.move(6)
        Dim sheet = RulesTests.Sheet(8, 9)
        globals.wbmpBackBuffer = New WriteableBitmap(640, 480)
        h.Draw(sheet)
        ' Frame 6 of four a row: column 2, row 1.
        Assert.Equal(sheet.Pixels(3 * 8 + 4), Pixel(5, 20))
        Assert.Equal(sheet.Pixels(5 * 8 + 5), Pixel(6, 22))
        Assert.Equal(0, Pixel(7, 20))
    End Sub

    <Fact>
    Sub TrigHelpersGiveWhatTheirCommentsState()
        Assert.Equal(90.0, Trig.CalculatePointAngle(New Point(5, 20), New Point(5, 10)), 6)
        Assert.Equal(315.0, Trig.CalculatePointAngle(New Point(0, 0), New Point(10, 10)), 6)
        Assert.Equal(5.0, Trig.CalculatePointDistance(New Point(1, 1), New Point(4, 5)), 6)
        Assert.Equal(180.0, Trig.RadiansToDegrees(Math.PI), 6)
        Assert.Equal(Math.PI / 2, Trig.DegreesToRadians(90), 6)
        Dim seen As New HashSet(Of Long)
        For i = 1 To 1000
            seen.Add(Trig.rndRange(2, 4))
        Next
        Assert.Equal({2L, 3L, 4L}, seen.OrderBy(Function(v) v))
        Trig.BuildTables()
        Assert.Equal(1.0F, Trig.My_Cos(0))
        Assert.Equal(-1.0F, Trig.My_Sin(270), 5)
    End Sub
End Class
