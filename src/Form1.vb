''' <summary>
''' The program's form. It is never shown: Module1 keeps the log lines in List1 and walks them again.
''' </summary>
Public Class Form1
    Inherits Form

    Friend WithEvents List1 As New ListBox

    Public Sub New()
        Controls.Add(List1)
    End Sub

End Class
