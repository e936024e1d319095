''' <summary>The transient run's output file beside the project.</summary>
Public Class TransientOutputFile
End Class
