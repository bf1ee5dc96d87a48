Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports ConversionStorage
Imports DocuProSecUtil
Imports ConversionStorage.Domain
Imports ConversionStorage.DataController

Partial Module BRIRIVO_TalviriaTX
#Region "Military"
    ''' <summary>
    ''' Converts one discharge row into a document, its instrument, an event log and the
    ''' government-to-veteran parties. Any exception is logged and skips the rest of the row.
    ''' </summary>
    Public Sub ProcessMilitary(dr As OdbcDataReader, con As SqlConnection, curr As Integer, ttl As Integer, logs As List(Of ConversionStorage.Domain.ConversionLog))
        Dim docValidator As New DocumentsValidator
        Dim conversionLog As New ConversionStorage.Domain.ConversionLog
        Dim instID As Integer = GetInstID(con, "DD214")
        Dim deptID As Integer = GetDepartmentID(con, "Military")
        Try
            Dim doc As Document
            Dim recordDate As Date
            Dim docID As Integer
            Dim docNumber, strNotes, strMilitaryBranch, strRecDate, strDischargeDate, strDOB, strServiceNum, strDischargeType, strBook, strPageNum, strVol As String
            Dim docInst As DocumentInstrument
            Dim p As Party
            Dim partyList As List(Of Party)
            Dim granteeName, granteeFN, granteeLN, granteeMN As String
            Dim granteePV As PartiesValidator
            docNumber = String.Empty
            docID = 0
            If Not IsDBNull(dr("Key")) Then
                docNumber = Trim(dr("Key"))
            End If
            strRecDate = String.Empty
            If Not IsDBNull(dr("Date Entered")) Then
                strRecDate = Trim(dr("Date Entered"))
            Else
                ' A DBNull entry date becomes 1/1/1800, so the parse below still succeeds.
                strRecDate = "1/1/1800"
            End If
            docValidator.setDocNumber(docNumber)
            docValidator.setDepartmentID(deptID)
            docValidator.setInstrumentName(con, "DD214", docNumber, logs)
            ' This pattern takes one- or two-digit month and day, and the 1/1/1800 default matches
            ' it. Any other shape throws, and the Catch below logs it and drops the whole row
            ' before any insert.
            recordDate = Date.ParseExact(strRecDate, "M/d/yyyy", System.Globalization.CultureInfo.InvariantCulture)
            docValidator.setRecordDateTime(recordDate, False, logs, conversionLog)
            strNotes = String.Empty
            If Not IsDBNull(dr("Military Branch")) Then
                strMilitaryBranch = Trim(dr("Military Branch"))
                If Not String.IsNullOrEmpty(strMilitaryBranch) Then
                    strNotes = "Military Branch: " & strMilitaryBranch
                    docValidator.setNotes(strNotes, logs, conversionLog)
                End If
            End If
            If Not IsDBNull(dr("Discharge Date")) Then
                strDischargeDate = Trim(dr("Discharge Date"))
                ' Unlike the branch, these labels are added even when the trimmed value is empty,
                ' for example "DOB: ".
                strNotes = "Discharge Date: " & strDischargeDate
                docValidator.setNotes(strNotes, logs, conversionLog)
            End If
            If Not IsDBNull(dr("DOB")) Then
                strDOB = Trim(dr("DOB"))
                strNotes = "DOB: " & strDOB
                docValidator.setNotes(strNotes, logs, conversionLog)
            End If
            If Not IsDBNull(dr("Service Number")) Then
                strServiceNum = Trim(dr("Service Number"))
                strNotes = "Service Number: " & strServiceNum
                docValidator.setNotes(strNotes, logs, conversionLog)
            End If
            If Not IsDBNull(dr("Discharge Type")) Then
                strDischargeType = Trim(dr("Discharge Type"))
                strNotes = "Discharge Type: " & strDischargeType
                docValidator.setNotes(strNotes, logs, conversionLog)
            End If
            strBook = String.Empty
            If (Not IsDBNull(dr(deathVolCertField))) Then
                strBook = Trim(dr(deathVolCertField))
                docValidator.setBook(strBook, docNumber, logs)
            End If
            strVol = String.Empty
            If Not IsDBNull(dr("Volume")) Then
                strVol = Trim(dr("Volume"))
                docValidator.setVolume(strVol, docNumber, logs)
            End If
            strPageNum = String.Empty
            If Not IsDBNull(dr("Page")) Then
                strPageNum = Trim(dr("Page"))
                docValidator.setPage(strPageNum, docNumber, logs)
            End If

            doc = docValidator.Validate(logs)

            If InsertDocRecord(con, doc) > 0 Then
                ' Instrument, event log and parties all key on the ID returned right after this
                ' insert, so nothing may insert a document between these two calls.
                docID = GetNewRecordID(con, "Documents")
                docInst = docValidator.ValidateDocInstrument(docID)
                DocumentInstruments.StoreDocumentInstrument(docInst)

                InsertEventLogs(con, docID, docNumber, 1, 0)
                partyList = New List(Of Party)

                'Add US Government as Grantor
                p = New Party With {.DocumentID = docID,
                                    .PartyName = "UNITED STATES GOVERNMENT",
                                    .PartyType = PartiesValidator.PartyType.Grantor,
                                    .SortOrder = 1}
                partyList.Add(p)

                granteeLN = String.Empty : granteeFN = String.Empty : granteeMN = String.Empty : granteeName = String.Empty
                'Get the grantee name.
                If Not IsDBNull(dr("Last Name")) Then
                    granteeLN = Trim(dr("Last Name"))
                End If
                If Not IsDBNull(dr("First Name")) Then
                    granteeFN = Trim(dr("First Name"))
                End If
                If Not IsDBNull(dr("Middle Name")) Then
                    granteeMN = Trim(dr("Middle Name"))
                End If
                ' Every part is joined with a space, so the name is never empty; only
                ' IsNullOrWhiteSpace on the next check catches all three parts blank. With no
                ' middle name, "SMITH" and "JOHN" give "SMITH JOHN " with a trailing space.
                granteeName = granteeLN & " " & granteeFN & " " & granteeMN

                If Not String.IsNullOrWhiteSpace(granteeName) Then

                    granteePV = New PartiesValidator
                    granteePV.setPartyName(granteeName, docNumber, logs)
                    granteePV.setDocID(docID)
                    granteePV.setPartyType(PartiesValidator.PartyType.Grantee)
                    granteePV.setSortOrder(1)
                    p = granteePV.Validate
                    partyList.Add(p)
                    ' Parties are stored only inside the grantee check. When the name is blank,
                    ' the government grantor added above is not stored either.
                    Parties.StoreParties(partyList)
                End If
            End If
        Catch ex As Exception
            WriteConversionLog(0, GetDataField(dr, "Key"), String.Empty, String.Empty, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), "Exception occurred processing military record", ConversionSections.Documents.ToString, EventType.Exception.ToString)
        End Try
    End Sub
