' Angle, distance and random-range helpers, plus sine and cosine lookup tables for each whole
' degree. `BuildTables` must run before `My_Cos` or `My_Sin` are read, or they return zero.
Imports System.Windows

Public Class Trig
    Public Shared My_Cos(359) As Single
    Public Shared My_Sin(359) As Single

    Public Shared Function CalculatePointAngle(ByVal pointStart As Point, ByVal pointEnd As Point) As Double
        Dim dReturnValue As Double
        Dim dRadians As Double
        ' The Y difference is negated because screen Y grows downward, so from (0,0) to (0,-10)
        ' gives 90 degrees.
        Dim dY As Double = -(pointEnd.Y - pointStart.Y)
        Dim dX As Double = (pointEnd.X - pointStart.X)

        dRadians = Math.Atan2(dY, dX)

        ' `Atan2` returns -π to π; adding 2π maps this onto 0 to 2π, so results fall in [0, 360).
        If (dRadians < 0) Then
            dRadians = dRadians + (2 * Math.PI)
        End If

        dReturnValue = RadiansToDegrees(dRadians)

        Return dReturnValue
    End Function

    Public Shared Function CalculatePointDistance(ByVal pointStart As Point, ByVal pointEnd As Point) As Double
        Dim dReturnValue As Double
        Dim dYSquared, dXSquared As Double

        dYSquared = Math.Pow((pointEnd.Y - pointStart.Y), 2)
        dXSquared = Math.Pow((pointEnd.X - pointStart.X), 2)
        dReturnValue = Math.Sqrt(dYSquared + dXSquared)

        Return dReturnValue
    End Function

    Public Shared Function RadiansToDegrees(ByVal angle As Double) As Double
        Return (angle * 180 / Math.PI)
    End Function

    Public Shared Function DegreesToRadians(ByVal angle As Double) As Double
        Return (angle * Math.PI / 180)
    End Function

    Public Shared Function rndRange(ByVal first As Long, ByVal last As Long) As Long

        ' `CLng` rounds rather than truncates, so `last` itself can be returned, with the two end
        ' values drawn half as often as inner ones.
        Return CLng(Rnd() * (last - first) + first)
    End Function

    Public Shared Sub BuildTables()

        Dim i As Integer
        Dim rad As Single

        For i = 0 To 359

            ' Values are narrowed to `Single` on storage.
            rad = (i * Math.PI / 180)

            My_Cos(i) = Math.Cos(rad)
            My_Sin(i) = Math.Sin(rad)

        Next

    End Sub


End Class
