Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Data.SqlClient
Imports System.Collections.Generic

''' <summary>
''' Collects one legacy recorded document through the set methods, then Validate builds the Document
''' and ValidateDocInstrument builds its DocumentInstrument. Most text setters throw
''' ArgumentOutOfRangeException when a value is over its length. Book and Page are truncated and
''' logged instead.
''' </summary>
Public Class DocumentsValidator

    Private sDocNumber As String = String.Empty
    Private iDeptID As Integer = 0
    Private sDocDate As String = String.Empty
    Private dtDocDate As Nullable(Of Date) = Nothing
    Private sRecDate As String = String.Empty 'not stored in target DB
    Private sRecTime As String = String.Empty 'not stored in target DB
    Private sRecTimeSuffix As String = String.Empty 'not stored in target DB
    Private dtRecordDateTime As Date
    Private iCustID As Integer = 0
    Private iReceiptID As Integer = 0
    Private sReceivedFrom As String = String.Empty
    Private sReturnTo As String = String.Empty
    Private sReturnAdd1 As String = String.Empty
    Private sReturnAdd2 As String = String.Empty
    Private sReturnCity As String = String.Empty
    Private sReturnState As String = String.Empty
    Private sReturnZip As String = String.Empty
    Private dtDateReturned As Nullable(Of Date) = Nothing
    Private iPages As Integer = 0
    Private dPaid As Decimal = Nothing
    Private sNotes As String = String.Empty
    ''' <summary>
    ''' Assigning Nothing to a Decimal stores 0, so a consideration that is never set reaches
    ''' Validate as 0.
    ''' </summary>
    Private dConsideration As Decimal = Nothing
    Private sUCCDesc As String = String.Empty
    Private sReleasedBy As String = String.Empty
    Private sFileNumber As String = String.Empty
    Private bExempt As Boolean = False
    Private bCharged As Boolean = False
    Private sTitleNumber As String = String.Empty
    ''' <summary>
    ''' Set when the validator is constructed; Validate passes it as DateCreated, and
    ''' dtLastModDateTime as DateModified.
    ''' </summary>
    Private dtCreateDateTime As Date = Date.Now
    Private iCreatorID As Integer = 0
    Private dtLastModDateTime As Date = Date.Now
    Private iLastModID As Integer = 0
    Private dtValidatedDate As Nullable(Of Date) = Nothing
    Private eVendorID As Integer = 0
    Private NewDeptID As Integer = 0
    Private dtExpirationDate As Nullable(Of Date) = Nothing
    Private dMortgageAmount As Decimal = Nothing
    Private sBook As String = String.Empty
    Private sPage As String = String.Empty
    Private sVolCert As String = String.Empty
    Private sInstName As String = String.Empty
    Private sInstCode As String = String.Empty
    Private iInst As Integer = 0
    Public Enum Field
        DocNumber
        DepartmentID
        DocumentDate
        RecordDateTime
        CustomerID
        ReceiptID
        ReceivedFrom
        ReturnTo
        ReturnAdd1
        ReturnAdd2
        ReturnCity
        ReturnState
        ReturnZip
        DateReturned
        Pages
        Paid
        Notes
        Consideration
        UCCDesc
        ReleasedBy
        FileNumber
        Exempt
        Charged
        TitleNumber
        CreateDate
        CreatorID
        LastModDateTime
        LastModID
        ValidatedDate
        PrintReturnLabel
        eRecorded
        eVendorID
        NewDeptID
        DocNumberPadded
        ExpirationDate
        MortgageAmount

    End Enum
    ''' <summary>
    ''' Call this before setInstrumentName, setBook and setPage, because their log entries copy
    ''' sDocNumber. If it has not been set yet, those entries carry an empty DocNumber.
    ''' </summary>
    Public Sub setDocNumber(ByVal DocNum As String)
        If DocNum.Length > 20 Then
            Throw New ArgumentOutOfRangeException("DocNumber", "Docnumber must be 20 characters or fewer")
        Else
            sDocNumber = DocNum
        End If
    End Sub
    Public Sub setDepartmentID(ByVal DepartmentID As Integer)
        iDeptID = DepartmentID
    End Sub
    ''' <summary>
    ''' If DocumentDate has no value, the raw text is kept in sDocDate and parsed with DateValue.
    ''' DateValue reads the text in the current culture, drops any time part, and throws for text
    ''' that is not a date.
    ''' </summary>
    Public Sub setDocumentDate(ByVal DocumentDate As Nullable(Of Date), ByVal value As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        If IsNothing(DocumentDate) Then
            sDocDate = value
            dtDocDate = DateValue(sDocDate)

        Else
            dtDocDate = DocumentDate
        End If
    End Sub
    ''' <summary>
    ''' Record dates before 1/1/1753 are replaced with 1/1/1800 and logged. So are dates whose
    ''' calendar year is later than the current year. "1/1/…" literals read the same under
    ''' month-first and day-first cultures.
    ''' </summary>
    Public Sub setRecordDateTime(ByVal RecordDateTime As Nullable(Of Date), ByVal logMessage As Boolean, ByVal logs As List(Of ConversionStorage.Domain.ConversionLog), ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        If Not IsNothing(RecordDateTime) Then
            Dim DateExceedMinimum As Nullable(Of Boolean)
            Dim DateExceedMaximum As Nullable(Of Boolean)
            Dim FinalBoolean As Nullable(Of Boolean)
            Dim minDate As Date = DateValue("1/1/1753")
            If RecordDateTime < minDate Then DateExceedMinimum = True Else DateExceedMinimum = Nothing
            ' The check compares years, not a one-year span. Any date up to 31 December of the
            ' current year passes, and 1 January of the next year is replaced.
            If Year(RecordDateTime) > Year(Now) Then DateExceedMaximum = True Else DateExceedMaximum = DateExceedMinimum

            FinalBoolean = DateExceedMaximum
            ' A flag left as Nothing does not compare as True, so only an out-of-range date takes
            ' the replacement branch.
            If FinalBoolean = True Then

                ' DocNumber and ConversionSection come from logTemplate, so the caller must fill
                ' them before calling.
                logs.Add(New ConversionStorage.Domain.ConversionLog With {.DocNumber = logTemplate.DocNumber, .ConversionSection = logTemplate.ConversionSection, .Type = GlobalMethods.EventType.Invalid_Entry.ToString.Replace("_", " "), .Comment = "Invalid Record Date", .Exception = "Recording date must be between 1/1/1753 and not more than one year in the future", .OriginalValue = RecordDateTime, .NewValue = "1/1/1800"})
                dtRecordDateTime = DateValue("1/1/1800")
            Else
                dtRecordDateTime = RecordDateTime
            End If
        Else
            ' A missing record date also becomes 1/1/1800, but no log entry is written for it.
            dtRecordDateTime = DateValue("1/1/1800")
        End If

    End Sub
    Public Sub setCustomerID(ByVal CustomerID As Integer, ByVal value As String, ByVal con As SqlConnection, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
    End Sub
    Public Sub setReceiptID(ByVal ReceiptID As Integer, ByVal value As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
    End Sub
    Public Sub setReceivedFrom(ByVal ReceivedFrom As String)
        If ReceivedFrom.Length > 50 Then
            Throw New ArgumentOutOfRangeException("ReceivedFrom", "ReceivedFrom must be 50 charaters or fewer")
        Else
            sReceivedFrom = ReceivedFrom
        End If
    End Sub

    Public Sub setReturnTo(ByVal ReturnTo As String)
        If ReturnTo.Length > 50 Then
            Throw New ArgumentOutOfRangeException("ReturnTo", "ReturnTo must be 50 characters or fewer")
        Else
            sReturnTo = ReturnTo
        End If
    End Sub


    Public Sub setReturnAdd1(ByVal returnAdd1 As String)
        If returnAdd1.Length > 50 Then
            Throw New ArgumentOutOfRangeException("ReturnAdd1", "ReturnAddress1 must be 50 characters or fewer")
        Else
            sReturnAdd1 = returnAdd1
        End If
    End Sub
    Public Sub setReturnAdd2(ByVal ReturnAdd2 As String)
        If ReturnAdd2.Length > 50 Then
            Throw New ArgumentOutOfRangeException("ReturnAdd2", "ReturnAddress2 must be 50 characters or fewer")
        Else
            sReturnAdd2 = ReturnAdd2
        End If
    End Sub
    Public Sub setReturnCity(ByVal ReturnCity As String)
        If ReturnCity.Length > 50 Then
            Throw New ArgumentOutOfRangeException("ReturnCity", "ReturnCity must be 50 charaters or fewer")
        Else
            sReturnCity = ReturnCity
        End If
    End Sub
    ''' <summary>
    ''' Any length from 0 to 2 is accepted, including an empty string.
    ''' </summary>
    Public Sub setReturnState(ByVal ReturnState As String)
        If ReturnState.Length > 2 Then
            Throw New ArgumentOutOfRangeException("ReturnState", "ReturnState must be 2 characters")
        Else
            sReturnState = ReturnState
        End If
    End Sub
    ''' <summary>
    ''' Only lengths 5 or 10 pass, for example "12345" or "12345-6789". An empty string throws, so
    ''' callers must not call this when there is no zip.
    ''' </summary>
    Public Sub setReturnZip(ByVal ReturnZip As String)
        If ReturnZip.Length <> 5 And Not ReturnZip.Length = 10 Then
            Throw New ArgumentOutOfRangeException("ReturnZip", "ReturnZip must be 5 or 10 characters")
        Else
            sReturnZip = ReturnZip
        End If
    End Sub
    Public Sub setDateReturned(ByVal DateReturned As Nullable(Of Date), ByVal value As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
    End Sub
    Public Sub setPages(ByVal Pages As Integer, ByVal value As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        iPages = Pages
    End Sub
    Public Sub setPaid(ByVal Paid As Decimal, ByVal value As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        If Paid <> 0 Then
            dPaid = Paid
        ElseIf Not String.IsNullOrEmpty(value) Then
            If IsNumeric(value) Then
                dPaid = Val(value & "")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Notes accumulate across calls. "A" then "B" gives "A" + NewLine + "B", and the first call
    ''' stores its text as given.
    ''' </summary>
    Public Sub setNotes(ByVal Notes As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog), ByVal lt As ConversionStorage.Domain.ConversionLog)
        If Not String.IsNullOrEmpty(sNotes) Then
            sNotes += Environment.NewLine + Notes
        Else
            sNotes += Notes
        End If
    End Sub
    Public Sub setConsideration(ByVal Consideration As Decimal, ByVal value As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        If Consideration <> 0 Then
            dConsideration = Consideration
        ElseIf Not String.IsNullOrEmpty(value) Then
            If IsNumeric(value) Then
                dConsideration = Val(value & "")
            End If
        End If

    End Sub
    Public Sub setUCCDesc(ByVal UCCDesc As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        If UCCDesc.Length > 40 Then
            Throw New ArgumentOutOfRangeException("UCCDesc", "UCCDesc must be 40 characters or fewer")
        Else
            sUCCDesc = UCCDesc
        End If
    End Sub
    Public Sub setReleasedBy(ByVal ReleasedBy As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        If ReleasedBy.Length > 20 Then
            Throw New ArgumentOutOfRangeException("ReleasedBy", "ReleasedBy must be 20 characters or fewer")
        Else
            sReleasedBy = ReleasedBy
        End If
    End Sub
    Public Sub setFileNumber(ByVal FileNumber As String, ByVal logs As List(Of ConversionStorage.Domain.ConversionLog), ByVal lt As ConversionStorage.Domain.ConversionLog)
        If FileNumber.Length > 20 Then
            Throw New ArgumentOutOfRangeException("FileNumber", "FileNumber must be 20 characters or fewer")
        Else
            sFileNumber = FileNumber
        End If
    End Sub
    Public Sub setExempt(ByVal Exempt As Boolean, ByVal value As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
    End Sub
    Public Sub setCharged(ByVal Charged As Boolean, ByVal value As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
    End Sub
    Public Sub setTitleNumber(ByVal TitleNumber As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        If TitleNumber.Length > 10 Then
            Throw New ArgumentOutOfRangeException("TitleNumber", "TitleNumber must be 10 characters or fewer")
        Else
            sTitleNumber = TitleNumber
        End If
    End Sub
    Public Sub setCreateDateTime(ByVal CreateDateTime As Nullable(Of Date), ByVal value As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))

    End Sub
    Public Sub setCreatorID(ByVal CreatorID As String, ByVal value As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        If IsNumeric(CreatorID) Then
            iCreatorID = Val(CreatorID & "")
        Else

        End If
    End Sub

    Public Sub setLastModDateTime(ByVal LastModDateTime As Nullable(Of Date), ByVal value As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))

    End Sub
    Public Sub setLastModID(ByVal LastModID As Integer, ByVal value As String, ByVal con As SqlConnection, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))

    End Sub

    Public Sub setValidatedDate(ByVal ValidatedDate As Nullable(Of Date), ByVal value As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))

    End Sub
    Public Sub setGetReturnLabel(ByVal GetReturnLabel As Boolean, ByVal value As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
    End Sub
    Public Sub seteRecorded(ByVal eRecorded As Boolean, ByVal value As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))

    End Sub
    Public Sub seteVendorID(ByVal eVendorID As Integer, ByVal value As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))

    End Sub
    Public Sub setExpirationDate(ByVal ExpirationDate As Nullable(Of Date), ByVal value As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))

    End Sub
    Public Sub setMortgageAmount(ByVal MortgageAmount As Decimal, ByVal value As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))

    End Sub
    ''' <summary>
    ''' A lookup result of 0 is treated as no match. The name is then logged as an unknown
    ''' instrument and replaced by the ID of the "UNKNOWN" instrument, which is not checked again.
    ''' </summary>
    Public Sub setInstrumentName(ByVal con As SqlClient.SqlConnection, ByVal Instrument As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        sInstName = Instrument
        iInst = GlobalMethods.GetInstID(con, sInstName)
        If iInst = 0 Then
            l.Add(New ConversionStorage.Domain.ConversionLog With {.DocID = 0, .DocNumber = sDocNumber, .Comment = "Unknown Instrument", .OriginalValue = sInstName, .NewValue = "Unknown", .Exception = String.Empty, .InnerException = String.Empty, .ConversionSection = GlobalMethods.ConversionSections.Documents.ToString(), .Type = GlobalMethods.EventType.Invalid_Entry.ToString.Replace("_", " ")})
            iInst = GlobalMethods.GetInstID(con, "UNKNOWN")
        End If

    End Sub

    Public Sub setInstrumentCode(ByVal con As SqlClient.SqlConnection, ByVal Code As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
    End Sub
    ''' <summary>
    ''' Over 30 characters, the first 30 are kept and a Truncation entry records both values. A
    ''' 35-character book keeps characters 1–30.
    ''' </summary>
    Public Sub setBook(ByVal Book As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        If Book.Length > 30 Then
            sBook = Book.Substring(0, 30)
            l.Add(New ConversionStorage.Domain.ConversionLog With {.DocNumber = sDocNumber, .DocID = 0, .OriginalValue = Book, .NewValue = sBook, .Exception = "", .InnerException = "", .Comment = "Truncating Book ", .ConversionSection = GlobalMethods.ConversionSections.Documents.ToString, .Type = GlobalMethods.EventType.Truncation.ToString})
        Else

            sBook = Book
        End If
    End Sub
    ''' <summary>
    ''' Same rule as setBook with a 10-character limit.
    ''' </summary>
    Public Sub setPage(ByVal Page As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        If Page.Length > 10 Then
            sPage = Page.Substring(0, 10)
            l.Add(New ConversionStorage.Domain.ConversionLog With {.DocNumber = sDocNumber, .DocID = 0, .OriginalValue = Page, .NewValue = sPage, .Exception = "", .InnerException = "", .Comment = "Truncating Page", .ConversionSection = GlobalMethods.ConversionSections.Documents.ToString, .Type = GlobalMethods.EventType.Truncation.ToString})
        Else
            sPage = Page
        End If
    End Sub
    ''' <summary>
    ''' Unlike Book and Page, an over-long volume throws instead of being truncated.
    ''' </summary>
    Public Sub setVolume(ByVal Vol As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        If Vol.Length > 10 Then
            Throw New ArgumentOutOfRangeException("VolCert", "VolCert must be 10 characters or fewer")
        Else
            sVolCert = Vol
        End If
    End Sub
    Public Function Validate(ByVal l As List(Of ConversionStorage.Domain.ConversionLog)) As ConversionStorage.Domain.Document
        'The only required fields are docNum and RecordDateTime
        Dim ValueCheck As Integer
        ' Returns Nothing when no document number was set, so callers must check for Nothing
        ' before saving. If setRecordDateTime was never called, dtRecordDateTime holds Date's
        ' default value.
        If String.IsNullOrEmpty(sDocNumber) = True Or IsNothing(dtRecordDateTime) = True Then
            ValueCheck = 0
        Else
            ValueCheck = 1
        End If
        If ValueCheck = 1 Then
            ' CreatorID and LastModID are written as 1 here. Instrument, book, page and volume are
            ' not part of Document; they go through ValidateDocInstrument.
            Return New ConversionStorage.Domain.Document With {.DocNum = sDocNumber, .DocDate = dtDocDate, .RecDateTime = dtRecordDateTime, .DeptID = iDeptID, .CustID = iCustID, .ReceivedFrom = sReceivedFrom, .ReturnTo = sReturnTo, .ReturnAddress1 = sReturnAdd1, .ReturnAddress2 = sReturnAdd2, .ReturnCity = sReturnCity, .ReturnState = sReturnState, .ReturnZip = sReturnZip, .DateReturned = dtDateReturned, .Pages = iPages, .Paid = dPaid, .Notes = sNotes, .Consideration = dConsideration, .UCCDesc = sUCCDesc, .ReleasedBy = sReleasedBy, .FileNumber = sFileNumber, .TitleNumber = sTitleNumber, .DateCreated = dtCreateDateTime, .CreatorID = 1, .LastModID = 1, .DateModified = dtLastModDateTime}

        Else
            Return Nothing
        End If

    End Function
    ''' <summary>
    ''' The instrument row is linked to document d, so call this once the Document's ID is known.
    ''' </summary>
    Public Function ValidateDocInstrument(ByVal d As Integer) As ConversionStorage.Domain.DocumentInstrument
        Return New ConversionStorage.Domain.DocumentInstrument With {.DocumentId = d, .InstrumentId = iInst, .Book = sBook, .Page = sPage, .VolCert = sVolCert}
    End Function

End Class
