''' <summary>The transient run's output file beside the project.</summary>
Partial Public Class TransientOutputFile
End Class
