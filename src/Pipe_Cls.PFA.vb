''' <summary>The pipe's sectioning, as the pulsation panel reads it.</summary>
Partial Public Class Pipe_Cls

    ''' <summary>The number of computing sections the pipe is divided into.</summary>
    Public NSections As Integer

End Class
