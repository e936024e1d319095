Imports System.IO

''' <summary>Opening a project file into the model.</summary>
Public Module Project_Mod

    ''' <summary>Opens the project ProjectPathName; a missing file is reported and the current project stays.</summary>
    Public Sub OldProject()
        If Not FileExists(ProjectPathName) Then
            ShowMessage($"The project file {ProjectPathName} was not found.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, FORMMDI)
            Exit Sub
        End If
        ProjectDir = GetFolderPathOnly(ProjectPathName)
        ProjectName = Path.GetFileNameWithoutExtension(ProjectPathName)
        ModelSavedFlag = ModelSaveFlagEnum.modelIsSaved
    End Sub

End Module
