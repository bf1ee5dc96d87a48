Imports System.IO
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports ConversionStorage
Imports ConversionStorage.DataController

Module BRIRIVO_TalviriaTX

    Private Const instrumentNameField As String = "[Map To]"
    Private Const sDocNumberField As String = "InstNum"
    ''' <summary>
    ''' 1/1/1900 reads the same whether DateValue uses month-first or day-first order.
    ''' </summary>
    Private Const defaultRecordDate As String = "1/1/1900"
    Private Const documentDateField As String = "InstDate"
    Private Const recordDateField As String = "FileDate"
    Private Const recordTimeField As String = "FileTime"
    Private Const sHIListingNameFromField As String = "FromName"
    Private Const sHIListingNameToField As String = "ToName"
    Private Const sHIImagePathField As String = "ImagePath"
    Private Const sHIFileNameField As String = "ImageFileName"
    Private Const sHIPageNumberField As String = "SequenceNumber"
    Private Const deathDOBField As String = "DateOfBirth"

    Public Sub ProcessCustomers(ByVal dr As OdbcDataReader, ByVal con As SqlConnection, ByVal curr As Integer, ByVal ttl As Integer, ByVal logs As List(Of Domain.ConversionLog))

        Dim v As New CustomersValidator
        Dim clog As Domain.ConversionLog
        Dim cust As Domain.Customer
        Dim sCompanyName As String = String.Empty
        Dim sName As String
        Dim sAddress1 As String
        Dim sAddress2 As String
        Dim sCity As String
        Dim sContact As String
        Dim sCredit As String
        Dim sDebit As String
        Dim sCustomerCode As String
        Dim sEmail As String
        Dim sFax As String
        Dim sPhone As String
        Dim sState As String
        Dim sStatus As String
        Dim sZip As String

        Try
            sName = GetDataField(dr, "Name")
            ' The uncleaned name is kept so the exception log can still name the customer if a
            ' later step throws.
            sCompanyName = sName
            ' Each field gets its own log object, so a cleaning entry for one field cannot
            ' overwrite another field's section or values.
            clog = New Domain.ConversionLog

            clog.ConversionSection = ConversionSections.Customers.ToString
            sName = Cleaner.cleanText(sName, logs, clog)
            v.setName(sName)

            sAddress1 = GetDataField(dr, "Address1")
            clog = New Domain.ConversionLog
            clog.ConversionSection = ConversionSections.Customers.ToString
            sAddress1 = Cleaner.cleanText(sAddress1, logs, clog)
            v.setAddress1(sAddress1)

            sAddress2 = GetDataField(dr, "Address2")
            clog = New Domain.ConversionLog
            clog.ConversionSection = ConversionSections.Customers.ToString
            sAddress2 = Cleaner.cleanText(sAddress2, logs, clog)
            v.setAddress2(sAddress2)

            sCity = GetDataField(dr, "City")
            clog = New Domain.ConversionLog
            clog.ConversionSection = ConversionSections.Customers.ToString
            sCity = Cleaner.cleanText(sCity, logs, clog)
            v.setCity(sCity)

            sState = GetDataField(dr, "State")
            clog = New Domain.ConversionLog
            clog.ConversionSection = ConversionSections.Customers.ToString
            sState = Cleaner.cleanText(sState, logs, clog)
            v.setState(sState)

            sZip = GetDataField(dr, "Zip")
            clog = New Domain.ConversionLog
            clog.ConversionSection = ConversionSections.Customers.ToString
            sZip = Cleaner.cleanText(sZip, logs, clog)
            v.setZip(sZip)

            sPhone = GetDataField(dr, "Phone")
            clog = New Domain.ConversionLog
            clog.ConversionSection = ConversionSections.Customers.ToString
            sPhone = Cleaner.cleanText(sPhone, logs, clog)
            v.setPhone(sPhone)

            sFax = GetDataField(dr, "Fax")
            clog = New Domain.ConversionLog
            clog.ConversionSection = ConversionSections.Customers.ToString
            sFax = Cleaner.cleanText(sFax, logs, clog)
            v.setFax(sFax)

            sEmail = GetDataField(dr, "EMail")
            clog = New Domain.ConversionLog
            clog.ConversionSection = ConversionSections.Customers.ToString
            sEmail = Cleaner.cleanText(sEmail, logs, clog)
            v.setEMail(sEmail)

            sContact = GetDataField(dr, "Contact")
            clog = New Domain.ConversionLog
            clog.ConversionSection = ConversionSections.Customers.ToString
            sContact = Cleaner.cleanText(sContact, logs, clog)
            v.setContact(sContact)

            sCredit = GetDataField(dr, "CreditCustomer")
            clog = New Domain.ConversionLog
            clog.ConversionSection = ConversionSections.Customers.ToString
            sCredit = Cleaner.cleanText(sCredit, logs, clog)
            v.setCredit(sCredit)

            sDebit = GetDataField(dr, "DebitCustomer")
            clog = New Domain.ConversionLog
            clog.ConversionSection = ConversionSections.Customers.ToString
            sDebit = Cleaner.cleanText(sDebit, logs, clog)
            v.setDebit(sDebit)

            sCustomerCode = GetDataField(dr, "CustomerCode")
            clog = New Domain.ConversionLog
            clog.ConversionSection = ConversionSections.Customers.ToString
            sCustomerCode = Cleaner.cleanText(sCustomerCode, logs, clog)
            v.setExternalID(sCustomerCode)

            cust = v.Validate(con, logs)

            sStatus = "Converting customer " & cust.CustName
            ' Padding to 75 characters gives every status line the same width.
            UpdateStatus(sStatus.PadRight(75, " "c), curr, ttl)

            Call InsertCustomer(con, cust)

            ' Logs are saved after each customer and the list is cleared, so entries are never
            ' saved twice when the caller passes the same list again.
            If logs.Any Then
                ConversionLogProvider.StoreConversionLogs(logs)
                logs.Clear()
            End If
        Catch ex As Exception
            WriteConversionLog(0, String.Empty, String.Empty, String.Empty, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), "Exception occurred processing customer record for " & sCompanyName, ConversionSections.Customers.ToString, EventType.Exception.ToString)
        End Try
    End Sub

    Public Function InsertCustomer(ByVal con As SqlConnection, ByVal c As Domain.Customer) As Integer
        Dim RecCount As Integer

        Try
            Customers.StoreCustomer(c)
            ' Returns the newest Customers record ID after the store, or 0 if storing or reading
            ' the ID threw.
            RecCount = GetNewRecordID(con, "Customers")
        Catch ex As Exception
            WriteConversionLog(0, String.Empty, String.Empty, String.Empty, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), "Exception occurred writing customer record", ConversionSections.Customers.ToString, EventType.Exception.ToString)
            RecCount = 0
        End Try

        Return RecCount
    End Function

    Public Sub ConvertDocs(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)
        Dim cmdSrc As New OdbcCommand
        Dim cmdDest As New SqlCommand
        Dim sSQL As String
        Dim RecCount As Integer
        Dim CurrentRec As Integer
        Dim da As New OdbcDataAdapter
        Dim dr As OdbcDataReader
        Dim dt As New DataTable

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        sSQL = "SELECT * FROM [RECIMGP.csv] WHERE RECI_RECEPTION_NUMBER IN(292461,292462,292463)"

        cmdSrc.CommandText = sSQL
        da.SelectCommand = cmdSrc
        ' The DataTable is filled only to count rows for progress. The reader then runs the same
        ' query again to do the work.
        da.Fill(dt)

        RecCount = dt.Rows.Count
        CurrentRec = 0

        dr = cmdSrc.ExecuteReader

        While dr.Read
            Dim CSZ As GlobalMethods.CityStateZip
            Dim Doc As New Domain.Document
            Dim DocDate As Nullable(Of Date)
            Dim RecordDate As Nullable(Of Date)
            Dim DocID As Integer
            ' Each document gets its own log list, so entries never carry over to the next record.
            Dim logs As New List(Of Domain.ConversionLog)
            Dim sRecordStatus As String
            Dim sRecordDocumentDate As String
            Dim sDocNumber As String
            Dim sInstrumentCode As String
            Dim sInstrumentName As String
            Dim sReceivedFrom As String
            Dim sRecordDate As String
            Dim sRecordTime As String
            Dim sReturnCityStateZip As String
            Dim sReturnCity As String
            Dim sReturnTitle As String

            sDocNumber = GetDataField(dr, sDocNumberField)
            sDocNumber = ProcessTextString(sDocNumber, 20, sDocNumber, DocumentFields.DocNumber.ToString, logs)
            Doc.DocNum = sDocNumber

            sInstrumentName = GetDataField(dr, instrumentNameField)
            sInstrumentName = ProcessTextString(sInstrumentName, 50, sDocNumber, InstrumentFields.Name.ToString, logs)

            sInstrumentCode = GetDataField(dr, instrumentCodeField)
            sInstrumentCode = ProcessTextString(sInstrumentCode, 15, sDocNumber, InstrumentFields.Code.ToString, logs)

            sRecordDocumentDate = GetDataField(dr, documentDateField)
            DocDate = ProcessDateTime(sRecordDocumentDate, sDocNumber, DocumentFields.DocumentDate.ToString, logs)
            Doc.DocDate = DocDate

            sRecordDate = GetDataField(dr, recordDateField)
            sRecordTime = GetDataField(dr, recordTimeField)
            sRecordStatus = GetDataField(dr, "RECI_AM_PM")
            ' The date, time and AM/PM parts are joined as "date|time AM", for example
            ' "3/4/1985|10:15 PM". One that is no date gets the default record date.
            RecordDate = ProcessDateTime(sRecordDate & "|" & sRecordTime & " " & sRecordStatus, sDocNumber, DocumentFields.RecordDateTime.ToString, logs)
            If Not RecordDate.HasValue Then RecordDate = DateValue(defaultRecordDate)
            Doc.RecDateTime = RecordDate

            sReceivedFrom = GetDataField(dr, receiveFromField)
            sReceivedFrom = ProcessTextString(sReceivedFrom, 50, sDocNumber, DocumentsValidator.Field.ReceivedFrom.ToString, logs)
            Doc.ReceivedFrom = sReceivedFrom

            sReturnTitle = GetDataField(dr, returnToField)
            sReturnTitle = ProcessTextString(sReturnTitle, 50, sDocNumber, DocumentFields.ReturnTo.ToString, logs)

            sReturnCityStateZip = GetDataField(dr, returnCityField)
            sReturnCity = ProcessTextString(ProcessCSZ(sReturnCityStateZip).City, 50, sDocNumber, DocumentFields.ReturnCity.ToString, logs)

            CSZ = ProcessCSZ(sReturnCityStateZip)
            ' A state longer than two characters is treated as a full name and replaced by its
            ' abbreviation from the destination.
            If CSZ.State.Length > 2 Then
                CSZ.State = GetStateAbbrev(conDest, CSZ.State)
            End If

            ' Zip codes are cut to 10 characters, the length of "12345-6789". Each cut is logged
            ' with both the original and the shortened value.
            If CSZ.Zip.Length > 10 Then
                logs.Add(New Domain.ConversionLog With _
                    {.DocID = 0,
                    .DocNumber = sDocNumber,
                    .Comment = "Truncating " & DocumentFields.ReturnZip.ToString,
                    .OriginalValue = CSZ.Zip,
                    .NewValue = CSZ.Zip.Substring(0, 10),
                    .ConversionSection = ConversionSections.Documents.ToString,
                    .Type = EventType.Truncation.ToString})
                CSZ.Zip = CSZ.Zip.Substring(0, 10)
            End If

            Doc.ReturnCity = sReturnCity
            Doc.ReturnState = CSZ.State
            Doc.ReturnZip = CSZ.Zip

            'api call here
            DocID = 0
            ' A document that fails to store is logged and skipped together with its log entries, so
            ' no log row refers to a document that was never written.
            Try
                Documents.StoreDocument(Doc)
            Catch ex As Exception
                WriteConversionLog(0, sDocNumber, String.Empty, String.Empty, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), "Exception occurred writing document record", ConversionSections.Documents.ToString, EventType.Exception.ToString)
                Continue While
            End Try

            DocID = GetNewRecordID(conDest, "Documents")

            ' The document ID exists only after the store, so the log entries collected for this
            ' record are stamped with it just before they are saved.
            If logs.Count >= 1 Then
                For Each l As Domain.ConversionLog In logs
                    l.DocID = DocID
                Next
                Try
                    ConversionLogProvider.StoreConversionLogs(logs)
                Catch ex1 As Exception

                End Try
            End If
        End While

        dr.Close()

        cmdSrc.Dispose()
        cmdDest.Dispose()
    End Sub

    Public Sub ConvertHistoricalIndex(ByVal conSrc As OleDbConnection, ByVal conDest As SqlConnection)
        Dim cmdSrc As New System.Data.OleDb.OleDbCommand
        Dim cmdDest As New SqlCommand
        Dim RecCount As Integer
        Dim CurrentRec As Integer
        Dim da As New OleDbDataAdapter
        Dim dr As OleDbDataReader
        Dim dt As New DataTable
        Dim sSQL As String
        Dim logs As New List(Of Domain.ConversionLog)
        Dim fileNumber As Integer
        Dim folderNumber As Integer

        fileNumber = 0
        folderNumber = 0

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        sSQL = "SELECT * FROM tblNewIndex"

        cmdSrc.CommandText = sSQL
        da.SelectCommand = cmdSrc
        da.Fill(dt)

        RecCount = dt.Rows.Count
        CurrentRec = 0


        dr = cmdSrc.ExecuteReader

        While dr.Read
            CurrentRec += 1

            ' Record numbers are split into batches of 1000, each numbered from 1. Record 999 gets
            ' file 1 of 999. Record 1000 resets the counter and becomes file 1 in the next batch.
            ' Record 1001 becomes file 2.
            If CurrentRec Mod 1000 = 0 Then fileNumber = 0

            fileNumber += 1
            ' Folder number is Int((CurrentRec + 1000) / 1000). Records 1 to 999 give folder 1,
            ' records 1000 to 1999 give folder 2, and so on. So folder 000001 holds 999 images and
            ' each later folder holds 1000.
            folderNumber = CInt(Int((CurrentRec + 1000) / 1000))

            ' The record position and row count go into currentCount and totalCount.
            ProcessHistoricalIndex(dr, conDest, cmdDest, CurrentRec, RecCount, fileNumber, folderNumber, logs)
        End While

        dr.Close()

        cmdSrc.Dispose()
        cmdDest.Dispose()
    End Sub

    Public Sub ProcessHistoricalIndex(ByVal dr As OleDbDataReader, ByVal conDest As SqlConnection, ByVal cmdDest As SqlCommand, ByVal currentCount As Integer, ByVal totalCount As Integer, ByVal file As Integer, ByVal fld As Integer, ByVal logs As List(Of Domain.ConversionLog))
        Dim sSQL As String
        Dim sTgtFldr As String
        Dim sTgtFile As String
        Dim sSrcFile As String
        Dim sListingName As String
        Dim sListingNameFrom As String
        Dim sListingNameTo As String
        Dim sRelativePath As String
        Dim iCopyType As CopyOrMoveImage
        Dim sSrcRoot As String
        Dim sImagesRoot As String
        Dim asFolders As List(Of String)
        Dim sFolder As String
        Dim sPath As String
        Dim iFolderID As Integer
        Dim iPage As Integer
        Dim iParentID As Integer
        Dim c As Integer
        Dim hiil As New HistoricalIndexListingValidator
        Dim hiiv As HistoricalIndexImageValidator
        Dim hii As Domain.HistoricalIndexImage
        Dim hiil1 As Domain.HistoricalIndexListing
        Dim hiil2 As Domain.HistoricalIndexListing

        sListingName = String.Empty

        ' With fld = 2 and file = 15 this gives "Historical Index\000002" and "0015.tif". The
        ' padding keeps folder and file names sorting in numeric order.
        sRelativePath = "Historical Index\" & fld.ToString.PadLeft(6, "0"c)
        sTgtFile = file.ToString.PadLeft(4, "0"c) & ".tif"
        sListingNameFrom = String.Empty
        ' Setting a column-name constant to an empty string skips that column. Null values become
        ' empty strings, and other values are trimmed.
        If Not String.IsNullOrEmpty(sHIListingNameFromField) Then
            If Not IsDBNull(dr(sHIListingNameFromField)) Then sListingNameFrom = Trim(CStr(dr(sHIListingNameFromField)))
        End If

        sListingNameTo = String.Empty
        If Not String.IsNullOrEmpty(sHIListingNameToField) Then
            If Not IsDBNull(dr(sHIListingNameToField)) Then sListingNameTo = Trim(CStr(dr(sHIListingNameToField)))
        End If

        ' Equal names, including both empty, give a single name. Two different non-empty names
        ' give "From - To". If only one side is present, the listing name stays empty.
        If sListingNameFrom = sListingNameTo Then
            sListingName = sListingNameFrom
        ElseIf Not String.IsNullOrEmpty(sListingNameFrom) AndAlso Not String.IsNullOrEmpty(sListingNameTo) Then
            sListingName = sListingNameFrom & " - " & sListingNameTo
        End If

        sSrcRoot = String.Empty
        If Not IsDBNull(dr(sHIImagePathField)) Then sSrcRoot = Trim(CStr(dr(sHIImagePathField)))
        ' A trailing backslash is forced so the listing name and the image file name can be
        ' appended directly.
        If Not sSrcRoot.EndsWith("\") Then sSrcRoot &= "\"

        asFolders = New List(Of String)

        If Not String.IsNullOrEmpty(sSrcRoot) Then
            ' With root "Deeds\1950\" and listing "ADAMS - BAKER", the path splits into the
            ' folders "Deeds", "1950" and "ADAMS - BAKER". The text after the last backslash is
            ' always added as the final folder.
            sPath = sSrcRoot & sListingName
            If sPath.Contains("\") Then
                Do While sPath.Contains("\")
                    sFolder = sPath.Substring(0, sPath.IndexOf("\") + 1)
                    sPath = sPath.Substring(sFolder.Length, sPath.Length - sFolder.Length)
                    If sFolder.EndsWith("\") Then sFolder = sFolder.Substring(0, sFolder.Length - 1)
                    asFolders.Add(sFolder)
                Loop
                asFolders.Add(sPath)
            End If
        End If

        iFolderID = 0
        iParentID = 0
        c = 0


        UpdateStatus("Converting Historical Index records from " & sSrcRoot & sListingName)

        ' The first segment is looked up as a top-level listing. Each later segment is looked up
        ' under the ID of the segment before it and is created if missing. After the loop,
        ' iFolderID is the deepest listing, and the image is attached to it.
        For Each sFolder In asFolders
            c += 1
            If c = 1 Then
                iFolderID = GetHistoricalFolderID(conDest, sFolder)
                If iFolderID = 0 Then
                    hiil.setName(sFolder)
                    hiil1 = hiil.Validate
                    If Not IsNothing(hiil1) Then
                        HistoricalIndexListings.StoreHistoricalIndexListing(hiil1)
                    End If
                    ' The new listing's ID is read back as the newest record in the table. This
                    ' depends on the store just before it being the last insert into
                    ' HistoricalIndexListings.
                    iFolderID = GetNewRecordID(conDest, "HistoricalIndexListings")
                End If
            Else
                iParentID = iFolderID
                iFolderID = GetHistoricalFolderID(conDest, sFolder, iParentID)
                If iFolderID = 0 Then
                    hiil.setName(sFolder)
                    hiil.setParentID(iParentID)
                    hiil2 = hiil.Validate
                    If Not IsNothing(hiil2) Then
                        HistoricalIndexListings.StoreHistoricalIndexListing(hiil2)
                    End If
                    iFolderID = GetNewRecordID(conDest, "HistoricalIndexListings")
                End If
            End If
        Next

        sImagesRoot = frmMain.txtSrcImages.Text
        If Not sImagesRoot.EndsWith("\") Then sImagesRoot &= "\"
        hiiv = New HistoricalIndexImageValidator

        ' Copy overwrites an existing target, copy-skip leaves an existing target in place, and
        ' anything else moves the source file.
        If frmMain.radCopy.Checked Then
            iCopyType = CopyOrMoveImage.CopyOverwrite
        ElseIf frmMain.radCopySkip.Checked Then
            iCopyType = CopyOrMoveImage.CopySkip
        Else
            iCopyType = CopyOrMoveImage.Move
        End If

        sSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        cmdDest.CommandText = sSQL

        ' The target folder is the destination's resource_path option followed by "\Images\" and
        ' the relative batch folder.
        sTgtFldr = cmdDest.ExecuteScalar & "\Images\"

        sSrcFile = String.Empty
        If Not IsDBNull(dr(sHIFileNameField)) Then sSrcFile = Trim(CStr(dr(sHIFileNameField)))

        iPage = 0
        ' Val reads only the leading numeric part. "12a" gives 12, and text with no leading number
        ' gives 0.
        If Not IsDBNull(dr(sHIPageNumberField)) Then iPage = CInt(Val(dr(sHIPageNumberField) & ""))

        sTgtFldr &= sRelativePath
        If Not Directory.Exists(sTgtFldr) Then Directory.CreateDirectory(sTgtFldr)

        ' The source image path is the images root plus the record's ImagePath plus its file name.
        ' When that file does not exist, no image is copied and no image row is stored.
        If System.IO.File.Exists(sImagesRoot & sSrcRoot & sSrcFile) Then
            StoreHistoricalIndexImage(sImagesRoot & sSrcRoot & sSrcFile, sTgtFldr & "\" & sTgtFile, iCopyType)

            hiiv.setIndexListingID(iFolderID)
            hiiv.setFileName(sTgtFile)
            hiiv.setRelativePath(sRelativePath)
            hiiv.setPageNumber(iPage)
            hii = hiiv.Validate
            HistoricalIndexImages.StoreHistoricalIndexImage(hii)

        End If
    End Sub

    Public Sub CorrectBirthAndDeath(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)
        Dim cmdSrc As New OdbcCommand
        Dim cmdDest As New SqlCommand
        Dim RecCount As Integer = 0
        Dim CurrentRec As Integer
        Dim da As New OdbcDataAdapter
        Dim dr As OdbcDataReader
        Dim dt As New DataTable
        Dim sSQL As String
        Dim sKey As String
        Dim sBirth As String
        Dim dtDate As Nullable(Of Date)
        Dim logs As New List(Of Domain.ConversionLog)
        Dim clog As Domain.ConversionLog
        Dim iDepID As Integer
        Dim iDocID As Integer
        Dim sDocNum As String = Nothing

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        CurrentRec = 0

        iDocID = 0

        iDepID = GetDepartmentID(conDest, "Birth and Death")

        ' Rows whose Key is the literal text KEY are excluded, which is how a header line read as
        ' data would look.
        sSQL = "SELECT * FROM DEATH.txt WHERE Key <> 'KEY'"
        cmdSrc.CommandText = sSQL
        da.SelectCommand = cmdSrc
        da.Fill(dt)

        RecCount = dt.Rows.Count
        dr = cmdSrc.ExecuteReader

        While dr.Read
            If Not String.IsNullOrEmpty(deathKeyField) Then
                sKey = GetDataField(dr, deathKeyField)
                ' The raw key is kept for log entries and status text. The cleaned key is used to
                ' look up the document.
                sDocNum = sKey
                clog = New Domain.ConversionLog With {.DocNumber = sKey,
                    .ConversionSection = ConversionSections.Documents.ToString}
                sKey = Cleaner.cleanText(sKey, logs, clog)
                iDocID = GetDocID(conDest, sKey)
            End If

            If Not String.IsNullOrEmpty(deathDOBField) Then
                sBirth = GetDataField(dr, deathDOBField)
                clog = New Domain.ConversionLog With _
                        {.DocNumber = sDocNum,
                        .ConversionSection = ConversionSections.Documents.ToString}
                dtDate = Nothing
                dtDate = Cleaner.cleanDate(sBirth, logs, clog)
                UpdateStatus("Correcting birth date for death record " & sDocNum)
                sSQL = "UPDATE BirthAndDeath SET BirthDate = @BirthDate WHERE DocID = @DocID"
                cmdDest.CommandText = sSQL
                ' The command is reused for every row, so parameters from the previous row must be
                ' cleared first.
                cmdDest.Parameters.Clear()
                ' A birth date that does not clean to a valid date is written as NULL, which
                ' clears any existing value.
                cmdDest.Parameters.AddWithValue("@BirthDate", If(dtDate.HasValue, CObj(dtDate.Value), DBNull.Value))
                cmdDest.Parameters.AddWithValue("@DocID", iDocID)

                ' A failed update affects only this row; it is logged and the loop goes on to the next
                ' death record.
                Try
                    cmdDest.ExecuteNonQuery()
                Catch ex As Exception
                    WriteConversionLog(iDocID, sDocNum, sBirth, String.Empty, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), "Exception occurred correcting birth date", ConversionSections.Documents.ToString, EventType.Exception.ToString)
                End Try
            End If
        End While

        dr.Close()
        cmdDest.Dispose()
        cmdSrc.Dispose()
    End Sub

    Public Sub ConvertMilitary(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)
        Dim cmdSrc As New OdbcCommand
        Dim cmdDest As New SqlCommand
        Dim RecCount As Integer = 0
        Dim CurrentRec As Integer
        Dim da As New OdbcDataAdapter
        Dim dr As OdbcDataReader
        Dim dt As New DataTable
        Dim sSQL As String
        Dim logs As New List(Of Domain.ConversionLog)

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        CurrentRec = 0

        ' Discharges are processed in key order, and CurrentRec counts that order for progress.
        sSQL = "SELECT * FROM DISCHARGE.txt ORDER BY KEY"
        cmdSrc.CommandText = sSQL
        da.SelectCommand = cmdSrc
        da.Fill(dt)

        RecCount = dt.Rows.Count
        dr = cmdSrc.ExecuteReader

        While dr.Read
            CurrentRec += 1

            ' One log list is shared by every discharge record.
            ProcessMilitary(dr, conDest, CurrentRec, RecCount, logs)

        End While

        dr.Close()
        conSrc.Dispose()
        conDest.Dispose()
    End Sub

End Module
