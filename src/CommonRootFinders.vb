''' <summary>
''' Root finders the caller drives: it asks GetNextEvaluation for an X, works out f(X) and hands it
''' back with AddEvaluation (or AddErroredEvaluation when f could not be worked out), until
''' IterationComplete says the root is found or the search failed.
''' </summary>
Public Module CommonRootFinders

    Public Enum RootFinderErrorEnum
        none = 0
        MaxIterationsReached = 1
        NoBracket = 2
    End Enum

    ''' <summary>Newton's method kept inside a bracket [XLow, XHigh]; steps that leave it bisect instead.</summary>
    Public Class NewtonBracketed
        Private XLow As Double, XHigh As Double
        Private FLow As Double = Double.NaN, FHigh As Double = Double.NaN
        Private XNext As Double
        Private ReadOnly MaxIterations As Integer
        Private ReadOnly Tolerance As Double
        Private Iterations As Integer
        Private Converged As Boolean

        Public Sub New(XLow As Double, XHigh As Double, Guess As Double, MaxIterations As Integer, Tolerance As Double)
            Me.XLow = XLow : Me.XHigh = XHigh
            XNext = Math.Min(Math.Max(Guess, XLow), XHigh)
            Me.MaxIterations = MaxIterations
            Me.Tolerance = Tolerance
        End Sub

        Public Function GetNextEvaluation(Optional Reserved As Boolean = False) As Double
            Return XNext
        End Function

        Public Sub AddEvaluation(X As Double, F As Double, Slope As Double)
            Iterations += 1
            If Math.Abs(F) <= Tolerance Then Converged = True : Return
            ' Keep the bracket: the side whose f has the same sign moves to X.
            If Double.IsNaN(FLow) OrElse Math.Sign(F) = Math.Sign(FLow) OrElse Not Double.IsNaN(FHigh) AndAlso Math.Sign(F) <> Math.Sign(FHigh) Then
                If Double.IsNaN(FHigh) OrElse Math.Sign(F) <> Math.Sign(FHigh) Then XLow = X : FLow = F Else XHigh = X : FHigh = F
            Else
                XHigh = X : FHigh = F
            End If
            Dim Newton = If(Slope <> 0, X - F / Slope, Double.NaN)
            XNext = If(Double.IsNaN(Newton) OrElse Newton <= Math.Min(XLow, XHigh) OrElse Newton >= Math.Max(XLow, XHigh), 0.5 * (XLow + XHigh), Newton)
            If Math.Abs(XNext - X) <= Tolerance * Math.Max(1, Math.Abs(X)) Then Converged = True
        End Sub

        ''' <summary>An X where f failed: the search steps back halfway to the low end.</summary>
        Public Sub AddErroredEvaluation(X As Double)
            Iterations += 1
            XHigh = X
            XNext = 0.5 * (XLow + X)
        End Sub

        Public Function IterationComplete(ByRef ErrorCode As RootFinderErrorEnum) As Boolean
            ErrorCode = RootFinderErrorEnum.none
            If Converged Then Return True
            If Iterations >= MaxIterations Then ErrorCode = RootFinderErrorEnum.MaxIterationsReached : Return True
            Return False
        End Function
    End Class

    ''' <summary>
    ''' A bracketing search in [XLow, XHigh] from X0: steps outward from X0 until f changes sign,
    ''' then closes in by regula falsi (Illinois) with bisection, until |f| ≤ FTolerance or the
    ''' bracket is narrower than Tolerance × Relax.
    ''' </summary>
    Public Class Brent
        Private ReadOnly XMin As Double, XMax As Double
        Private ReadOnly Tolerance As Double, FTolerance As Double
        Private ReadOnly MaxIterations As Integer
        Private A As Double = Double.NaN, FA As Double, B As Double = Double.NaN, FB As Double
        Private XNext As Double, StepSize As Double
        Private Iterations As Integer, Side As Integer
        Private Converged As Boolean

        Public Sub New(X0 As Double, Tolerance As Double, Relax As Double, XLow As Double, XHigh As Double, MaxIterations As Integer, FTolerance As Double)
            XMin = XLow : XMax = XHigh
            XNext = Math.Min(Math.Max(X0, XLow), XHigh)
            Me.Tolerance = Tolerance * Math.Max(Relax, 0.000001)
            Me.FTolerance = FTolerance
            Me.MaxIterations = MaxIterations
            StepSize = Math.Max(Math.Abs(X0) * 0.05, 0.1)
        End Sub

        Public ReadOnly Property GetNextEvaluation As Double
            Get
                Return XNext
            End Get
        End Property

        Public Sub AddEvaluation(X As Double, F As Double)
            Iterations += 1
            If Math.Abs(F) <= FTolerance Then Converged = True : Return
            If Double.IsNaN(A) Then
                A = X : FA = F
            ElseIf Double.IsNaN(B) Then
                If Math.Sign(F) <> Math.Sign(FA) Then
                    B = X : FB = F
                Else
                    If Math.Abs(F) < Math.Abs(FA) Then A = X : FA = F
                End If
            ElseIf Math.Sign(F) = Math.Sign(FA) Then
                A = X : FA = F
                If Side = -1 Then FB /= 2
                Side = -1
            Else
                B = X : FB = F
                If Side = 1 Then FA /= 2
                Side = 1
            End If
            If Double.IsNaN(B) Then
                ' Still looking for a sign change: step both ways, wider each time.
                Dim Dir = If(Iterations Mod 2 = 1, 1, -1)
                XNext = Math.Min(Math.Max(A + Dir * StepSize, XMin), XMax)
                If Dir = -1 Then StepSize *= 2
            Else
                If Math.Abs(B - A) <= Tolerance Then Converged = True : Return
                Dim X1 = (A * FB - B * FA) / (FB - FA)
                If Double.IsNaN(X1) OrElse X1 <= Math.Min(A, B) OrElse X1 >= Math.Max(A, B) Then X1 = 0.5 * (A + B)
                XNext = X1
            End If
        End Sub

        ''' <summary>An X where f failed: the search moves back toward the last good point.</summary>
        Public Sub AddErroredEvaluation(X As Double)
            Iterations += 1
            XNext = If(Double.IsNaN(A), 0.5 * (X + XMin), 0.5 * (X + A))
        End Sub

        Public Function IterationComplete(ByRef ErrorCode As RootFinderErrorEnum) As Boolean
            ErrorCode = RootFinderErrorEnum.none
            If Converged Then Return True
            If Iterations >= MaxIterations Then
                ErrorCode = If(Double.IsNaN(B), RootFinderErrorEnum.NoBracket, RootFinderErrorEnum.MaxIterationsReached)
                Return True
            End If
            Return False
        End Function
    End Class

End Module
