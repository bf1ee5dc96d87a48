Partial Module BRIRIVO_TalviriaTX
    ''' <summary>
    ''' For every Birth and then every Death document that has no rows in Images, finds TIFF pages
    ''' in the source folder &lt;srcImages&gt;\&lt;Birth|Death&gt;\&lt;DocNumber&gt;, places them
    ''' under the dated destination folder and registers each page. Both commands are disposed at
    ''' the end, but the connections are left to the caller.
    ''' </summary>
    Public Sub CorrectBDImages(ByVal conSrc As OleDb.OleDbConnection, ByVal conDest As SqlClient.SqlConnection)
        Dim cmdSrc As New OleDb.OleDbCommand, cmdDest As New SqlClient.SqlCommand
        Dim imgPath As String, addSlash As Integer, srcPath As String
        Dim strSQL As String, destImagesPath As String, action As GlobalMethods.CopyOrMoveImage
        Dim daSource As New OleDb.OleDbDataAdapter
        Dim dtBirthAndDeath As New DataTable

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest
        srcPath = frmMain.txtSrcImages.Text & String.Empty
        ' A backslash is appended only when the path is non-empty and lacks it, so an empty path
        ' stays empty and the record folders become relative.
        addSlash = If(String.IsNullOrEmpty(srcPath) OrElse srcPath.EndsWith("\"), 0, 1)
        If addSlash Then srcPath &= "\"
        ' If neither Move nor CopySkip is selected, CopyOverwrite is used.
        If frmMain.radMove.Checked Then
            action = GlobalMethods.CopyOrMoveImage.Move
        ElseIf frmMain.radCopySkip.Checked Then
            action = GlobalMethods.CopyOrMoveImage.CopySkip
        Else
            action = GlobalMethods.CopyOrMoveImage.CopyOverwrite
        End If
        strSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        cmdDest.CommandText = strSQL
        ' Destination pages go under the resource_path option plus "\Images\".
        destImagesPath = cmdDest.ExecuteScalar & "\Images\"
        Dim total As Integer = 0, numberOfBirthDeath As Integer = 0
        ' The query runs on the source connection. Fill runs it once for the count, and
        ' ExecuteReader runs it a second time for the loop.
        strSQL = "SELECT DocNumber FROM Documents WHERE DepartmentID = (SELECT DeptID FROM Departments WHERE DeptName = 'Birth') AND DocID NOT IN (SELECT DocID FROM Images WHERE DocID IN (SELECT DocID FROM Documents WHERE DepartmentID = (SELECT DeptID FROM Departments WHERE DeptName = 'Birth'))) ORDER BY DocNumber"
        cmdSrc.CommandText = strSQL
        daSource.SelectCommand = cmdSrc
        daSource.Fill(dtBirthAndDeath)
        numberOfBirthDeath = dtBirthAndDeath.Rows.Count
        Dim drSource As OleDb.OleDbDataReader = cmdSrc.ExecuteReader
        Do While drSource.Read
            imgPath = srcPath & "Birth\"
            ' The trimmed number is used for the folder name, the document lookup and the new file
            ' names alike.
            Dim recNo As String = Trim(drSource("DocNumber")), destDocID As Integer
            destDocID = GetDocID(conDest, recNo, 5)
            imgPath &= recNo
            Dim di As New IO.DirectoryInfo(imgPath)
            UpdateStatus("Adding images for birth record " & recNo, False)
            If IO.Directory.Exists(di.FullName) Then
                For Each fi As IO.FileInfo In di.GetFiles("*.TIF", IO.SearchOption.TopDirectoryOnly)
                    Dim origFileName As String = fi.Name, newFileName As String
                    ' The page count is read again for every file, so the number follows whatever
                    ' pages were registered before this file. With 2 pages stored for record 1234,
                    ' this file becomes "1234-0003.tif".
                    Dim nextPageNum As Integer = GetDocPages(conDest, destDocID) + 1
                    newFileName = recNo & "-" & nextPageNum.ToString.PadLeft(4, "0"c) & ".tif"
                    Dim docDate As Date = GetRecordDate(conDest, destDocID)
                    ' In the format, "\\" yields a literal backslash. A date of 5 March 2001 gives
                    ' "Birth\2001\Mar\05", with the month abbreviation taken from the current
                    ' culture.
                    Dim newRelativePath As String = "Birth\" & Format(docDate, "yyyy\\MMM\\dd")
                    'check for relative path in Dest Images
                    If Not IO.Directory.Exists(destImagesPath & newRelativePath) Then IO.Directory.CreateDirectory(destImagesPath & newRelativePath)
                    If action = GlobalMethods.CopyOrMoveImage.Move Then
                        Try
                            ' Any failure here is logged with its reason, and the page row below
                            ' is stored only when a file stands at the target.
                            IO.File.Move(imgPath & "\" & origFileName, destImagesPath & newRelativePath & "\" & newFileName)
                        Catch ex As Exception
                            frmMain.WriteLogEntry(newFileName & " image file not moved: " & ex.Message)
                            If Not IO.File.Exists(destImagesPath & newRelativePath & "\" & newFileName) Then Continue For
                        End Try
                    ElseIf action = GlobalMethods.CopyOrMoveImage.CopySkip Then
                        Try
                            ' With overwrite set to False, Copy throws when the target exists,
                            ' which is how an existing file gets skipped.
                            IO.File.Copy(imgPath & "\" & origFileName, destImagesPath & newRelativePath & "\" & newFileName, False)
                        Catch ex As Exception
                            frmMain.WriteLogEntry(newFileName & " image file already exists")
                        End Try
                    Else 'Copy Overwrite
                        ' Both branches overwrite. The existence check only decides whether a
                        ' failure is caught and logged; in the Else branch an exception leaves the
                        ' method.
                        If IO.File.Exists(destImagesPath & newRelativePath & "\" & newFileName) Then
                            Try
                                IO.File.Copy(imgPath & "\" & origFileName, destImagesPath & newRelativePath & "\" & newFileName, True)
                            Catch ex As Exception
                                frmMain.WriteLogEntry("Overwriting file " & newFileName)
                            End Try
                        Else
                            IO.File.Copy(imgPath & "\" & origFileName, destImagesPath & newRelativePath & "\" & newFileName, True)
                        End If
                    End If
                    ' Skips storing a second row for the same document and page number.
                    If ImageExists(conDest, destDocID, nextPageNum) = False Then 'store the record(s) we just copied
                        Dim destImage As New ConversionStorage.Domain.Image With {.DocID = destDocID, .FileName = newFileName, .RelativePath = newRelativePath, .PageNumber = nextPageNum}
                        Try
                            ConversionStorage.DataController.Images.StoreImage(destImage)
                            WriteConversionLog(destDocID, recNo, String.Empty, String.Empty, String.Empty, "Added Birth Image from update utility", "Image Added", "Images", "Found Image")
                        Catch ex As Exception
                            ' DocNumber is the file name up to the first hyphen, so
                            ' "1234-0003.tif" gives "1234".
                            Dim oErr As New ConversionStorage.Domain.ConversionLog With {.DocID = destImage.DocID, .DocNumber = destImage.FileName.Substring(0, destImage.FileName.IndexOf("-")), .OriginalValue = String.Empty, .NewValue = String.Empty, .Exception = ex.Message, .InnerException = String.Empty, .Comment = "Exception occurred writing image record from single page tif", .ConversionSection = GlobalMethods.ConversionSections.Images.ToString, .Type = GlobalMethods.EventType.Exception.ToString}
                            ConversionStorage.DataController.ConversionLogProvider.StoreConversionLog(oErr)
                        End Try
                    End If
                Next
            Else
                ' A record without a source folder gets one log entry and no pages.
                WriteConversionLog(destDocID, recNo, String.Empty, String.Empty, String.Empty, String.Empty, "Image Path Not Found", "Images", "Path Not Found")
            End If
        Loop
        drSource.Close()
        ' The table and counters are reset so the Death pass reuses the same adapter and command.
        dtBirthAndDeath.Clear()
        total = 0
        numberOfBirthDeath = 0
        strSQL = "SELECT DocNumber FROM Documents WHERE DepartmentID = (SELECT DeptID FROM Departments WHERE DeptName = 'Death') AND DocID NOT IN (SELECT DocID FROM Images WHERE DocID IN (SELECT DocID FROM Documents WHERE DepartmentID = (SELECT DeptID FROM Departments WHERE DeptName = 'Death'))) ORDER BY DocNumber"
        cmdSrc.CommandText = strSQL
        daSource.SelectCommand = cmdSrc
        daSource.Fill(dtBirthAndDeath)
        numberOfBirthDeath = dtBirthAndDeath.Rows.Count
        drSource = cmdSrc.ExecuteReader
        Do While drSource.Read
            imgPath = srcPath & "Death\"
            Dim recNo As String = Trim(drSource("DocNumber")), destDocID As Integer
            ' The Death pass repeats the Birth steps with its own department, folder and lookup
            ' argument.
            destDocID = GetDocID(conDest, recNo, 7)
            imgPath &= recNo
            Dim di As New IO.DirectoryInfo(imgPath)
            UpdateStatus("Adding images for death record " & recNo, False)
            If IO.Directory.Exists(di.FullName) Then
                For Each fi As IO.FileInfo In di.GetFiles("*.TIF", IO.SearchOption.TopDirectoryOnly)
                    Dim origFileName As String = fi.Name, newFileName As String
                    Dim nextPageNum As Integer = GetDocPages(conDest, destDocID) + 1
                    newFileName = recNo & "-" & nextPageNum.ToString.PadLeft(4, "0"c) & ".tif"
                    Dim docDate As Date = GetRecordDate(conDest, destDocID)
                    Dim newRelativePath As String = "Death\" & Format(docDate, "yyyy\\MMM\\dd")
                    If Not IO.Directory.Exists(destImagesPath & newRelativePath) Then IO.Directory.CreateDirectory(destImagesPath & newRelativePath)
                    If action = GlobalMethods.CopyOrMoveImage.Move Then
                        Try
                            IO.File.Move(imgPath & "\" & origFileName, destImagesPath & newRelativePath & "\" & newFileName)
                        Catch ex As Exception
                            frmMain.WriteLogEntry(newFileName & " image file not moved: " & ex.Message)
                            If Not IO.File.Exists(destImagesPath & newRelativePath & "\" & newFileName) Then Continue For
                        End Try
                    ElseIf action = GlobalMethods.CopyOrMoveImage.CopySkip Then
                        Try
                            IO.File.Copy(imgPath & "\" & origFileName, destImagesPath & newRelativePath & "\" & newFileName, False)
                        Catch ex As Exception
                            frmMain.WriteLogEntry(newFileName & " image file already exists")
                        End Try
                    Else 'Copy Overwrite
                        If IO.File.Exists(destImagesPath & newRelativePath & "\" & newFileName) Then
                            Try
                                IO.File.Copy(imgPath & "\" & origFileName, destImagesPath & newRelativePath & "\" & newFileName, True)
                            Catch ex As Exception
                                frmMain.WriteLogEntry("Overwriting file " & newFileName)
                            End Try
                        Else
                            IO.File.Copy(imgPath & "\" & origFileName, destImagesPath & newRelativePath & "\" & newFileName, True)
                        End If
                    End If
                    If ImageExists(conDest, destDocID, nextPageNum) = False Then 'store the record(s) we just copied
                        Dim destImage As New ConversionStorage.Domain.Image With {.DocID = destDocID, .FileName = newFileName, .RelativePath = newRelativePath, .PageNumber = nextPageNum}
                        Try
                            ConversionStorage.DataController.Images.StoreImage(destImage)
                            WriteConversionLog(destDocID, recNo, String.Empty, String.Empty, String.Empty, "Added Death Image from update utility", "Image Added", "Images", "Found Image")
                        Catch ex As Exception
                            Dim oErr As New ConversionStorage.Domain.ConversionLog With {.DocID = destImage.DocID, .DocNumber = destImage.FileName.Substring(0, destImage.FileName.IndexOf("-")), .OriginalValue = String.Empty, .NewValue = String.Empty, .Exception = ex.Message, .InnerException = String.Empty, .Comment = "Exception occurred writing image record from single page tif", .ConversionSection = GlobalMethods.ConversionSections.Images.ToString, .Type = GlobalMethods.EventType.Exception.ToString}
                            ConversionStorage.DataController.ConversionLogProvider.StoreConversionLog(oErr)
                        End Try
                    End If
                Next
            Else
                WriteConversionLog(destDocID, recNo, String.Empty, String.Empty, String.Empty, String.Empty, "Image Path Not Found", "Images", "Path Not Found")
            End If
        Loop
        drSource.Close()
        cmdDest.Dispose()
        cmdSrc.Dispose()
    End Sub

    ''' <summary>
    ''' Reads BIRTH.txt and then DEATH.txt over ODBC and hands each row to ProcessBirthAndDeath.
    ''' Both connections passed in are disposed at the end, so the caller cannot use them afterward.
    ''' </summary>
    Public Sub ConvertBirthAndDeath(ByVal conSrc As Odbc.OdbcConnection, ByVal conDest As SqlClient.SqlConnection)
        Dim cmdSrc As New Odbc.OdbcCommand, cmdDest As New SqlClient.SqlCommand
        Dim currentCount As Integer = 0, numberOfBirthDeath As Integer = 0
        Dim strSQL As String, ds As Odbc.OdbcDataReader, daSource As New Odbc.OdbcDataAdapter
        Dim dtBirthAndDeath As New DataTable
        Dim lstErrors As New List(Of ConversionStorage.Domain.ConversionLog)

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest
        currentCount = 0
        ' Drops rows whose Key value is the literal KEY, such as a header line read as data.
        strSQL = "SELECT * FROM BIRTH.txt WHERE Key <> 'KEY'"
        cmdSrc.CommandText = strSQL
        daSource.SelectCommand = cmdSrc
        daSource.Fill(dtBirthAndDeath)
        numberOfBirthDeath = dtBirthAndDeath.Rows.Count
        ds = cmdSrc.ExecuteReader
        Do While ds.Read
            ' The 1-based position and the row count from Fill are passed on for progress.
            currentCount += 1
            ProcessBirthAndDeath(ds, conDest, currentCount, numberOfBirthDeath, "Birth", lstErrors)
        Loop
        ds.Close()
        dtBirthAndDeath.Clear()
        numberOfBirthDeath = 0
        currentCount = 0
        ' The error list is emptied so the Death pass starts with no Birth errors.
        lstErrors.Clear()
        strSQL = "SELECT * FROM DEATH.txt WHERE Key <> 'KEY'"
        cmdSrc.CommandText = strSQL
        daSource.SelectCommand = cmdSrc
        daSource.Fill(dtBirthAndDeath)
        numberOfBirthDeath = dtBirthAndDeath.Rows.Count
        ds = cmdSrc.ExecuteReader
        Do While ds.Read
            currentCount += 1
            ProcessBirthAndDeath(ds, conDest, currentCount, numberOfBirthDeath, "Death", lstErrors)
        Loop
        ds.Close()
        conSrc.Dispose()
        conDest.Dispose()
    End Sub
End Module
