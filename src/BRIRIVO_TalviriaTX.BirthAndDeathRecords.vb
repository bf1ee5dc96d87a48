Partial Module BRIRIVO_TalviriaTX

    ''' <summary>
    ''' Converts the row the reader is on into a document, conversion key, document instrument,
    ''' event log, birth or death record and image links. typ must be "Birth" or "Death"; any other
    ''' value writes nothing. logs is shared across calls and is emptied here once its entries are
    ''' stored.
    ''' </summary>
    Public Sub ProcessBirthAndDeath(ByVal dr As System.Data.Odbc.OdbcDataReader, conDest As SqlClient.SqlConnection, ByVal currentCount As Integer, ByVal totalCount As Integer, ByVal typ As String, ByVal logs As List(Of ConversionStorage.Domain.ConversionLog))
        Dim validator As New DocumentsValidator
        Dim BDValidator As BirthAndDeathValidator
        Dim departmentID As Integer = 0
        Dim bdRecord As ConversionStorage.Domain.BirthAndDeath
        Dim docRecord As ConversionStorage.Domain.Document
        Dim recordDate As Date?
        Dim notes As String
        Dim documentType As String
        Dim docInstrument As ConversionStorage.Domain.DocumentInstrument
        Dim convKey As ConversionStorage.Domain.ConversionKey
        Dim convLog As ConversionStorage.Domain.ConversionLog
        Dim firstName As String
        Dim middleName As String
        Dim lastName As String
        Dim fatherName As String
        Dim motherName As String
        Dim sex As String
        Dim gender As String
        Dim birthDate As Date?
        Dim deathDate As Date?
        Dim city As String
        Dim county As String
        Dim imageKeys As String()
        Dim docID As Integer
        Dim SSN As String
        Dim placeOfDeath As String
        Dim cemetery As String
        Dim plot As String
        Dim informant As String
        Dim recNum As String
        Dim dateString As String
        ' Starts as "Unknown" so any log raised before the key is read still has a document number
        ' to report.
        Dim currentItem As ConversionStorage.Domain.ConversionLog = New ConversionStorage.Domain.ConversionLog With {.DocNumber = "Unknown", .ConversionSection = GlobalMethods.ConversionSections.BirthAndDeath.ToString()}
        Dim imageLocation As String
        Dim docNumber As String = String.Empty

        Dim docDB As String

        Try
            If typ = "Birth" Then
                departmentID = GlobalMethods.GetDepartmentID(conDest, "Birth")
                validator.setDepartmentID(departmentID)
                If Not String.IsNullOrEmpty(birthKeyField) Then
                    docNumber = GlobalMethods.GetDataField(dr, birthKeyField)
                    ' docDB keeps the key as read, before cleaning. The conversion key and the
                    ' image folder are built from it, so they match the source export rather than
                    ' the cleaned number.
                    docDB = docNumber
                    ' Also the raw key. The instrument, book, page and volume setters report
                    ' problems against this value, not the cleaned docNumber.
                    currentItem.DocNumber = docNumber
                    docNumber = Cleaner.cleanText(docNumber, logs, currentItem)
                    validator.setDocNumber(docNumber)
                End If

                dateString = String.Empty
                recordDate = Nothing
                If Not String.IsNullOrEmpty(birthDateEnteredField) Then
                    dateString = GlobalMethods.GetDataField(dr, birthDateEnteredField)
                    dateString = GlobalMethods.FormatDateString(dateString)
                    ' An empty or unusable entry date falls back to 01/01/1800, so ParseExact
                    ' always gets a value in the expected pattern. Any other text that does not
                    ' match MM/dd/yyyy throws, and the rest of this record is skipped and logged.
                    If String.IsNullOrEmpty(dateString) Then dateString = "01/01/1800"
                    ' Invariant culture keeps "/" literal and the month first, whatever the
                    ' machine's regional settings are.
                    recordDate = DateTime.ParseExact(dateString, "MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                    validator.setRecordDateTime(recordDate, True, logs, currentItem)
                End If

                If Not String.IsNullOrEmpty(birthRecNumField) Then
                    recNum = GlobalMethods.GetDataField(dr, birthRecNumField)
                    recNum = Cleaner.cleanText(recNum, logs, currentItem)
                    ' For births the RecordNumber column is the file number. The certificate
                    ' number is kept only as a labelled note below. The death branch uses the
                    ' certificate number as the file number instead.
                    validator.setFileNumber(recNum, logs, currentItem)
                End If

                If Not String.IsNullOrEmpty(birthCommentsField) Then
                    notes = GlobalMethods.GetDataField(dr, birthCommentsField)
                    notes = Cleaner.cleanText(notes, logs, currentItem)
                    ' Only non-empty values reach setNotes, so an empty column adds no label to
                    ' the notes.
                    If Not String.IsNullOrEmpty(notes) Then
                        validator.setNotes(notes, logs, currentItem)
                    End If
                End If

                If Not String.IsNullOrEmpty(birthDocTypeField) Then
                    notes = GlobalMethods.GetDataField(dr, birthDocTypeField)
                    notes = Cleaner.cleanText(notes, logs, currentItem)
                    If Not String.IsNullOrEmpty(notes) Then
                        notes = "DOCUMENT: " + notes
                        validator.setNotes(notes, logs, currentItem)
                    End If
                End If

                If Not String.IsNullOrEmpty(birthCertNumField) Then
                    notes = GlobalMethods.GetDataField(dr, birthCertNumField)
                    notes = Cleaner.cleanText(notes, logs, currentItem)
                    If Not String.IsNullOrEmpty(notes) Then
                        notes = "CERTIFICATE NUMBER: " + notes
                        validator.setNotes(notes, logs, currentItem)
                    End If
                End If

                documentType = "BIRTH CERTIFICATE"
                ' The instrument name must be set before Validate so the document and its
                ' instrument share the same type.
                validator.setInstrumentName(conDest, documentType, currentItem.DocNumber, logs)

                If Not String.IsNullOrEmpty(birthBookField) Then
                    notes = GlobalMethods.GetDataField(dr, birthBookField)
                    notes = Cleaner.cleanText(notes, logs, currentItem)
                    ' The source's Volume column goes to the book field, while BookCategory goes
                    ' to the volume field below.
                    validator.setBook(notes, currentItem.DocNumber, logs)
                End If

                If Not String.IsNullOrEmpty(birthPageField) Then
                    notes = GlobalMethods.GetDataField(dr, birthPageField)
                    notes = Cleaner.cleanText(notes, logs, currentItem)
                    validator.setPage(notes, currentItem.DocNumber, logs)
                End If

                If Not String.IsNullOrEmpty(birthVolCertField) Then
                    notes = GlobalMethods.GetDataField(dr, birthVolCertField)
                    notes = Cleaner.cleanText(notes, logs, currentItem)
                    validator.setVolume(notes, currentItem.DocNumber, logs)
                End If

                ' Every document setter has to run before this point. Validate builds the document
                ' from whatever has been set so far.
                docRecord = validator.Validate(logs)

                GlobalMethods.UpdateStatus("Converting Birth Cerificates " & docRecord.DocNum, currentCount, totalCount, False)

                If InsertDocRecord(conDest, docRecord) > 0 Then
                    ' Must come straight after a successful insert. The conversion key, instrument
                    ' and event log all use this id.
                    docID = GlobalMethods.GetNewRecordID(conDest, "Documents")

                    ' An empty AttachmentID marks this key as belonging to the document itself
                    ' rather than to an image.
                    convKey = New ConversionStorage.Domain.ConversionKey With {.DocID = docID, .DocumentID = docDB, .Department = "Birth", .AttachmentID = String.Empty}
                    ConversionStorage.DataController.ConversionKeyProvider.StoreConversionKey(convKey)

                    docInstrument = validator.ValidateDocInstrument(docID)
                    ConversionStorage.DataController.DocumentInstruments.StoreDocumentInstrument(docInstrument)

                    GlobalMethods.InsertEventLogs(conDest, docID, currentItem.DocNumber, 1, 0)
                End If

                ' If the insert reported no rows, docID is still 0. The pending logs and the birth
                ' record are then stored against 0.
                If logs.Any Then
                    For Each convLog In logs
                        convLog.DocID = docID
                    Next
                    ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(logs)
                    ' Clearing stops these entries from being stored again with the next record.
                    ' Logs raised after this point are stored at the end of the record.
                    logs.Clear()
                End If

                ' A fresh validator for each record, so names or dates from the previous row
                ' cannot carry over.
                BDValidator = New BirthAndDeathValidator

                BDValidator.setDocID(docID)
                BDValidator.setRecordType("Birth")

                If Not String.IsNullOrEmpty(birthSurNameField) Then
                    lastName = GlobalMethods.GetDataField(dr, birthSurNameField)
                    lastName = Cleaner.cleanText(lastName, logs, currentItem)
                    BDValidator.setLastName(lastName, True, logs, currentItem)
                End If

                If Not String.IsNullOrEmpty(birthFirstNameField) Then
                    firstName = GlobalMethods.GetDataField(dr, birthFirstNameField)
                    firstName = Cleaner.cleanText(firstName, logs, currentItem)
                    BDValidator.setFirstName(firstName, True, logs, currentItem)
                End If

                If Not String.IsNullOrEmpty(birthMiddleNameField) Then
                    middleName = GlobalMethods.GetDataField(dr, birthMiddleNameField)
                    middleName = Cleaner.cleanText(middleName, logs, currentItem)
                    BDValidator.setMiddleName(middleName, True, logs, currentItem)
                End If

                If Not String.IsNullOrEmpty(birthFatherNameField) Then
                    fatherName = GlobalMethods.GetDataField(dr, birthFatherNameField)
                    fatherName = Cleaner.cleanText(fatherName, logs, currentItem)
                    BDValidator.setFatherName(fatherName, True, logs, currentItem)
                End If

                If Not String.IsNullOrEmpty(birthMotherNameField) Then
                    motherName = GlobalMethods.GetDataField(dr, birthMotherNameField)
                    motherName = Cleaner.cleanText(motherName, logs, currentItem)
                    BDValidator.setMotherName(motherName, True, logs, currentItem)
                End If

                If Not String.IsNullOrEmpty(birthSexField) Then
                    sex = GlobalMethods.GetDataField(dr, birthSexField)
                    gender = String.Empty
                    sex = Cleaner.cleanText(sex, logs, currentItem)
                    ' Only an exact "M" or "F" after cleaning maps to a gender. Any other value,
                    ' including empty, passes an empty string.
                    If sex = "M" Then
                        gender = "male"
                    ElseIf sex = "F" Then
                        gender = "female"
                    End If
                    BDValidator.setGender(gender)
                End If

                If Not String.IsNullOrEmpty(birthDOBField) Then
                    dateString = GlobalMethods.GetDataField(dr, birthDOBField)
                    birthDate = Nothing
                    If Not String.IsNullOrEmpty(dateString) Then
                        ' Unlike the entry date, this goes through no FormatDateString step, so
                        ' the column must already be MM/dd/yyyy (for example 03/07/1921). Anything
                        ' else throws and ends this record.
                        birthDate = DateTime.ParseExact(dateString, "MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                        ' Called only when the column has text, so an empty date leaves the
                        ' validator's own default.
                        BDValidator.setBirthDate(birthDate)
                    End If
                End If

                If Not String.IsNullOrEmpty(birthDODField) Then
                    dateString = GlobalMethods.GetDataField(dr, birthDODField)
                    deathDate = Nothing
                    If Not String.IsNullOrEmpty(dateString) Then
                        deathDate = DateTime.ParseExact(dateString, "MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                        BDValidator.setDeathDate(deathDate)
                    End If
                End If

                If Not String.IsNullOrEmpty(birthCityField) Then
                    city = GlobalMethods.GetDataField(dr, birthCityField)
                    city = Cleaner.cleanText(city, logs, currentItem)
                    BDValidator.setCity(city, True, logs, currentItem)
                End If

                If Not String.IsNullOrEmpty(birthCountyField) Then
                    county = GlobalMethods.GetDataField(dr, birthCountyField)
                    county = Cleaner.cleanText(county, logs, currentItem)
                    BDValidator.setCounty(county, True, logs, currentItem)
                End If

                ' Validate may return Nothing. In that case no birth record is stored and no
                ' images are linked.
                bdRecord = BDValidator.Validate()

                If Not IsNothing(bdRecord) Then
                    ConversionStorage.DataController.BirthAndDeath.StoreBirthAndDeath(bdRecord)

                    If Not String.IsNullOrEmpty(birthImageKeyField) Then
                        imageLocation = GlobalMethods.GetDataField(dr, birthImageKeyField)
                        If Not String.IsNullOrEmpty(imageLocation) Then
                            ' One field can hold several image keys separated by character 253.
                            ' For example, "A" & Chr(253) & "B" splits into {"A", "B"}.
                            imageKeys = imageLocation.Split(Chr(253))
                            ' The image folder is the record type plus the raw key, for example
                            ' "Birth\12345".
                            ProcessBDImages(conDest, docID, typ & "\" & docDB, imageKeys)
                        End If
                    End If
                End If

            ElseIf typ = "Death" Then
                ' Mirrors the birth branch with these differences: the certificate number is the
                ' file number, occupation, address and maiden name become labelled notes, and SSN,
                ' place of death, cemetery, plot and informant are added.
                departmentID = GlobalMethods.GetDepartmentID(conDest, "Death")
                validator.setDepartmentID(departmentID)
                If Not String.IsNullOrEmpty(deathKeyField) Then
                    docNumber = GlobalMethods.GetDataField(dr, deathKeyField)
                    docDB = docNumber
                    currentItem.DocNumber = docNumber
                    docNumber = Cleaner.cleanText(docNumber, logs, currentItem)
                    validator.setDocNumber(docNumber)
                End If

                dateString = String.Empty
                recordDate = Nothing
                If Not String.IsNullOrEmpty(deathDateEnteredField) Then
                    dateString = GlobalMethods.GetDataField(dr, deathDateEnteredField)
                    dateString = GlobalMethods.FormatDateString(dateString)
                    If String.IsNullOrEmpty(dateString) Then dateString = "01/01/1800"
                    recordDate = DateTime.ParseExact(dateString, "MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                    validator.setRecordDateTime(recordDate, True, logs, currentItem)
                End If

                If Not String.IsNullOrEmpty(deathCertNumField) Then
                    recNum = GlobalMethods.GetDataField(dr, deathCertNumField)
                    recNum = Cleaner.cleanText(recNum, logs, currentItem)
                    ' For deaths the certificate number, not a record number, is the file number.
                    validator.setFileNumber(recNum, logs, currentItem)
                End If

                If Not String.IsNullOrEmpty(deathCommentsField) Then
                    notes = GlobalMethods.GetDataField(dr, deathCommentsField)
                    notes = Cleaner.cleanText(notes, logs, currentItem)
                    If Not String.IsNullOrEmpty(notes) Then
                        validator.setNotes(notes, logs, currentItem)
                    End If
                End If

                If Not String.IsNullOrEmpty(deathDocTypeField) Then
                    notes = GlobalMethods.GetDataField(dr, deathDocTypeField)
                    notes = Cleaner.cleanText(notes, logs, currentItem)
                    If Not String.IsNullOrEmpty(notes) Then
                        notes = "DOCUMENT: " + notes
                        validator.setNotes(notes, logs, currentItem)
                    End If
                End If

                If Not String.IsNullOrEmpty(deathOccupationField) Then
                    notes = GlobalMethods.GetDataField(dr, deathOccupationField)
                    notes = Cleaner.cleanText(notes, logs, currentItem)
                    If Not String.IsNullOrEmpty(notes) Then
                        ' Each extra column goes into the notes with its own label. Empty values
                        ' are skipped, as in the birth branch.
                        notes = "Occupation: " + notes
                        validator.setNotes(notes, logs, currentItem)
                    End If
                End If

                If Not String.IsNullOrEmpty(deathAddressField) Then
                    notes = GlobalMethods.GetDataField(dr, deathAddressField)
                    notes = Cleaner.cleanText(notes, logs, currentItem)
                    If Not String.IsNullOrEmpty(notes) Then
                        notes = "Address: " + notes
                        validator.setNotes(notes, logs, currentItem)
                    End If
                End If

                If Not String.IsNullOrEmpty(deathMaidenNameField) Then
                    notes = GlobalMethods.GetDataField(dr, deathMaidenNameField)
                    notes = Cleaner.cleanText(notes, logs, currentItem)
                    If Not String.IsNullOrEmpty(notes) Then
                        notes = "Maiden Name: " + notes
                        validator.setNotes(notes, logs, currentItem)
                    End If
                End If

                documentType = "DEATH CERTIFICATE"
                validator.setInstrumentName(conDest, documentType, currentItem.DocNumber, logs)

                If Not String.IsNullOrEmpty(deathBookField) Then
                    notes = GlobalMethods.GetDataField(dr, deathBookField)
                    notes = Cleaner.cleanText(notes, logs, currentItem)
                    validator.setBook(notes, currentItem.DocNumber, logs)
                End If

                If Not String.IsNullOrEmpty(deathPageField) Then
                    notes = GlobalMethods.GetDataField(dr, deathPageField)
                    notes = Cleaner.cleanText(notes, logs, currentItem)
                    validator.setPage(notes, currentItem.DocNumber, logs)
                End If

                If Not String.IsNullOrEmpty(deathVolCertField) Then
                    notes = GlobalMethods.GetDataField(dr, deathVolCertField)
                    notes = Cleaner.cleanText(notes, logs, currentItem)
                    validator.setVolume(notes, currentItem.DocNumber, logs)
                End If

                docRecord = validator.Validate(logs)

                GlobalMethods.UpdateStatus("Converting Death Certificates" & docRecord.DocNum, currentCount, totalCount, False)

                If InsertDocRecord(conDest, docRecord) > 0 Then

                    docID = GlobalMethods.GetNewRecordID(conDest, "Documents")

                    convKey = New ConversionStorage.Domain.ConversionKey With {.DocID = docID, .DocumentID = docDB, .Department = "Death", .AttachmentID = String.Empty}
                    ConversionStorage.DataController.ConversionKeyProvider.StoreConversionKey(convKey)

                    docInstrument = validator.ValidateDocInstrument(docID)
                    ConversionStorage.DataController.DocumentInstruments.StoreDocumentInstrument(docInstrument)

                    GlobalMethods.InsertEventLogs(conDest, docID, currentItem.DocNumber, 1, 0)
                End If

                If logs.Any Then
                    For Each convLog In logs
                        convLog.DocID = docID
                    Next
                    ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(logs)
                    logs.Clear()
                End If

                BDValidator = New BirthAndDeathValidator

                BDValidator.setDocID(docID)
                BDValidator.setRecordType("Death")

                If Not String.IsNullOrEmpty(deathLastNameField) Then
                    lastName = GlobalMethods.GetDataField(dr, deathLastNameField)
                    lastName = Cleaner.cleanText(lastName, logs, currentItem)
                    BDValidator.setLastName(lastName, True, logs, currentItem)
                End If

                If Not String.IsNullOrEmpty(deathFirstNameField) Then
                    firstName = GlobalMethods.GetDataField(dr, deathFirstNameField)
                    firstName = Cleaner.cleanText(firstName, logs, currentItem)
                    BDValidator.setFirstName(firstName, True, logs, currentItem)
                End If

                If Not String.IsNullOrEmpty(deathMiddleNameField) Then
                    middleName = GlobalMethods.GetDataField(dr, deathMiddleNameField)
                    middleName = Cleaner.cleanText(middleName, logs, currentItem)
                    BDValidator.setMiddleName(middleName, True, logs, currentItem)
                End If

                If Not String.IsNullOrEmpty(deathFatherNameField) Then
                    fatherName = GlobalMethods.GetDataField(dr, deathFatherNameField)
                    fatherName = Cleaner.cleanText(fatherName, logs, currentItem)
                    BDValidator.setFatherName(fatherName, True, logs, currentItem)
                End If

                If Not String.IsNullOrEmpty(deathMotherNameField) Then
                    motherName = GlobalMethods.GetDataField(dr, deathMotherNameField)
                    motherName = Cleaner.cleanText(motherName, logs, currentItem)
                    BDValidator.setMotherName(motherName, True, logs, currentItem)
                End If

                If Not String.IsNullOrEmpty(deathSexField) Then
                    sex = GlobalMethods.GetDataField(dr, deathSexField)
                    gender = String.Empty
                    sex = Cleaner.cleanText(sex, logs, currentItem)
                    If sex = "M" Then
                        gender = "male"
                    ElseIf sex = "F" Then
                        gender = "female"
                    End If
                    BDValidator.setGender(gender)
                End If

                If Not String.IsNullOrEmpty(deathSSNField) Then
                    SSN = GlobalMethods.GetDataField(dr, deathSSNField)
                    ' Dashes are removed before cleaning, so "123-45-6789" becomes "123456789". A
                    ' value that is empty after cleaning is not set.
                    SSN = SSN.Replace("-", "")
                    SSN = Cleaner.cleanText(SSN, logs, currentItem)
                    If Not String.IsNullOrEmpty(SSN) Then
                        BDValidator.setSSN(SSN)
                    End If
                End If

                If Not String.IsNullOrEmpty(deathDOBField) Then
                    dateString = GlobalMethods.GetDataField(dr, deathDOBField)
                    birthDate = Nothing
                    If Not String.IsNullOrEmpty(dateString) Then
                        birthDate = DateTime.ParseExact(dateString, "MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                        BDValidator.setBirthDate(birthDate)
                    End If
                End If

                If Not String.IsNullOrEmpty(deathDODField) Then
                    dateString = GlobalMethods.GetDataField(dr, deathDODField)
                    deathDate = Nothing
                    If Not String.IsNullOrEmpty(dateString) Then
                        deathDate = DateTime.ParseExact(dateString, "MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                        BDValidator.setDeathDate(deathDate)
                    End If
                End If

                If Not String.IsNullOrEmpty(deathCityField) Then
                    city = GlobalMethods.GetDataField(dr, deathCityField)
                    city = Cleaner.cleanText(city, logs, currentItem)
                    BDValidator.setCity(city, True, logs, currentItem)
                End If

                If Not String.IsNullOrEmpty(deathCountyField) Then
                    county = GlobalMethods.GetDataField(dr, deathCountyField)
                    county = Cleaner.cleanText(county, logs, currentItem)
                    BDValidator.setCounty(county, True, logs, currentItem)
                End If

                If Not String.IsNullOrEmpty(deathPlaceField) Then
                    placeOfDeath = GlobalMethods.GetDataField(dr, deathPlaceField)
                    placeOfDeath = Cleaner.cleanText(placeOfDeath, logs, currentItem)
                    ' Place, cemetery, plot and informant are set only when non-empty. The name
                    ' fields above are passed even when empty.
                    If Not String.IsNullOrEmpty(placeOfDeath) Then
                        BDValidator.setPlaceOfDeath(placeOfDeath, True, logs, currentItem)
                    End If
                End If

                If Not String.IsNullOrEmpty(deathCemeteryField) Then
                    cemetery = GlobalMethods.GetDataField(dr, deathCemeteryField)
                    cemetery = Cleaner.cleanText(cemetery, logs, currentItem)
                    If Not String.IsNullOrEmpty(cemetery) Then
                        BDValidator.setCemetery(cemetery, True, logs, currentItem)
                    End If
                End If

                If Not String.IsNullOrEmpty(deathPlotField) Then
                    plot = GlobalMethods.GetDataField(dr, deathPlotField)
                    plot = Cleaner.cleanText(plot, logs, currentItem)
                    If Not String.IsNullOrEmpty(plot) Then
                        BDValidator.setPlot(plot, True, logs, currentItem)
                    End If
                End If

                If Not String.IsNullOrEmpty(deathInformantField) Then
                    informant = GlobalMethods.GetDataField(dr, deathInformantField)
                    informant = Cleaner.cleanText(informant, logs, currentItem)
                    If Not String.IsNullOrEmpty(informant) Then
                        BDValidator.setInformant(informant, True, logs, currentItem)
                    End If
                End If

                ' As with births, a Nothing result stores no death record and links no images.
                bdRecord = BDValidator.Validate()

                If Not IsNothing(bdRecord) Then
                    ConversionStorage.DataController.BirthAndDeath.StoreBirthAndDeath(bdRecord)
                    If Not String.IsNullOrEmpty(deathImageKeyField) Then
                        imageLocation = GlobalMethods.GetDataField(dr, deathImageKeyField)
                        If Not String.IsNullOrEmpty(imageLocation) Then
                            imageKeys = imageLocation.Split(Chr(253))
                            ProcessBDImages(conDest, docID, typ & "\" & docDB, imageKeys)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            GlobalMethods.WriteConversionLog(docID, currentItem.DocNumber, String.Empty, String.Empty, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), "Exception occurred processing " & typ & " record", GlobalMethods.ConversionSections.BirthAndDeath.ToString, GlobalMethods.EventType.Exception.ToString)
        End Try

        ' Entries raised after the flush above, or before a failure, belong to this record too.
        If logs.Any Then
            For Each convLog In logs
                convLog.DocID = docID
            Next
            ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Loads the type mapping, counts the document rows to size the progress total, then streams
    ''' the same rows one at a time. The connections belong to the caller and are left open.
    ''' </summary>
    Public Sub ConvertDocuments(ByVal conSrc As Odbc.OdbcConnection, ByVal conDest As SqlClient.SqlConnection)
        Dim cmd As Odbc.OdbcCommand = New Odbc.OdbcCommand()
        Dim dCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim adp As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter()
        Dim dr As Odbc.OdbcDataReader
        Dim currentCount As Integer = 0
        Dim totalCount As Integer
        Dim dt As DataTable = New DataTable
        Dim typeMapping As DataTable = New DataTable
        Dim logs As New List(Of ConversionStorage.Domain.ConversionLog)
        cmd.Connection = conSrc
        dCmd.Connection = conDest
        Dim sql = "SELECT * FROM [Talviria Document Type Mapping.csv]"
        cmd.CommandText = sql

        adp.SelectCommand = cmd
        adp.Fill(typeMapping)

        ' Rows with an empty BookType are excluded. InstNum ordering gives a stable processing
        ' order between runs.
        sql = "SELECT * FROM [Talviria.txt] WHERE BookType <> '' ORDER BY InstNum"
        cmd.CommandText = sql
        adp.SelectCommand = cmd
        adp.Fill(dt)

        ' The total comes from a separate Fill of the same query. It matches the rows streamed
        ' below only if the source does not change between the two reads.
        totalCount = dt.Rows.Count

        ' cmd still holds the Talviria.txt query, so the reader runs the query that was just
        ' counted.
        dr = cmd.ExecuteReader()

        While dr.Read() = True
            ' Incremented before processing, so the first row reports as 1 of totalCount.
            currentCount = currentCount + 1
            ProcessDocumentRecords(dr, conDest, dCmd, currentCount, totalCount, typeMapping, logs)
        End While

        ' The reader is closed before the command is disposed.
        dr.Close()
        cmd.Dispose()
        dCmd.Dispose()

    End Sub

End Module
