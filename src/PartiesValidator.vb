''' <summary>
''' Builds one grantor or grantee of a document. A name over 200 characters is truncated and logged.
''' </summary>
Public Class PartiesValidator
    Private iDocID As Integer = 0
    Private iPartyType As Integer = 0
    Private sPartyName As String = String.Empty
    Private iSortOrder As Integer = 0

    Public Enum PartyType
        Grantor = 1
        Grantee = 2
    End Enum

    ''' <summary>
    ''' Takes the destination document's ID.
    ''' </summary>
    Public Sub setDocID(ByVal DocID As Integer)
        iDocID = DocID
    End Sub

    Public Sub setPartyType(ByVal Type As PartyType)
        iPartyType = Type
    End Sub

    ''' <summary>
    ''' The name is trimmed first; d is the document number the log names.
    ''' </summary>
    Public Sub setPartyName(ByVal Name As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        sPartyName = GlobalMethods.ProcessTextString(Trim(Name), 200, d, "Party Name", l)
    End Sub

    Public Sub setSortOrder(ByVal SortOrder As Integer)
        iSortOrder = SortOrder
    End Sub

    ''' <summary>
    ''' Nothing for a blank name.
    ''' </summary>
    Public Function Validate() As ConversionStorage.Domain.Party
        If String.IsNullOrEmpty(sPartyName) Then Return Nothing
        Return New ConversionStorage.Domain.Party With {.DocumentID = iDocID, .PartyName = sPartyName, .PartyType = iPartyType, .SortOrder = iSortOrder}
    End Function
End Class
