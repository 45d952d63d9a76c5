''' <summary>
''' Converts the timestamps stored in shell item blocks.
''' </summary>
Public Class DateConverter

    ''' <summary>
    ''' Converts a Windows FILETIME (100-nanosecond intervals since 1601-01-01 UTC) into a Date
    ''' in UTC. A value out of range throws.
    ''' </summary>
    Public Shared Function FromFiletime(filetime As Long) As Date
        Return Date.FromFileTimeUtc(filetime)
    End Function

End Class
