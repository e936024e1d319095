' Stand-in for the NationalInstruments DSP transforms: the forward FFT the program calls, done by
' MathNet.Numerics.

Imports MathNet.Numerics.IntegralTransforms

Namespace NationalInstruments.Analysis.Dsp

    ''' <summary>Fourier transforms.</summary>
    Public NotInheritable Class Transforms

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The forward discrete Fourier transform X(k) = sum of x(n)·exp(-2πikn/N), unscaled, of any
        ''' length N, done in place: the array holds the spectrum afterwards.
        ''' </summary>
        Public Shared Sub Fft(data As ComplexDouble())
            Dim Work(data.Length - 1) As System.Numerics.Complex
            For i = 0 To data.Length - 1
                Work(i) = New System.Numerics.Complex(data(i).Real, data(i).Imaginary)
            Next
            ' Matlab convention: exponent -1 forward, no scaling on the forward transform.
            Fourier.Forward(Work, FourierOptions.Matlab)
            For i = 0 To data.Length - 1
                data(i) = New ComplexDouble(Work(i).Real, Work(i).Imaginary)
            Next
        End Sub

    End Class

End Namespace
