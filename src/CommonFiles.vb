Imports System.IO

''' <summary>File and folder helpers, and the heading-and-key reader for the INI and project files.</summary>
Partial Public Module CommonFiles

    Private HeadingLines As New List(Of String)

    ''' <summary>The program's own folder.</summary>
    Public Function ProgramFolder() As String
        Return My.Application.Info.DirectoryPath
    End Function

    ''' <summary>The user's own data folder for this major version; created when missing.</summary>
    Public Function UserDataFolder() As String
        Dim Folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Mimerix", AppName, CStr(My.Application.Info.Version.Major))
        Directory.CreateDirectory(Folder)
        Return Folder
    End Function

    ''' <summary>
    ''' The full name of a file in one of the program's folders: 1 the program folder, 3 the user's
    ''' data folder, 7 the project folder, 8 the folder shared by all users, 99 the folder of the
    ''' checked program file (PathObj(13)).
    ''' </summary>
    Public Function BuildFilePath(FileName As String, PathType As Integer, Optional Reserved As Integer = 0) As String
        Dim Folder As String
        Select Case PathType
            Case 1, 99 : Folder = ProgramFolder()
            Case 3 : Folder = UserDataFolder()
            Case 7 : Folder = If(String.IsNullOrEmpty(ProjectDir), CurDir(), ProjectDir)
            Case 8 : Folder = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            Case Else : Folder = CurDir()
        End Select
        Return Path.Combine(Folder, FileName)
    End Function

    Public Function FileExists(FileName As String) As Boolean
        Return Not String.IsNullOrEmpty(FileName) AndAlso File.Exists(FileName)
    End Function

    ''' <summary>The folder part of a full file name; "" when it has none.</summary>
    Public Function GetFolderPathOnly(FileName As String) As String
        Dim Folder = Path.GetDirectoryName(Path.GetFullPath(FileName.Trim))
        Return If(Folder, "")
    End Function

    ''' <summary>Copies a folder tree; the destination is created and existing files are kept.</summary>
    Public Sub BulkCopyFilesInDirectory(Source As String, Destination As String)
        If Not Directory.Exists(Source) Then Exit Sub
        Directory.CreateDirectory(Destination)
        For Each FileName In Directory.GetFiles(Source)
            Dim Target = Path.Combine(Destination, Path.GetFileName(FileName))
            If Not File.Exists(Target) Then File.Copy(FileName, Target)
        Next
        For Each SubFolder In Directory.GetDirectories(Source)
            BulkCopyFilesInDirectory(SubFolder, Path.Combine(Destination, Path.GetFileName(SubFolder)))
        Next
    End Sub

    ''' <summary>
    ''' Loads the lines under Heading (up to the next heading) from the open file FileNo, reading
    ''' it from its start. Count is the number of lines, 0 when the heading is missing.
    ''' </summary>
    Public Sub LoadHeadingData(FileNo As Integer, Heading As String, ByRef Count As Integer, ReportMissing As Boolean, CaseSensitive As Boolean)
        HeadingLines.Clear()
        Seek(FileNo, 1)
        Dim InHeading = False, Found = False
        Do While Not EOF(FileNo)
            Dim Line = LineInput(FileNo).Trim
            If Line.StartsWith("[") Then
                If InHeading Then Exit Do
                InHeading = String.Compare(Line, Heading.Trim, Not CaseSensitive) = 0
                Found = Found Or InHeading
            ElseIf InHeading AndAlso Line.Length > 0 Then
                HeadingLines.Add(Line)
            End If
        Loop
        Count = HeadingLines.Count
        If ReportMissing And Not Found Then ShowMessage($"The heading {Heading} was not found.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
    End Sub

    ''' <summary>
    ''' Finds the line "Ident= value" among the lines LoadHeadingData loaded. Found is its 1-based
    ''' position (0 when missing), Value the text after "=", HeadText the key as written.
    ''' </summary>
    Public Sub GetInputLine(Ident As String, ByRef Found As Integer, ByRef Value As String, ByRef HeadText As String)
        Found = 0
        Value = ""
        HeadText = ""
        For I = 0 To HeadingLines.Count - 1
            Dim Pos = HeadingLines(I).IndexOf("="c)
            If Pos > 0 AndAlso String.Compare(HeadingLines(I).Substring(0, Pos).Trim, Ident.Trim, True) = 0 Then
                Found = I + 1
                HeadText = HeadingLines(I).Substring(0, Pos).Trim
                Value = HeadingLines(I).Substring(Pos + 1).Trim
                Exit Sub
            End If
        Next
    End Sub

End Module
