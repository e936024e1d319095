''' <summary>The language the program's texts are shown in.</summary>
Public Enum languageNames
    English = 0
End Enum

Partial Public Class Language
    Public ReadOnly Name As languageNames
    Public Sub New(Name As languageNames, IsDefault As Boolean)
        Me.Name = Name
    End Sub
End Class

''' <summary>The project's automatic saving; the program has no member of it to call yet.</summary>
Public Class AutoSave
End Class

''' <summary>The notes the user keeps with a project.</summary>
Public Class DesignNotebook
End Class

''' <summary>Copies of model objects kept so that a dialog's changes can be undone.</summary>
Public Class BackupObjMgr
End Class

''' <summary>CRC-32 (the zip polynomial) of a byte buffer.</summary>
Public Class Checksum_Cls
    Private ReadOnly Table(255) As UInteger

    Public Sub New()
        For N As UInteger = 0 To 255
            Dim C = N
            For K = 1 To 8
                C = If((C And 1UI) <> 0, &HEDB88320UI Xor (C >> 1), C >> 1)
            Next
            Table(N) = C
        Next
    End Sub

    ''' <summary>The CRC of Buffer(0) to Buffer(Length - 1), continuing from Seed (0 to start).</summary>
    Public Function CRC32(Buffer() As Byte, Length As Integer, Seed As Integer) As Integer
        Dim C As UInteger = Not BitConverter.ToUInt32(BitConverter.GetBytes(Seed), 0)
        For I = 0 To Math.Min(Length, Buffer.Length) - 1
            C = Table(CInt((C Xor Buffer(I)) And &HFFUI)) Xor (C >> 8)
        Next
        Return BitConverter.ToInt32(BitConverter.GetBytes(Not C), 0)
    End Function
End Class

''' <summary>The program's help: opens the help file, and in debug runs shows exceptions as assertions.</summary>
Public Class RENVEVIAHelpClass
    Public DisplayExceptionsAsAssertionFailures As Boolean
End Class

Namespace Graphics
    ''' <summary>Limits of the visual report.</summary>
    Public Module VisualOutput
        Public MaxVRImages As Integer
    End Module
End Namespace

Namespace Parametric
    ''' <summary>Holds the parametric study of the project; none is defined in a new project.</summary>
    Partial Public Class Manager
    End Class
End Namespace

''' <summary>The graph defaults the user set.</summary>
Public Module GraphParameters
    Public ShowLegend As Boolean = True

    ''' <summary>Reads [GRAPH DEFAULTS] from the INI.</summary>
    Public Sub ReadTransferUserDefaults()
        Dim Values = ReadINISection("[GRAPH DEFAULTS]")
        If Values.ContainsKey("ShowLegend") Then ShowLegend = CInteger(Values("ShowLegend")) <> 0
    End Sub
End Module
