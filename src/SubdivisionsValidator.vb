''' <summary>
''' Builds one subdivision. A name over 100 or a code over 20 characters is truncated and logged.
''' </summary>
Public Class SubdivisionsValidator
    Private sName As String = String.Empty
    Private sCode As String = String.Empty

    Public Sub setSubdivisionName(ByVal Name As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        sName = Truncate(Name, 100, Name, "Truncating Subdivision Name", l)
    End Sub

    ''' <summary>
    ''' The subdivision's name goes into the log, since a subdivision has no document number.
    ''' </summary>
    Public Sub setSubCode(ByVal Code As String, ByVal Name As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        sCode = Truncate(Code, 20, Name, "Truncating Subdivision Code", l)
    End Sub

    Private Function Truncate(ByVal value As String, ByVal maxLength As Integer, ByVal name As String, ByVal comment As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog)) As String
        If value.Length <= maxLength Then Return value
        l.Add(New ConversionStorage.Domain.ConversionLog With {.DocNumber = name, .DocID = 0, .OriginalValue = value, .NewValue = value.Substring(0, maxLength), .Exception = "", .InnerException = "", .Comment = comment, .ConversionSection = GlobalMethods.ConversionSections.Instruments.ToString, .Type = GlobalMethods.EventType.Truncation.ToString})
        Return value.Substring(0, maxLength)
    End Function

    ''' <summary>
    ''' Nothing when no name was set.
    ''' </summary>
    Public Function Validate() As ConversionStorage.Domain.Subdivision
        If String.IsNullOrEmpty(sName) Then Return Nothing
        Return New ConversionStorage.Domain.Subdivision With {.Name = sName, .Code = sCode}
    End Function
End Class
