' Stand-in for DevExpress.XtraRichEdit.Utils.SortedList: a list kept in the order of its comparer.
Namespace DevExpress.XtraRichEdit.Utils
    Public Class SortedList(Of T)
        Inherits List(Of T)

        Private ReadOnly Order As IComparer(Of T)

        Public Sub New(Comparer As IComparer(Of T))
            Order = Comparer
        End Sub

        ''' <summary>Inserts the item at its place in the order.</summary>
        Public Shadows Sub Add(Item As T)
            Dim Index = BinarySearch(Item, Order)
            Insert(If(Index < 0, Not Index, Index), Item)
        End Sub
    End Class
End Namespace
