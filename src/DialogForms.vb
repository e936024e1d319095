Imports System.IO

''' <summary>A small window that tells the user to wait, with a Cancel button.</summary>
Public Class Cancel_Form
    Inherits Form

    Public ReadOnly LBL_Message As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter, .Text = "Please wait..."}
    Public ReadOnly BTN_Cancel As New Button With {.Dock = DockStyle.Bottom, .Text = "Cancel", .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Text = RENVEVIAAppName
        FormBorderStyle = FormBorderStyle.FixedDialog
        Size = New Size(300, 130)
        StartPosition = FormStartPosition.CenterParent
        Controls.Add(LBL_Message)
        Controls.Add(BTN_Cancel)
        CancelButton = BTN_Cancel
    End Sub
End Class

''' <summary>
''' The welcome window of a new version: lists its new features, read from NewFeatures.txt in the
''' program folder; FeaturesLoaded tells whether there were any.
''' </summary>
Public Class NewVersionWelcome
    Inherits Form

    Public ReadOnly FeaturesLoaded As Boolean
    Private ReadOnly LST_Features As New ListBox With {.Dock = DockStyle.Fill}

    Public Sub New()
        Text = $"Welcome to {RENVEVIAAppName} {GetAppVersionString(AppVersionInfoEnum.versioninfoRelease9)}"
        Size = New Size(500, 350)
        Controls.Add(LST_Features)
        Dim FileName = BuildFilePath("NewFeatures.txt", 1)
        If FileExists(FileName) Then LST_Features.Items.AddRange(File.ReadAllLines(FileName).Where(Function(l) l.Trim.Length > 0).ToArray)
        FeaturesLoaded = LST_Features.Items.Count > 0
    End Sub
End Class

''' <summary>
''' A question with up to two options as radio buttons. OptChosen is the 0-based option picked
''' when the user presses OK.
''' </summary>
Public Class General_RadioButtons_Form
    Inherits Form

    Public ShowCancel As Boolean = True
    Public ShowRemember As Boolean
    Public HelpID As Integer
    Public NumOptions As Integer = 2
    Public OptChosen As Integer = -1
    Public ReadOnly LBL_GeneralOptions As New Label With {.AutoSize = False, .Location = New Point(12, 12), .Size = New Size(420, 90)}
    Public ReadOnly OPT_GeneralOptions_Option1 As New RadioButton With {.Location = New Point(24, 110), .Width = 400}
    Public ReadOnly OPT_GeneralOptions_Option2 As New RadioButton With {.Location = New Point(24, 136), .Width = 400}
    Public ReadOnly CHK_Remember As New CheckBox With {.Location = New Point(24, 166), .Width = 300, .Text = "Remember my choice"}
    Public ReadOnly BTN_OK As New Button With {.Text = "OK", .Location = New Point(270, 196), .DialogResult = DialogResult.OK}
    Public ReadOnly BTN_Cancel As New Button With {.Text = "Cancel", .Location = New Point(356, 196), .DialogResult = DialogResult.Cancel}

    Public Sub New()
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(444, 232)
        Controls.AddRange({LBL_GeneralOptions, OPT_GeneralOptions_Option1, OPT_GeneralOptions_Option2, CHK_Remember, BTN_OK, BTN_Cancel})
        AcceptButton = BTN_OK
        CancelButton = BTN_Cancel
        AddHandler BTN_OK.Click, Sub() OptChosen = If(OPT_GeneralOptions_Option2.Checked, 1, 0)
    End Sub

    ''' <summary>Shows only the options and buttons asked for.</summary>
    Public Sub ArrangeForm()
        OPT_GeneralOptions_Option2.Visible = NumOptions > 1
        CHK_Remember.Visible = ShowRemember
        BTN_Cancel.Visible = ShowCancel
    End Sub
End Class
