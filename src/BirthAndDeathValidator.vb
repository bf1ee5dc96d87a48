''' <summary>
''' Builds one birth or death record. Text over its length is truncated, and logged with the
''' template's DocNumber when logMessage is True. An SSN over 11 characters throws.
''' </summary>
Public Class BirthAndDeathValidator
    ''' <summary>
    ''' Stays 0 unless setDocID is called, and Validate copies it into the record as it stands.
    ''' </summary>
    Private iDocID As Integer = 0
    Private sRecordType As String = String.Empty
    Private sLastName As String = String.Empty
    Private sFirstName As String = String.Empty
    Private sMiddleName As String = String.Empty
    Private sFatherName As String = String.Empty
    Private sMotherName As String = String.Empty
    Private sGender As String = String.Empty
    ''' <summary>
    ''' Both dates stay Nothing unless set, and Validate passes Nothing through unchanged, so a
    ''' record may carry neither date.
    ''' </summary>
    Private dtBirthDate As Nullable(Of Date) = Nothing
    Private dtDeathDate As Nullable(Of Date) = Nothing
    Private sCity As String = String.Empty
    Private sCounty As String = String.Empty
    Private sSSN As String = String.Empty
    Private sPlaceOfDeath As String = String.Empty
    Private sCemetery As String = String.Empty
    Private sPlot As String = String.Empty
    Private sInformant As String = String.Empty

    Public Sub setDocID(ByVal DocID As Integer)
        iDocID = DocID
    End Sub

    ''' <summary>
    ''' "Birth" or "Death".
    ''' </summary>
    Public Sub setRecordType(ByVal RecordType As String)
        ' Validate only tests that this is non-empty, so any other text, such as "birth" or
        ' "Stillbirth", is accepted and copied unchanged.
        sRecordType = RecordType
    End Sub

    Public Sub setLastName(ByVal LastName As String, ByVal logMessage As Boolean, ByVal l As List(Of ConversionStorage.Domain.ConversionLog), ByVal lt As ConversionStorage.Domain.ConversionLog)
        ' Each text setter sends its value through Truncate with that column's limit: a
        ' 60-character last name keeps its first 50 characters, and the full and cut values go
        ' into one Truncation entry.
        sLastName = Truncate(LastName, 50, "Last Name", logMessage, l, lt)
    End Sub

    Public Sub setFirstName(ByVal FirstName As String, ByVal logMessage As Boolean, ByVal l As List(Of ConversionStorage.Domain.ConversionLog), ByVal lt As ConversionStorage.Domain.ConversionLog)
        sFirstName = Truncate(FirstName, 50, "First Name", logMessage, l, lt)
    End Sub

    Public Sub setMiddleName(ByVal MiddleName As String, ByVal logMessage As Boolean, ByVal l As List(Of ConversionStorage.Domain.ConversionLog), ByVal lt As ConversionStorage.Domain.ConversionLog)
        sMiddleName = Truncate(MiddleName, 50, "Middle Name", logMessage, l, lt)
    End Sub

    Public Sub setFatherName(ByVal FatherName As String, ByVal logMessage As Boolean, ByVal l As List(Of ConversionStorage.Domain.ConversionLog), ByVal lt As ConversionStorage.Domain.ConversionLog)
        ' Parent names, place of death, cemetery and informant allow 100 characters; the other
        ' names, city, county and plot allow 50.
        sFatherName = Truncate(FatherName, 100, "Father Name", logMessage, l, lt)
    End Sub

    Public Sub setMotherName(ByVal MotherName As String, ByVal logMessage As Boolean, ByVal l As List(Of ConversionStorage.Domain.ConversionLog), ByVal lt As ConversionStorage.Domain.ConversionLog)
        sMotherName = Truncate(MotherName, 100, "Mother Name", logMessage, l, lt)
    End Sub

    Public Sub setCity(ByVal City As String, ByVal logMessage As Boolean, ByVal l As List(Of ConversionStorage.Domain.ConversionLog), ByVal lt As ConversionStorage.Domain.ConversionLog)
        sCity = Truncate(City, 50, "City", logMessage, l, lt)
    End Sub

    Public Sub setCounty(ByVal County As String, ByVal logMessage As Boolean, ByVal l As List(Of ConversionStorage.Domain.ConversionLog), ByVal lt As ConversionStorage.Domain.ConversionLog)
        sCounty = Truncate(County, 50, "County", logMessage, l, lt)
    End Sub

    Public Sub setPlaceOfDeath(ByVal PlaceOfDeath As String, ByVal logMessage As Boolean, ByVal l As List(Of ConversionStorage.Domain.ConversionLog), ByVal lt As ConversionStorage.Domain.ConversionLog)
        sPlaceOfDeath = Truncate(PlaceOfDeath, 100, "Place Of Death", logMessage, l, lt)
    End Sub

    Public Sub setCemetery(ByVal Cemetery As String, ByVal logMessage As Boolean, ByVal l As List(Of ConversionStorage.Domain.ConversionLog), ByVal lt As ConversionStorage.Domain.ConversionLog)
        sCemetery = Truncate(Cemetery, 100, "Cemetery", logMessage, l, lt)
    End Sub

    Public Sub setPlot(ByVal Plot As String, ByVal logMessage As Boolean, ByVal l As List(Of ConversionStorage.Domain.ConversionLog), ByVal lt As ConversionStorage.Domain.ConversionLog)
        sPlot = Truncate(Plot, 50, "Plot", logMessage, l, lt)
    End Sub

    Public Sub setInformant(ByVal Informant As String, ByVal logMessage As Boolean, ByVal l As List(Of ConversionStorage.Domain.ConversionLog), ByVal lt As ConversionStorage.Domain.ConversionLog)
        sInformant = Truncate(Informant, 100, "Informant", logMessage, l, lt)
    End Sub

    Private Function Truncate(ByVal value As String, ByVal maxLength As Integer, ByVal field As String, ByVal logMessage As Boolean, ByVal l As List(Of ConversionStorage.Domain.ConversionLog), ByVal lt As ConversionStorage.Domain.ConversionLog) As String
        ' With logMessage False, the Truncation entry goes into a new list that is then dropped,
        ' so the value is still cut but nothing reaches l. lt is read only for its DocNumber, so
        ' lt must not be Nothing. The value must not be Nothing either, since ProcessTextString
        ' reads its Length. Passing BirthAndDeath overrides ProcessTextString's default section of
        ' Documents.
        Return GlobalMethods.ProcessTextString(value, maxLength, lt.DocNumber, field, If(logMessage, l, New List(Of ConversionStorage.Domain.ConversionLog)), GlobalMethods.ConversionSections.BirthAndDeath)
    End Function

    Public Sub setGender(ByVal Gender As String)
        ' Gender has no length limit and no log, unlike the text setters.
        sGender = Gender
    End Sub

    Public Sub setBirthDate(ByVal BirthDate As Nullable(Of Date))
        dtBirthDate = BirthDate
    End Sub

    Public Sub setDeathDate(ByVal DeathDate As Nullable(Of Date))
        dtDeathDate = DeathDate
    End Sub

    Public Sub setSSN(ByVal SSN As String)
        ' Unlike the text setters, an SSN over the limit is neither cut nor logged, and a Nothing
        ' SSN fails on Length. When this throws, sSSN keeps its earlier value, so a caller that
        ' catches the exception and goes on still gets a record.
        If SSN.Length > 11 Then
            Throw New ArgumentOutOfRangeException("SSN", "SSN must be 11 characters or fewer")
        Else
            sSSN = SSN
        End If
    End Sub

    ''' <summary>
    ''' Nothing when no record type was set.
    ''' </summary>
    Public Function Validate() As ConversionStorage.Domain.BirthAndDeath
        ' The setters may be called in any order and the fields are never reset, so calling
        ' Validate again returns a new record with the same values. A record type set back to ""
        ' or Nothing makes it return Nothing again.
        If String.IsNullOrEmpty(sRecordType) Then Return Nothing
        ' Fields that were never set arrive as String.Empty, or as Nothing for the dates, rather
        ' than being left out of the record.
        Return New ConversionStorage.Domain.BirthAndDeath With {.DocID = iDocID, .RecordType = sRecordType, .LastName = sLastName, .FirstName = sFirstName, .MiddleName = sMiddleName, .FatherName = sFatherName, .MotherName = sMotherName, .Gender = sGender, .BirthDate = dtBirthDate, .DeathDate = dtDeathDate, .City = sCity, .County = sCounty, .SSN = sSSN, .PlaceOfDeath = sPlaceOfDeath, .Cemetery = sCemetery, .Plot = sPlot, .Informant = sInformant}
    End Function
End Class
