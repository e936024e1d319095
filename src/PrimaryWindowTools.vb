''' <summary>Keeps the main window's menus in step with the state of the project.</summary>
Public Module PrimaryWindowTools

    ''' <summary>1: a project is open in the workspace, so the commands that work on it are offered.</summary>
    Public Sub ChangeMenus(State As Integer)
        FORMWorkspace.RefreshModel()
        FORMMDI.Text = $"{RENVEVIAAppName} - {ProjectName}"
    End Sub

End Module
