Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Data.SqlClient


''' <summary>
''' Fields have no initial values. An unset file name or path reaches the Image as Nothing, and an
''' unset ID as 0.
''' </summary>
Public Class ImagesValidator
    Private iDocID As Integer
    Private sFileName As String
    Private iID As Integer
    Private iPageNumber As Integer
    Private sRelativePath As String

    ''' <summary>
    ''' Zero throws here, unlike HistoricalIndexImageValidator, where an ID of 0 passes.
    ''' </summary>
    Public Sub setDocID(ByVal DocID As Integer)
        If DocID > 0 Then
            iDocID = DocID
        Else
            Throw New ArgumentOutOfRangeException("Images", "DocID must be greater than zero")
        End If
    End Sub
    Public Sub setFileName(ByVal FileName As String)
        If FileName.Length > 30 Then
            Throw New ArgumentOutOfRangeException("FileName", "FileName must be 30 characters or fewer")
        Else
            sFileName = FileName
        End If
    End Sub
    ''' <summary>
    ''' Stored as given, with no range check.
    ''' </summary>
    Public Sub setID(ByVal ID As Integer)
        iID = ID
    End Sub
    ''' <summary>
    ''' Page numbers start at 1, and zero or negative values throw.
    ''' </summary>
    Public Sub setPageNumber(ByVal PageNumber As Integer)
        If PageNumber > 0 Then
            iPageNumber = PageNumber
        Else
            Throw New ArgumentOutOfRangeException("PageNumber", "PageNumber must be greater than zero")
        End If
    End Sub
    Public Sub setRelativePath(ByVal RelativePath As String)
        If RelativePath.Length > 30 Then
            Throw New ArgumentOutOfRangeException("RelativePath", "RelativePath must be 30 characters or fewer")
        Else
            sRelativePath = RelativePath
        End If
    End Sub
    Public Function Validate() As ConversionStorage.Domain.Image
        Return New ConversionStorage.Domain.Image With {.ID = iID, .DocID = iDocID, .FileName = sFileName, .PageNumber = iPageNumber, .RelativePath = sRelativePath}

    End Function

End Class
