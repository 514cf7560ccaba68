' Keeps a 10 by 10 grid of ball colours, with -1 meaning empty, and draws it onto the shared back
' buffer. The first index is the row, drawn from y 25, and the second is the column, drawn from x
' 296. Balls enter column 0 of the cannon's row, Move slides them toward column 9, and CheckBoard
' clears runs of four.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Ink
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging
Public Class board

    'board
    Dim TheBoard(9, 9) As Long

    ''' <summary>
    ''' Source rectangle into the ball sheet. Draw moves its X for each cell, so colour n reads the
    ''' 32-pixel tile at n*32.
    ''' </summary>
    Dim rectCell As Rect = New Rect(0, 0, 32, 32)
    Sub Clear()
        Dim x As Long
        Dim y As Long
        For x = 0 To 9

            For y = 0 To 9
                'no nothing
                TheBoard(x, y) = -1
            Next
        Next
    End Sub


    Sub Draw(ByRef wbmp As WriteableBitmap)
        'just draw out board
        Dim x As Integer
        Dim y As Integer

        For x = 0 To 9
            For y = 0 To 9
                If TheBoard(x, y) > -1 Then
                    rectCell.X = TheBoard(x, y) * rectCell.Width
                    wbmpBackBuffer.Blit(New Point(296 + (y * rectCell.Width), 25 + (x * rectCell.Height)), _
                                            wbmp, _
                                            rectCell, _
                                            Colors.White, _
                                            WriteableBitmapExtensions.BlendMode.Alpha)
                End If

            Next
        Next

    End Sub

    ''' <summary>
    ''' A ball enters only an empty index-0 cell, bumping CurrentBall; True means it was full.
    ''' </summary>
    Function SpawnBall(ByRef CurrentBall As Long, ByVal CannonPos As Long, ByVal BallColor As Long) As Boolean
        If TheBoard(CannonPos, 0) < 0 Then
            TheBoard(CannonPos, 0) = BallColor
            CurrentBall = CurrentBall + 1
            Return False
        Else
            Return True
        End If
    End Function
    Sub Move()
        Dim row As Integer
        Dim col As Integer
        For row = 0 To 9
            ' Finds the rightmost empty cell from column 9 down to 1 and shifts everything to its
            ' left one step right, so a row closes at most one gap per call. For example, [R, G,
            ' -1, B] becomes [-1, R, G, B].
            For col = 9 To 1 Step -1
                If (TheBoard(row, col) < 0) Then
                    Dim btm As Integer
                    For btm = col To 1 Step -1
                        TheBoard(row, btm) = TheBoard(row, btm - 1)
                    Next
                    TheBoard(row, 0) = -1
                    Exit For
                End If
            Next
        Next
    End Sub

    Sub CheckBoard()

        Dim row As Integer
        Dim col As Integer

        Dim scol As Integer
        Dim srow As Integer

        For row = 0 To 9
            ' With equal colours in columns 4 to 8, the check at column 8 clears columns 5 to 8
            ' and leaves column 4 in place.
            For col = 9 To 3 Step -1

                If (TheBoard(row, col) >= 0) And (TheBoard(row, col - 1) = TheBoard(row, col)) And (TheBoard(row, col - 2) = TheBoard(row, col)) And (TheBoard(row, col - 3) = TheBoard(row, col)) Then
                    score = score + 10
                    For scol = col To col - 3 Step -1
                        TheBoard(row, scol) = -1
                    Next
                End If


            Next
        Next
        ' Vertical runs are checked after the horizontal pass, so cells cleared there already read
        ' -1 and no longer match.
        For col = 0 To 9
            For row = 0 To 6
                If (TheBoard(row, col) >= 0) And (TheBoard(row + 1, col) = TheBoard(row, col)) And (TheBoard(row + 2, col) = TheBoard(row, col)) And (TheBoard(row + 3, col) = TheBoard(row, col)) Then
                    score = score + 10
                    For srow = row To row + 3
                        TheBoard(srow, col) = -1
                    Next
                End If
            Next
        Next
    End Sub

End Class
