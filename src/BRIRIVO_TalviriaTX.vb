Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports ConversionStorage
Imports PrivaRia.GlobalMethods
Imports ConversionStorage.Domain

Partial Module BRIRIVO_TalviriaTX

#Region " Constants "
    Public Const PROJECT_NAME As String = "Talviria County TX"
    Public Const USE_SOURCE_TEXT_FILE As Boolean = True
    Public Const USE_SOURCE_DATABASE As Boolean = False


#End Region

#Region "Instrument Conversion Fields"

    ''' <summary>
    ''' Brackets are needed because the file name holds spaces and a dot; the ODBC text driver
    ''' exposes each file as a table.
    ''' </summary>
    Private Const instrumentsTable As String = "[Talviria Document Type Mapping.csv]"
    'Fields in INSTRUMENT table
    Private Const instrumentCodeField As String = "InstDesc"
    Private Const subdivNameField As String = "FIELD0003"
    Private Const subdivCodeField As String = "FIELD0001"
    Private Const subdivDescField As String = ""


#End Region


#Region "Document Conversion Fields"

    'Fields in DOCUMENT table
    ''' <summary>
    ''' An empty name marks a column this source does not have.
    ''' </summary>
    Private Const DocTypeCodeField As String = ""
    Private Const DocTypeNameField As String = ""
    Private Const createDateTimeField As String = ""
    Private Const recordTimeAorP As String = ""
    Private Const receiveFromField As String = ""
    Private Const returnToField As String = ""
    Private Const returnAdd1Field As String = ""
    Private Const returnAdd2Field As String = ""
    Private Const returnAdd3Field As String = ""
    Private Const returnCityField As String = ""
    Private Const returnStateField As String = ""
    Private Const returnZipField As String = ""
    Private Const returnDateField As String = ""
    Private Const uccDescField As String = ""
    Private Const fileNumberField As String = ""
    Private Const releasedByField As String = ""
    Private Const expirationDateField As String = ""
    Private Const mortgageAmountField As String = ""
    Private Const validatedDateField As String = ""
    Private Const createByField As String = ""
    Private Const considerationField As String = ""

    'Doc.Doc_Amount Note
    Private Const docNotesField As String = ""
    Private Const docNote1Field As String = ""
    Private Const docNote2Field As String = ""
    Private Const docNote3Field As String = ""

#End Region


#Region "Image Conversion Fields"

    'Fields in IMAGE table
    Private Const pagesField As String = "NumPages"
    Private Const voidField As String = ""
    Private Const FilingFeeField As String = "Amount"

    'Fields in DOCUMENTINSTRUMENT table
    Private Const docInstNameField As String = "InstDesc"
    Private Const docInstCodeField As String = ""
    Private Const docBookField As String = "BookNum"
    Private Const docPageField As String = "PageNum"
    Private Const docVolField As String = "BookType"

    'Fields in GRANTOR table
    Private Const grantorNameField As String = ""
    Private Const grantorLNameField As String = "GrantorLName"
    Private Const grantorFNameField As String = "GrantorFName"
    Private Const grantorMNameField As String = "GrantorMName"
    Private Const grantorTitleField As String = "GrantorTitle"
    Private Const grantorAddress1Field As String = ""
    Private Const grantorAddress2Field As String = ""
    Private Const grantorAddress3Field As String = ""
    Private Const grantorCityField As String = ""
    Private Const grantorStateField As String = ""
    Private Const grantorZipField As String = ""

    'Fields in GRANTEE table
    Private Const granteeNameField As String = ""
    Private Const granteeLNameField As String = "GranteeLName"
    Private Const granteeFNameField As String = "GranteeFName"
    Private Const granteeMNameField As String = "GranteeMName"
    Private Const granteeTitleField As String = "GranteeTitle"
    Private Const granteeAddress1Field As String = ""
    Private Const granteeAddress2Field As String = ""
    Private Const granteeAddress3Field As String = ""
    Private Const granteeCityField As String = ""
    Private Const granteeStateField As String = ""
    Private Const granteeZipField As String = ""

    'Fields in LEGAL table
    Private Const legalCityField As String = ""
    Private Const legalSubdivisionField As String = ""
    Private Const legalBlockField As String = ""
    Private Const legalLotField As String = ""
    Private Const legalTwpField As String = ""
    Private Const legalRgeField As String = ""
    Private Const legalSecField As String = ""
    Private Const legalDescField As String = ""
    Private Const legalNotesField As String = "LegalDesc"
    Private Const legal1Field As String = ""
    Private Const legal2Field As String = ""
    Private Const legal3Field As String = ""
    Private Const legalPageField As String = ""
    Private Const legalAbstractNumberField As String = ""
    Private Const legalSurveyNameField As String = ""

    'Fields in DOCUMENTRELATION table
    Private Const relatedDocField As String = ""
    Private Const relatedBook1Field As String = ""
    Private Const relatedBook2Field As String = ""
    Private Const relatedBook3Field As String = ""
    Private Const relatedPage1Field As String = ""
    Private Const relatedPage2Field As String = ""
    Private Const relatedPage3Field As String = ""
    Private Const relatedVolField As String = ""

    'Fields in DOCUMENTIMAGE table
    Private Const sImageDocumentNumField As String = ""
    Private Const sImageBookField As String = ""
    Private Const sImagePageField As String = "ImagePages"
    Private Const sImagelocation1Field As String = "ImgPath"
    Private Const sImagelocation2Field As String = ""
    Private Const sImagelocation3Field As String = ""
    Private Const sImagelocation4Field As String = ""
    Private Const sImagelocation5Field As String = ""
    Private Const sImagelocation6Field As String = ""
    Private Const sImagelocation7Field As String = ""
    Private Const sImagelocation8Field As String = ""
    Private Const sImagelocation9Field As String = ""
    Private Const sImagelocation10Field As String = ""
    Private Const sImagelocation11Field As String = ""
    Private Const sImagelocation12Field As String = ""
    Private Const sImagelocation13Field As String = ""
    Private Const sImagelocation14Field As String = ""
    Private Const sImagelocation15Field As String = ""
    Private Const sImagelocation16Field As String = ""
    Private Const sImagelocation17Field As String = ""
    Private Const sImagelocation18Field As String = ""
    Private Const sImagelocation19Field As String = ""
    Private Const sImagelocation20Field As String = ""
    Private Const sImagelocation21Field As String = ""
    Private Const sImagelocation22Field As String = ""
    Private Const sImagelocation23Field As String = ""
    Private Const sImagelocation24Field As String = ""
    Private Const sImagelocation25Field As String = ""
    Private Const sImagelocation26Field As String = ""
    Private Const sImagelocation27Field As String = ""
    Private Const sImagelocation28Field As String = ""
    Private Const sImagelocation29Field As String = ""
    Private Const sImagelocation30Field As String = ""
    Private Const sImagelocation31Field As String = ""
    Private Const sImagelocation32Field As String = ""
    Private Const sImagelocation33Field As String = ""
    Private Const sImagelocation34Field As String = ""
    Private Const sImagelocation35Field As String = ""
    Private Const sImagelocation36Field As String = ""
    Private Const sImagelocation37Field As String = ""
    Private Const sImagelocation38Field As String = ""
    Private Const sImagelocation39Field As String = ""
    Private Const sImagelocation40Field As String = ""
    Private Const sImagelocation41Field As String = ""
    Private Const sImagelocation42Field As String = ""

#End Region

#Region "HistoricalImages"
    Private Const sHIParentField As String = "ImageTypesID"
#End Region

#Region "Birth Conversion Fields"
    Private Const birthKeyField As String = "Key"
    Private Const birthSurNameField As String = "SurName"
    Private Const birthFirstNameField As String = "FirstName"
    Private Const birthMiddleNameField As String = "MiddleName"
    Private Const birthDOBField As String = "BirthDate"
    Private Const birthFatherNameField As String = "FatherName"
    Private Const birthMotherNameField As String = "MotherName"
    Private Const birthSexField As String = "Sex"
    Private Const birthRaceField As String = "Race"
    Private Const birthBookField As String = "Volume"
    Private Const birthPageField As String = "Page"
    Private Const birthVolCertField As String = "BookCategory"
    Private Const birthAmendmentField As String = "Amendment"
    Private Const birthDateEnteredField As String = "DateEntered"
    Private Const birthImageKeyField As String = "ImageKey"
    Private Const birthDODField As String = "DeceasedDate"
    Private Const birthCommentsField As String = "Comments"
    Private Const birthPrintCountField As String = "PrintCount"
    Private Const birthStolenField As String = "Stolen"
    Private Const birthDocTypeField As String = "Document"
    Private Const birthImageFlagField As String = "Imaged"
    Private Const birthRecNumField As String = "RecordNumber"
    Private Const birthCertNumField As String = "CertNo"
    Private Const birthCountyField As String = "BirthCounty"
    Private Const birthCityField As String = "BirthCity"
    Private Const birthAlertField As String = "Alert"
    Private Const birthAlertMsgField As String = "AlertMessage"
#End Region

#Region "Death Conversion Fields"
    Private Const deathKeyField As String = "Key"
    Private Const deathLastNameField As String = "DeceasedLastName"
    Private Const deathFirstNameField As String = "FirstName"
    Private Const deathMiddleNameField As String = "MiddleName"
    Private Const deathDateEnteredField As String = "DateEntered"
    Private Const deathSexField As String = "Sex"
    Private Const deathRaceField As String = "/Race"
    Private Const deathFatherNameField As String = "FatherName"
    Private Const deathMotherNameField As String = "MotherName"
    Private Const deathBookField As String = "Volume"
    Private Const deathPageField As String = "Page"
    Private Const deathVolCertField As String = "Book"
    Private Const deathImageKeyField As String = "ImageKey"
    Private Const deathAmendmentField As String = "Amendment"
    Private Const deathDODField As String = "DateOfDeath"
    Private Const deathSSNField As String = "SSN"
    Private Const deathCertNumField As String = "CertificateNumber"
    Private Const deathCommentsField As String = "Comments"
    Private Const deathFullNameField As String = "FullName"
    Private Const deathDocTypeField As String = "Document"
    Private Const deathImageFlgField As String = "Imaged"
    Private Const deathDisinterDateField As String = "DisintermentDate"
    Private Const deathImageFlg2Field As String = "Imaged2"
    Private Const deathImageKey2Field As String = "ImageKey2"
    Private Const deathYearsField As String = "Years"
    Private Const deathMonthsField As String = "Months"
    Private Const deathHrsField As String = "Hours"
    Private Const deathMinsField As String = "Minutes"
    Private Const deathCityField As String = "CityOfDeath"
    Private Const deathPlaceField As String = "PlaceOfDeath"
    Private Const deathCountyField As String = "CountyOfDeath"
    Private Const deathCemeteryField As String = "Cemetary"
    Private Const deathPlotField As String = "Plot"
    Private Const deathOccupationField As String = "Occupation"
    Private Const deathAddressField As String = "Address"
    Private Const deathInformantField As String = "Informant"
    Private Const deathMaidenNameField As String = "MaidenName"
#End Region

#Region "Instruments"
    ''' <summary>
    ''' Stores one instrument per distinct mapped name, in the sort order of the name.
    ''' </summary>
    Public Sub ConvertInstruments(ByVal conSrc As OdbcConnection, _
                                  ByVal conDest As SqlConnection)
        'Create a Command objects and their properties.
        Dim cmdSourceData As OdbcCommand = New OdbcCommand
        Dim cmdSubSQL As SqlCommand = New SqlCommand
        Dim drSourceData As OdbcDataReader
        Dim dtInstruments As New DataTable


        cmdSourceData.Connection = conSrc
        cmdSubSQL.Connection = conDest

        'SQL statement to get the data from INSTRUMENT
        Dim strSQL As String = "SELECT DISTINCT [Map To] " & _
                               "FROM [Talviria Document Type Mapping.csv] " & _
                               "WHERE [Map To] <> '' " & _
                               "ORDER BY [Map To]"
        ' Blank mappings are left out. DISTINCT stores each target name once, even when several
        ' source codes map to it. [Map To] is also read through instrumentNameField, so keep the
        ' two in step.
        cmdSourceData.CommandText = strSQL
        dtInstruments = GlobalMethods.getDataTable(cmdSourceData)

        drSourceData = cmdSourceData.ExecuteReader()
        While drSourceData.Read
            ProcessInstruments(drSourceData, conDest)
        End While

        ' The reader is closed before the command that opened it is disposed.
        drSourceData.Close()
        cmdSubSQL.Dispose()
        cmdSourceData.Dispose()

    End Sub

    ''' <summary>
    ''' Builds and stores one instrument from the current reader row. Validation logs are kept per
    ''' row and written only when there are any.
    ''' </summary>
    Private Sub ProcessInstruments(ByVal dr As OdbcDataReader, ByVal conDest As SqlConnection)
        Dim instrument As Domain.Instrument
        Dim conversionLogs As New List(Of Domain.ConversionLog)
        Dim instrName As String
        Dim validator As New InstrumentsValidator

        instrName = GlobalMethods.GetDataField(dr, instrumentNameField)
        validator.setInstrumentName(instrName, conversionLogs)

        instrument = validator.Validate

        ' Insert failures are logged inside InsertInstrument and not rethrown. The validation logs
        ' below are still stored, and the loop goes on with the next name.
        InsertInstrument(instrument)

        If conversionLogs.Any Then
            DataController.ConversionLogProvider.StoreConversionLogs(conversionLogs)
        End If

    End Sub

    Public Sub InsertInstrument(ByVal i As ConversionStorage.Domain.Instrument)
        Try
            DataController.Instruments.StoreInstrument(i)
        Catch ex As Exception
            ' An instrument failure has no document, so the document id is 0 and the document
            ' fields are empty. The inner exception text is logged when there is one, otherwise an
            ' empty string.
            WriteConversionLog(0, String.Empty, String.Empty, String.Empty, ex.Message, _
                       If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), "Exception occurred writing instrument", _
                       GlobalMethods.ConversionSections.Instruments.ToString, GlobalMethods.EventType.Exception.ToString)
        End Try
    End Sub
