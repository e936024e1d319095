''' <summary>A pipe of the model.</summary>
Public Class Pipe_Cls

    Public ThisIsATempObj As Boolean

End Class
