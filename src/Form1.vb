''' <summary>
''' Declares an empty form class with no members and no behavior of its own.
''' </summary>
Public Class Form1

End Class
