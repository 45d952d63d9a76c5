''' <summary>
''' Reports the item as present without inspecting any shell state.
''' </summary>
Public Class HiddenItem29 : Inherits HiddenItem
    ''' <summary>
    ''' This test always returns true.
    ''' </summary>
    Public Overrides Function TryRead() As Boolean
        Try
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
