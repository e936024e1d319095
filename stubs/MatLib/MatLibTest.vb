' Stand-in for the MatLib maths library: reports the library's own version, which the build keeps
' equal to the program's (Directory.Build.props).
Public Module MatLibTest

    ''' <summary>1 the major, 2 the minor, 3 the build number of this library; 0 otherwise.</summary>
    Public Function VerInfo(Part As Integer) As Integer
        Dim Ver = GetType(MatLibTest).Assembly.GetName().Version
        Select Case Part
            Case 1 : Return Ver.Major
            Case 2 : Return Ver.Minor
            Case 3 : Return Ver.Build
            Case Else : Return 0
        End Select
    End Function

End Module
