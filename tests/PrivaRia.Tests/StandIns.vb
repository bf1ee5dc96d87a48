Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Sockets

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A fresh destination and source for one test: the stand-ins of stubs/SqlServer on a new database
''' and on a copy of tests/data, the program's settings pointed at them, resource_path at a new
''' folder, and the main window's images folder at the copy. Dispose stops them.
''' </summary>
Public Class StandIns
    Implements IDisposable

    Public Shared ReadOnly Root As String = FindRoot(AppDomain.CurrentDomain.BaseDirectory)
    Public ReadOnly WorkFolder As String = Path.Combine(Path.GetTempPath(), "privaria-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly SourceFolder As String = Path.Combine(WorkFolder, "source")
    Public ReadOnly ResourceFolder As String = Path.Combine(WorkFolder, "resources")
    Public ReadOnly DestinationConnection As String
    Private ReadOnly servers As New List(Of Process)

    Public Sub New()
        For Each file As String In Directory.GetFiles(Path.Combine(Root, "tests", "data"), "*", SearchOption.AllDirectories)
            Dim target As String = SourceFolder & file.Substring(Path.Combine(Root, "tests", "data").Length)
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            IO.File.Copy(file, target)
        Next
        Dim destinationPort As Integer = Start("--database", Path.Combine(WorkFolder, "Records.db"), "--schema", Path.Combine(Root, "sql", "Destination.sql"))
        Dim sourcePort As Integer = Start("--folder", SourceFolder)
        DestinationConnection = "Data Source=127.0.0.1," & destinationPort & ";Initial Catalog=Records;User ID=sa;Password=test"
        Dim settings = PrivaRia.My.MySettings.Default
        settings("DestinationConnection") = DestinationConnection
        settings("SourceConnection") = "Driver=FreeTDS;Server=127.0.0.1;Port=" & sourcePort & ";TDS_Version=7.4;UID=sa;PWD=test"
        settings("SourceDatabaseConnection") = "Provider=SQLOLEDB;Data Source=127.0.0.1," & sourcePort & ";User ID=sa;Password=test"
        Query("UPDATE Options SET OptionValue = @Value WHERE OptionKey = 'resource_path'", ResourceFolder)
        Form.txtSrcImages.Text = SourceFolder
        Form.radCopy.Checked = True
        Form.txtLog.Clear()
    End Sub

    ''' <summary>
    ''' The main window's default instance, the one the conversions read.
    ''' </summary>
    Public Shared ReadOnly Property Form As PrivaRia.frmMain
        Get
            Return PrivaRia.My.MyProject.Forms.frmMain
        End Get
    End Property

    ''' <summary>
    ''' Runs a conversion as the main window does, and fails when one escapes it.
    ''' </summary>
    Public Sub Run(ByVal conversion As String)
        Form.RunConversion(conversion)
        Assert.DoesNotContain(" failed: ", Form.txtLog.Text)
    End Sub

    ''' <summary>
    ''' The rows of a query on the destination; values are bound in order to @Value, @Value2, ...
    ''' </summary>
    Public Function Query(ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
        Dim dt As New DataTable
        Using con As New SqlConnection(DestinationConnection), adapter As New SqlDataAdapter(sql, con)
            For i As Integer = 0 To values.Length - 1
                adapter.SelectCommand.Parameters.AddWithValue("@Value" & If(i = 0, "", CStr(i + 1)), values(i))
            Next
            adapter.Fill(dt)
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' The first column of a query's rows, as text.
    ''' </summary>
    Public Function Column(ByVal sql As String, ByVal ParamArray values() As Object) As String()
        Return Query(sql, values).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray()
    End Function

    Private Function Start(ByVal ParamArray args() As String) As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Dim server As String = Path.Combine(Root, "stubs", "SqlServer", "bin", "Release", "net10.0", "SqlServer.dll")
        Dim p As Process = Process.Start(New ProcessStartInfo("dotnet", """" & server & """ --port " & port & " " & String.Join(" ", args.Select(Function(a) """" & a & """"))) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        servers.Add(p)
        Dim line As String = p.StandardOutput.ReadLine()
        If line Is Nothing OrElse Not line.StartsWith("listening") Then Throw New InvalidOperationException("The SQL Server stand-in did not start: " & line)
        Return port
    End Function

    Private Shared Function FindRoot(ByVal folder As String) As String
        Do Until IO.File.Exists(Path.Combine(folder, "PrivaRia.sln"))
            folder = Path.GetDirectoryName(folder.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return folder
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p As Process In servers
            p.Kill()
            p.WaitForExit()
        Next
        Directory.Delete(WorkFolder, True)
    End Sub
End Class
