Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports ConversionStorage

Partial Module BRIRIVO_TalviriaTX


#Region "Grantors Grantees"

    ''' <summary>
    ''' Splits one source document's grantor and grantee fields into separate parties, validates
    ''' them and stores them. dr must already be on the document's row. curr and ttl only feed the
    ''' status display. logs is shared between calls and is flushed at the end.
    ''' </summary>
    Public Sub ProcessGrantorsGrantees(ByVal dr As OdbcDataReader, ByVal con As SqlConnection, ByVal curr As Integer, ByVal ttl As Integer _
                                       , ByVal logs As List(Of ConversionStorage.Domain.ConversionLog))
        '---gets grantors/grantees and adds them to the DB---
        Dim parties As New List(Of ConversionStorage.Domain.Party)
        Dim granteeparties As New List(Of ConversionStorage.Domain.Party)
        Dim tmpDS As New DataTable

        tmpDS.Columns.Add("LastName")
        tmpDS.Columns.Add("FirstName")
        tmpDS.Columns.Add("MiddleName")
        tmpDS.Columns.Add("Title")
        tmpDS.Columns.Add("Sort")

        '------grantor----------

        '---party/grantor+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

        Dim gParty As ConversionStorage.Domain.Party
        Dim gName As String
        Dim gxName As String
        Dim gmName As String
        Dim gtitle As String
        Dim docNumber As String = String.Empty
        Dim docID As Integer = 0
        Dim iSort As Integer


        If Not IsDBNull(dr.Item(sDocNumberField)) Then
            docNumber = Trim(dr.Item(sDocNumberField))
            ' If InstNum is null, docNumber stays empty and docID stays 0 for every party of this row.
            docID = GetKeyId(con, docNumber)
        End If

        Dim partyParts() As String
        Dim part As String
        Dim myRow As DataRow

        Dim mparty As ConversionStorage.Domain.Party
        Dim mName As String
        Dim mxName As String
        Dim mmName As String
        Dim mtitle As String


        ''---init the vars; just to be sure---
        gParty = New ConversionStorage.Domain.Party
        gName = String.Empty
        gxName = String.Empty
        gmName = String.Empty
        gtitle = String.Empty

        iSort = 0
        If Not String.IsNullOrEmpty(grantorLNameField) Then
            If Not IsDBNull(dr.Item(grantorLNameField)) Then

                '---Split the LastName to test for multiple parties delimited by !
                gName = Trim(dr.Item(grantorLNameField))
                ' Each "!"-separated segment of the last name becomes one party row, and Sort
                ' records its position starting at 1. For example, "SMITH!JONES" gives rows 1 and
                ' 2. An empty trimmed value still yields a single row with an empty last name.
                partyParts = gName.Split("!")
                For Each part In partyParts
                    '---and create a DataRow containing each name
                    myRow = tmpDS.NewRow
                    iSort += 1
                    myRow.Item("LastName") = part
                    myRow.Item("Sort") = iSort
                    tmpDS.Rows.Add(myRow)
                Next
            End If
        End If

        iSort = 0
        If Not String.IsNullOrEmpty(grantorFNameField) Then
            If Not IsDBNull(dr.Item(grantorFNameField)) Then

                '---Split the name to test for multiple parties delimited by !
                gxName = Trim(dr.Item(grantorFNameField))
                ' First-name segments are matched to last-name rows by position. With
                ' "SMITH!JONES" and "JOHN!MARY", MARY goes to JONES. Extra segments have no
                ' matching Sort and are dropped. When the last name is null no rows exist, so
                ' first, middle and title values are all discarded.
                partyParts = gxName.Split("!")
                For Each part In partyParts
                    '---need to find the right row to add this data
                    iSort += 1
                    For Each dRow As Object In tmpDS.Rows
                        ' Sort was added without a type, so it holds a string. Appending "" turns
                        ' DBNull into "" before Val, which makes a missing value compare as 0
                        ' instead of failing.
                        If Val(dRow("Sort") & "") = iSort Then
                            dRow("FirstName") = part
                            Exit For
                        End If
                    Next
                Next
            End If
        End If

        iSort = 0
        If Not String.IsNullOrEmpty(grantorMNameField) Then
            If Not IsDBNull(dr.Item(grantorMNameField)) Then

                '---Split the name to test for multiple parties delimited by !
                gmName = Trim(dr.Item(grantorMNameField))
                partyParts = gmName.Split("!")
                For Each part In partyParts
                    '---need to find the right row to add this data
                    iSort += 1
                    For Each dRow As Object In tmpDS.Rows
                        If Val(dRow("Sort") & "") = iSort Then
                            dRow("MiddleName") = part
                            Exit For
                        End If
                    Next
                Next
            End If
        End If

        iSort = 0
        If Not String.IsNullOrEmpty(grantorTitleField) Then
            If Not IsDBNull(dr.Item(grantorTitleField)) Then

                '---Split the name to test for multiple parties delimited by !
                gtitle = Trim(dr.Item(grantorTitleField))
                partyParts = gtitle.Split("!")
                For Each part In partyParts
                    '---need to find the right row to add this data
                    iSort += 1
                    For Each dRow As Object In tmpDS.Rows
                        If Val(dRow("Sort") & "") = iSort Then
                            dRow("Title") = part
                            Exit For
                        End If
                    Next
                Next
            End If
        End If




        ' The full name is built last name first and separated by spaces, e.g. "SMITH JOHN A JR".
        ' Parts that had no matching segment stay DBNull and are skipped.
        For Each dRow As Object In tmpDS.Rows
            Dim myGP As New PartiesValidator
            Dim fullName As String = String.Empty
            If Not IsDBNull(dRow("LastName")) Then fullName &= dRow("LastName")
            If Not IsDBNull(dRow("FirstName")) Then fullName &= " " & dRow("FirstName")
            If Not IsDBNull(dRow("MiddleName")) Then fullName &= " " & dRow("MiddleName")
            If Not IsDBNull(dRow("Title")) Then fullName &= " " & dRow("Title")

            ' The sort order saved with the party is its position in the "!" list, not the order
            ' it passes validation.
            iSort = Val(dRow("Sort") & "")
            '---Use ConversionStorage.Party Domain Object here.
            myGP.setDocID(docID)
            myGP.setPartyType(PartiesValidator.PartyType.Grantor)
            myGP.setPartyName(fullName, docNumber, logs)
            myGP.setSortOrder(iSort)
            gParty = myGP.Validate()
            ' A party that Validate returns as Nothing is left out, but its Sort number is not
            ' reused.
            If Not IsNothing(gParty) Then
                parties.Add(gParty)
            End If
        Next

        ' The table must be emptied before the grantee pass. Otherwise grantee names would match
        ' the leftover grantor rows with the same Sort, because the lookup stops at the first
        ' match.
        tmpDS.Clear()

        Call GlobalMethods.UpdateStatus("Converting parties for doc " & docNumber, curr, ttl, False)


        If parties.Count > 0 Then
            ' Grantors are stored before grantee parsing starts, so they are kept even if the
            ' grantee part fails.
            ConversionStorage.DataController.Parties.StoreParties(parties)
        End If

        '------GRANTEE------

        '---party/grantee+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

        mparty = New ConversionStorage.Domain.Party
        mName = String.Empty
        mxName = String.Empty
        mmName = String.Empty
        mtitle = String.Empty

        iSort = 0
        If Not String.IsNullOrEmpty(granteeLNameField) Then
            If Not IsDBNull(dr.Item(granteeLNameField)) Then

                '---Split the LastName to test for multiple parties delimited by !
                mName = Trim(dr.Item(granteeLNameField))
                partyParts = mName.Split("!")
                For Each part In partyParts
                    '---and create a DataRow containing each name
                    myRow = tmpDS.NewRow
                    iSort += 1
                    myRow.Item("LastName") = part
                    myRow.Item("Sort") = iSort
                    tmpDS.Rows.Add(myRow)
                Next
            End If
        End If

        iSort = 0
        If Not String.IsNullOrEmpty(granteeFNameField) Then
            If Not IsDBNull(dr.Item(granteeFNameField)) Then

                '---Split the name to test for multiple parties delimited by !
                mxName = Trim(dr.Item(granteeFNameField))
                partyParts = mxName.Split("!")
                For Each part In partyParts
                    '---need to find the right row to add this data
                    iSort += 1
                    For Each dRow As Object In tmpDS.Rows
                        If Val(dRow("Sort") & "") = iSort Then
                            dRow("FirstName") = part
                            Exit For
                        End If
                    Next
                Next
            End If
        End If

        iSort = 0
        If Not String.IsNullOrEmpty(granteeMNameField) Then
            If Not IsDBNull(dr.Item(granteeMNameField)) Then

                '---Split the name to test for multiple parties delimited by !
                mmName = Trim(dr.Item(granteeMNameField))
                partyParts = mmName.Split("!")
                For Each part In partyParts
                    '---need to find the right row to add this data
                    iSort += 1
                    For Each dRow As Object In tmpDS.Rows
                        If Val(dRow("Sort") & "") = iSort Then
                            dRow("MiddleName") = part
                            Exit For
                        End If
                    Next
                Next
            End If
        End If

        iSort = 0

        If Not String.IsNullOrEmpty(granteeTitleField) Then
            If Not IsDBNull(dr.Item(granteeTitleField)) Then

                '---Split the name to test for multiple parties delimited by !
                mtitle = Trim(dr.Item(granteeTitleField))
                partyParts = mtitle.Split("!")
                For Each part In partyParts
                    '---need to find the right row to add this data
                    iSort += 1
                    For Each dRow As Object In tmpDS.Rows
                        If Val(dRow("Sort") & "") = iSort Then
                            dRow("Title") = part
                            Exit For
                        End If
                    Next
                Next
            End If
        End If


        For Each dRow As Object In tmpDS.Rows
            Dim myMP As New PartiesValidator
            Dim fullName As String = String.Empty
            If Not IsDBNull(dRow("LastName")) Then fullName &= dRow("LastName")
            If Not IsDBNull(dRow("FirstName")) Then fullName &= " " & dRow("FirstName")
            If Not IsDBNull(dRow("MiddleName")) Then fullName &= " " & dRow("MiddleName")
            If Not IsDBNull(dRow("Title")) Then fullName &= " " & dRow("Title")

            iSort = Val(dRow("Sort") & "")
            '---Use ConversionStorage.Party Domain Object here.
            myMP.setDocID(docID)
            myMP.setPartyType(PartiesValidator.PartyType.Grantee)
            myMP.setPartyName(fullName, docNumber, logs)
            myMP.setSortOrder(iSort)
            mparty = myMP.Validate()
            If Not IsNothing(mparty) Then
                granteeparties.Add(mparty)
            End If
        Next

        tmpDS.Clear()

        Call GlobalMethods.UpdateStatus("Converting parties for doc " & docNumber, curr, ttl, False)


        If granteeparties.Count > 0 Then
            ConversionStorage.DataController.Parties.StoreParties(granteeparties)
        End If


        ' logs is the caller's list and is also passed to setPartyName. Clearing it after storing
        ' stops the next document from storing the same entries again.
        If logs.Any Then
            ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If

    End Sub
#End Region

    ''' <summary>
    ''' Imports every customer row from the CSV export that has a non-empty Address1, passing each
    ''' row to ProcessCustomers.
    ''' </summary>
    Public Sub ConvertCustomers(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)

        '---select * from  / execute the query---
        Dim cmdSrc As New OdbcCommand()
        Dim cmdDest As New SqlCommand()


        Dim rdrSrc As OdbcDataReader
        Dim total As Integer
        Dim curr As Integer
        Dim strSrcQuery As String

        Dim da As New OdbcDataAdapter
        Dim dt As New DataTable
        Dim logs As New List(Of ConversionStorage.Domain.ConversionLog)

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest


        '------Customers -------------------

        strSrcQuery = "SELECT * FROM DocProCustomer.csv WHERE Address1 <> ''"
        cmdSrc.CommandText = strSrcQuery

        da.SelectCommand = cmdSrc
        ' The query is run once here only to count rows for the progress display. The reader below
        ' runs the same query a second time for the actual import.
        da.Fill(dt)
        total = dt.Rows.Count

        curr = 0
        rdrSrc = cmdSrc.ExecuteReader()

        While rdrSrc.Read()
            curr += 1

            ' The same logs list is shared across all rows of the import.
            ProcessCustomers(rdrSrc, conDest, curr, total, logs)

        End While

        '---close the reader---
        rdrSrc.Close()

        cmdSrc.Dispose()
        cmdDest.Dispose()

    End Sub

End Module
