Imports System.Data.SqlClient

''' <summary>
''' Builds one listing with a name of up to 100 characters. ParentID and Restricted are stored as
''' given, and unset they are 0 and False.
''' </summary>
Public Class HistoricalIndexListingValidator
    Private sName As String = String.Empty
    Private iParentId As Integer = 0
    Private bRestricted As Boolean

    Public Sub setName(ByVal Name As String)
        If Name.Length > 100 Then
            Throw New ArgumentOutOfRangeException("Listing", "Historical Index Listing Name must be 100 characters or fewer")
        Else
            sName = Name
        End If
    End Sub

    Public Sub setParentID(ByVal parentID As Integer)
        iParentId = parentID
    End Sub

    Public Sub setRestricted(ByVal restricted As Boolean)
        bRestricted = restricted
    End Sub

    Public Function Validate() As ConversionStorage.Domain.HistoricalIndexListing
        Return New ConversionStorage.Domain.HistoricalIndexListing With {.Name = sName, .ParentID = iParentId, .Restricted = bRestricted}
    End Function
End Class
