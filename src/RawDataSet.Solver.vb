''' <summary>
''' The data table's interpolation as the solver asks for it. The solver's tables hold solver units
''' (X in seconds for transient profiles); XUnits and YUnits name the units the user gave.
''' </summary>
Partial Public Class RawDataSet


    ''' <summary>The rows sorted by X (the user may give them in any order).</summary>
    Private Function SortedRows() As List(Of Double())
        Return Rows.OrderBy(Function(r) r(0)).ToList
    End Function

    ''' <summary>
    ''' Y of a group at X by linear interpolation between the rows around X. Outside the table the
    ''' end rows' line is extended when Extrapolate is set, else the end value is held; Extrapolated
    ''' tells which happened. StartRow is where a search may begin (unused: the table is short).
    ''' </summary>
    Public Function GetInterpolatedValueSolverUnits(X As Double, Optional Group As Integer = 1, Optional Extrapolate As Boolean = False,
                                                    Optional StartRow As Integer = 0, Optional ByRef Extrapolated As Boolean = False,
                                                    Optional Reserved1 As Boolean = False, Optional Reserved2 As Boolean = False) As Double
        Return Interpolate(SortedRows(), 0, Group, X, Extrapolate, Extrapolated)
    End Function

    ''' <summary>The same interpolation in the user's units (the table's own).</summary>
    Public Function GetInterpolatedValue(X As Double, Optional Group As Integer = 1, Optional Extrapolate As Boolean = False,
                                         Optional Reserved As Boolean = False, Optional StartRow As Integer = 0) As Double
        Return Interpolate(SortedRows(), 0, Group, X, Extrapolate, False)
    End Function

    ''' <summary>X at which a group's Y equals Y, interpolating the table the other way (Y must be monotonic).</summary>
    Public Function GetInterpolatedXValueFromY(Y As Double, Optional Group As Integer = 1, Optional Extrapolate As Boolean = False,
                                               Optional StartRow As Integer = 0, Optional Reserved As Boolean = False) As Double
        Return Interpolate(Rows.OrderBy(Function(r) r(Group)).ToList, Group, 0, Y, Extrapolate, False)
    End Function

    ''' <summary>dY/dX of a group at X: the slope of the rows' segment around X.</summary>
    Public Function GetContinuousDerivativeInterpolatedDataSolverUnits(X As Double, Optional Group As Integer = 1, Optional Extrapolate As Boolean = False,
                                                                       Optional StartRow As Integer = 0, Optional Reserved As Boolean = False) As Double
        Dim R = SortedRows()
        If R.Count < 2 Then Return 0
        Dim i = 1
        Do While i < R.Count - 1 AndAlso X > R(i)(0)
            i += 1
        Loop
        Dim dX = R(i)(0) - R(i - 1)(0)
        Return If(dX = 0, 0, (R(i)(Group) - R(i - 1)(Group)) / dX)
    End Function

    ''' <summary>The first and last X of the table.</summary>
    Public Function FirstValidSolverXValue(Optional Group As Integer = 1) As Double
        If Rows.Count = 0 Then Return 0
        Return Rows.Min(Function(r) r(0))
    End Function

    Public Function LastValidSolverXValue(Optional Group As Integer = 1) As Double
        If Rows.Count = 0 Then Return 0
        Return Rows.Max(Function(r) r(0))
    End Function

    Public ReadOnly Property GetMaxXValue As Double
        Get
            Return LastValidSolverXValue()
        End Get
    End Property

    Public Function XValueSolverUnits(Row As Integer) As Double
        Return XValue(Row)
    End Function

    Public Function YValueSolverUnits(Row As Integer, Optional Group As Integer = 1) As Double
        Return YValue(Row, Group)
    End Function

    ''' <summary>Linear interpolation of column YCol against column XCol of rows sorted by XCol.</summary>
    Private Shared Function Interpolate(R As List(Of Double()), XCol As Integer, YCol As Integer, X As Double, Extrapolate As Boolean, ByRef Extrapolated As Boolean) As Double
        Extrapolated = False
        If R.Count = 0 Then Return 0
        If R.Count = 1 Then Return R(0)(YCol)
        Dim Last = R.Count - 1
        If X <= R(0)(XCol) OrElse X >= R(Last)(XCol) Then
            Extrapolated = X < R(0)(XCol) OrElse X > R(Last)(XCol)
            If Not Extrapolate Then Return If(X <= R(0)(XCol), R(0)(YCol), R(Last)(YCol))
        End If
        Dim i = 1
        Do While i < Last AndAlso X > R(i)(XCol)
            i += 1
        Loop
        Dim x0 = R(i - 1)(XCol), x1 = R(i)(XCol)
        If x1 = x0 Then Return R(i)(YCol)
        Return R(i - 1)(YCol) + (R(i)(YCol) - R(i - 1)(YCol)) * (X - x0) / (x1 - x0)
    End Function

End Class
