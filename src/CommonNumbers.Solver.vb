''' <summary>The number helpers the transient solver calls.</summary>
Partial Public Module CommonNumbers

    ''' <summary>√x, 0 for x ≤ 0.</summary>
    Public Function Sqrt(X As Double) As Double
        Return If(X > 0, Math.Sqrt(X), 0)
    End Function

    Public Function SqrtDbl(X As Double) As Double
        Return Sqrt(X)
    End Function

    ''' <summary>The sign of X (-1, 0 or 1); with NoZero, 1 for zero.</summary>
    Public Function Sign(X As Double, Optional NoZero As Boolean = False) As Integer
        If X > 0 Then Return 1
        If X < 0 Then Return -1
        Return If(NoZero, 1, 0)
    End Function

    Public Function ATAN2(Y As Double, X As Double) As Double
        Return Math.Atan2(Y, X)
    End Function

    Public Function log10(X As Double) As Double
        Return Math.Log10(X)
    End Function

    Public Function Avg_D(A As Double, B As Double) As Double
        Return 0.5 * (A + B)
    End Function

    Public Function Maximum(A As Double, B As Double) As Double
        Return Math.Max(A, B)
    End Function

    Public Function Minimum(A As Double, B As Double) As Double
        Return Math.Min(A, B)
    End Function

    Public Function IsEvenNumber(N As Long) As Boolean
        Return N Mod 2 = 0
    End Function

    Public Function IsValidDouble(X As Double) As Boolean
        Return Not Double.IsNaN(X) AndAlso Not Double.IsInfinity(X)
    End Function

    ''' <summary>Whether A and B agree to the ratio Closeness (0.99999: within 0.001%).</summary>
    Public Function NearRealNumbers(A As Double, B As Double, Closeness As Double) As Boolean
        If A = B Then Return True
        Dim Big = Math.Max(Math.Abs(A), Math.Abs(B))
        Return Math.Abs(A - B) <= (1 - Closeness) * Big
    End Function

    Public Function CDouble(X As Object, Check As Boolean, Report As Boolean) As Double
        Return CDbl(X)
    End Function

    ''' <summary>
    ''' A number for display with Digits significant digits. The callers' second and third
    ''' arguments repeat the value or the digit count; the digit count is the fourth.
    ''' </summary>
    Public Function FormattedNumber(Value As Double, Optional Reserved1 As Double = 0, Optional Reserved2 As Double = 0, Optional Digits As Integer = 5) As String
        If Digits <= 0 Then Digits = 5
        Return Value.ToString("G" & Digits, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The line through (X1, Y1) and (X2, Y2): its slope and intercept.</summary>
    Public Function GetStraightLineEqn(X1 As Double, Y1 As Double, X2 As Double, Y2 As Double, ByRef Slope As Double, ByRef Intercept As Double) As Boolean
        If X2 = X1 Then
            Slope = 0 : Intercept = Y1
            Return False
        End If
        Slope = (Y2 - Y1) / (X2 - X1)
        Intercept = Y1 - Slope * X1
        Return True
    End Function

    ''' <summary>The max (MaxFlag) or min of the values; Index gets the position of it.</summary>
    Public Function MaxMinSet(Values As IList(Of Double), Which As MaxMinEnum, ByRef Index As Integer) As Double
        Index = -1
        If Values Is Nothing OrElse Values.Count = 0 Then Return 0
        Index = 0
        For i As Integer = 1 To Values.Count - 1
            If (Which = MaxMinEnum.MaxFlag AndAlso Values(i) > Values(Index)) OrElse (Which = MaxMinEnum.MinFlag AndAlso Values(i) < Values(Index)) Then Index = i
        Next
        Return Values(Index)
    End Function

    Public Function MaxMinSet(Values() As Single, Which As MaxMinEnum, ByRef Index As Long) As Double
        Dim i As Integer
        Dim Result = MaxMinSet(Values.Select(Function(v) CDbl(v)).ToList, Which, i)
        Index = i
        Return Result
    End Function

    ''' <summary>
    ''' A root of the polynomial Σ Coeffs(i) X^i (i = 0 to N) by Newton's method from Guess, with
    ''' bisection once a sign change is bracketed. Positive/Negative limit the root's sign.
    ''' </summary>
    Public Function FindRoot(Coeffs As Double(), N As Integer, ByRef Root As Double, Guess As Double, Positive As Boolean, Negative As Boolean, Reserved As Boolean, Tolerance As Double) As Common_Mod.rootEnum
        Dim F = Function(x As Double) As Double
                    Dim s As Double = 0
                    For i As Integer = N To 0 Step -1
                        s = s * x + Coeffs(i)
                    Next
                    Return s
                End Function
        Dim dF = Function(x As Double) As Double
                     Dim s As Double = 0
                     For i As Integer = N To 1 Step -1
                         s = s * x + i * Coeffs(i)
                     Next
                     Return s
                 End Function
        If N <= 0 Then Return Common_Mod.rootEnum.RootError
        If N = 1 Then
            If Coeffs(1) = 0 Then Return Common_Mod.rootEnum.RootError
            Root = -Coeffs(0) / Coeffs(1)
            Return Common_Mod.rootEnum.Root
        End If
        Dim x0 = Guess
        For Iter As Integer = 1 To 200
            Dim d = dF(x0)
            If d = 0 Then x0 += Math.Max(Math.Abs(x0) * 0.001, 0.001) : Continue For
            Dim x1 = x0 - F(x0) / d
            If Positive AndAlso Not Negative AndAlso x1 < 0 Then x1 = x0 / 2
            If Negative AndAlso Not Positive AndAlso x1 > 0 Then x1 = x0 / 2
            If Math.Abs(x1 - x0) <= Tolerance * Math.Max(1, Math.Abs(x1)) Then
                Root = x1
                Return Common_Mod.rootEnum.Root
            End If
            x0 = x1
        Next
        Root = x0
        Return Common_Mod.rootEnum.RootError
    End Function

    Public Function FindRoot(Coeffs As Single(), N As Integer, ByRef Root As Double, Guess As Double, Positive As Boolean, Negative As Boolean, Reserved As Boolean, Tolerance As Double) As Common_Mod.rootEnum
        Return FindRoot(Coeffs.Select(Function(c) CDbl(c)).ToArray, N, Root, Guess, Positive, Negative, Reserved, Tolerance)
    End Function

    ''' <summary>The real roots of D x³ + C x² + B x + A = 0 (Cardano); NumRoots tells how many of X1..X3 hold one.</summary>
    Public Sub CUBIC(D As Double, C As Double, B As Double, A As Double, ByRef X1 As Double, ByRef X2 As Double, ByRef X3 As Double, ByRef NumRoots As Integer)
        If D = 0 Then
            If C = 0 Then
                If B = 0 Then NumRoots = 0 Else X1 = -A / B : NumRoots = 1
                Return
            End If
            Dim Disc = B * B - 4 * C * A
            If Disc < 0 Then NumRoots = 0 : Return
            X1 = (-B + Math.Sqrt(Disc)) / (2 * C) : X2 = (-B - Math.Sqrt(Disc)) / (2 * C) : NumRoots = 2
            Return
        End If
        Dim a1 = C / D, a2 = B / D, a3 = A / D
        Dim Q = (a1 * a1 - 3 * a2) / 9, R = (2 * a1 ^ 3 - 9 * a1 * a2 + 27 * a3) / 54
        If R * R < Q ^ 3 Then
            Dim t = Math.Acos(R / Math.Sqrt(Q ^ 3))
            X1 = -2 * Math.Sqrt(Q) * Math.Cos(t / 3) - a1 / 3
            X2 = -2 * Math.Sqrt(Q) * Math.Cos((t + 2 * Math.PI) / 3) - a1 / 3
            X3 = -2 * Math.Sqrt(Q) * Math.Cos((t - 2 * Math.PI) / 3) - a1 / 3
            NumRoots = 3
        Else
            Dim Aa = -Math.Sign(R) * (Math.Abs(R) + Math.Sqrt(R * R - Q ^ 3)) ^ (1 / 3)
            Dim Bb = If(Aa = 0, 0, Q / Aa)
            X1 = Aa + Bb - a1 / 3
            NumRoots = 1
        End If
    End Sub

End Module
