''' <summary>A junction of the model: its number, name and the data common to every junction type.</summary>
Partial Public Class JunctionCommon

    Public ThisIsATempObj As Boolean
    Public InitialPressure As Double
    Public InitialTemperature As Double
    Public InitialCost As Double
    Public HasAllJctTypes As Boolean
    Public Number As Integer
    Public Name As String = ""
    Public JctType As Integer

    ''' <summary>Marks this object as the template that carries the data of every junction type.</summary>
    Public Sub SetObjWithAllJctTypes()
        HasAllJctTypes = True
    End Sub

    ''' <summary>
    ''' The default a new junction starts with: 3 its pressure (1 atmosphere, in psia), 2 its
    ''' temperature (deg. F), 1 its cost.
    ''' </summary>
    Public Function CheckAndSetIconColors(Kind As Integer) As Double
        Select Case Kind
            Case 3 : Return Units_Mod.AtmosphericPressure_psia
            Case 2 : Return 70
            Case Else : Return 0
        End Select
    End Function

End Class
