''' <summary>
''' A combo box whose entries each carry a value beside the text shown. Entries are added between
''' BindStart and BindEnd; the value of the chosen entry is AFTListSelectedValue (also SelectedValue).
''' </summary>
Public Class AFTComboBox
    Inherits ComboBox

    ''' <summary>One entry: the text shown and the value it stands for.</summary>
    Public Class AFTListItem
        Public ReadOnly Text As String
        Public ReadOnly Value As Object
        Public Sub New(Text As String, Value As Object)
            Me.Text = Text
            Me.Value = Value
        End Sub
        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    ''' <summary>The entries, in the order shown.</summary>
    Public ReadOnly AFTList As New List(Of AFTListItem)
    Private Binding As Boolean

    ''' <summary>Starts filling the list afresh; the entries show at BindEnd.</summary>
    Public Sub BindStart()
        Binding = True
        BeginUpdate()
        AFTList.Clear()
        Items.Clear()
    End Sub

    Public Sub AFTListAdd(Text As String, Value As Object)
        Dim Item As New AFTListItem(Text, Value)
        AFTList.Add(Item)
        If Not Binding Then Items.Add(Item)
    End Sub

    ''' <summary>Shows the entries added since BindStart.</summary>
    Public Sub BindEnd()
        Items.AddRange(AFTList.ToArray)
        EndUpdate()
        Binding = False
    End Sub

    ''' <summary>The index of the entry with this value; -1 when there is none.</summary>
    Public Function AFTListGetIndex(Value As Object) As Integer
        Return AFTList.FindIndex(Function(Item) ValuesEqual(Item.Value, Value))
    End Function

    ''' <summary>The value of the entry whose text this is; Nothing when there is none.</summary>
    Public Function AFTListGetValue(Text As String) As Object
        Return AFTList.FirstOrDefault(Function(Item) Item.Text = Text)?.Value
    End Function

    ''' <summary>The chosen entry's value; Nothing when none is chosen.</summary>
    Public ReadOnly Property AFTListSelectedValue As Object
        Get
            Return TryCast(SelectedItem, AFTListItem)?.Value
        End Get
    End Property

    ''' <summary>The chosen entry's text; "" when none is chosen.</summary>
    Public ReadOnly Property AFTListSelectedNameText As String
        Get
            Return If(TryCast(SelectedItem, AFTListItem)?.Text, "")
        End Get
    End Property

    ''' <summary>Chooses the entry with this value, or with this text when ByText is set; False when there is none.</summary>
    Public Function AFTListSetSelectedItem(ValueOrText As Object, Optional ByText As Boolean = False) As Boolean
        Dim Index = If(ByText, AFTList.FindIndex(Function(Item) Item.Text = CStr(ValueOrText)), AFTListGetIndex(ValueOrText))
        If Index < 0 Then Return False
        SelectedIndex = Index
        Return True
    End Function

    ''' <summary>The chosen entry's value; setting it chooses the entry with that value.</summary>
    Public Shadows Property SelectedValue As Object
        Get
            Return AFTListSelectedValue
        End Get
        Set(Value As Object)
            SelectedIndex = AFTListGetIndex(Value)
        End Set
    End Property

    ''' <summary>Values are equal when both are numbers (or enums) of the same size, else when Equals says so.</summary>
    Private Shared Function ValuesEqual(A As Object, B As Object) As Boolean
        If A Is Nothing Or B Is Nothing Then Return A Is B
        If IsNumberOrEnum(A) And IsNumberOrEnum(B) Then Return Convert.ToDouble(A) = Convert.ToDouble(B)
        Return A.Equals(B)
    End Function

    Private Shared Function IsNumberOrEnum(Value As Object) As Boolean
        Return TypeOf Value Is [Enum] OrElse (TypeOf Value Is IConvertible AndAlso Not TypeOf Value Is String AndAlso Not TypeOf Value Is Char AndAlso Not TypeOf Value Is Boolean AndAlso Not TypeOf Value Is DateTime)
    End Function

End Class

''' <summary>A combo box of units; the entries' values are the units' names.</summary>
Public Class AFTUnitComboBox
    Inherits AFTComboBox
End Class
