' Builds the flat table of every pipe section used by the transient solver and sets the threading
' options from the table's size. It then splits the pipes into groups through a cost-weighted
' MultiFit, one group per entry of pipeLists.
Partial Module SolverTransient_Mod
    Partial Friend Class PipeAndSectionTable
        Inherits List(Of PipeAndSection)

        Friend Property pipeLists As List(Of List(Of Integer))
        Friend Property PipeAndSectionStarts As PipeAndSection()
        Friend Property PipeAndSectionEnds As PipeAndSection()

        Public Sub New()
            ' Unset thread counts default to 2 calculation threads and 4 transient threads.
            If ComponentData.TransientControl.NumPipeCalcThreads = Nothing Then
                ComponentData.TransientControl.NumPipeCalcThreads = 2
            End If
            If ComponentData.TransientControl.NumPipeTransientThreads = Nothing Then
                ComponentData.TransientControl.NumPipeTransientThreads = 4
            End If

            ' Order matters here: BuildSectionTable can change NumPipeTransientThreads, which
            ' DividePipes then uses.
            BuildSectionTable()
            DividePipes()
            DivideSections()
        End Sub

        Sub BuildSectionTable()
            Dim reason As String = ""
            Dim pipeIndicies As New List(Of Integer)
            Dim IStep As Long = 1   'Because we skip the first section when doing this calculation
            Me.Clear()
            UseThreads = (ComponentData.TransientControl.UseThreads <> False)

            ' Adds one entry per section, for pipes 1 to MaxPipeIndex and sections 1 to NSections,
            ' in that order.
            For PipeIndex = 1 To MaxPipeIndex
                For SectionIndex = 1 To PipeObj(PipeIndex).NSections
                    Dim PipeAndSection As New PipeAndSection
                    With PipeAndSection
                        .PipeIndex = PipeIndex
                        .SectionIndex = SectionIndex
                    End With
                    Me.Add(PipeAndSection)
                Next
            Next
            ' Above 1000 sections, threading stays as configured. When there are no more pipes
            ' than transient threads, the transient thread count drops to MaxPipeIndex - 1 (at
            ' least 1); for example, 3 pipes with 4 threads gives 2.
            If Me.Count > 1000 Then
                If MaxPipeIndex > ComponentData.TransientControl.NumPipeTransientThreads Then
                    'Just keep on going with the current Numpipe threads number.NumberOfTransientThreads
                Else
                    ComponentData.TransientControl.NumPipeCalcThreads = 2     '(reduce the number of threads in solving the transient equations)
                    ComponentData.TransientControl.NumPipeTransientThreads = If(MaxPipeIndex > 1, MaxPipeIndex - 1, 1)
                End If
            Else    'For small models keep the threading off
                UseThreads = False
            End If
        End Sub

        Sub DividePipes()
            Dim newTable As New List(Of List(Of Integer))
            Dim PipeNums As New List(Of Tuple(Of Integer, Integer))
            For I = 1 To MaxPipeIndex
                PipeNums.Add(New Tuple(Of Integer, Integer)(I, PipeObj(I).NSections))
            Next
            ' Each group that MultiFit returns, weighted by GetPipeComputationalCost over (pipe,
            ' section count) pairs, becomes one list of pipe indices.
            For Each seg In MultiFit(PipeNums, AddressOf GetPipeComputationalCost, ComponentData.TransientControl.NumPipeTransientThreads, 10, False)
                Dim pipelist As New List(Of Integer)
                For Each item As Tuple(Of Integer, Integer) In seg
                    pipelist.Add(item.Item1)
                Next
                newTable.Add(pipelist)
            Next
            pipeLists = newTable
        End Sub
    End Class
End Module
