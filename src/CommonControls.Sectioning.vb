''' <summary>Input checks that a panel runs in order, showing the first complaint beside the control.</summary>
Partial Public Module CommonControls

    ''' <summary>How a limit of ValidateParameterMagnitude applies.</summary>
    Public Enum magnitudeValueTypeEnum
        magnitudeGreaterThan
        magnitudeGreaterThanOrEqualTo
        magnitudeLessThan
        magnitudeLessThanOrEqualTo
        magnitudeNoMinimum
        magnitudeNoMaximum
    End Enum

    ''' <summary>
    ''' Runs the checks in order; the first that returns a message marks Ctrl with the undefined
    ''' icon and that message as its tip. When none complains, the icon is removed.
    ''' </summary>
    Public Sub ValidateInput(ByRef Ctrl As Control, Checks As List(Of Func(Of String)), Tip As ToolTip)
        For Each Check In Checks
            Dim Message = Check()
            If Message IsNot Nothing Then
                ShowControlUndefinedIcon(Ctrl, ArrowDirection.Right, Tip, Message)
                Exit Sub
            End If
        Next
        HideControlUndefinedIcon(Ctrl)
    End Sub

    ''' <summary>
    ''' Nothing when the number in Ctrl meets both limits, else a message naming the parameter.
    ''' Each limit is a value and how it applies; magnitudeNoMinimum and magnitudeNoMaximum set no limit.
    ''' </summary>
    Public Function ValidateParameterMagnitude(Ctrl As Control, ParameterName As String, Limit1 As Double, Limit1Type As magnitudeValueTypeEnum, Limit2 As Double, Limit2Type As magnitudeValueTypeEnum) As String
        Dim Value As Double
        If Not Double.TryParse(Ctrl.Text, Value) Then Return $"{ParameterName} must be a number."
        For Each Limit In {Tuple.Create(Limit1, Limit1Type), Tuple.Create(Limit2, Limit2Type)}
            Select Case Limit.Item2
                Case magnitudeValueTypeEnum.magnitudeGreaterThan
                    If Not Value > Limit.Item1 Then Return $"{ParameterName} must be greater than {Limit.Item1}."
                Case magnitudeValueTypeEnum.magnitudeGreaterThanOrEqualTo
                    If Not Value >= Limit.Item1 Then Return $"{ParameterName} must be greater than or equal to {Limit.Item1}."
                Case magnitudeValueTypeEnum.magnitudeLessThan
                    If Not Value < Limit.Item1 Then Return $"{ParameterName} must be less than {Limit.Item1}."
                Case magnitudeValueTypeEnum.magnitudeLessThanOrEqualTo
                    If Not Value <= Limit.Item1 Then Return $"{ParameterName} must be less than or equal to {Limit.Item1}."
            End Select
        Next
        Return Nothing
    End Function

End Module
