''' <summary>The pipe's data that the sectioning search reads and the sections it sets.</summary>
Partial Public Class Pipe_Cls

    ''' <summary>The pipe's whole length, in feet.</summary>
    Public LengthTotalFeet As Double
    ''' <summary>The pipe's wavespeed, in WavespeedUnits.</summary>
    Public Wavespeed As Double
    Public WavespeedUnits As String = "feet/sec"
    ''' <summary>False leaves the pipe out of the sectioning variance (it is still sectioned).</summary>
    Public IncludeInSectioning As Boolean = True
    ''' <summary>A zero-length connector between junctions; it always has one section.</summary>
    Public isJctConnector As Boolean
    ''' <summary>The number of sections; the stations are 0 to NSections.</summary>
    Public NSections As Integer
    ''' <summary>Which stations the transient output keeps (a TransStations value).</summary>
    Public TransientOutputType As Integer = TransStations.AllStations
    ''' <summary>The user's output stations, slots 1 to 5 (0 = unused).</summary>
    Public TransientOutputSectionsUser(5) As Integer
    ''' <summary>The stations the transient output keeps, set by SetupTransOutSections.</summary>
    Public TransientOutputSections As New List(Of Integer)

    ''' <summary>
    ''' Whether the pipe has the data to be sectioned: a connector always has; any other pipe needs a
    ''' length and, for a transient, a wavespeed above zero. ShowProblem reports what is missing.
    ''' </summary>
    Public Function IsPipeDefined(Transient As Boolean, ShowProblem As Boolean) As Boolean
        If isJctConnector Then Return True
        Dim Problem As String = ""
        If Not LengthTotalFeet > 0 Then
            Problem = "its length is not given"
        ElseIf Transient AndAlso Not (Wavespeed > 0 AndAlso Convert_to_FPS(WavespeedUnits) > 0) Then
            Problem = "its wavespeed is not given"
        End If
        If Problem = "" Then Return True
        If ShowProblem Then ShowMessage($"Pipe {Number} is not defined: {Problem}.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Return False
    End Function

    ''' <summary>
    ''' Rebuilds the output stations from TransientOutputType, the user's stations and NSections:
    ''' every station, both ends, the middle one, the user's (those within the pipe), or none.
    ''' </summary>
    Public Sub SetupTransOutSections()
        TransientOutputSections = New List(Of Integer)
        Select Case TransientOutputType
            Case TransStations.AllStations
                TransientOutputSections.AddRange(Enumerable.Range(0, NSections + 1))
            Case TransStations.USDS
                TransientOutputSections.AddRange({0, NSections})
            Case TransStations.USDSMid, TransStations.USMidDS
                ' PipeSectioningData.TotalNumberOfSections counts one station for either.
                TransientOutputSections.Add(NSections \ 2)
            Case TransStations.UDSelection
                For Slot = 1 To 5
                    Dim Station = TransientOutputSectionsUser(Slot)
                    If Station > 0 AndAlso Station <= NSections AndAlso Not TransientOutputSections.Contains(Station) Then TransientOutputSections.Add(Station)
                Next
            Case TransStations.USSaveOnly
        End Select
    End Sub

End Class
