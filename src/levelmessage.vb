''' <summary>
''' Holds three text lines, each with its own x position.
''' </summary>
Public Class levelmessage

    Public Property x1 As Long
    Public Property x2 As Long
    Public Property x3 As Long
    Public Property str1 As String
    Public Property str2 As String
    Public Property str3 As String

End Class
