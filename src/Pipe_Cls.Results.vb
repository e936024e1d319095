''' <summary>The pipe's label in the results.</summary>
Partial Public Class Pipe_Cls

    ''' <summary>
    ''' The pipe's label, "P" and its number, then its name in brackets when it has one and
    ''' WithName is set. The other arguments are not used.
    ''' </summary>
    Public Function NumberAndName(Optional WithName As Boolean = True, Optional Unused1 As Integer = 1, Optional Unused2 As Boolean = False) As String
        If WithName AndAlso Name <> "" Then Return $"P{Number} ({Name})"
        Return $"P{Number}"
    End Function

End Class
