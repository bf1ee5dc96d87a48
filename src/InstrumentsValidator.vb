''' <summary>
''' Builds one instrument from its mapped name. A name over 50 characters is truncated and logged.
''' </summary>
Public Class InstrumentsValidator
    Private sName As String = String.Empty

    Public Sub setInstrumentName(ByVal Name As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        sName = GlobalMethods.ProcessTextString(Name, 50, String.Empty, "Instrument Name", l, GlobalMethods.ConversionSections.Instruments)
    End Sub

    ''' <summary>
    ''' Nothing when no name was set.
    ''' </summary>
    Public Function Validate() As ConversionStorage.Domain.Instrument
        If String.IsNullOrEmpty(sName) Then Return Nothing
        Return New ConversionStorage.Domain.Instrument With {.Name = sName, .Code = String.Empty}
    End Function
End Class