#End Region

#Region "Subdivisions"
    ''' <summary>
    ''' Reads each distinct row from SUBDIV.csv in order of FIELD0001 and stores one subdivision per
    ''' row.
    ''' </summary>
    Public Sub ConvertSubdivisions(ByVal conSrc As OdbcConnection, _
                                   ByVal conDest As SqlConnection)
        'Create a Command objects and their properties.
        Dim cmdSourceData As OdbcCommand = New OdbcCommand
        Dim cmdSubSQL As SqlCommand = New SqlCommand
        Dim daSourceData As OdbcDataAdapter = New OdbcDataAdapter
        Dim drSourceData As OdbcDataReader
        Dim dtSubdivisions As New DataTable

        cmdSourceData.Connection = conSrc
        cmdSubSQL.Connection = conDest

        'SQL statement to get the data from SUBDIVISION
        Dim strSQL As String = "SELECT DISTINCT FIELD0001, FIELD0003 FROM [SUBDIV.csv] " & _
                               "ORDER BY FIELD0001"
        ' DISTINCT applies to the pair, so one FIELD0001 value with two different FIELD0003 values
        ' gives two rows.
        cmdSourceData.CommandText = strSQL
        daSourceData.SelectCommand = cmdSourceData
        daSourceData.Fill(dtSubdivisions)

        drSourceData = cmdSourceData.ExecuteReader()
        While drSourceData.Read
            ProcessSubdivisions(drSourceData, conDest)
        End While

        drSourceData.Close()
        cmdSubSQL.Dispose()
        cmdSourceData.Dispose()
    End Sub

    ''' <summary>
    ''' Validation logs for one subdivision are written only when there are any, and only after the
    ''' insert has been tried.
    ''' </summary>
    Public Sub ProcessSubdivisions(ByVal dr As OdbcDataReader, _
                                   ByVal conDest As SqlConnection)
        Dim conversionLogs As New List(Of Domain.ConversionLog)
        Dim subCode As String
        Dim subName As String
        Dim subdivision As Domain.Subdivision
        Dim validator As New SubdivisionsValidator

        subName = GlobalMethods.GetDataField(dr, subdivNameField)
        validator.setSubdivisionName(subName, conversionLogs)

        subCode = GlobalMethods.GetDataField(dr, subdivCodeField)
        validator.setSubCode(subCode, subName, conversionLogs)

        subdivision = validator.Validate

        InsertSubdivision(subdivision)

        If conversionLogs.Any Then
            DataController.ConversionLogProvider.StoreConversionLogs(conversionLogs)
        End If
    End Sub

    ''' <summary>
    ''' Store failures are logged and not rethrown, so one bad subdivision does not stop the rest.
    ''' </summary>
    Public Sub InsertSubdivision(ByVal s As ConversionStorage.Domain.Subdivision)
        Try
            DataController.Subdivisions.StoreSubdivision(s)
        Catch ex As Exception
            WriteConversionLog(0, String.Empty, String.Empty, String.Empty, ex.Message, _
                       If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), "Exception occurred writing subdivision", _
                       GlobalMethods.ConversionSections.Subdivisions.ToString, GlobalMethods.EventType.Exception.ToString)
        End Try
    End Sub
#End Region

#Region "Legals"
    ''' <summary>
    ''' Converts legal descriptions from Talviria.txt one source row at a time, with progress reported
    ''' as the current row out of the total.
    ''' </summary>
    Public Sub ConvertLegals(ByVal conSrc As OdbcConnection, _
                             ByVal conDest As SqlConnection)

        Dim cmdSourceData As OdbcCommand = New OdbcCommand
        Dim cmdSubSQL As SqlCommand = New SqlCommand
        Dim daSourceData As OdbcDataAdapter = New OdbcDataAdapter
        Dim drSourceData As OdbcDataReader
        Dim dtLegals As New DataTable


        Dim curr As Integer
        Dim ttl As Integer
        ' One log list is shared by every row. ProcessLegals stores and clears it on each row, so
        ' each log is written once.
        Dim conversionLogs As New List(Of Domain.ConversionLog)


        cmdSourceData.Connection = conSrc
        cmdSubSQL.Connection = conDest

        'SQL statement to get the data from LEGAL table
        Dim strSQL As String = "SELECT InstNum, LegalDesc " & _
                               "FROM [Talviria.txt]"
        ' ProcessLegals reads InstNum and LegalDesc through sDocNumberField and legalNotesField,
        ' so a column renamed in this query must also be renamed in those constants.
        cmdSourceData.CommandText = strSQL
        daSourceData.SelectCommand = cmdSourceData
        daSourceData.Fill(dtLegals)

        ' The row count comes from a first full read of the file, and the reader below reads it a
        ' second time. curr runs from 1 to ttl only while the file does not change between the two
        ' reads.
        ttl = dtLegals.Rows.Count
        curr = 0

        drSourceData = cmdSourceData.ExecuteReader()
        While drSourceData.Read
            curr += 1
            ProcessLegals(drSourceData, conDest, curr, ttl, conversionLogs)
        End While

        drSourceData.Close()
        cmdSourceData.Dispose()
        cmdSubSQL.Dispose()

    End Sub

    ''' <summary>
    ''' One source row can give several legals. They are stored in one call per row, and only when
    ''' at least one was built.
    ''' </summary>
    Public Sub ProcessLegals(ByVal dr As OdbcDataReader, _
                             ByVal con As SqlConnection, _
                             ByVal curr As Integer, ByVal ttl As Integer, _
                             ByVal logs As List(Of Domain.ConversionLog))
        Dim validator As New LegalsValidator
        Dim docNum As String = String.Empty
        Dim docID As Integer = 0
        Dim city As String
        Dim subCode As String
        Dim buildLegal As String
        Dim legalList As New List(Of Domain.Legal)
        Dim legal As Domain.Legal
        Dim previousLegalDocNum As String = String.Empty
        Dim instNum As String
        Dim iSubId As Integer
        Dim legalDesc As String
        Dim Notes() As String
        Dim note As String
        Dim custom1 As String
        Dim custom2 As String
        Dim custom3 As String
        Dim page As Integer
        Dim surveyName As String
        Dim abstractNumber As Integer

        ' previousLegalDocNum is set only here. When InstNum is null, setDocID is not called and
        ' the status line shows an empty document number.
        If Not IsDBNull(dr(sDocNumberField)) Then
            instNum = Trim(dr(sDocNumberField))
            previousLegalDocNum = instNum

            ' The document id is looked up in the destination database by the trimmed instrument
            ' number.
            docID = GlobalMethods.GetKeyId(con, instNum)
            validator.setDocID(docID, previousLegalDocNum, logs)
        End If

        If Not String.IsNullOrEmpty(legalCityField) Then
            If Not IsDBNull(dr(legalCityField)) Then
                city = Trim(dr(legalCityField))
            End If
        End If

        If Not String.IsNullOrEmpty(legalSubdivisionField) Then
            If Not IsDBNull(dr(legalSubdivisionField)) Then
                subCode = Trim(dr(legalSubdivisionField))
                iSubId = GlobalMethods.GetSubID(con, subCode)
                validator.setSubdivisionID(iSubId)
            End If
        End If

        If Not String.IsNullOrEmpty(legalBlockField) Then
            If Not IsDBNull(dr(legalBlockField)) Then
                buildLegal = Trim(dr(legalBlockField))
                validator.setBlock(buildLegal)
            End If
        End If

        If Not String.IsNullOrEmpty(legalLotField) Then
            If Not IsDBNull(dr(legalLotField)) Then
                buildLegal = Trim(dr(legalLotField))
                validator.setLot(buildLegal)
            End If
        End If

        If Not String.IsNullOrEmpty(legalTwpField) Then
            If Not IsDBNull(dr(legalTwpField)) Then
                buildLegal = Trim(dr(legalTwpField))
                validator.setTwp(buildLegal)
            End If
        End If

        If Not String.IsNullOrEmpty(legalRgeField) Then
            If Not IsDBNull(dr(legalRgeField)) Then
                buildLegal = Trim(dr(legalRgeField))
                validator.setRge(buildLegal)
            End If
        End If

        If Not String.IsNullOrEmpty(legalSecField) Then
            If Not IsDBNull(dr(legalSecField)) Then
                buildLegal = Trim(dr(legalSecField))
                validator.setSec(buildLegal)
            End If
        End If

        If Not String.IsNullOrEmpty(legalDescField) Then
            If Not IsDBNull(dr(legalDescField)) Then
                buildLegal = Trim(dr(legalDescField))
                validator.setLegal(buildLegal)
            End If
        End If

        If Not String.IsNullOrEmpty(legalNotesField) Then
            If Not IsDBNull(dr(legalNotesField)) Then
                legalDesc = Trim(dr(legalNotesField))
                If Not String.IsNullOrEmpty(legalDesc) Then
                    ' Each "!"-separated piece of LegalDesc becomes its own legal for the same
                    ' document. Split keeps empty pieces, so "LOT 1!!LOT 2" yields three notes,
                    ' the middle one empty, and each of them goes to Validate.
                    Notes = legalDesc.Split(New Char() {"!"c})

                    ' One validator is reused for every piece, so each legal carries the document
                    ' id set above; only the notes change from one piece to the next.
                    For Each note In Notes
                        validator.setNotes(note)
                        legal = validator.Validate
                        ' Validate can return Nothing; such a piece adds no legal, and the other
                        ' pieces are not affected.
                        If Not IsNothing(legal) Then
                            legalList.Add(legal)
                        End If
                    Next
                End If
            End If
        End If

        If Not String.IsNullOrEmpty(legal1Field) Then
            If Not IsDBNull(dr(legal1Field)) Then
                custom1 = Trim(dr(legal1Field))
                validator.setCustom1(custom1)
            End If
        End If

        If Not String.IsNullOrEmpty(legal2Field) Then
            If Not IsDBNull(dr(legal2Field)) Then
                custom2 = Trim(dr(legal2Field))
                validator.setCustom2(custom2)
            End If
        End If

        If Not String.IsNullOrEmpty(legal3Field) Then
            If Not IsDBNull(dr(legal3Field)) Then
                custom3 = Trim(dr(legal3Field))
                validator.setCustom3(custom3)
            End If
        End If

        If Not String.IsNullOrEmpty(legalPageField) Then
            If Not IsDBNull(dr(legalPageField)) Then
                page = CInt(Val(dr(legalPageField) & ""))
                validator.setPage(page)
            End If
        End If

        If Not String.IsNullOrEmpty(legalSurveyNameField) Then
            If Not IsDBNull(dr(legalSurveyNameField)) Then
                surveyName = Trim(dr(legalSurveyNameField))
                validator.setSurveyName(surveyName)
            End If
        End If

        If Not String.IsNullOrEmpty(legalAbstractNumberField) Then
            If Not IsDBNull(dr(legalAbstractNumberField)) Then
                abstractNumber = CInt(Val(dr(legalAbstractNumberField) & ""))
            End If
        End If

        ' Progress is reported for every row, including rows that build no legal.
        UpdateStatus("Converting legals for doc " & previousLegalDocNum, curr, ttl, False)

        If legalList.Any Then
            DataController.legals.StoreLegals(legalList)
        End If

        If logs.Any Then
            DataController.ConversionLogProvider.StoreConversionLogs(logs)
            ' Clearing keeps these logs from being stored again with the next row's logs.
            logs.Clear()
        End If

    End Sub
#End Region

#Region "Grantors /Grantees"
    ''' <summary>
    ''' Converts grantor and grantee names from Talviria.txt one source row at a time, with progress
    ''' counted the same way as in ConvertLegals.
    ''' </summary>
    Public Sub ConvertGrantorsGrantees(ByVal conSrc As OdbcConnection, _
                                       ByVal conDest As SqlConnection)
        Dim cmdSourceData As OdbcCommand = New OdbcCommand
        Dim cmdSubSQL As SqlCommand = New SqlCommand
        Dim daSourceData As OdbcDataAdapter = New OdbcDataAdapter
        Dim drSourceData As OdbcDataReader
        Dim dtGrantorsGrantees As DataTable = New DataTable

        Dim curr As Integer
        Dim ttl As Integer

        Dim conversionLogs As New List(Of Domain.ConversionLog)


        cmdSourceData.Connection = conSrc
        cmdSubSQL.Connection = conDest

        ' These column names match the grantor and grantee field constants; change both together.
        Dim strSQL As String = "SELECT InstNum, GrantorLName, GrantorFName, " & _
                               "GrantorMName, GrantorTitle, GranteeLName, GranteeFName, " & _
                               "GranteeMName, GranteeTitle " & _
                               "FROM [Talviria.txt]"
        cmdSourceData.CommandText = strSQL
        daSourceData.SelectCommand = cmdSourceData
        daSourceData.Fill(dtGrantorsGrantees)

        ' The count comes from a first full read, and the reader below reads the file again, so
        ' the count holds only while the file is unchanged.
        ttl = dtGrantorsGrantees.Rows.Count
        curr = 0

        drSourceData = cmdSourceData.ExecuteReader()
        While drSourceData.Read
            curr += 1
            ProcessGrantorsGrantees(drSourceData, conDest, curr, ttl, conversionLogs)
        End While

        drSourceData.Close()
        cmdSourceData.Dispose()
        cmdSubSQL.Dispose()
    End Sub

#End Region


End Module
