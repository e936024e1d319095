''' <summary>File work of the transient run.</summary>
Public Module FileIO_Mod

    ''' <summary>
    ''' Cuts the transient output file after the solver's current time, so that a run continued
    ''' from a checkpoint at this step does not write a step twice.
    ''' </summary>
    Public Sub TruncateOUTFileToCurrentTimeStep()
        If TransOutFile Is Nothing Then Return
        TransOutFile.TruncateAfterTime(CDbl(TransientOutputFile.SolverModuleValue("CurrentTime", LastTimeWritten)))
    End Sub

End Module
