''' <summary>
''' The table's units and groups, and the work on its rows: filling, resizing, copying, comparing
''' and thinning them.
''' </summary>
Partial Public Class RawDataSet

    ''' <summary>The units of the X values.</summary>
    Public XUnits As String = ""
    ''' <summary>The units of each group's Y values, YUnits(1) to YUnits(NumYGroups).</summary>
    Public YUnits() As String = {"", ""}

    ''' <summary>The number of Y groups each row holds.</summary>
    Public ReadOnly Property NumYGroups As Integer
        Get
            Return YUnits.Length - 1
        End Get
    End Property

    ''' <summary>Sets the number of Y groups; the rows are emptied and the Y units cleared.</summary>
    Public Sub ResetNumYGroups(NumGroups As Integer)
        ReDim YUnits(NumGroups)
        For g = 1 To NumGroups
            YUnits(g) = ""
        Next
        Rows.Clear()
    End Sub

    ''' <summary>
    ''' Gives the table NumRows rows. With Preserve the rows it had keep their values (rows beyond
    ''' NumRows are dropped); otherwise every row starts at zero. The third argument is not used.
    ''' </summary>
    Public Sub ReDimNumRows(NumRows As Integer, Preserve As Boolean, Unused As Boolean)
        If Not Preserve Then Rows.Clear()
        If Rows.Count > NumRows Then Rows.RemoveRange(NumRows, Rows.Count - NumRows)
        While Rows.Count < NumRows
            Rows.Add(New Double(NumYGroups) {})
        End While
    End Sub

    ''' <summary>
    ''' Sets row Row's X value and its Y value of group Group. A row past the end is added only
    ''' when AddRowIfNeeded is set.
    ''' </summary>
    Public Sub AddXYData(X As Double, Y As Double, Group As Integer, Row As Integer, AddRowIfNeeded As Boolean)
        If Row > Rows.Count Then
            If Not AddRowIfNeeded Then Throw New ArgumentOutOfRangeException(NameOf(Row), $"The table has {Rows.Count} rows, not {Row}.")
            ReDimNumRows(Row, True, False)
        End If
        Dim Values = Rows(Row - 1)
        If Values.Length <= Group Then
            ReDim Preserve Values(Math.Max(Group, NumYGroups))
            Rows(Row - 1) = Values
        End If
        Values(0) = X
        Values(Group) = Y
    End Sub

    ''' <summary>Removes row Row; the rows after it move up.</summary>
    Public Sub RemoveRow(Row As Integer)
        Rows.RemoveAt(Row - 1)
    End Sub

    ''' <summary>Makes this table a copy of Source: its rows, groups and units.</summary>
    Public Sub CopyMeFrom(Source As RawDataSet)
        XUnits = Source.XUnits
        YUnits = CType(Source.YUnits.Clone, String())
        Rows = Source.Rows.Select(Function(Values) CType(Values.Clone, Double())).ToList
    End Sub

    ''' <summary>True when Other is a table with the same units and the same rows.</summary>
    Public Overrides Function Equals(Other As Object) As Boolean
        Dim Table = TryCast(Other, RawDataSet)
        If Table Is Nothing Then Return False
        If XUnits <> Table.XUnits OrElse Not YUnits.SequenceEqual(Table.YUnits) Then Return False
        If Rows.Count <> Table.Rows.Count Then Return False
        For i = 0 To Rows.Count - 1
            If Not Rows(i).SequenceEqual(Table.Rows(i)) Then Return False
        Next
        Return True
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Rows.Count Xor If(XUnits, "").GetHashCode
    End Function

    ''' <summary>
    ''' Drops the rows that add nothing to the table: a row whose Y values equal those of the
    ''' rows before and after it lies on a flat stretch. The first and last rows and the rows where
    ''' the values change stay.
    ''' </summary>
    Public Sub CleanRepeatedDataPoints()
        Dim Kept As New List(Of Double())
        For i = 0 To Rows.Count - 1
            If i > 0 AndAlso i < Rows.Count - 1 AndAlso SameY(Rows(i), Rows(i - 1)) AndAlso SameY(Rows(i), Rows(i + 1)) Then Continue For
            Kept.Add(Rows(i))
        Next
        Rows = Kept
    End Sub

    Private Shared Function SameY(A As Double(), B As Double()) As Boolean
        Return A.Skip(1).SequenceEqual(B.Skip(1))
    End Function

    ''' <summary>
    ''' Copies group Group's Y values, from row FirstRow on, into Values from index FirstIndex on;
    ''' NumPoints gets how many were copied. With ReDimValues, Values is made just long enough.
    ''' </summary>
    Public Sub GetYDataIntoArray(Group As Integer, ByRef Values() As Single, FirstRow As Integer, FirstIndex As Integer, ByRef NumPoints As Integer, ReDimValues As Boolean)
        NumPoints = Math.Max(Rows.Count - FirstRow + 1, 0)
        If ReDimValues Then ReDim Values(FirstIndex + NumPoints - 1)
        For i = 0 To NumPoints - 1
            Values(FirstIndex + i) = CSng(YValue(FirstRow + i, Group))
        Next
    End Sub

End Class
