''' <summary>The pipe's fluid as the pulsation's pump cycle reads it.</summary>
Partial Public Class Pipe_Cls

    Private mBulkMod As Single

    ''' <summary>The bulk modulus of the pipe's fluid (psi): the system fluid's unless set.</summary>
    Public Property bulkMod As Single
        Get
            If mBulkMod > 0 OrElse SystemData Is Nothing Then Return mBulkMod
            Return CSng(SystemData.BulkModulus * Units_Mod.Convert_To_psid(SystemData.BulkModulusUnits))
        End Get
        Set(value As Single)
            mBulkMod = value
        End Set
    End Property

End Class

Partial Public Class Pipe_Cls
    ''' <summary>The highest percentage of the API 674 limit at any station of the pipe in the last check.</summary>
    Public PFAMaxPercentOfAPILimit As Single
End Class

Partial Public Module ComponentData
    Partial Public Class ParameterDataType
        ''' <summary>SI units are the user's default (the API 674 messages then give kPa).</summary>
        Public SIDefault As Boolean
    End Class
End Module