#End Region
#Region "Marriage Certificates"
    ''' <summary>
    ''' Runs every marriage row from the text source through ProcessMarriage, numbering rows from 1
    ''' against the total count.
    ''' </summary>
    Public Sub ConvertMarriage(conSrc As OdbcConnection, conDest As SqlConnection)
        Dim cmd As New OdbcCommand
        Dim cmdDest As New SqlCommand
        Dim rowCount As Integer
        Dim sda As New OdbcDataAdapter
        Dim dt As New DataTable
        Dim logs As New List(Of ConversionStorage.Domain.ConversionLog)
        cmd.Connection = conSrc
        cmdDest.Connection = conDest

        rowCount = 0
        Dim ttlCount As Integer = 0
        Dim sSQL As String
        ' The text driver reads the header line as a row, so rows whose key equals "Key" are
        ' filtered out.
        sSQL = "SELECT * FROM MARRIAGE.txt WHERE KEY <> 'Key' ORDER BY KEY"
        cmd.CommandText = sSQL
        sda.SelectCommand = cmd
        ' The same query runs twice. The fill only gives the total row count, and the reader below
        ' streams the rows for processing.
        sda.Fill(dt)
        ttlCount = dt.Rows.Count
        Dim dr As OdbcDataReader = cmd.ExecuteReader()
        While dr.Read()
            rowCount += 1
            ProcessMarriage(dr, conDest, rowCount, ttlCount, logs)
        End While
        dr.Close()
        cmdDest.Dispose()
        cmd.Dispose()
    End Sub
    ''' <summary>
    ''' Converts one marriage row into a document, its instrument, an event log and up to two
    ''' parties. Any exception is logged and skips the rest of the row.
    ''' </summary>
    Public Sub ProcessMarriage(dr As OdbcDataReader, con As SqlConnection, curr As Integer, ttl As Integer, logs As List(Of ConversionStorage.Domain.ConversionLog))
        Dim docValidator As New DocumentsValidator
        Dim conversionLog As New ConversionStorage.Domain.ConversionLog
        Dim instID As Integer = GetInstID(con, "MARRIAGE LICENSE")
        Dim deptID As Integer = GetDepartmentID(con, "Marriage")
        Try
            Dim doc As Document
            Dim recordDate As Date
            Dim docID As Integer
            Dim strDocNumber, strBook, strVolume, strPageNum, strRecDate, strNotes, certNumber, marriageDate, marriageCounty As String
            Dim docInst As DocumentInstrument
            Dim partyList As List(Of Party)
            Dim grantorName, granteeName As String
            Dim grantor, grantee As Party
            Dim grantorPV, granteePV As PartiesValidator

            strDocNumber = String.Empty
            docID = 0
            If Not IsDBNull(dr("Key")) Then
                strDocNumber = Trim(dr("Key"))
            End If

            certNumber = String.Empty
            If Not IsDBNull(dr("CertificateNum")) Then
                certNumber = Trim(dr("CertificateNum"))
            End If

            ' The certificate number is appended only when a key exists. "1234" and "56" give
            ' "1234-56", "1234" and "" give "1234", and "" and "56" give "".
            If Not String.IsNullOrEmpty(strDocNumber) Then
                If Not String.IsNullOrEmpty(certNumber) Then
                    strDocNumber = strDocNumber & "-" & certNumber
                Else
                    strDocNumber = strDocNumber & certNumber
                End If
            End If
            docValidator.setDocNumber(strDocNumber)
            docValidator.setDepartmentID(deptID)
            docValidator.setInstrumentName(con, "MARRIAGE LICENSE", strDocNumber, logs)
            strRecDate = String.Empty
            If Not IsDBNull(dr("RecordDate")) Then
                strRecDate = Trim(dr("RecordDate"))
            Else
                ' A DBNull record date becomes 01/01/1800, which fits the two-digit pattern below.
                strRecDate = "01/01/1800"
            End If
            ' This pattern needs two-digit month and day, so "1/5/1990" throws. A throw here ends
            ' the row in the Catch below, and nothing for the row is inserted.
            recordDate = Date.ParseExact(strRecDate, "MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture)
            docValidator.setRecordDateTime(recordDate, False, logs, conversionLog)
            strNotes = String.Empty
            If Not IsDBNull(dr("Notes")) Then
                strNotes = Trim(dr("Notes"))
                docValidator.setNotes(strNotes, logs, conversionLog)
            End If
            marriageDate = String.Empty
            If Not IsDBNull(dr("MarriageDate")) Then
                marriageDate = Trim(dr("MarriageDate"))
                If Not String.IsNullOrEmpty(marriageDate) Then
                    marriageDate = "Marriage Date: " & marriageDate
                    docValidator.setNotes(marriageDate, logs, conversionLog)
                End If
            End If
            marriageCounty = String.Empty
            If Not IsDBNull(dr("MarriageCounty")) Then
                marriageCounty = Trim(dr("MarriageCounty"))
                If Not String.IsNullOrEmpty(marriageCounty) Then
                    marriageCounty = "Marriage County: " & marriageCounty
                    docValidator.setNotes(marriageCounty, logs, conversionLog)
                End If
            End If
            strPageNum = String.Empty
            strVolume = String.Empty
            strBook = String.Empty
            ' Book is taken only from the notes text. The whole note minus the tag becomes the
            ' book, so "BOOK: 12" gives "12". The note itself was already stored above.
            If strNotes.Contains("BOOK:") Then
                strBook = Trim(strNotes.Replace("BOOK:", ""))
                docValidator.setBook(strBook, strDocNumber, logs)
            End If
            If Not IsDBNull(dr("Vol")) Then
                strVolume = Trim(dr("Vol"))
                docValidator.setVolume(strVolume, strDocNumber, logs)
            End If
            If Not IsDBNull(dr("Page")) Then
                strPageNum = Trim(dr("Page"))
                docValidator.setPage(strPageNum, strDocNumber, logs)
            End If

            doc = docValidator.Validate(logs)

            ' When Validate gives Nothing, the row gets no document, instrument, event log or
            ' parties.
            If Not IsNothing(doc) Then
                If InsertDocRecord(con, doc) > 0 Then
                    docID = GetNewRecordID(con, "Documents")
                    docInst = docValidator.ValidateDocInstrument(docID)
                    DocumentInstruments.StoreDocumentInstrument(docInst)

                    InsertEventLogs(con, docID, strDocNumber, 1, 0)
                    grantorName = String.Empty
                    granteeName = String.Empty
                    If Not IsDBNull(dr("GFullName")) Then
                        grantorName = Trim(dr("GFullName"))
                    End If
                    If Not IsDBNull(dr("BFullName")) Then
                        granteeName = Trim(dr("BFullName"))
                    End If

                    partyList = New List(Of Party)
                    ' Each side is added only when its name is present and validates. An empty
                    ' list stores nothing.
                    If Not String.IsNullOrEmpty(grantorName) Then
                        grantorPV = New PartiesValidator
                        grantorPV.setPartyName(grantorName, strDocNumber, logs)
                        grantorPV.setDocID(docID)
                        grantorPV.setPartyType(PartiesValidator.PartyType.Grantor)
                        grantorPV.setSortOrder(1)
                        grantor = grantorPV.Validate
                        If Not IsNothing(grantor) Then
                            partyList.Add(grantor)
                        End If
                    End If

                    If Not String.IsNullOrEmpty(granteeName) Then
                        granteePV = New PartiesValidator
                        granteePV.setPartyName(granteeName, strDocNumber, logs)
                        granteePV.setDocID(docID)
                        granteePV.setPartyType(PartiesValidator.PartyType.Grantee)
                        granteePV.setSortOrder(1)
                        grantee = granteePV.Validate
                        If Not IsNothing(grantee) Then
                            partyList.Add(grantee)
                        End If
                    End If

                    If partyList.Count > 0 Then
                        Parties.StoreParties(partyList)
                    End If

                    ' logs is the one list shared by every row of the run. Clearing it after storing
                    ' stops the next row from storing the same entries again.
                    If logs.Any Then
                        ConversionLogProvider.StoreConversionLogs(logs)
                        logs.Clear()
                    End If
                End If
            End If
        Catch ex As Exception
            WriteConversionLog(0, GetDataField(dr, "Key"), String.Empty, String.Empty, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), "Exception occurred processing marriage record", ConversionSections.Documents.ToString, EventType.Exception.ToString)
        End Try
    End Sub
#End Region
End Module
