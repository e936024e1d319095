' Stand-in for the NationalInstruments complex number type: only the members the program calls.

Namespace NationalInstruments

    ''' <summary>A complex number in double precision.</summary>
    Public Structure ComplexDouble

        Public Real As Double
        Public Imaginary As Double

        Public Sub New(real As Double, imaginary As Double)
            Me.Real = real
            Me.Imaginary = imaginary
        End Sub

        ''' <summary>The modulus |z|.</summary>
        Public ReadOnly Property Magnitude As Double
            Get
                Return New System.Numerics.Complex(Real, Imaginary).Magnitude
            End Get
        End Property

        ''' <summary>Builds complex numbers from matching arrays of real and imaginary parts.</summary>
        Public Shared Function ComposeArray(realParts As Double(), imaginaryParts As Double()) As ComplexDouble()
            If realParts.Length <> imaginaryParts.Length Then Throw New ArgumentException("The real and imaginary arrays differ in length.")
            Dim Result(realParts.Length - 1) As ComplexDouble
            For i = 0 To realParts.Length - 1
                Result(i) = New ComplexDouble(realParts(i), imaginaryParts(i))
            Next
            Return Result
        End Function

        Public Shared Operator /(a As ComplexDouble, b As ComplexDouble) As ComplexDouble
            Dim q = New System.Numerics.Complex(a.Real, a.Imaginary) / New System.Numerics.Complex(b.Real, b.Imaginary)
            Return New ComplexDouble(q.Real, q.Imaginary)
        End Operator

        Public Overrides Function ToString() As String
            Return $"{Real} + {Imaginary}i"
        End Function

    End Structure

End Namespace
