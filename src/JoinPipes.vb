Namespace JoinPipes

    ''' <summary>
    ''' Finds the junctions that can be joined away and joins them. A junction can be joined when it
    ''' joins exactly two pipes, one ending and one starting there, neither a connector: the two
    ''' pipes become one with their total length and wave time, and the junction goes.
    ''' </summary>
    Public Class JoinManager

        ''' <summary>The indexes (in JctObj) of the junctions that can be joined, in order.</summary>
        Public Function GetCombinableJunctions() As List(Of Integer)
            Dim Result As New List(Of Integer)
            For j = 1 To MaxJctIndex
                If PipesAt(j) IsNot Nothing Then Result.Add(j)
            Next
            Return Result
        End Function

        Public Function GetNumberCombinableJunctions() As Integer
            Return GetCombinableJunctions().Count
        End Function

        ''' <summary>The pipe ending at junction j and the pipe starting there (indexes), or Nothing when j cannot be joined.</summary>
        Private Function PipesAt(j As Integer) As Tuple(Of Integer, Integer)
            Dim Ending As New List(Of Integer), Starting As New List(Of Integer)
            For p = 1 To MaxPipeIndex
                If PipeObj(p).DownstreamJctIndex = j Then Ending.Add(p)
                If PipeObj(p).UpstreamJctIndex = j Then Starting.Add(p)
            Next
            If Ending.Count <> 1 Or Starting.Count <> 1 Then Return Nothing
            If Ending(0) = Starting(0) Then Return Nothing
            If PipeObj(Ending(0)).isJctConnector Or PipeObj(Starting(0)).isJctConnector Then Return Nothing
            Return Tuple.Create(Ending(0), Starting(0))
        End Function

        ''' <summary>
        ''' Joins the junctions (indexes in JctObj), each that can still be joined: the pipe ending
        ''' there takes the pipe starting there; both the pipe and the junction are removed from the
        ''' model. Returns how many were joined.
        ''' </summary>
        Public Function JoinJunctions(JunctionIndexes As IEnumerable(Of Integer)) As Integer
            ' Numbers stay fixed while indexes shift, so the junctions are taken by number.
            Dim Numbers = JunctionIndexes.Select(Function(j) JctObj(j).Number).ToList
            Dim Joined = 0
            For Each Number In Numbers
                Dim j = JctIndexFromTag(Number)
                If j <= 0 Then Continue For
                Dim Pair = PipesAt(j)
                If Pair Is Nothing Then Continue For
                JoinPipes(Pair.Item1, Pair.Item2)
                RemovePipe(Pair.Item2)
                RemoveJunction(j)
                Joined += 1
            Next
            Return Joined
        End Function

        ''' <summary>The upstream pipe takes the downstream one: lengths add, and the wavespeed keeps the total wave time.</summary>
        Private Sub JoinPipes(Up As Integer, Down As Integer)
            Dim A = PipeObj(Up), B = PipeObj(Down)
            Dim WaveTime = A.LengthTotalFeet / (A.Wavespeed * Convert_to_FPS(A.WavespeedUnits)) + B.LengthTotalFeet / (B.Wavespeed * Convert_to_FPS(B.WavespeedUnits))
            A.LengthTotalFeet += B.LengthTotalFeet
            A.Wavespeed = A.LengthTotalFeet / WaveTime / Convert_to_FPS(A.WavespeedUnits)
            A.DownstreamJctIndex = B.DownstreamJctIndex
            A.IncludeInSectioning = A.IncludeInSectioning And B.IncludeInSectioning
        End Sub

        Private Sub RemovePipe(p As Integer)
            For i = p To MaxPipeIndex - 1
                PipeObj(i) = PipeObj(i + 1)
            Next
            MaxPipeIndex -= 1
            ReDim Preserve PipeObj(MaxPipeIndex)
        End Sub

        Private Sub RemoveJunction(j As Integer)
            For i = j To MaxJctIndex - 1
                JctObj(i) = JctObj(i + 1)
            Next
            MaxJctIndex -= 1
            ReDim Preserve JctObj(MaxJctIndex)
            For p = 1 To MaxPipeIndex
                If PipeObj(p).UpstreamJctIndex > j Then PipeObj(p).UpstreamJctIndex -= 1
                If PipeObj(p).DownstreamJctIndex > j Then PipeObj(p).DownstreamJctIndex -= 1
            Next
        End Sub

    End Class

End Namespace

''' <summary>
''' Lists the junctions that can be joined, each with its two pipes; OK joins the checked ones (see
''' JoinPipes.JoinManager) and returns DialogResult.OK.
''' </summary>
Public Class JoinPipes_Form
    Inherits Form

    Private ReadOnly Manager As JoinPipes.JoinManager
    Friend ReadOnly LST_Junctions As New CheckedListBox With {.Dock = DockStyle.Fill, .CheckOnClick = True, .IntegralHeight = False}
    Friend ReadOnly BTN_OK As New Button With {.Text = "OK", .Size = New Size(80, 26)}
    Friend ReadOnly BTN_Cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Size = New Size(80, 26)}
    Private ReadOnly Junctions As List(Of Integer)

    ''' <summary>CheckAll starts with every junction checked.</summary>
    Public Sub New(Manager As JoinPipes.JoinManager, CheckAll As Boolean)
        Me.Manager = Manager
        Text = "Join Pipes/Junctions"
        Size = New Size(420, 360)
        StartPosition = FormStartPosition.CenterParent
        ShowInTaskbar = False
        MinimizeBox = False
        MaximizeBox = False
        Dim Buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 36, .Padding = New Padding(4)}
        Buttons.Controls.AddRange({BTN_Cancel, BTN_OK})
        Controls.Add(LST_Junctions)
        Controls.Add(New Label With {.Dock = DockStyle.Top, .Height = 36, .Text = "Each checked junction is removed and its two pipes become one pipe with their total length and wave time."})
        Controls.Add(Buttons)
        AcceptButton = BTN_OK
        CancelButton = BTN_Cancel
        Junctions = Manager.GetCombinableJunctions()
        For Each j In Junctions
            Dim Pipes = Enumerable.Range(1, MaxPipeIndex).Where(Function(p) PipeObj(p).UpstreamJctIndex = j Or PipeObj(p).DownstreamJctIndex = j).Select(Function(p) $"P{PipeObj(p).Number}")
            LST_Junctions.Items.Add($"J{JctObj(j).Number} {JctObj(j).Name} ({String.Join(", ", Pipes)})", CheckAll)
        Next
        AddHandler BTN_OK.Click, Sub()
                                     Manager.JoinJunctions(LST_Junctions.CheckedIndices.Cast(Of Integer).Select(Function(i) Junctions(i)).ToList)
                                     DialogResult = DialogResult.OK
                                 End Sub
    End Sub

End Class
