''' <summary>
''' Declares the fSplash form class, which adds no members of its own.
''' </summary>
Public Class fSplash

End Class
