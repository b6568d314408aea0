''' <summary>
''' Empty form class with no members, fields or handlers declared.
''' </summary>
Public Class Form1

End Class
