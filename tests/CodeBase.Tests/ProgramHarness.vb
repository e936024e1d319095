''' <summary>
''' Runs the program's own start (Start_Form) inside a program process (see ProgramProcess), and
''' answers the windows it opens on the way: the startup dialog with a chosen button, and any
''' message box, which is closed and its text recorded.
''' </summary>
Public Class ProgramHarness
    Implements IDisposable

    Public ReadOnly Messages As New List(Of String)
    Public StartupDialogAnswer As Func(Of StartupControl_Form, Button)
    ''' <summary>The examples folder of the source tree.</summary>
    Public Shared ReadOnly Examples As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", "..", "examples"))
    Public StartupDialogSeen As Boolean
    Friend Splash As Start_Form
    Private WithEvents Answerer As New Timer With {.Interval = 100}

    Public Sub New()
        StartupDialogAnswer = Function(Dlg) Dlg.BTN_Workspace
    End Sub

    ''' <summary>A copy of the example Name (edited by Edit when given) in a new folder of its own; its full path.</summary>
    Public Shared Function ExampleCopy(Name As String, Optional Edit As Func(Of String, String) = Nothing) As String
        Dim Copy = Path.Combine(ProgramProcess.NewUserFolder(), Name)
        Dim Text = File.ReadAllText(Path.Combine(Examples, Name))
        File.WriteAllText(Copy, If(Edit Is Nothing, Text, Edit(Text)))
        Return Copy
    End Function

    ''' <summary>Whether the box shows the undefined-input icon.</summary>
    Friend Shared Function Flagged(Box As Control) As Boolean
        Dim Icon = UndefinedIcon(Box)
        Return Icon IsNot Nothing AndAlso Icon.Visible
    End Function

    ''' <summary>Shows the splash as the program does; its Load runs the whole start.</summary>
    Public Sub Start()
        Answerer.Start()
        Splash = New Start_Form
        Splash.Show()
        Application.DoEvents()
    End Sub

    Private Sub Answerer_Tick(sender As Object, e As EventArgs) Handles Answerer.Tick
        For Each Frm As Form In Application.OpenForms.Cast(Of Form).ToList
            If TypeOf Frm Is StartupControl_Form AndAlso Frm.Visible Then
                StartupDialogSeen = True
                ' An answer of Nothing has set the dialog's result itself.
                StartupDialogAnswer(CType(Frm, StartupControl_Form))?.PerformClick()
            ElseIf Frm.GetType.Name = "MessageBoxForm" Then
                ' Mono's message box keeps its text in a field of its own.
                Dim TextField = Frm.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                Messages.Add(If(TextField?.GetValue(Frm), Frm.Text).ToString)
                Frm.Close()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Opens Analysis Setup from the main window's menu and runs Action on the window while it is
    ''' shown; Action ends by pressing OK or Cancel.
    ''' </summary>
    Friend Shared Sub WithSetup(Action As Action(Of AnalysisSetup_Form))
        Dim Ran = False
        Dim Failure As Exception = Nothing
        Using Waiter As New Timer With {.Interval = 50}
            AddHandler Waiter.Tick, Sub()
                                        Dim Setup = Application.OpenForms.OfType(Of AnalysisSetup_Form).FirstOrDefault
                                        If Setup Is Nothing OrElse Not Setup.Visible Then Exit Sub
                                        Waiter.Stop()
                                        Ran = True
                                        Try
                                            Action(Setup)
                                        Catch ex As Exception
                                            Failure = ex
                                        End Try
                                        If Setup.Visible Then Setup.Close()
                                    End Sub
            Waiter.Start()
            FORMMDI.tb_Analysis_Setup.PerformClick()
        End Using
        If Failure IsNot Nothing Then Throw New Exception(Failure.ToString, Failure)
        Assert.True(Ran, "Analysis Setup did not open.")
    End Sub

    ''' <summary>Closes the main window, as the user ends the program.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Answerer.Dispose()
        If FORMMDI IsNot Nothing AndAlso Not FORMMDI.IsDisposed Then FORMMDI.Close()
        Application.DoEvents()
    End Sub
End Class
