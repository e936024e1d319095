''' <summary>A pipe of the model.</summary>
Partial Public Class Pipe_Cls

    Public ThisIsATempObj As Boolean
    Public Number As Integer
    Public Name As String = ""
    ''' <summary>The junctions at the pipe's ends, as indexes into JctObj.</summary>
    Public UpstreamJctIndex As Integer, DownstreamJctIndex As Integer

End Class
