Imports System.Data.SqlClient

''' <summary>
''' Stores the Domain records in the destination database through SqlClient, with parameters. Each
''' Store call inserts its rows and throws when an insert fails; the callers log the failure.
''' </summary>
Namespace DataController

    ''' <summary>
    ''' Every provider class below goes through Insert here, and all of them read this one shared
    ''' ConnectionString. It must be set before the first Store call, or the connection cannot open.
    ''' </summary>
    Public Module Storage
        ''' <summary>
        ''' The destination database. The program's start hands it over once.
        ''' </summary>
        Public Property ConnectionString As String

        ''' <summary>
        ''' Inserts each record as one row of table: a column for each property but ID (an identity),
        ''' named as the property unless columnNames names it otherwise. A record of Nothing throws.
        ''' </summary>
        Friend Sub Insert(Of T)(ByVal table As String, ByVal records As IEnumerable(Of T), Optional ByVal columnNames As Dictionary(Of String, String) = Nothing)
            ' One connection is opened per call and serves every record in it. Each row is sent as
            ' its own command with no transaction, so a failure partway through leaves the earlier
            ' rows inserted.
            Using con As New SqlConnection(ConnectionString)
                con.Open()
                For Each record As T In records
                    ' The check runs before any SQL for that record, so a Nothing in the middle of
                    ' a list still leaves the records before it stored.
                    If record Is Nothing Then Throw New ArgumentNullException(table, "No record to store in " & table)
                    Using cmd As SqlCommand = con.CreateCommand
                        Dim columns As New List(Of String)
                        ' Column names and parameters are added together in one pass, so they stay
                        ' in step whatever order GetProperties returns.
                        For Each p In GetType(T).GetProperties()
                            ' The comparison is case-sensitive, so only a property spelled exactly
                            ' ID is left to the database. Image.ID is skipped, while
                            ' DocumentInstrument.DocumentId is inserted.
                            If p.Name = "ID" Then Continue For
                            Dim column As String = p.Name
                            ' A mapped name replaces the property name in both the column list and
                            ' the parameter name. For Document, DocNum becomes [DocNumber] with
                            ' @DocNumber.
                            If columnNames IsNot Nothing AndAlso columnNames.ContainsKey(column) Then column = columnNames(column)
                            columns.Add(column)
                            ' A property value of Nothing, including an unset Date? such as
                            ' DateReturned, is sent as DBNull, so the column gets NULL.
                            ' AddWithValue infers the SQL type from the value.
                            cmd.Parameters.AddWithValue("@" & column, If(p.GetValue(record), DBNull.Value))
                        Next
                        ' For a class with Name and Code this builds INSERT INTO Instruments
                        ' ([Name], [Code]) VALUES (@Name, @Code). Column names are bracketed,
                        ' while the table name goes in as given.
                        cmd.CommandText = "INSERT INTO " & table & " ([" & String.Join("], [", columns) & "]) VALUES (@" & String.Join(", @", columns) & ")"
                        ' Any SqlException propagates to the Store caller. The Using blocks close
                        ' the command and the connection on the way out.
                        cmd.ExecuteNonQuery()
                    End Using
                Next
            End Using
        End Sub
    End Module

    ''' <summary>
    ''' Each provider wraps a single record in a one-element array or passes a list through, and
    ''' names its table. StoreConversionLog and StoreConversionLogs both write to ConversionLogs.
    ''' </summary>
    Public Class ConversionLogProvider
        Public Shared Sub StoreConversionLog(ByVal log As Domain.ConversionLog)
            Insert("ConversionLogs", {log})
        End Sub

        Public Shared Sub StoreConversionLogs(ByVal logs As List(Of Domain.ConversionLog))
            Insert("ConversionLogs", logs)
        End Sub
    End Class

    Public Class Instruments
        Public Shared Sub StoreInstrument(ByVal instrument As Domain.Instrument)
            Insert("Instruments", {instrument})
        End Sub
    End Class

    Public Class Subdivisions
        Public Shared Sub StoreSubdivision(ByVal subdivision As Domain.Subdivision)
            Insert("Subdivisions", {subdivision})
        End Sub
    End Class

    Public Class Legals
        Public Shared Sub StoreLegals(ByVal legals As List(Of Domain.Legal))
            Insert("Legals", legals)
        End Sub
    End Class

    Public Class Parties
        Public Shared Sub StoreParties(ByVal parties As List(Of Domain.Party))
            Insert("Parties", parties)
        End Sub
    End Class

    Public Class Customers
        Public Shared Sub StoreCustomer(ByVal customer As Domain.Customer)
            Insert("Customers", {customer})
        End Sub
    End Class

    Public Class Documents
        Public Shared Sub StoreDocument(ByVal document As Domain.Document)
            ' Only DocNum and DeptID are renamed, to the DocNumber and DepartmentID columns. Every
            ' other Document property keeps its own name as its column.
            Insert("Documents", {document}, New Dictionary(Of String, String) From {{"DocNum", "DocNumber"}, {"DeptID", "DepartmentID"}})
        End Sub
    End Class

    Public Class DocumentInstruments
        Public Shared Sub StoreDocumentInstrument(ByVal documentInstrument As Domain.DocumentInstrument)
            Insert("DocumentInstruments", {documentInstrument})
        End Sub
    End Class

    Public Class Images
        Public Shared Sub StoreImage(ByVal image As Domain.Image)
            Insert("Images", {image})
        End Sub
    End Class

    Public Class HistoricalIndexListings
        Public Shared Sub StoreHistoricalIndexListing(ByVal listing As Domain.HistoricalIndexListing)
            Insert("HistoricalIndexListings", {listing})
        End Sub
    End Class

    Public Class HistoricalIndexImages
        Public Shared Sub StoreHistoricalIndexImage(ByVal image As Domain.HistoricalIndexImage)
            Insert("HistoricalIndexImages", {image})
        End Sub
    End Class

    Public Class BirthAndDeath
        Public Shared Sub StoreBirthAndDeath(ByVal record As Domain.BirthAndDeath)
            Insert("BirthAndDeath", {record})
        End Sub
    End Class

    Public Class ConversionKeyProvider
        Public Shared Sub StoreConversionKey(ByVal key As Domain.ConversionKey)
            Insert("ConversionKeys", {key})
        End Sub
    End Class

End Namespace
