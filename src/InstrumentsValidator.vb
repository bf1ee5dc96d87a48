''' <summary>
''' Builds one instrument from its mapped name. A name over 50 characters is truncated and logged.
''' </summary>
Public Class InstrumentsValidator
    Private sName As String = String.Empty

    Public Sub setInstrumentName(ByVal Name As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        If Name.Length > 50 Then
            sName = Name.Substring(0, 50)
            l.Add(New ConversionStorage.Domain.ConversionLog With {.DocNumber = String.Empty, .DocID = 0, .OriginalValue = Name, .NewValue = sName, .Exception = "", .InnerException = "", .Comment = "Truncating Instrument Name", .ConversionSection = GlobalMethods.ConversionSections.Instruments.ToString, .Type = GlobalMethods.EventType.Truncation.ToString})
        Else
            sName = Name
        End If
    End Sub

    ''' <summary>
    ''' Nothing when no name was set.
    ''' </summary>
    Public Function Validate() As ConversionStorage.Domain.Instrument
        If String.IsNullOrEmpty(sName) Then Return Nothing
        Return New ConversionStorage.Domain.Instrument With {.Name = sName, .Code = String.Empty}
    End Function
End Class
