''' <summary>
''' Reports the item as present without inspecting any shell state.
''' </summary>
Public Class HiddenItem29 : Inherits HiddenItem
    ''' <summary>
    ''' This test always returns true.
    ''' </summary>
    Public Overrides Function TryRead() As Boolean
        Return True
    End Function

End Class
