''' <summary>
''' Each job of the main window, run as the window runs it on the small source of tests/data,
''' against a fresh destination.
''' </summary>
Public Class JobTests

    <Fact>
    Public Sub MainWindowOffersTheJobsAndLogsAFailureThatEscapes()
        ' No StandIns instance is made here, so the settings are changed directly; later tests are
        ' unaffected because each StandIns constructor writes DestinationConnection again.
        Dim form = StandIns.Form
        form.Show()
        Assert.Equal(PrivaRia.PROJECT_NAME, form.Text)
        ' The job list must hold exactly 13 entries, so adding or removing a job from the window
        ' means changing this count.
        Assert.Equal(13, form.cboConversion.Items.Count)
        PrivaRia.My.MySettings.Default("DestinationConnection") = "Data Source=127.0.0.1,1;User ID=sa;Password=none;Connect Timeout=2"
        ' With the destination pointed at a connection that has a two-second timeout, the
        ' Customers job is expected to fail. The assertions then require the failure to be written
        ' to the log, prefixed with the job name, and the window to stay visible rather than the
        ' exception escaping RunConversion.
        form.RunConversion("Customers")
        Assert.Contains("Customers failed: ", form.txtLog.Text)
        Assert.True(form.Visible)
        form.Hide()
    End Sub

    <Fact>
    Public Sub InstrumentsStoresEachDistinctMappedName()
        Using s As New StandIns
            s.Run("Instruments")
            ' Only rows with ID above 5 are compared, so the check covers just what this job
            ' added. Each mapped name appears once even if several source rows map to it.
            Assert.Equal({"DEED OF TRUST", "WARRANTY DEED"}, s.Column("SELECT Name FROM Instruments WHERE ID > 5 ORDER BY Name"))
        End Using
    End Sub

    <Fact>
    Public Sub SubdivisionsStoresEachDistinctRowWithItsCodeAndName()
        Using s As New StandIns
            s.Run("Subdivisions")
            ' Codes and names are joined so one ordered comparison checks both columns of every
            ' stored subdivision.
            Assert.Equal({"S001 OAK HILLS", "S002 PINE RIDGE"}, s.Column("SELECT Code || ' ' || Name FROM Subdivisions ORDER BY Code"))
        End Using
    End Sub

    <Fact>
    Public Sub DocumentsStoresTheRecordedDocumentsWithTheirInstrumentsKeysAndImages()
        Using s As New StandIns
            ' Documents looks up the instruments it links to, so Instruments has to run first.
            ' Without it, the documents could not be linked to their instruments.
            s.Run("Instruments")
            s.Run("Documents")
            Dim doc As DataRow = s.Query("SELECT * FROM Documents WHERE DocNumber = '2001-100'").Rows(0)
            ' Recording date-time and document date are stored as separate values, and both are
            ' checked here.
            Assert.Equal(#3/5/2001 10:15:00 AM#, doc("RecDateTime"))
            Assert.Equal(#3/4/2001#, doc("DocDate"))
            Assert.Equal(25D, doc("Paid"))
            Assert.Equal(2, doc("Pages"))
            Assert.Equal({"2001-100", "2001-101"}, s.Column("SELECT DocumentID FROM ConversionKeys ORDER BY DocumentID"))
            ' 2001-101 is still stored and linked to UNKNOWN. The same document is logged as
            ' 'Unknown Instrument' further down.
            Assert.Equal({"2001-100 WARRANTY DEED 12 34 OR", "2001-101 UNKNOWN 12 35 OR"}, s.Column("SELECT d.DocNumber || ' ' || i.Name || ' ' || di.Book || ' ' || di.Page || ' ' || di.VolCert FROM DocumentInstruments di JOIN Documents d ON d.DocID = di.DocumentId JOIN Instruments i ON i.ID = di.InstrumentId ORDER BY d.DocNumber"))
            Assert.Equal(2, s.Query("SELECT * FROM EventLogs").Rows.Count)
            ' The image folder is derived from the recording date: 3/5/2001 10:15 gives
            ' Recording\2001\Mar\05. Files are named DocNumber-page with four digits, so page 2 of
            ' 2001-100 becomes 2001-100-0002.tif.
            Assert.Equal({"1 2001-100-0001.tif", "2 2001-100-0002.tif"}, s.Column("SELECT PageNumber || ' ' || FileName FROM Images WHERE DocID = @Value AND RelativePath = 'Recording\2001\Mar\05' ORDER BY PageNumber", doc("DocID")))
            ' The row in Images is not enough on its own; the page file must also exist under the
            ' resource folder's Images tree.
            Assert.True(File.Exists(Path.Combine(s.ResourceFolder, "Images", "Recording", "2001", "Mar", "05", "2001-100-0002.tif")))
            Assert.Equal({"2001-101"}, s.Column("SELECT d.DocNumber FROM ConversionLogs l JOIN Documents d ON d.DocID = l.DocID WHERE l.Comment = 'Unknown Instrument'"))
        End Using
    End Sub

    <Fact>
    Public Sub LegalsStoresOneLegalPerPieceOfTheDocumentsLegalDescription()
        Using s As New StandIns
            s.Run("Documents")
            ' Legals attaches to documents already stored, so Documents runs first. Ordering by ID
            ' checks the order of insertion, which follows the pieces of each description.
            s.Run("Legals")
            Assert.Equal({"2001-100 LOT 1 BLK 2", "2001-100 LOT 3", "2001-101 ABSTRACT 5"}, s.Column("SELECT d.DocNumber || ' ' || l.Notes FROM Legals l JOIN Documents d ON d.DocID = l.DocID ORDER BY l.ID"))
        End Using
    End Sub

    <Fact>
    Public Sub GrantorsGranteesStoresOnePartyPerPieceMatchedByPosition()
        Using s As New StandIns
            s.Run("Documents")
            s.Run("Grantors/Grantees")
            ' PartyType separates the two sides, and SortOrder restarts at 1 for each side. For
            ' example, 2001-100 has SMITH as type 1 order 1, JONES as type 1 order 2, and DOE as
            ' type 2 order 1.
            Assert.Equal({"2001-100 1 1 SMITH JOHN A", "2001-100 1 2 JONES MARY", "2001-100 2 1 DOE JANE", "2001-101 1 1 BROWN", "2001-101 2 1 GREEN AL JR"}, s.Column("SELECT d.DocNumber || ' ' || p.PartyType || ' ' || p.SortOrder || ' ' || p.PartyName FROM Parties p JOIN Documents d ON d.DocID = p.DocumentID ORDER BY p.ID"))
            ' Five rows in total proves that no extra, empty parties were stored beyond the five
            ' compared above.
            Assert.Equal(5, s.Query("SELECT * FROM Parties").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub CustomersStoresTheCustomersThatHaveAnAddress()
        Using s As New StandIns
            s.Run("Customers")
            Dim rows As DataTable = s.Query("SELECT * FROM Customers")
            Assert.Equal(1, rows.Rows.Count)
            ' Only one customer has an address, so only one row is stored. The two flags read back
            ' through CStr as "True".
            Assert.Equal("ACME TITLE|100 MAIN ST|TX|75001|C001|True|True", String.Join("|", From c In {"CustName", "CustAddress1", "CustState", "CustZip", "ExternalID", "CustCredit", "CustDebit"} Select CStr(rows.Rows(0)(c))))
        End Using
    End Sub

    <Fact>
    Public Sub DocsStoresTheChosenReceptionsAndTheirLogs()
        Using s As New StandIns
            s.Run("Docs (receptions)")
            ' The first 16 characters of RecDateTime give yyyy-MM-dd HH:mm. R-292463 is stored
            ' with 1900-01-01 00:00, so a date that can't be read still yields a document.
            Assert.Equal({"R-292461 1999-01-02 09:00", "R-292462-ABCDEFGHIJK 1999-01-03 13:30", "R-292463 1900-01-01 00:00"}, s.Column("SELECT DocNumber || ' ' || substr(RecDateTime, 1, 16) FROM Documents ORDER BY DocNumber"))
            ' The fallback date is logged as 'Invalid RecordDateTime' against the same document.
            Assert.Equal({"R-292463 1900-01-01"}, s.Column("SELECT d.DocNumber || ' ' || substr(d.RecDateTime, 1, 10) FROM ConversionLogs l JOIN Documents d ON d.DocID = l.DocID WHERE l.Comment = 'Invalid RecordDateTime'"))
            ' The long reception number is kept whole in DocNumber. It is logged as a truncation,
            ' which suggests another of its fields was cut.
            Assert.Equal({"R-292462-ABCDEFGHIJK"}, s.Column("SELECT d.DocNumber FROM ConversionLogs l JOIN Documents d ON d.DocID = l.DocID WHERE l.Type = 'Truncation'"))
        End Using
    End Sub

    <Fact>
    Public Sub HistoricalIndexStoresNestedListingsAndNumberedImages()
        Using s As New StandIns
            s.Run("Historical index")
            ' Each listing is shown with its parent's name, or with its ParentID when there is no
            ' parent, so "Deeds 0" is the root. The tree nests three levels: Deeds, then year,
            ' then name range.
            Assert.Equal({"Deeds 0", "1950 Deeds", "ADAMS - BAKER 1950", "1951 Deeds", "CLARK 1951"}, s.Column("SELECT l.Name || ' ' || COALESCE(p.Name, l.ParentID) FROM HistoricalIndexListings l LEFT JOIN HistoricalIndexListings p ON p.ID = l.ParentID ORDER BY l.ID"))
            ' File names number on across the batch folder (0001 to 0003), while PageNumber
            ' restarts at 1 for each listing.
            Assert.Equal({"ADAMS - BAKER 0001.tif 1", "ADAMS - BAKER 0002.tif 2", "CLARK 0003.tif 1"}, s.Column("SELECT l.Name || ' ' || i.FileName || ' ' || i.PageNumber FROM HistoricalIndexImages i JOIN HistoricalIndexListings l ON l.ID = i.HistoricalIndexListingID WHERE i.RelativePath = 'Historical Index\000001' ORDER BY i.ID"))
            Assert.True(File.Exists(Path.Combine(s.ResourceFolder, "Images", "Historical Index", "000001", "0003.tif")))
        End Using
    End Sub

    <Fact>
    Public Sub CorrectBirthDatesUpdatesTheDeathRecordsBirthDate()
        Using s As New StandIns
            s.Run("Births and deaths")
            Dim death As String = Path.Combine(s.SourceFolder, "DEATH.txt")
            ' The source is edited only after the first job has stored 03/07/1921. A stored
            ' 3/8/1921 can therefore only come from the correction job rereading DEATH.txt.
            File.WriteAllText(death, File.ReadAllText(death).Replace("03/07/1921", "3/8/1921"))
            s.Run("Correct birth dates")
            Assert.Equal(#3/8/1921#, s.Query("SELECT BirthDate FROM BirthAndDeath WHERE RecordType = 'Death'").Rows(0)(0))
        End Using
    End Sub

    <Fact>
    Public Sub MilitaryStoresTheDischargeWithGovernmentAndVeteranPartiesAndLogsARowThatFails()
        Using s As New StandIns
            ' The appended M-2 row lacks the fields after its branch. Only M-1 may be stored, and
            ' M-2 must appear once as an Exception.
            File.AppendAllText(Path.Combine(s.SourceFolder, "DISCHARGE.txt"), "M-2,1946-05-07,NAVY,,,,,,,,LEE,ANN," & vbLf)
            s.Run("Military discharges")
            Dim doc As DataRow = s.Query("SELECT * FROM Documents d JOIN Departments p ON p.DeptID = d.DepartmentID").Rows(0)
            Assert.Equal("M-1 Military", doc("DocNumber") & " " & doc("DeptName"))
            Assert.Contains("Military Branch: ARMY", CStr(doc("Notes")))
            Assert.Equal({"DD214 DD 45 3"}, s.Column("SELECT i.Name || ' ' || di.Book || ' ' || di.Page || ' ' || di.VolCert FROM DocumentInstruments di JOIN Instruments i ON i.ID = di.InstrumentId"))
            ' The government is stored as party type 1 and the veteran as type 2.
            Assert.Equal({"1 UNITED STATES GOVERNMENT", "2 SMITH JOHN"}, s.Column("SELECT PartyType || ' ' || PartyName FROM Parties WHERE DocumentID = @Value ORDER BY PartyType", doc("DocID")))
            Assert.Equal(1, s.Query("SELECT * FROM EventLogs").Rows.Count)
            Assert.Equal({"Exception M-2"}, s.Column("SELECT Type || ' ' || DocNumber FROM ConversionLogs"))
        End Using
    End Sub

    <Fact>
    Public Sub MarriageStoresTheLicencesTheirPartiesAndEachLogOnce()
        Using s As New StandIns
            ' ML-3 is appended with a blank date field and is expected to end as a single
            ' Exception log.
            File.AppendAllText(Path.Combine(s.SourceFolder, "MARRIAGE.txt"), "ML-3,58,6/3/1950,,,,1,21,AL LEE,BO LEE" & vbLf)
            s.Run("Marriage licences")
            Dim doc As DataRow = s.Query("SELECT * FROM Documents").Rows(0)
            Assert.Equal("ML-1-56", doc("DocNumber"))
            Assert.Equal({"MARRIAGE LICENSE 7 19-ABCDEFG 2"}, s.Column("SELECT i.Name || ' ' || di.Book || ' ' || di.Page || ' ' || di.VolCert FROM DocumentInstruments di JOIN Instruments i ON i.ID = di.InstrumentId WHERE di.DocumentId = @Value", doc("DocID")))
            Assert.Equal({"1 JOHN DOE", "2 JANE ROE"}, s.Column("SELECT PartyType || ' ' || PartyName FROM Parties WHERE DocumentID = @Value ORDER BY PartyType", doc("DocID")))
            Assert.Equal(2, s.Query("SELECT * FROM EventLogs").Rows.Count)
            ' Each log is written once, in order of ID. ML-1-56 and ML-2-57 are truncations, and
            ' ML-3 is logged under its source number.
            Assert.Equal({"Truncation ML-1-56", "Truncation ML-2-57", "Exception ML-3"}, s.Column("SELECT Type || ' ' || DocNumber FROM ConversionLogs ORDER BY ID"))
        End Using
    End Sub

    <Fact>
    Public Sub CorrectBDImagesMovesThePagesOfRecordsThatHaveNone()
        Using s As New StandIns
            Dim death As String = Path.Combine(s.SourceFolder, "DEATH.txt")
            ' Blanking D200's page reference leaves D200 with no stored image, which makes it one
            ' of the records this job corrects.
            File.WriteAllText(death, File.ReadAllText(death).Replace(",D200A,", ",,"))
            s.Run("Births and deaths")
            Dim settings = PrivaRia.My.MySettings.Default
            ' The correction job reads its records through SourceDatabaseConnection, so pointing
            ' that connection at the destination makes it see the rows that Births and deaths just
            ' stored.
            settings("SourceDatabaseConnection") = settings("DestinationConnection")
            StandIns.Form.radMove.Checked = True
            ' A folder standing at the target of B101's second page and of D200's page makes their moves fail.
            File.Copy(Path.Combine(s.SourceFolder, "Birth", "B101", "B101-1.TIF"), Path.Combine(s.SourceFolder, "Birth", "B101", "B101-2.TIF"))
            Directory.CreateDirectory(Path.Combine(s.ResourceFolder, "Images", "Birth", "1930", "Apr", "02", "B101-0002.tif"))
            Directory.CreateDirectory(Path.Combine(s.ResourceFolder, "Images", "Death", "1990", "Jan", "05", "D200-0001.tif"))
            s.Run("Correct B&D images")
            ' Only B101's first page is stored. The moves of B101's second page and of D200's page
            ' fail, and neither failure leaves an Images row.
            Assert.Equal({"B101-0001.tif Birth\1930\Apr\02"}, s.Column("SELECT i.FileName || ' ' || i.RelativePath FROM Images i JOIN Documents d ON d.DocID = i.DocID WHERE d.DocNumber IN ('B101', 'D200')"))
            Assert.True(File.Exists(Path.Combine(s.ResourceFolder, "Images", "Birth", "1930", "Apr", "02", "B101-0001.tif")))
            ' The move removed B101-1.TIF from the source, and the failed move left B101-2.TIF
            ' behind, so exactly one file remains.
            Assert.Single(Directory.GetFiles(Path.Combine(s.SourceFolder, "Birth", "B101")))
        End Using
    End Sub

    <Fact>
    Public Sub BirthsAndDeathsStoresTheRecordsAndTheirPages()
        Using s As New StandIns
            ' B101's page cannot be moved, for a folder standing at its target, and B102's birth date is not MM/dd/yyyy.
            Dim birth As String = Path.Combine(s.SourceFolder, "BIRTH.txt"), latin1 = Text.Encoding.GetEncoding("iso-8859-1")
            ' The file is read and written as ISO-8859-1 so that any non-ASCII characters survive
            ' the round trip. The replacement gives B101 a page reference, and B102 is appended at
            ' the end.
            File.WriteAllText(birth, File.ReadAllText(birth, latin1).Replace("4/2/1930,,", "4/2/1930,B101-1,") & "B102,LEE,AL,,5/6/1931,,,M,1,12,A,5/7/1931,,,,,R-3,C-3,TALVIRIA,TALVIRIA" & vbLf, latin1)
            Directory.CreateDirectory(Path.Combine(s.ResourceFolder, "Images", "Birth", "1930", "Apr", "02", "B101-0001.tif"))
            StandIns.Form.radMove.Checked = True
            s.Run("Births and deaths")
            ' Births carry DepartmentID 5 and deaths 7. B101 and B102 are both stored as documents
            ' despite the failed move and the bad date.
            Assert.Equal({"B100 5 BIRTH CERTIFICATE", "B101 5 BIRTH CERTIFICATE", "B102 5 BIRTH CERTIFICATE", "D200 7 DEATH CERTIFICATE"}, s.Column("SELECT d.DocNumber || ' ' || d.DepartmentID || ' ' || i.Name FROM Documents d JOIN DocumentInstruments di ON di.DocumentId = d.DocID JOIN Instruments i ON i.ID = di.InstrumentId ORDER BY d.DocNumber"))
            Assert.Equal({"B100 Birth", "B101 Birth", "B102 Birth", "D200 Death"}, s.Column("SELECT DocumentID || ' ' || Department FROM ConversionKeys ORDER BY DocumentID"))
            Assert.Equal(4, s.Query("SELECT * FROM EventLogs").Rows.Count)
            ' Only B102 is logged as an Exception; B101's failed move adds no exception log.
            Assert.Equal({"B102"}, s.Column("SELECT d.DocNumber FROM ConversionLogs l JOIN Documents d ON d.DocID = l.DocID WHERE l.Type = 'Exception'"))
            ' There are only three BirthAndDeath rows for four documents. SSN and cemetery are
            ' appended only when SSN is not empty, which here holds only for the death record.
            Assert.Equal({"Birth DOE JOHN male 1921-03-07", "Birth ROE ANN female 1930-04-01", "Death SMITH JOHN male 1921-03-07 123456789 OAK CEMETERY"}, s.Column("SELECT RecordType || ' ' || LastName || ' ' || FirstName || ' ' || Gender || ' ' || substr(BirthDate, 1, 10) || COALESCE(' ' || NULLIF(SSN, '') || ' ' || Cemetery, '') FROM BirthAndDeath ORDER BY DocID"))
            ' B101 has no Images row, because its page could not be moved.
            Assert.Equal({"B100-0001.tif Birth\1921\Mar\08", "B100-0002.tif Birth\1921\Mar\08", "D200-0001.tif Death\1990\Jan\05"}, s.Column("SELECT FileName || ' ' || RelativePath FROM Images ORDER BY FileName"))
            Assert.True(File.Exists(Path.Combine(s.ResourceFolder, "Images", "Death", "1990", "Jan", "05", "D200-0001.tif")))
        End Using
    End Sub

End Class
