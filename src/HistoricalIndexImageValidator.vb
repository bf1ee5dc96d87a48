Imports System.Data.SqlClient

''' <summary>
''' Holds one page image of a historical index listing. Validate copies the values without further
''' checks.
''' </summary>
Public Class HistoricalIndexImageValidator
    Private iHistoricalIndexListingID As Integer = 0
    Private sRelativePath As String = String.Empty
    Private sFileName As String = String.Empty
    Private iPageNumber As Integer = 0

    ''' <summary>
    ''' Only negative IDs throw, so zero passes.
    ''' </summary>
    Public Sub setIndexListingID(ByVal listingID As Integer)
        If listingID < 0 Then
            Throw New ArgumentOutOfRangeException("HistoricalIndexListingID", "Historical Index Listing ID must be greater than zero")
        Else
            iHistoricalIndexListingID = listingID
        End If
    End Sub

    Public Sub setRelativePath(ByVal path As String)
        ' Path and file name are each limited to 30 characters.
        If path.Length > 30 Then
            Throw New ArgumentOutOfRangeException("Relative Path", "Historical Index Image relative path must be 30 characters or fewer")
        Else
            sRelativePath = path
        End If
    End Sub

    Public Sub setFileName(ByVal fileName As String)
        If fileName.Length > 30 Then
            Throw New ArgumentOutOfRangeException("File Name", "Historical Index Image file name must be 30 characters or fewer")
        Else
            sFileName = fileName
        End If
    End Sub

    ''' <summary>
    ''' Only negative page numbers throw, so page 0 passes.
    ''' </summary>
    Public Sub setPageNumber(ByVal page As Integer)
        If page < 0 Then
            Throw New ArgumentOutOfRangeException("PageNumber", "Historical Index Image page number must be greater than zero")
        Else
            iPageNumber = page
        End If
    End Sub

    Public Function Validate() As ConversionStorage.Domain.HistoricalIndexImage
        Return New ConversionStorage.Domain.HistoricalIndexImage With {.HistoricalIndexListingID = iHistoricalIndexListingID, .RelativePath = sRelativePath, .FileName = sFileName, .PageNumber = iPageNumber}
    End Function
End Class
