' Stand-in for DevExpress.XtraEditors.ProgressBarControl: a Windows Forms progress bar whose
' Position is its value and whose Properties carry the editor's settings.
Imports System.ComponentModel

Namespace DevExpress.XtraEditors.Repository
    Public Class RepositoryItem
        Implements ISupportInitialize

        Public ReadOnly Property Appearance As New DevExpress.Utils.AppearanceObject
        Public ReadOnly Property LookAndFeel As New DevExpress.LookAndFeel.UserLookAndFeel

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class RepositoryItemProgressBar
        Inherits RepositoryItem
        Public Property StartColor As Color = Color.Empty
        Public Property EndColor As Color = Color.Empty
        Public Property Minimum As Integer = 0
        Public Property Maximum As Integer = 100
    End Class
End Namespace

Namespace DevExpress.XtraEditors
    Public Class ProgressBarControl
        Inherits ProgressBar

        Public ReadOnly Property Properties As New Repository.RepositoryItemProgressBar

        Public Sub New()
            Properties.Appearance.Owner = Me
        End Sub

        Public Property Position As Integer
            Get
                Return Value
            End Get
            Set(v As Integer)
                ' Clamps to the Windows Forms bar's own Minimum and Maximum; Properties.Minimum
                ' and Properties.Maximum, which bound Position in DevExpress, are never read.
                Value = Math.Max(Minimum, Math.Min(Maximum, v))
            End Set
        End Property
    End Class
End Namespace
