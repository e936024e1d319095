''' <summary>
''' A table of data, such as a junction's transient profile or a pump curve: each row holds an X value
''' and the Y value of each group. Rows and groups count from 1.
''' </summary>
Partial Public Class RawDataSet

    ''' <summary>The rows as the user gave them: X, then the Y of each group.</summary>
    Public Rows As New List(Of Double())

    Public ReadOnly Property NumDataPoints As Integer
        Get
            Return Rows.Count
        End Get
    End Property

    Public Function XValue(Row As Integer) As Double
        Return Rows(Row - 1)(0)
    End Function

    Public Function YValue(Row As Integer, Optional Group As Integer = 1) As Double
        Return Rows(Row - 1)(Group)
    End Function

End Class
