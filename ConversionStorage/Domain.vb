''' <summary>
''' The records the conversions store in the county's records database, one class a table.
''' </summary>
Namespace Domain

    ''' <summary>
    ''' Built both for problems reported while a record is cleaned and for caught exceptions, and
    ''' every property becomes a same-named ConversionLogs column. In CorrectBDImages, DocNumber is
    ''' the image file name up to its first hyphen, so 1234-0003.tif gives 1234.
    ''' </summary>
    Public Class ConversionLog
        Public Property DocID As Integer
        Public Property DocNumber As String
        Public Property OriginalValue As String
        Public Property NewValue As String
        Public Property Exception As String
        Public Property InnerException As String
        Public Property Comment As String
        Public Property ConversionSection As String
        Public Property Type As String
    End Class

    Public Class Instrument
        Public Property Name As String
        Public Property Code As String
    End Class

    Public Class Subdivision
        Public Property Name As String
        Public Property Code As String
    End Class

    Public Class Legal
        Public Property DocID As Integer
        Public Property SubdivisionID As Integer
        Public Property Block As String
        Public Property Lot As String
        Public Property Township As String
        Public Property Range As String
        Public Property Section As String
        Public Property LegalDescription As String
        Public Property Notes As String
        Public Property Custom1 As String
        Public Property Custom2 As String
        Public Property Custom3 As String
        Public Property Page As Integer
        Public Property SurveyName As String
    End Class

    Public Class Party
        Public Property DocumentID As Integer
        Public Property PartyName As String
        Public Property PartyType As Integer
        Public Property SortOrder As Integer
    End Class

    Public Class Customer
        Public Property CustName As String
        Public Property CustAddress1 As String
        Public Property CustAddress2 As String
        Public Property CustCity As String
        Public Property CustState As String
        Public Property CustZip As String
        Public Property CustPhone As String
        Public Property CustFax As String
        Public Property CustEmail As String
        Public Property CustCredit As Boolean
        Public Property CustDebit As Boolean
        Public Property CustPrintReturnLabels As Boolean
        Public Property ExternalID As String
        Public Property Contact As String
        Public Property Notes As String
    End Class

    ''' <summary>
    ''' This is the only class stored with renamed columns. The nullable dates become NULL when
    ''' unset, while RecDateTime, Pages, Paid, Consideration and the Integer ids are always written,
    ''' as 0 or the minimum date when never assigned.
    ''' </summary>
    Public Class Document
        Public Property DocNum As String
        Public Property DocDate As Date?
        Public Property RecDateTime As Date
        Public Property DeptID As Integer
        Public Property CustID As Integer
        Public Property ReceivedFrom As String
        Public Property ReturnTo As String
        Public Property ReturnAddress1 As String
        Public Property ReturnAddress2 As String
        Public Property ReturnCity As String
        Public Property ReturnState As String
        Public Property ReturnZip As String
        Public Property DateReturned As Date?
        Public Property Pages As Integer
        Public Property Paid As Decimal
        Public Property Notes As String
        Public Property Consideration As Decimal
        Public Property UCCDesc As String
        Public Property ReleasedBy As String
        Public Property FileNumber As String
        Public Property TitleNumber As String
        Public Property DateCreated As Date?
        Public Property CreatorID As Integer
        Public Property LastModID As Integer
        Public Property DateModified As Date?
    End Class

    ''' <summary>
    ''' ProcessBirthAndDeath builds this with ValidateDocInstrument, using the new document's id,
    ''' only after the document insert reports a row.
    ''' </summary>
    Public Class DocumentInstrument
        Public Property DocumentId As Integer
        Public Property InstrumentId As Integer
        Public Property Book As String
        Public Property Page As String
        Public Property VolCert As String
    End Class

    ''' <summary>
    ''' Each row registers one page file. RelativePath lies below the destination Images folder, for
    ''' example Birth\2001\Mar\05. FileName is the document number plus the zero-padded page, so
    ''' page 3 of 1234 is 1234-0003.tif.
    ''' </summary>
    Public Class Image
        ''' <summary>
        ''' Insert skips this property, so the row's ID comes from the database and any value
        ''' assigned here is never written.
        ''' </summary>
        Public Property ID As Integer
        Public Property DocID As Integer
        Public Property FileName As String
        Public Property RelativePath As String
        ''' <summary>
        ''' This is one more than the pages already stored for DocID when the file is registered,
        ''' and FileName carries the same number.
        ''' </summary>
        Public Property PageNumber As Integer
    End Class

    Public Class HistoricalIndexListing
        Public Property Name As String
        Public Property ParentID As Integer
        Public Property Restricted As Boolean
    End Class

    Public Class HistoricalIndexImage
        Public Property HistoricalIndexListingID As Integer
        Public Property RelativePath As String
        Public Property FileName As String
        Public Property PageNumber As Integer
    End Class

    ''' <summary>
    ''' One row per converted certificate, tied to its Documents row by DocID, which is 0 when the
    ''' document insert reported no rows. RecordType holds Birth or Death, and Gender holds male,
    ''' female or an empty string.
    ''' </summary>
    Public Class BirthAndDeath
        Public Property DocID As Integer
        Public Property RecordType As String
        Public Property LastName As String
        Public Property FirstName As String
        Public Property MiddleName As String
        Public Property FatherName As String
        Public Property MotherName As String
        Public Property Gender As String
        ''' <summary>
        ''' Nothing here is written as NULL, not as a date.
        ''' </summary>
        Public Property BirthDate As Date?
        Public Property DeathDate As Date?
        Public Property City As String
        Public Property County As String
        ''' <summary>
        ''' ProcessBirthAndDeath removes dashes before storing, so 123-45-6789 is kept as 123456789.
        ''' </summary>
        Public Property SSN As String
        Public Property PlaceOfDeath As String
        Public Property Cemetery As String
        Public Property Plot As String
        Public Property Informant As String
    End Class

    ''' <summary>
    ''' Ties a stored document (DocID) to its key in the source export (DocumentID).
    ''' </summary>
    Public Class ConversionKey
        ''' <summary>
        ''' DocID is the destination identity. DocumentID is the key as read from the source before
        ''' cleaning, so the row can be matched back to the export.
        ''' </summary>
        Public Property DocID As Integer
        Public Property DocumentID As String
        ''' <summary>
        ''' ProcessBirthAndDeath writes Birth or Death here. It leaves AttachmentID empty when the
        ''' key names the document itself rather than an image.
        ''' </summary>
        Public Property Department As String
        Public Property AttachmentID As String
    End Class

End Namespace
