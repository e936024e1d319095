' Stand-in for DevExpress.Skins and DevExpress.LookAndFeel: a skin manager that lists named skins
' and keeps each skin's properties, so the program's theme code can read and set them.
Namespace DevExpress.Skins

    Public Enum SkinProductId
        Common
        Editors
        Tab
        Grid
    End Enum

    Public NotInheritable Class TabSkinProperties
        Public Const RowIndentNear As String = "RowIndentNear"
    End Class

    Public Class Skin
        Public ReadOnly Property Name As String
        Public ReadOnly Property Properties As New Dictionary(Of String, Object)
        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class SkinContainer
        Public ReadOnly Property SkinName As String
        Private ReadOnly _skins As New Dictionary(Of SkinProductId, Skin)
        Public Sub New(skinName As String)
            Me.SkinName = skinName
        End Sub
        Public Function GetSkin(product As SkinProductId) As Skin
            ' A skin made here starts with no properties, so a lookup such as
            ' TabSkinProperties.RowIndentNear finds nothing until the program stores it;
            ' DevExpress skins come with their values loaded.
            If Not _skins.ContainsKey(product) Then _skins(product) = New Skin(SkinName)
            Return _skins(product)
        End Function
    End Class

    Public Class SkinManager
        Public Shared ReadOnly Property [Default] As New SkinManager
        Public ReadOnly Property Skins As New List(Of SkinContainer)

        Public Sub New()
            For Each name In {"RENVEVIA", "The Bezier", "Office 2013", "Office 2010 Blue", "Office 2010 Black", "Office 2010 Silver", "Office 2019 Colorful"}
                Skins.Add(New SkinContainer(name))
            Next
        End Sub

        Public Function GetSkin(product As SkinProductId, skinName As String) As Skin
            Dim c = Skins.Find(Function(s) s.SkinName = skinName)
            Return If(c Is Nothing, Nothing, c.GetSkin(product))
        End Function
    End Class
End Namespace

Namespace DevExpress.LookAndFeel
    Public Enum LookAndFeelStyle
        Flat
        UltraFlat
        Style3D
        Office2003
        Skin
    End Enum

    Public Class UserLookAndFeel
        Public Property Style As LookAndFeelStyle = LookAndFeelStyle.Skin
        Public Property UseDefaultLookAndFeel As Boolean = True
        Public Property SkinName As String = "RENVEVIA"
    End Class
End Namespace
