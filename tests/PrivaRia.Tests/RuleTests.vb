Imports PrivaRia
Imports ConversionStorage.Domain

''' <summary>
''' The rules the jobs rest on: reading fields, dates, addresses, cleaning, the validators' branches,
''' the historical index's batches and what becomes of image files.
''' </summary>
Public Class RuleTests

    ''' <summary>
    ''' xUnit makes a new instance of the class for each test, so every test starts with an empty
    ''' list.
    ''' </summary>
    Private ReadOnly logs As New List(Of ConversionLog)
    Private ReadOnly template As New ConversionLog With {.DocNumber = "D-1", .ConversionSection = "BirthAndDeath"}

    <Fact>
    Public Sub GetDataFieldReadsBracketedNamesAndGivesEmptyForNoColumnOrNull()
        Dim table As New DataTable
        table.Columns.Add("Map To")
        table.Columns.Add("Code")
        table.Rows.Add("  DEED  ", DBNull.Value)
        Dim row As DataRow = table.Rows(0)
        ' The brackets around the column name are dropped, and the value is trimmed.
        Assert.Equal("DEED", GlobalMethods.GetDataField(row, "[Map To]"))
        ' A DBNull value and an empty column name both give "" rather than throwing.
        Assert.Equal("", GlobalMethods.GetDataField(row, "Code"))
        Assert.Equal("", GlobalMethods.GetDataField(row, ""))
    End Sub

    <Fact>
    Public Sub ProcessDateTimeReadsTheJoinedDateAndTimeAndLogsWhatIsNoDate()
        ' Date and time arrive joined by '|', and a valid pair adds no log.
        Assert.Equal(#3/4/1985 10:15:00 PM#, GlobalMethods.ProcessDateTime("3/4/1985|10:15 PM", "D-1", "RecordDateTime", logs).Value)
        Assert.Empty(logs)
        Assert.Null(GlobalMethods.ProcessDateTime("13/45/1985|", "D-1", "RecordDateTime", logs))
        ' A date that can't be read returns Nothing and adds one 'Invalid Entry' log holding the
        ' joined original text.
        Assert.Equal("Invalid Entry D-1 13/45/1985|", logs.Single.Type & " " & logs.Single.DocNumber & " " & logs.Single.OriginalValue)
    End Sub

    <Fact>
    Public Sub ProcessCSZSplitsCityStateAndZip()
        Dim csz = GlobalMethods.ProcessCSZ("Talviria, TX 75001-1234")
        Assert.Equal("Talviria|TX|75001-1234", csz.City & "|" & csz.State & "|" & csz.Zip)
        ' Without a zip, the zip is empty, and a state written in full is kept as written.
        csz = GlobalMethods.ProcessCSZ("Santa Fe, New Mexico")
        Assert.Equal("Santa Fe|New Mexico|", csz.City & "|" & csz.State & "|" & csz.Zip)
        csz = GlobalMethods.ProcessCSZ("")
        Assert.Equal(0, csz.State.Length + csz.Zip.Length)
    End Sub

    <Fact>
    Public Sub FormatDateStringGivesTwoDigitMonthAndDayOrEmpty()
        Assert.Equal("03/08/1921", GlobalMethods.FormatDateString("3/8/1921"))
        ' Text that isn't a date gives "" rather than throwing.
        Assert.Equal("", GlobalMethods.FormatDateString("unknown"))
    End Sub

    <Fact>
    Public Sub CleanerStripsControlCharactersAndLogsOnlyAChange()
        Assert.Equal("SMITH", Cleaner.cleanText("SMITH", logs, template))
        Assert.Empty(logs)
        ' The tab and the carriage return are removed, and this change adds the one log checked
        ' next.
        Assert.Equal("SMI TH", Cleaner.cleanText("SMI" & vbTab & " TH" & vbCr, logs, template))
        Assert.Equal("D-1 BirthAndDeath SMITH", logs.Single.DocNumber & " " & logs.Single.ConversionSection & " " & Cleaner.cleanText("SMITH", logs, template))
        Assert.Equal(#1/2/1920#, Cleaner.cleanDate("1/2/1920", logs, template).Value)
        Assert.Null(Cleaner.cleanDate("", logs, template))
        ' The second log comes from one of the two cleanDate calls; cleanText on unchanged text
        ' adds none.
        Assert.Equal(2, logs.Count)
    End Sub

    <Fact>
    Public Sub ValidatorsTruncateAndLogOrThrowOverLength()
        Dim bd As New BirthAndDeathValidator
        ' The True flag logs the truncation, and the False flag truncates the first name silently.
        ' Together the two names, 120 characters, end as 100.
        bd.setLastName(New String("A"c, 60), True, logs, template)
        bd.setFirstName(New String("B"c, 60), False, logs, template)
        bd.setRecordType("Death")
        Dim record = bd.Validate()
        Assert.Equal(100, record.LastName.Length + record.FirstName.Length)
        Assert.Equal("Truncation D-1", logs.Single.Type & " " & logs.Single.DocNumber)
        ' Some setters throw on overlong input instead of truncating, as both the SSN and the
        ' block do.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() bd.setSSN("123-45-67890"))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() Call New LegalsValidator().setBlock(New String("1"c, 51)))
        Dim subdivision As New SubdivisionsValidator
        subdivision.setSubdivisionName("OAK HILLS", logs)
        ' A 25-character code is cut to 20 and logged under the subdivision's name as its
        ' DocNumber.
        subdivision.setSubCode(New String("C"c, 25), "OAK HILLS", logs)
        Assert.Equal(20, subdivision.Validate().Code.Length)
        Assert.Equal("OAK HILLS", logs.Last.DocNumber)
    End Sub

    <Fact>
    Public Sub ValidatorsGiveNothingWithoutTheirRequiredValue()
        Assert.Null(New InstrumentsValidator().Validate())
        Assert.Null(New SubdivisionsValidator().Validate())
        Assert.Null(New BirthAndDeathValidator().Validate())
        Dim party As New PartiesValidator
        party.setPartyName("   ", "D-1", logs)
        ' A name that is only spaces counts as missing, so Validate gives Nothing.
        Assert.Null(party.Validate())
        Dim legal As New LegalsValidator
        legal.setNotes("LOT 1")
        legal.setDocID(0, "D-1", logs)
        Assert.Null(legal.Validate())
        ' A DocID of 0 makes Validate give Nothing and logs that the document was not found.
        Assert.Equal("Document not found for legal", logs.Single.Comment)
        legal.setDocID(7, "D-1", logs)
        Assert.Equal(7, legal.Validate().DocID)
        legal.setNotes("")
        ' Empty notes also make Validate give Nothing, even once a DocID is set.
        Assert.Null(legal.Validate())
    End Sub

    <Fact>
    Public Sub DocumentsValidatorCarriesTheFilingFeeAndAConsiderationGivenAsText()
        Dim doc As New DocumentsValidator
        doc.setDocNumber("D-1")
        doc.setPaid(12.5D, "12.50", "D-1", logs)
        doc.setConsideration(0D, "150.00", "D-1", logs)
        Assert.Equal(12.5D, doc.Validate(logs).Paid)
        ' A consideration of 0D with the text "150.00" validates as 150.
        Assert.Equal(150D, doc.Validate(logs).Consideration)
    End Sub

    <Fact>
    Public Sub ImageFilesAreCopiedOverSkippedWhenThereOrMoved()
        ' A folder with a unique name keeps the files apart from any other run.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "privaria-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        Dim source As String = Path.Combine(folder, "new.tif"), target As String = Path.Combine(folder, "old.tif")
        File.WriteAllText(source, "new")
        File.WriteAllText(target, "old")
        ' With CopySkip an existing target is left as it is.
        GlobalMethods.StoreHistoricalIndexImage(source, target, GlobalMethods.CopyOrMoveImage.CopySkip)
        Assert.Equal("old", File.ReadAllText(target))
        GlobalMethods.StoreHistoricalIndexImage(source, target, GlobalMethods.CopyOrMoveImage.CopyOverwrite)
        Assert.Equal("new", File.ReadAllText(target))
        GlobalMethods.StoreHistoricalIndexImage(source, Path.Combine(folder, "moved.tif"), GlobalMethods.CopyOrMoveImage.Move)
        ' Move removes the source.
        Assert.False(File.Exists(source))
        Assert.Equal("new", File.ReadAllText(Path.Combine(folder, "moved.tif")))
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub InsertDocRecordLogsADocumentItCannotStore()
        Using s As New StandIns
            ConversionStorage.DataController.ConnectionString = s.DestinationConnection
            ' Storing a Nothing document returns 0 and writes a log instead of throwing.
            Assert.Equal(0, BRIRIVO_TalviriaTX.InsertDocRecord(Nothing, Nothing))
            Assert.Equal({"Exception occurred writing document record"}, s.Column("SELECT Comment FROM ConversionLogs"))
        End Using
    End Sub

    <Fact>
    Public Sub HistoricalIndexStartsANewBatchFolderAtRecord1000()
        Using s As New StandIns
            Dim rows As New List(Of String) From {"ImageTypesID,FromName,ToName,ImagePath,ImageFileName,SequenceNumber"}
            For i As Integer = 1 To 1001
                ' Rows 999 to 1001 name p1.tif, and the other rows name none.tif. The assertion
                ' below finds images only for the three p1.tif rows.
                rows.Add("1,A,A,Deeds\1950," & If(i >= 999, "p1.tif", "none.tif") & "," & i)
            Next
            File.WriteAllLines(Path.Combine(s.SourceFolder, "tblNewIndex.csv"), rows)
            s.Run("Historical index")
            ' The 1000th record starts batch folder 000002, and file numbering restarts there:
            ' record 999 is 000001\0999.tif, 1000 is 000002\0001.tif and 1001 is 000002\0002.tif.
            ' PageNumber keeps the sequence number.
            Assert.Equal({"Historical Index\000001 0999.tif 999", "Historical Index\000002 0001.tif 1000", "Historical Index\000002 0002.tif 1001"}, s.Column("SELECT RelativePath || ' ' || FileName || ' ' || PageNumber FROM HistoricalIndexImages ORDER BY ID"))
        End Using
    End Sub

End Class
