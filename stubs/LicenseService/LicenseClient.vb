' Stand-in for the licence service. No licence server can be reached here, so every request is
' refused and no licensee is known. Nothing can make it grant a licence.
Public NotInheritable Class LicenseClient

    Public Const RefusalMessage As String = "No licence is available: the licence service refused the request."

    Private Sub New()
    End Sub

    ''' <summary>Whether the licence manager program is running on this machine: it is not.</summary>
    Public Shared Function IsManagerRunning() As Boolean
        Return False
    End Function

    ''' <summary>Asks for a licence for a feature ("APP", "SSL", "PFA"); always refused.</summary>
    Public Shared Function RequestLicense(Feature As String, ByRef Message As String) As Boolean
        Message = RefusalMessage
        Return False
    End Function

    ''' <summary>A field of the licence holder's record; there is no licence, so it is empty.</summary>
    Public Shared Function GetLicenseeField(Field As Integer) As String
        Return ""
    End Function

End Class
