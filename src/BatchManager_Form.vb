Imports System.IO

''' <summary>Runs a list of projects one after the other, optionally without showing messages.</summary>
Public Class BatchManager_Form
    Inherits Form

    Public ReadOnly CHK_SilentRun As New CheckBox With {.Text = "Silent run", .Dock = DockStyle.Top}
    Public ReadOnly LST_Files As New ListBox With {.Dock = DockStyle.Fill}

    Public Sub New()
        Text = "Batch Run"
        Controls.Add(LST_Files)
        Controls.Add(CHK_SilentRun)
    End Sub

    ''' <summary>Lists the project files of the current folder, for a run from the command line.</summary>
    Public Sub LoadFileListCL()
        LST_Files.Items.Clear()
        LST_Files.Items.AddRange(Directory.GetFiles(CurDir(), "*.imp").OrderBy(Function(f) f).ToArray)
    End Sub

    ''' <summary>Opens each listed project in turn and logs it.</summary>
    Public Sub BTN_Start_Click(sender As Object, e As EventArgs)
        Dim LogFile = Path.Combine(CurDir(), "BatchRun.log")
        For Each FileName As String In LST_Files.Items
            ProjectPathName = FileName
            ProjectName = FileName
            OldProject()
            File.AppendAllText(LogFile, $"{Now:s} {FileName}: opened{vbCrLf}")
        Next
    End Sub
End Class
