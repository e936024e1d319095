''' <summary>The texts of the pulsation frequency analysis's messages (CheckAPI674).</summary>
Partial Public Class MessageMgr

    ''' <summary>
    ''' Runs once for the class, before its first use, and puts the pulsation analysis's message
    ''' texts into Templates under their message types.
    ''' </summary>
    Shared Sub New()
        ' The numbered braces mark the values each message needs. The psi and kPa station texts
        ' take the same six values in the same order and differ only in their unit. The vapor
        ' pressure texts take the pressure and its unit as separate values.
        For Each Entry In New Dictionary(Of messageTypeEnum, String) From {
            {messageTypeEnum.PFANumMaxPeakExceeded, "Pulsation: the peak-to-peak pressure exceeds the API 674 limit at {0} pipe stations"},
            {messageTypeEnum.PSNumItems, "{0} pipe stations are above the API 674 limit"},
            {messageTypeEnum.PSMostSevere, "The {0} most severe are listed"},
            {messageTypeEnum.PSItemsPSI, "Pipe {0} station {1}: limit {2} psi; at {3} Hz the amplitude is {4} psi, {5}% of the limit"},
            {messageTypeEnum.PSItemsKPA, "Pipe {0} station {1}: limit {2} kPa; at {3} Hz the amplitude is {4} kPa, {5}% of the limit"},
            {messageTypeEnum.PFAAllPeakPressOK, "Pulsation: all peak-to-peak pressures are within the API 674 limit"},
            {messageTypeEnum.PSAllOK, "All pipe stations are within the API 674 limit"},
            {messageTypeEnum.PFAVaporPress, "Pulsation: the pressure at {0} station {1} falls to {2} {3}, below 110% of the vapor pressure; {4} other stations do too"},
            {messageTypeEnum.PSBelowVaporMargins, "Lowest pressure below the vapor pressure margin: {0} station {1}, {2} {3}"},
            {messageTypeEnum.PSLocationsBelowVaporMargins, "{0} other pipe stations are below the vapor pressure margin"},
            {messageTypeEnum.PFAAllVaporPressOK, "Pulsation: all pressures stay above 110% of the vapor pressure"},
            {messageTypeEnum.PSAllVaporMarginsOK, "All pipe stations are above the vapor pressure margin"}}
            ' Each text is stored under its own message type.
            Templates(Entry.Key) = Entry.Value
        Next
    End Sub

End Class
