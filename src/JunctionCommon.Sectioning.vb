''' <summary>The junction's transient output choice, read by the Analysis Setup output sections.</summary>
Partial Public Class JunctionCommon

    ''' <summary>Whether the transient output keeps this junction's parameters.</summary>
    Public TransientOutput As Boolean = True

End Class

''' <summary>A junction's data that depends on its type.</summary>
Partial Public Class SpecificJunctionData
    ''' <summary>How many parameters the junction's type writes to the transient output.</summary>
    Public NumTransientOutput As Integer
End Class
