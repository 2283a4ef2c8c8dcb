''' <summary>
''' Declares no members and holds no code or state.
''' </summary>
Public Class ExtHelper

End Class
