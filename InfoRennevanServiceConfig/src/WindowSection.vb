''' <summary>
''' Public class with no members, so it adds no behavior.
''' </summary>
Public Class WindowSection

End Class
