Imports System.Text
Imports System.IO

''' <summary>Messages to the user and the debug trace.</summary>
Partial Public Module Common_Mod

    ''' <summary>
    ''' Shows a message box over Owner (a window, or Nothing) and returns the button chosen. Text
    ''' may be a String or a StringBuilder.
    ''' </summary>
    Public Function ShowMessage(Text As Object, Buttons As MessageBoxButtons, Icon As MessageBoxIcon, Optional Owner As Object = Nothing, Optional HelpID As HelpSource.HelpEnum = HelpSource.HelpEnum.None, Optional DefaultButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1, Optional Caption As String = Nothing, Optional Details As Object = Nothing) As DialogResult
        Dim Msg As String = If(Text Is Nothing, "", Text.ToString)
        If Details IsNot Nothing Then Msg &= vbCrLf & vbCrLf & Details.ToString
        ' A silent batch run shows no message: its text goes to the batch log, and the default button is taken.
        If BatchMode AndAlso FormBatchManager IsNot Nothing AndAlso FormBatchManager.CHK_SilentRun.Checked Then
            AddStringToBatchErrorArray(Msg)
            Return If(Buttons = MessageBoxButtons.OK, DialogResult.OK, If(Buttons = MessageBoxButtons.YesNo OrElse Buttons = MessageBoxButtons.YesNoCancel, DialogResult.Yes, DialogResult.OK))
        End If
        Dim Win = TryCast(Owner, IWin32Window)
        If Win IsNot Nothing Then
            Return MessageBox.Show(Win, Msg, If(Caption, RENVEVIAAppName), Buttons, Icon, DefaultButton)
        End If
        Return MessageBox.Show(Msg, If(Caption, RENVEVIAAppName), Buttons, Icon, DefaultButton)
    End Function

    ''' <summary>Reports an exception, after an optional explanation, and logs it.</summary>
    Public Sub ShowMessage(Ex As Exception, Owner As Object, Explanation As String)
        Dim Msg As New StringBuilder
        If Not String.IsNullOrEmpty(Explanation) Then Msg.AppendLine(Explanation).AppendLine()
        Msg.Append(Ex.Message)
        Try
            My.Application.Log.WriteException(Ex)
        Catch
        End Try
        ShowMessage(Msg, MessageBoxButtons.OK, MessageBoxIcon.Error, Owner)
    End Sub

    ''' <summary>Appends a time-stamped line to the debug trace beside the log files.</summary>
    Public Sub WriteDebugLineToFile(Line As String)
        Dim Folder = Path.Combine(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData, "Logs")
        Directory.CreateDirectory(Folder)
        File.AppendAllText(Path.Combine(Folder, "Debug.txt"), $"{Now:HH:mm:ss.fff} {Line}{vbCrLf}")
    End Sub

    ''' <summary>Writes the process's memory use to the debug trace.</summary>
    Public Sub DbgWriteGlobalMemoryStatus(Collect As Boolean)
        If Collect Then GC.Collect()
        Using P = Process.GetCurrentProcess()
            WriteDebugLineToFile($"Working set {P.WorkingSet64 \ 1024} KB, managed {GC.GetTotalMemory(False) \ 1024} KB")
        End Using
    End Sub

End Module
