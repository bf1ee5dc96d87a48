''' <summary>
''' Builds one subdivision. A name over 100 or a code over 20 characters is truncated and logged.
''' </summary>
Public Class SubdivisionsValidator
    Private sName As String = String.Empty
    Private sCode As String = String.Empty

    Public Sub setSubdivisionName(ByVal Name As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        sName = GlobalMethods.ProcessTextString(Name, 100, Name, "Subdivision Name", l, GlobalMethods.ConversionSections.Subdivisions)
    End Sub

    ''' <summary>
    ''' The subdivision's name goes into the log, since a subdivision has no document number.
    ''' </summary>
    Public Sub setSubCode(ByVal Code As String, ByVal Name As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        sCode = GlobalMethods.ProcessTextString(Code, 20, Name, "Subdivision Code", l, GlobalMethods.ConversionSections.Subdivisions)
    End Sub

    ''' <summary>
    ''' Nothing when no name was set.
    ''' </summary>
    Public Function Validate() As ConversionStorage.Domain.Subdivision
        If String.IsNullOrEmpty(sName) Then Return Nothing
        Return New ConversionStorage.Domain.Subdivision With {.Name = sName, .Code = sCode}
    End Function
End Class
