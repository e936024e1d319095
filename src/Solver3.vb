''' <summary>The solver's ties to the solution progress window.</summary>
Partial Public Module Solver3

    ''' <summary>Adds a line to the progress window's messages and shows it.</summary>
    Public Sub AddMessageToIterateForm(Message As String)
        If FORMSolutionProgress Is Nothing OrElse FORMSolutionProgress.IsDisposed Then Return
        With FORMSolutionProgress.LST_Message
            .Items.Add(Message)
            .TopIndex = Math.Max(0, .Items.Count - 1)
        End With
        Application.DoEvents()
    End Sub

    ''' <summary>Clears the transient messages and events of an earlier run.</summary>
    Public Sub ClearTransientMessagesByTime()
        MessageManager.ClearTransientMessages()
    End Sub

    ''' <summary>
    ''' Lets the progress window's buttons act: waits while Pause is down, and returns True when
    ''' the user pressed Cancel.
    ''' </summary>
    Public Function CancelSolver() As Boolean
        If FORMSolutionProgress Is Nothing OrElse FORMSolutionProgress.IsDisposed Then Return False
        Application.DoEvents()
        Do While FORMSolutionProgress.PauseRequested AndAlso Not FORMSolutionProgress.CancelRequested
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        Loop
        Return FORMSolutionProgress.CancelRequested
    End Function

End Module
