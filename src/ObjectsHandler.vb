''' <summary>
''' Declares no members, so it has neither state nor behaviour of its own.
''' </summary>
Public Class ObjectsHandler
End Class
