Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient

''' <summary>
''' The main window: pick a conversion, the source images folder and what becomes of its files, and
''' run it. Each run opens fresh connections from the settings, since some conversions dispose the
''' ones they get.
''' </summary>
Public Class frmMain

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Text = PROJECT_NAME
        cboConversion.SelectedIndex = 0
    End Sub

    Private Sub btnRun_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRun.Click
        RunConversion(cboConversion.Text)
    End Sub

    ''' <summary>
    ''' Runs the conversion of that name (as the list shows it) on the connections its parameters ask
    ''' for. A failure that escapes it goes into the log.
    ''' </summary>
    Public Sub RunConversion(ByVal conversion As String)
        Dim conSrc As New OdbcConnection(My.Settings.SourceConnection)
        Dim conSrcDb As New OleDbConnection(My.Settings.SourceDatabaseConnection)
        Dim conDest As New SqlConnection(My.Settings.DestinationConnection)
        btnRun.Enabled = False
        WriteLogEntry("Starting " & conversion)
        Try
            ConversionStorage.DataController.ConnectionString = My.Settings.DestinationConnection
            conDest.Open()
            Select Case conversion
                Case "Instruments" : ConvertInstruments(Opened(conSrc), conDest)
                Case "Subdivisions" : ConvertSubdivisions(Opened(conSrc), conDest)
                Case "Documents" : ConvertDocuments(Opened(conSrc), conDest)
                Case "Legals" : ConvertLegals(Opened(conSrc), conDest)
                Case "Grantors/Grantees" : ConvertGrantorsGrantees(Opened(conSrc), conDest)
                Case "Customers" : ConvertCustomers(Opened(conSrc), conDest)
                Case "Docs (receptions)" : ConvertDocs(Opened(conSrc), conDest)
                Case "Historical index" : ConvertHistoricalIndex(Opened(conSrcDb), conDest)
                Case "Correct birth dates" : CorrectBirthAndDeath(Opened(conSrc), conDest)
                Case "Military discharges" : ConvertMilitary(Opened(conSrc), conDest)
                Case "Marriage licences" : ConvertMarriage(Opened(conSrc), conDest)
                Case "Correct B&D images" : CorrectBDImages(Opened(conSrcDb), conDest)
                Case "Births and deaths" : ConvertBirthAndDeath(Opened(conSrc), conDest)
            End Select
            UpdateStatus(conversion & " finished")
        Catch ex As Exception
            WriteLogEntry(conversion & " failed: " & ex.Message)
        Finally
            conSrc.Dispose()
            conSrcDb.Dispose()
            conDest.Dispose()
            btnRun.Enabled = True
        End Try
    End Sub

    Private Function Opened(ByVal con As Object) As Object
        con.Open()
        Return con
    End Function

    Public Sub WriteLogEntry(ByVal text As String)
        txtLog.AppendText(Now.ToString("G") & "  " & text & Environment.NewLine)
    End Sub

End Class
