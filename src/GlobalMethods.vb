Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.IO

''' <summary>
''' What every conversion shares: the enums of the logs, reading source fields, status display,
''' conversion logs, text and date rules, and the look-ups in the destination database.
''' </summary>
Public Module GlobalMethods

    Public Enum ConversionSections
        Instruments
        Customers
        Documents
        Images
        BirthAndDeath
        Subdivisions
    End Enum

    Public Enum EventType
        Exception
        Truncation
        Invalid_Entry
    End Enum

    Public Enum CopyOrMoveImage
        CopyOverwrite
        CopySkip
        Move
    End Enum

    Public Enum DocumentFields
        DocNumber
        DocumentDate
        RecordDateTime
        ReturnTo
        ReturnCity
        ReturnZip
    End Enum

    Public Enum InstrumentFields
        Name
        Code
    End Enum

    ''' <summary>
    ''' The parts of "City, ST 12345-6789". None of them is ever Nothing.
    ''' </summary>
    Public Class CityStateZip
        Public City As String = String.Empty
        Public State As String = String.Empty
        Public Zip As String = String.Empty
    End Class

    ''' <summary>
    ''' The trimmed text of a field of a reader or row. An empty field name marks a column the source
    ''' does not have and gives String.Empty, as does DBNull. A name in brackets ("[Map To]") reads
    ''' the column without them.
    ''' </summary>
    Public Function GetDataField(ByVal dr As Object, ByVal field As String) As String
        If String.IsNullOrEmpty(field) Then Return String.Empty
        Dim value As Object = dr(field.TrimStart("["c).TrimEnd("]"c))
        If IsDBNull(value) Then Return String.Empty
        Return Trim(CStr(value))
    End Function

    Public Function getDataTable(ByVal cmd As OdbcCommand) As DataTable
        Dim dt As New DataTable
        Using da As New OdbcDataAdapter(cmd)
            da.Fill(dt)
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Shows text on the main window and lets it redraw. writeLog False keeps a per-row status line
    ''' out of the log.
    ''' </summary>
    Public Sub UpdateStatus(ByVal text As String, Optional ByVal writeLog As Boolean = True)
        UpdateStatus(text, 0, 0, writeLog)
    End Sub

    ''' <summary>
    ''' Shows text and "curr of ttl" on the main window and lets it redraw.
    ''' </summary>
    Public Sub UpdateStatus(ByVal text As String, ByVal curr As Integer, ByVal ttl As Integer, Optional ByVal writeLog As Boolean = True)
        frmMain.lblStatus.Text = text
        frmMain.lblProgress.Text = If(ttl > 0, curr & " of " & ttl, String.Empty)
        If writeLog Then frmMain.WriteLogEntry(text)
        Application.DoEvents()
    End Sub

    Public Sub WriteConversionLog(ByVal docID As Integer, ByVal docNumber As String, ByVal originalValue As String, ByVal newValue As String, ByVal exception As String, ByVal innerException As String, ByVal comment As String, ByVal section As String, ByVal type As String)
        ConversionStorage.DataController.ConversionLogProvider.StoreConversionLog(New ConversionStorage.Domain.ConversionLog With {.DocID = docID, .DocNumber = docNumber, .OriginalValue = originalValue, .NewValue = newValue, .Exception = exception, .InnerException = innerException, .Comment = comment, .ConversionSection = section, .Type = type})
    End Sub

    ''' <summary>
    ''' Over maxLength, the first maxLength characters are kept and a Truncation entry of section records
    ''' both values, as DocumentsValidator.setBook does.
    ''' </summary>
    Public Function ProcessTextString(ByVal value As String, ByVal maxLength As Integer, ByVal docNumber As String, ByVal fieldName As String, ByVal logs As List(Of ConversionStorage.Domain.ConversionLog), Optional ByVal section As ConversionSections = ConversionSections.Documents) As String
        If value.Length <= maxLength Then Return value
        logs.Add(New ConversionStorage.Domain.ConversionLog With {.DocNumber = docNumber, .DocID = 0, .OriginalValue = value, .NewValue = value.Substring(0, maxLength), .Exception = "", .InnerException = "", .Comment = "Truncating " & fieldName, .ConversionSection = section.ToString, .Type = EventType.Truncation.ToString})
        Return value.Substring(0, maxLength)
    End Function

    ''' <summary>
    ''' A date, or a date and time joined as "date|time AM" ("3/4/1985|10:15 PM"). Nothing, with an
    ''' Invalid Entry log, when the text is no date.
    ''' </summary>
    Public Function ProcessDateTime(ByVal value As String, ByVal docNumber As String, ByVal fieldName As String, ByVal logs As List(Of ConversionStorage.Domain.ConversionLog)) As Date?
        Dim text As String = Trim(value.Replace("|", " "))
        If IsDate(text) Then Return CDate(text)
        logs.Add(New ConversionStorage.Domain.ConversionLog With {.DocNumber = docNumber, .DocID = 0, .OriginalValue = value, .NewValue = String.Empty, .Exception = String.Empty, .InnerException = String.Empty, .Comment = "Invalid " & fieldName, .ConversionSection = ConversionSections.Documents.ToString, .Type = EventType.Invalid_Entry.ToString.Replace("_", " ")})
        Return Nothing
    End Function

    ''' <summary>
    ''' Splits "City, ST 12345-6789" at its last comma into the city and the rest, and the rest into
    ''' the state and, when its last word starts with a digit, the zip. Text without a comma is the
    ''' city alone.
    ''' </summary>
    Public Function ProcessCSZ(ByVal text As String) As CityStateZip
        Dim csz As New CityStateZip
        Dim comma As Integer = text.LastIndexOf(","c)
        If comma < 0 Then
            csz.City = Trim(text)
            Return csz
        End If
        csz.City = Trim(text.Substring(0, comma))
        csz.State = Trim(text.Substring(comma + 1))
        Dim space As Integer = csz.State.LastIndexOf(" "c)
        Dim lastWord As String = csz.State.Substring(space + 1)
        If lastWord.Length > 0 AndAlso Char.IsDigit(lastWord(0)) Then
            csz.Zip = lastWord
            csz.State = If(space < 0, String.Empty, Trim(csz.State.Substring(0, space)))
        End If
        Return csz
    End Function

    ''' <summary>
    ''' The text as MM/dd/yyyy, or String.Empty when it is no date.
    ''' </summary>
    Public Function FormatDateString(ByVal text As String) As String
        If Not IsDate(text) Then Return String.Empty
        Return CDate(text).ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The first value of a look-up in the destination, or Nothing when there is no row.
    ''' </summary>
    Friend Function LookUp(ByVal con As SqlConnection, ByVal sql As String, ByVal ParamArray values() As Object) As Object
        Using cmd As New SqlCommand(sql, con)
            For i As Integer = 0 To values.Length - 1 Step 2
                cmd.Parameters.AddWithValue(CStr(values(i)), values(i + 1))
            Next
            Dim result As Object = cmd.ExecuteScalar()
            Return If(IsDBNull(result), Nothing, result)
        End Using
    End Function

    Public Function GetStateAbbrev(ByVal con As SqlConnection, ByVal stateName As String) As String
        Return If(CStr(LookUp(con, "SELECT Abbreviation FROM States WHERE Name = @Name", "@Name", Trim(stateName))), String.Empty)
    End Function

    ''' <summary>
    ''' The identity last given in table, so the ID of the row just stored there.
    ''' </summary>
    Public Function GetNewRecordID(ByVal con As SqlConnection, ByVal table As String) As Integer
        Return CInt(LookUp(con, "SELECT IDENT_CURRENT(@Table)", "@Table", table))
    End Function

    ''' <summary>
    ''' The destination document stored for a source document number (the documents job keys them).
    ''' </summary>
    Public Function GetKeyId(ByVal con As SqlConnection, ByVal sourceKey As String) As Integer
        Return CInt(LookUp(con, "SELECT MAX(DocID) FROM ConversionKeys WHERE DocumentID = @DocumentID", "@DocumentID", sourceKey))
    End Function

    Public Function GetSubID(ByVal con As SqlConnection, ByVal code As String) As Integer
        Return CInt(LookUp(con, "SELECT MIN(ID) FROM Subdivisions WHERE Code = @Code", "@Code", code))
    End Function

    Public Function GetInstID(ByVal con As SqlConnection, ByVal name As String) As Integer
        Return CInt(LookUp(con, "SELECT MIN(ID) FROM Instruments WHERE Name = @Name", "@Name", name))
    End Function

    Public Function GetDepartmentID(ByVal con As SqlConnection, ByVal name As String) As Integer
        Return CInt(LookUp(con, "SELECT MIN(DeptID) FROM Departments WHERE DeptName = @DeptName", "@DeptName", name))
    End Function

    Public Function GetDocID(ByVal con As SqlConnection, ByVal docNumber As String) As Integer
        Return CInt(LookUp(con, "SELECT MAX(DocID) FROM Documents WHERE DocNumber = @DocNumber", "@DocNumber", docNumber))
    End Function

    Public Function GetDocID(ByVal con As SqlConnection, ByVal docNumber As String, ByVal departmentID As Integer) As Integer
        Return CInt(LookUp(con, "SELECT MAX(DocID) FROM Documents WHERE DocNumber = @DocNumber AND DepartmentID = @DepartmentID", "@DocNumber", docNumber, "@DepartmentID", departmentID))
    End Function

    ''' <summary>
    ''' How many pages (Images rows) the document has.
    ''' </summary>
    Public Function GetDocPages(ByVal con As SqlConnection, ByVal docID As Integer) As Integer
        Return CInt(LookUp(con, "SELECT COUNT(*) FROM Images WHERE DocID = @DocID", "@DocID", docID))
    End Function

    Public Function GetRecordDate(ByVal con As SqlConnection, ByVal docID As Integer) As Date
        Return CDate(LookUp(con, "SELECT RecDateTime FROM Documents WHERE DocID = @DocID", "@DocID", docID))
    End Function

    Public Function ImageExists(ByVal con As SqlConnection, ByVal docID As Integer, ByVal page As Integer) As Boolean
        Return CInt(LookUp(con, "SELECT COUNT(*) FROM Images WHERE DocID = @DocID AND PageNumber = @PageNumber", "@DocID", docID, "@PageNumber", page)) > 0
    End Function

    ''' <summary>
    ''' The listing of that name under parentID; with no parent given, the top-level listing.
    ''' </summary>
    Public Function GetHistoricalFolderID(ByVal con As SqlConnection, ByVal name As String, Optional ByVal parentID As Integer = 0) As Integer
        Return CInt(LookUp(con, "SELECT MIN(ID) FROM HistoricalIndexListings WHERE Name = @Name AND ParentID = @ParentID", "@Name", name, "@ParentID", parentID))
    End Function

    Public Sub InsertEventLogs(ByVal con As SqlConnection, ByVal docID As Integer, ByVal docNumber As String, ByVal eventType As Integer, ByVal user As Integer)
        Using cmd As New SqlCommand("INSERT INTO EventLogs (DocID, DocNumber, EventType, UserID, EventDate) VALUES (@DocID, @DocNumber, @EventType, @UserID, @EventDate)", con)
            cmd.Parameters.AddWithValue("@DocID", docID)
            cmd.Parameters.AddWithValue("@DocNumber", docNumber)
            cmd.Parameters.AddWithValue("@EventType", eventType)
            cmd.Parameters.AddWithValue("@UserID", user)
            cmd.Parameters.AddWithValue("@EventDate", Date.Now)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Copies source to target over what is there, copies it only when target is not there yet, or
    ''' moves it.
    ''' </summary>
    Public Sub StoreHistoricalIndexImage(ByVal source As String, ByVal target As String, ByVal copyType As CopyOrMoveImage)
        Select Case copyType
            Case CopyOrMoveImage.CopyOverwrite
                File.Copy(source, target, True)
            Case CopyOrMoveImage.CopySkip
                If Not File.Exists(target) Then File.Copy(source, target)
            Case CopyOrMoveImage.Move
                File.Move(source, target)
        End Select
    End Sub

End Module
