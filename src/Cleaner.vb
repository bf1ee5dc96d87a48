''' <summary>
''' Cleans source text and dates. A value it had to change is logged with the template's DocNumber
''' and ConversionSection.
''' </summary>
Public Module Cleaner

    ''' <summary>
    ''' Drops the characters that are not printable text (control characters) and trims.
    ''' </summary>
    Public Function cleanText(ByVal text As String, ByVal logs As List(Of ConversionStorage.Domain.ConversionLog), ByVal template As ConversionStorage.Domain.ConversionLog) As String
        If text Is Nothing Then Return String.Empty
        Dim cleaned As String = Trim(New String(text.Where(Function(c) Not Char.IsControl(c)).ToArray()))
        If cleaned <> text Then
            logs.Add(New ConversionStorage.Domain.ConversionLog With {.DocNumber = template.DocNumber, .ConversionSection = template.ConversionSection, .OriginalValue = text, .NewValue = cleaned, .Exception = String.Empty, .InnerException = String.Empty, .Comment = "Cleaned text", .Type = GlobalMethods.EventType.Invalid_Entry.ToString.Replace("_", " ")})
        End If
        Return cleaned
    End Function

    ''' <summary>
    ''' The cleaned text as a date, or Nothing, logged, when it is no date.
    ''' </summary>
    Public Function cleanDate(ByVal text As String, ByVal logs As List(Of ConversionStorage.Domain.ConversionLog), ByVal template As ConversionStorage.Domain.ConversionLog) As Date?
        Dim cleaned As String = cleanText(text, logs, template)
        If IsDate(cleaned) Then Return CDate(cleaned)
        logs.Add(New ConversionStorage.Domain.ConversionLog With {.DocNumber = template.DocNumber, .ConversionSection = template.ConversionSection, .OriginalValue = text, .NewValue = String.Empty, .Exception = String.Empty, .InnerException = String.Empty, .Comment = "Invalid date", .Type = GlobalMethods.EventType.Invalid_Entry.ToString.Replace("_", " ")})
        Return Nothing
    End Function

End Module
