Partial Public Module Units_Mod

    ' The volumetric flow units the program offers.
    Private ReadOnly VolumetricFlowRateUnits As String() = {"gal/min", "gal/sec", "gal/hr", "ft3/sec", "ft3/min", "ft3/hr", "m3/sec", "m3/min", "m3/hr", "L/sec", "L/min", "L/hr", "barrels/day"}

    ''' <summary>Fills a unit combo with the volumetric flow units, the first one chosen.</summary>
    Public Sub Load_VolumetricFlowRate_Units(Combo As AFTComboBox)
        LoadUnitList(Combo, VolumetricFlowRateUnits)
    End Sub

    ''' <summary>Fills a unit combo with the pressure units, the first one (psia) chosen.</summary>
    Public Sub Load_Pressure_Units(Combo As AFTComboBox)
        LoadUnitList(Combo, PressureFactors.Keys.Where(Function(Units) Units <> ""))
    End Sub

    ''' <summary>Fills a unit combo; each entry's value is the unit's name.</summary>
    Private Sub LoadUnitList(Combo As AFTComboBox, Units As IEnumerable(Of String))
        Combo.BindStart()
        For Each Unit In Units
            Combo.AFTListAdd(Unit, Unit)
        Next
        Combo.BindEnd()
        If Combo.Items.Count > 0 Then Combo.SelectedIndex = 0
    End Sub

End Module
