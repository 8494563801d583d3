''' <summary>
''' Empty class body; tests find it among open forms and read its tb_Debug1 text.
''' </summary>
Public Class Debug1

End Class
