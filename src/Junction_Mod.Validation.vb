''' <summary>Checks of an input box's text, each giving Nothing when the text passes or else the message to show.</summary>
Partial Public Module Junction_Mod

    Public Function ValidateRequiredInput(Ctrl As Control) As String
        If Ctrl.Text.Trim = "" Then Return "A value is required."
        Return Nothing
    End Function

    Public Function ValidateNumericInput(Ctrl As Control) As String
        Dim Value As Double
        If Not Double.TryParse(Ctrl.Text, Value) Then Return "The value must be a number."
        Return Nothing
    End Function

End Module
