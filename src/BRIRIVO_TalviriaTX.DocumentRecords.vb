Imports System.Data.Odbc
Imports System.Data.SqlClient

Partial Module BRIRIVO_TalviriaTX

    ''' <summary>
    ''' The department the recorded documents go to; their images go to its folder.
    ''' </summary>
    Private Const recordingDepartment As String = "Recording"

    ''' <summary>
    ''' Stores the document: 1 when it is stored, 0 (logged) when not, a doc of Nothing included.
    ''' </summary>
    Public Function InsertDocRecord(ByVal con As SqlConnection, ByVal doc As ConversionStorage.Domain.Document) As Integer
        Try
            ConversionStorage.DataController.Documents.StoreDocument(doc)
            Return 1
        Catch ex As Exception
            WriteConversionLog(0, If(doc Is Nothing, String.Empty, doc.DocNum), String.Empty, String.Empty, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), "Exception occurred writing document record", ConversionSections.Documents.ToString, EventType.Exception.ToString)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Converts one Talviria.txt row into a recorded document: the document, its conversion key (the
    ''' InstNum, which the legals and parties jobs look up), its instrument, an event log and its page
    ''' images. A column constant left empty is skipped. Any exception is logged and skips the rest of
    ''' the row. logs is shared by all rows and is stored, stamped with the DocID, and cleared here.
    ''' </summary>
    Public Sub ProcessDocumentRecords(ByVal dr As OdbcDataReader, ByVal conDest As SqlConnection, ByVal cmdDest As SqlCommand, ByVal current As Integer, ByVal total As Integer, ByVal typeMapping As DataTable, ByVal logs As List(Of ConversionStorage.Domain.ConversionLog))
        Dim validator As New DocumentsValidator
        Dim template As New ConversionStorage.Domain.ConversionLog With {.ConversionSection = ConversionSections.Documents.ToString}
        Dim docNumber As String = String.Empty
        Dim docID As Integer = 0
        Dim value As String = String.Empty
        Dim instName As String
        Dim docDate As Date?
        Dim srcPath As String

        Try
            docNumber = GetDataField(dr, sDocNumberField)
            template.DocNumber = docNumber
            validator.setDocNumber(docNumber)
            validator.setDepartmentID(GetDepartmentID(conDest, recordingDepartment))

            ' The source's instrument takes the [Map To] name the type mapping gives it. One the mapping
            ' leaves blank or lacks is looked up as it stands, and setInstrumentName falls back to UNKNOWN.
            If Not String.IsNullOrEmpty(docInstNameField) Then
                instName = GetDataField(dr, docInstNameField)
                For Each mapping As DataRow In typeMapping.Rows
                    If String.Equals(GetDataField(mapping, instrumentCodeField), instName, StringComparison.OrdinalIgnoreCase) AndAlso GetDataField(mapping, instrumentNameField) <> String.Empty Then
                        instName = GetDataField(mapping, instrumentNameField)
                        Exit For
                    End If
                Next
                validator.setInstrumentName(conDest, instName, docNumber, logs)
            End If

            If Not String.IsNullOrEmpty(documentDateField) Then
                value = GetDataField(dr, documentDateField)
                If Not String.IsNullOrEmpty(value) Then
                    docDate = ProcessDateTime(value, docNumber, DocumentFields.DocumentDate.ToString, logs)
                    If docDate.HasValue Then validator.setDocumentDate(docDate, value, docNumber, logs)
                End If
            End If

            ' The record date and time are joined as "date|time", the form ProcessDateTime reads.
            If Not String.IsNullOrEmpty(recordDateField) Then
                value = GetDataField(dr, recordDateField)
                If Not String.IsNullOrEmpty(recordTimeField) Then value &= "|" & GetDataField(dr, recordTimeField)
                validator.setRecordDateTime(ProcessDateTime(value, docNumber, DocumentFields.RecordDateTime.ToString, logs), True, logs, template)
            End If

            ' The page count of the image columns stands in when the document gives none.
            value = String.Empty
            If Not String.IsNullOrEmpty(pagesField) Then value = GetDataField(dr, pagesField)
            If Val(value) = 0 AndAlso Not String.IsNullOrEmpty(sImagePageField) Then value = GetDataField(dr, sImagePageField)
            validator.setPages(CInt(Val(value)), value, docNumber, logs)

            If Not String.IsNullOrEmpty(FilingFeeField) Then
                value = GetDataField(dr, FilingFeeField)
                validator.setPaid(CDec(Val(value)), value, docNumber, logs)
            End If

            If Not String.IsNullOrEmpty(docBookField) Then validator.setBook(GetDataField(dr, docBookField), docNumber, logs)
            If Not String.IsNullOrEmpty(docPageField) Then validator.setPage(GetDataField(dr, docPageField), docNumber, logs)
            If Not String.IsNullOrEmpty(docVolField) Then validator.setVolume(GetDataField(dr, docVolField), docNumber, logs)

            UpdateStatus("Converting document " & docNumber, current, total, False)

            If InsertDocRecord(conDest, validator.Validate(logs)) > 0 Then
                ' Straight after the insert, so that it is this document's ID.
                docID = GetNewRecordID(conDest, "Documents")
                ConversionStorage.DataController.ConversionKeyProvider.StoreConversionKey(New ConversionStorage.Domain.ConversionKey With {.DocID = docID, .DocumentID = docNumber, .Department = recordingDepartment, .AttachmentID = String.Empty})
                ConversionStorage.DataController.DocumentInstruments.StoreDocumentInstrument(validator.ValidateDocInstrument(docID))
                InsertEventLogs(conDest, docID, docNumber, 1, 0)

                ' Each image column names files under the source images folder, several of them
                ' "!"-separated as in the other multi-value columns. They become pages 1, 2, ... in order.
                srcPath = frmMain.txtSrcImages.Text & String.Empty
                If srcPath <> String.Empty AndAlso Not srcPath.EndsWith("\") Then srcPath &= "\"
                For Each field As String In {sImagelocation1Field, sImagelocation2Field, sImagelocation3Field, sImagelocation4Field, _
                            sImagelocation5Field, sImagelocation6Field, sImagelocation7Field, sImagelocation8Field, _
                            sImagelocation9Field, sImagelocation10Field, sImagelocation11Field, sImagelocation12Field, _
                            sImagelocation13Field, sImagelocation14Field, sImagelocation15Field, _
                            sImagelocation16Field, sImagelocation17Field, sImagelocation18Field, _
                            sImagelocation19Field, sImagelocation20Field, sImagelocation21Field, _
                            sImagelocation22Field, sImagelocation23Field, sImagelocation24Field, _
                            sImagelocation25Field, sImagelocation26Field, sImagelocation27Field, _
                            sImagelocation28Field, sImagelocation29Field, sImagelocation30Field, _
                            sImagelocation31Field, sImagelocation32Field, sImagelocation33Field, _
                            sImagelocation34Field, sImagelocation35Field, sImagelocation36Field, _
                            sImagelocation37Field, sImagelocation38Field, sImagelocation39Field, _
                            sImagelocation40Field, sImagelocation41Field, sImagelocation42Field}
                    If String.IsNullOrEmpty(field) Then Continue For
                    For Each imageFile As String In GetDataField(dr, field).Split("!"c)
                        If Trim(imageFile) <> String.Empty Then StorePageImage(conDest, docID, docNumber, recordingDepartment, srcPath & Trim(imageFile).TrimStart("\"c))
                    Next
                Next
            End If
        Catch ex As Exception
            WriteConversionLog(docID, docNumber, String.Empty, String.Empty, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), "Exception occurred processing document record", ConversionSections.Documents.ToString, EventType.Exception.ToString)
        End Try

        If logs.Any Then
            For Each l As ConversionStorage.Domain.ConversionLog In logs
                l.DocID = docID
            Next
            ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If
    End Sub

    ''' <summary>
    ''' The page images of one birth or death record: each key names a page file in
    ''' &lt;source images&gt;\&lt;folder&gt; (folder is "Birth\&lt;key&gt;" or "Death\&lt;key&gt;"), with .TIF
    ''' added when it has no extension.
    ''' </summary>
    Public Sub ProcessBDImages(ByVal conDest As SqlConnection, ByVal docID As Integer, ByVal folder As String, ByVal imageKeys As String())
        Dim srcPath As String = frmMain.txtSrcImages.Text & String.Empty
        If srcPath <> String.Empty AndAlso Not srcPath.EndsWith("\") Then srcPath &= "\"
        Dim department As String = folder.Substring(0, folder.IndexOf("\"))
        Dim docNumber As String = folder.Substring(department.Length + 1)
        For Each key As String In imageKeys
            key = Trim(key)
            If key = String.Empty Then Continue For
            If IO.Path.GetExtension(key) = String.Empty Then key &= ".TIF"
            StorePageImage(conDest, docID, docNumber, department, srcPath & folder & "\" & key)
        Next
    End Sub

    ''' <summary>
    ''' Copies, skips or moves one page file per the main window's choice, and registers it as
    ''' CorrectBDImages does: the next page of the document, named &lt;docNumber&gt;-&lt;page&gt;.tif, in
    ''' &lt;department&gt;\yyyy\MMM\dd (the record date) under resource_path\Images. A missing file
    ''' is logged as "Image Path Not Found"; one that cannot be placed gets no page row.
    ''' </summary>
    Private Sub StorePageImage(ByVal conDest As SqlConnection, ByVal docID As Integer, ByVal docNumber As String, ByVal department As String, ByVal sourceFile As String)
        If Not IO.File.Exists(sourceFile) Then
            WriteConversionLog(docID, docNumber, sourceFile, String.Empty, String.Empty, String.Empty, "Image Path Not Found", "Images", "Path Not Found")
            Return
        End If
        Dim action As CopyOrMoveImage = CopyOrMoveImage.CopyOverwrite
        If frmMain.radMove.Checked Then
            action = CopyOrMoveImage.Move
        ElseIf frmMain.radCopySkip.Checked Then
            action = CopyOrMoveImage.CopySkip
        End If
        Dim destImagesPath As String = LookUp(conDest, "SELECT OptionValue FROM Options WHERE OptionKey = @OptionKey", "@OptionKey", "resource_path") & "\Images\"
        Dim pageNumber As Integer = GetDocPages(conDest, docID) + 1
        Dim newFileName As String = docNumber & "-" & pageNumber.ToString.PadLeft(4, "0"c) & ".tif"
        Dim newRelativePath As String = department & "\" & Format(GetRecordDate(conDest, docID), "yyyy\\MMM\\dd")
        If Not IO.Directory.Exists(destImagesPath & newRelativePath) Then IO.Directory.CreateDirectory(destImagesPath & newRelativePath)
        Try
            StoreHistoricalIndexImage(sourceFile, destImagesPath & newRelativePath & "\" & newFileName, action)
        Catch ex As Exception
            frmMain.WriteLogEntry(newFileName & " image file not placed: " & ex.Message)
            If Not IO.File.Exists(destImagesPath & newRelativePath & "\" & newFileName) Then Return
        End Try
        If ImageExists(conDest, docID, pageNumber) = False Then
            Try
                ConversionStorage.DataController.Images.StoreImage(New ConversionStorage.Domain.Image With {.DocID = docID, .FileName = newFileName, .RelativePath = newRelativePath, .PageNumber = pageNumber})
                WriteConversionLog(docID, docNumber, String.Empty, String.Empty, String.Empty, "Added " & department & " Image", "Image Added", "Images", "Found Image")
            Catch ex As Exception
                WriteConversionLog(docID, docNumber, String.Empty, String.Empty, ex.Message, String.Empty, "Exception occurred writing image record", ConversionSections.Images.ToString, EventType.Exception.ToString)
            End Try
        End If
    End Sub

End Module
