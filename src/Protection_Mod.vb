Imports LicenseService

''' <summary>
''' The program's licence checks. Each asks the licence service; a refusal leaves the program and
''' its modules unlicensed.
''' </summary>
Public Module Protection_Mod

    ''' <summary>True when the licence manager program is running, in which case the program stops.</summary>
    Public Function IseLicenseManagerRunning() As Boolean
        Return LicenseClient.IsManagerRunning()
    End Function

    ''' <summary>
    ''' Asks for the application licence. On a refusal ProtectionMode stays at no protection and Msg
    ''' says why.
    ''' </summary>
    Public Function CheckAppProtection(Mode As Integer, ByRef Msg As String, Silent As Boolean, AtStart As Boolean) As Boolean
        If LicenseClient.RequestLicense("APP", Msg) Then
            ProtectionMode = protectmodeEnum.protectmodeELicense
            Return True
        End If
        ProtectionMode = protectmodeEnum.protectmodeNoProtection
        Return False
    End Function

    ''' <summary>Fields 1 to 3 are the licensee's lines, 4 the licence number.</summary>
    Public Function GetUserInfoFromLicense(Field As Integer) As String
        Dim Text = LicenseClient.GetLicenseeField(Field)
        If Field = 1 AndAlso Text.Length = 0 Then Return "Unlicensed copy"
        Return Text
    End Function

    ''' <summary>The licence state of the program (ModuleNone) or of a module, for display.</summary>
    Public Function GetCopyProtectionText(Which As ModuleEnum) As String
        Dim Enabled As Boolean
        Select Case Which
            Case ModuleEnum.ModuleSSL : Enabled = SSLEnabled
            Case ModuleEnum.ModulePFA : Enabled = PFAEnabled
            Case Else : Enabled = ProtectionMode <> protectmodeEnum.protectmodeNoProtection
        End Select
        Return If(Enabled, "Licensed", "No licence found")
    End Function

    ''' <summary>
    ''' Looks for a free licence of a module. NotCheckedOut means one is free to check out; when the
    ''' service has none the token state goes back to Unknown.
    ''' </summary>
    Public Sub FindValidModuleProtection(Which As ModuleEnum, CheckOut As Boolean)
        Dim Msg As String = ""
        Dim State = If(LicenseClient.RequestLicense(If(Which = ModuleEnum.ModuleSSL, "SSL", "PFA"), Msg), copyproStateEnum.copyproStateNotCheckedOut, copyproStateEnum.copyproStateUnknown)
        If Which = ModuleEnum.ModuleSSL Then SSLTotkenState = State Else PFATotkenState = State
    End Sub

    ''' <summary>Checks out the SSL module licence; SSLEnabled tells the result.</summary>
    Public Function CheckSSLProtection(Mode As Integer, ByRef Msg As String, Silent As Boolean, AtStart As Boolean) As Boolean
        SSLEnabled = LicenseClient.RequestLicense("SSL", Msg)
        ProtectionModeSSL = If(SSLEnabled, protectmodeEnum.protectmodeELicense, protectmodeEnum.protectmodeNoProtection)
        SSLTotkenState = If(SSLEnabled, copyproStateEnum.copyproStateCheckedOut, copyproStateEnum.copyproStateUnknown)
        Return SSLEnabled
    End Function

    ''' <summary>Checks out the PFA module licence; PFAEnabled tells the result.</summary>
    Public Function CheckPFAProtection(Mode As Integer, ByRef Msg As String, Silent As Boolean, AtStart As Boolean) As Boolean
        PFAEnabled = LicenseClient.RequestLicense("PFA", Msg)
        ProtectionModePFA = If(PFAEnabled, protectmodeEnum.protectmodeELicense, protectmodeEnum.protectmodeNoProtection)
        PFATotkenState = If(PFAEnabled, copyproStateEnum.copyproStateCheckedOut, copyproStateEnum.copyproStateUnknown)
        Return PFAEnabled
    End Function

End Module
