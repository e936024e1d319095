''' <summary>
''' Runs a test's scenario in a program process of its own: the program reads its command line and
''' the user's folders at start, so each scenario gets a fresh user folder and the command line a
''' user would type. This assembly is that process's executable; its Main runs the scenario named
''' in CODEBASE_SCENARIO, and a failed assertion makes its exit code 1.
''' </summary>
Public Class ProgramProcess

    Public Shared Function Main() As Integer
        Try
            Dim Names = Environment.GetEnvironmentVariable("CODEBASE_SCENARIO").Split("|"c)
            GetType(ProgramProcess).Assembly.GetType(Names(0)).GetMethod(Names(1)).Invoke(Nothing, Nothing)
            Return 0
        Catch ex As Reflection.TargetInvocationException
            Console.WriteLine(ex.InnerException.ToString)
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Runs Scenario (a Shared Sub of Owner) in a new program process with CommandLine after the
    ''' executable's name, and fails with the process's output when the scenario fails.
    ''' </summary>
    Public Shared Sub Run(Owner As Type, Scenario As String, Optional CommandLine As String = "", Optional UserFolder As String = Nothing)
        UserFolder = If(UserFolder, NewUserFolder())
        ' The test runner may run a shadow copy of this assembly; the process starts the original.
        Dim Executable = New Uri(GetType(ProgramProcess).Assembly.CodeBase).LocalPath
        Dim Info = UserProcess(Executable, CommandLine, UserFolder)
        Info.RedirectStandardOutput = True
        Info.RedirectStandardError = True
        Info.EnvironmentVariables("CODEBASE_SCENARIO") = $"{Owner.FullName}|{Scenario}"
        Using Proc = Process.Start(Info)
            Dim Output = Proc.StandardOutput.ReadToEndAsync()
            Dim Errors = Proc.StandardError.ReadToEndAsync()
            If Not Proc.WaitForExit(120000) Then
                Proc.Kill()
                Assert.Fail($"{Scenario} did not finish in 2 minutes.{vbLf}{Output.Result}")
            End If
            Assert.True(Proc.ExitCode = 0, $"{Scenario} failed:{vbLf}{Output.Result}{vbLf}{Errors.Result}")
        End Using
    End Sub

    ''' <summary>Mono running Executable with CommandLine, with UserFolder as the user's home.</summary>
    Public Shared Function UserProcess(Executable As String, CommandLine As String, UserFolder As String) As ProcessStartInfo
        Dim Info As New ProcessStartInfo("mono", $"""{Executable}"" {CommandLine}") With {.UseShellExecute = False}
        Info.EnvironmentVariables("HOME") = UserFolder
        Info.EnvironmentVariables("XDG_CONFIG_HOME") = Path.Combine(UserFolder, ".config")
        Info.EnvironmentVariables("XDG_DATA_HOME") = Path.Combine(UserFolder, ".local", "share")
        Info.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Info
    End Function

    ''' <summary>A new, empty folder to be the user's home.</summary>
    Public Shared Function NewUserFolder() As String
        Dim Folder = Path.Combine(Path.GetTempPath(), "codebase-tests", Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Folder)
        Return Folder
    End Function
End Class
