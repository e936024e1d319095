''' <summary>Help topics that messages and dialogs can point at.</summary>
Public Class HelpSource
    Public Enum HelpEnum
        None = 0
        ZeroLengthConnectorRestrictions = 1
    End Enum
End Class
