''' <summary>
''' Builds the legals of one document. Text setters throw when a value is over its length. Validate
''' can be called once a piece, since only the values set again change between calls.
''' </summary>
Public Class LegalsValidator
    Private iDocID As Integer = 0
    Private iSubdivisionID As Integer = 0
    Private sBlock As String = String.Empty
    Private sLot As String = String.Empty
    Private sTwp As String = String.Empty
    Private sRge As String = String.Empty
    Private sSec As String = String.Empty
    Private sLegal As String = String.Empty
    Private sNotes As String = String.Empty
    Private sCustom1 As String = String.Empty
    Private sCustom2 As String = String.Empty
    Private sCustom3 As String = String.Empty
    Private iPage As Integer = 0
    Private sSurveyName As String = String.Empty

    ''' <summary>
    ''' An ID of 0 means the document was not found in the destination; that is logged, and Validate
    ''' then gives Nothing.
    ''' </summary>
    Public Sub setDocID(ByVal DocID As Integer, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        If DocID <= 0 Then
            l.Add(New ConversionStorage.Domain.ConversionLog With {.DocNumber = d, .DocID = 0, .OriginalValue = d, .NewValue = String.Empty, .Exception = String.Empty, .InnerException = String.Empty, .Comment = "Document not found for legal", .ConversionSection = GlobalMethods.ConversionSections.Documents.ToString, .Type = GlobalMethods.EventType.Invalid_Entry.ToString.Replace("_", " ")})
        End If
        iDocID = DocID
    End Sub

    Public Sub setSubdivisionID(ByVal SubdivisionID As Integer)
        iSubdivisionID = SubdivisionID
    End Sub

    Public Sub setBlock(ByVal Block As String)
        sBlock = Checked(Block, 50, "Block")
    End Sub

    Public Sub setLot(ByVal Lot As String)
        sLot = Checked(Lot, 50, "Lot")
    End Sub

    Public Sub setTwp(ByVal Twp As String)
        sTwp = Checked(Twp, 50, "Township")
    End Sub

    Public Sub setRge(ByVal Rge As String)
        sRge = Checked(Rge, 50, "Range")
    End Sub

    Public Sub setSec(ByVal Sec As String)
        sSec = Checked(Sec, 50, "Section")
    End Sub

    Public Sub setLegal(ByVal Legal As String)
        sLegal = Legal
    End Sub

    Public Sub setNotes(ByVal Notes As String)
        sNotes = Notes
    End Sub

    Public Sub setCustom1(ByVal Custom1 As String)
        sCustom1 = Checked(Custom1, 50, "Custom1")
    End Sub

    Public Sub setCustom2(ByVal Custom2 As String)
        sCustom2 = Checked(Custom2, 50, "Custom2")
    End Sub

    Public Sub setCustom3(ByVal Custom3 As String)
        sCustom3 = Checked(Custom3, 50, "Custom3")
    End Sub

    Public Sub setPage(ByVal Page As Integer)
        iPage = Page
    End Sub

    Public Sub setSurveyName(ByVal SurveyName As String)
        sSurveyName = Checked(SurveyName, 100, "SurveyName")
    End Sub

    Private Function Checked(ByVal value As String, ByVal maxLength As Integer, ByVal field As String) As String
        If value.Length > maxLength Then
            Throw New ArgumentOutOfRangeException(field, field & " must be " & maxLength & " characters or fewer")
        End If
        Return value
    End Function

    ''' <summary>
    ''' Nothing without a document, and for a piece that carries nothing: no subdivision, page or
    ''' text of any kind.
    ''' </summary>
    Public Function Validate() As ConversionStorage.Domain.Legal
        If iDocID <= 0 Then Return Nothing
        If iSubdivisionID = 0 AndAlso iPage = 0 AndAlso String.IsNullOrWhiteSpace(sBlock & sLot & sTwp & sRge & sSec & sLegal & sNotes & sCustom1 & sCustom2 & sCustom3 & sSurveyName) Then Return Nothing
        Return New ConversionStorage.Domain.Legal With {.DocID = iDocID, .SubdivisionID = iSubdivisionID, .Block = sBlock, .Lot = sLot, .Township = sTwp, .Range = sRge, .Section = sSec, .LegalDescription = sLegal, .Notes = sNotes, .Custom1 = sCustom1, .Custom2 = sCustom2, .Custom3 = sCustom3, .Page = iPage, .SurveyName = sSurveyName}
    End Function
End Class
