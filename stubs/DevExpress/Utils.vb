' Stand-in for DevExpress.Utils: appearance settings that forward to the Windows Forms control
' they belong to.
Namespace DevExpress.Utils

    Partial Public Class AppearanceObject
        Public Shared Property DefaultFont As Font = Control.DefaultFont

        Friend Owner As Control
        Private _backColor As Color = Color.Empty
        Private _foreColor As Color = Color.Empty
        Private _font As Font

        Public Property BackColor As Color
            Get
                Return _backColor
            End Get
            Set(value As Color)
                _backColor = value
                ' Unlike DevExpress, assigning a colour here leaves Options.UseBackColor unchanged
                ' and pushes the colour straight to the owner control.
                If Owner IsNot Nothing AndAlso Not value.IsEmpty Then Owner.BackColor = value
            End Set
        End Property

        Public Property ForeColor As Color
            Get
                Return _foreColor
            End Get
            Set(value As Color)
                _foreColor = value
                If Owner IsNot Nothing AndAlso Not value.IsEmpty Then Owner.ForeColor = value
            End Set
        End Property

        Public Property Font As Font
            Get
                Return If(_font, DefaultFont)
            End Get
            Set(value As Font)
                _font = value
                If Owner IsNot Nothing AndAlso value IsNot Nothing Then Owner.Font = value
            End Set
        End Property
    End Class
End Namespace
