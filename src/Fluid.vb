Imports System.Globalization

''' <summary>
''' A working fluid with its own property correlations: each property is a polynomial in
''' temperature (in TemperatureUnits), c0 + c1 T + c2 T^2 + ...
''' </summary>
Partial Public Class Fluid

    Public FluidType As Integer
    Public FluidName As String = ""
    Public FluidNameAlias As String = ""
    Public TemperatureUnits As String = "deg. F"
    Public DensityUnits As String = "lbm/ft3"
    Public ViscosityUnits As String = "lbm/sec-ft"
    Public VaporPressureUnits As String = "psia"
    Public BulkModulusUnits As String = "psia"
    Public RefPropComposition As Double() = {1.0}

    Public DensityCoefs As Double() = {}
    Public ViscosityCoefs As Double() = {}
    Public VaporPressureCoefs As Double() = {}
    Public BulkModulusCoefs As Double() = {}

    ' Correlations of the fluids the program knows by name, in deg. F, lbm/ft3, lbm/sec-ft and psia,
    ' fitted over 40 to 200 deg. F.
    Private Shared ReadOnly Library As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"Water", "Water|deg. F|lbm/ft3|lbm/sec-ft|psia|psia|62.3227 0.00736049 -0.000118746 0.000000116195|0.00194117 -0.0000314616 0.000000247003 -0.000000000954256 0.0000000000014408|0.395869 -0.0185932 0.000395073 -0.00000294989 0.0000000141506|257703 1269.89 -5.23747"}}

    Private Shared Function Evaluate(Coefs As Double(), T As Double) As Double
        Dim Result = 0.0
        For I = Coefs.Length - 1 To 0 Step -1
            Result = Result * T + Coefs(I)
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Reads a fluid from its text: "Name|T units|density units|viscosity units|vapour pressure
    ''' units|bulk modulus units|density coefficients|viscosity ...|vapour pressure ...|bulk modulus ...",
    ''' coefficients separated by spaces. A bare name takes that fluid from the program's library.
    ''' </summary>
    Public Function ParseData(Text As String, ShowErrors As Boolean, KeepName As Boolean) As Boolean
        If Not Text.Contains("|") AndAlso Library.ContainsKey(Text.Trim) Then Text = Library(Text.Trim)
        Dim Parts = Text.Split("|"c)
        Try
            If Parts.Length <> 10 Then Throw New FormatException($"A fluid needs 10 fields; '{Text}' has {Parts.Length}.")
            If Not KeepName Then FluidName = Parts(0).Trim : FluidNameAlias = FluidName
            TemperatureUnits = Parts(1).Trim
            DensityUnits = Parts(2).Trim
            ViscosityUnits = Parts(3).Trim
            VaporPressureUnits = Parts(4).Trim
            BulkModulusUnits = Parts(5).Trim
            Dim Coefs = Function(s As String) s.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(v) Double.Parse(v, CultureInfo.InvariantCulture)).ToArray
            DensityCoefs = Coefs(Parts(6))
            ViscosityCoefs = Coefs(Parts(7))
            VaporPressureCoefs = Coefs(Parts(8))
            BulkModulusCoefs = Coefs(Parts(9))
            Return True
        Catch ex As FormatException
            If ShowErrors Then ShowMessage(ex, Nothing, "The fluid data could not be read.")
            Return False
        End Try
    End Function

    ''' <summary>Takes the correlations of a fluid of the program's library by its name.</summary>
    Public Function LoadFromLibrary() As Boolean
        Return Library.ContainsKey(FluidName) AndAlso ParseData(Library(FluidName), False, True)
    End Function

    Public Function GetDensityValue(T As Double, Extrapolate As Boolean) As Double
        If DensityCoefs.Length = 0 Then LoadFromLibrary()
        Return Evaluate(DensityCoefs, T)
    End Function

    Public Function GetViscosityValue(T As Double, Extrapolate As Boolean) As Double
        If ViscosityCoefs.Length = 0 Then LoadFromLibrary()
        Return Evaluate(ViscosityCoefs, T)
    End Function

    Public Function GetVaporPressureValue(T As Double) As Double
        If VaporPressureCoefs.Length = 0 Then LoadFromLibrary()
        Return Evaluate(VaporPressureCoefs, T)
    End Function

    Public Function GetBulkModulusValue(T As Double, Extrapolate As Boolean) As Double
        If BulkModulusCoefs.Length = 0 Then LoadFromLibrary()
        Return Evaluate(BulkModulusCoefs, T)
    End Function

End Class
