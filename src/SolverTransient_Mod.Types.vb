' Declares small types for this partial module: a closing/opening selector and a pipe-plus-section
' index pair.
Option Strict Off
Partial Module SolverTransient_Mod

    Private Enum rvMaxRateEnum
        rvMaxRateClosing
        rvMaxRateOpening
    End Enum

    Public Structure PipeAndSection
        Dim PipeIndex, SectionIndex As Integer
    End Structure

End Module
