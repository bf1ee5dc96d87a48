Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Data.SqlClient
''' <summary>
''' Collects one legacy customer. Text setters throw when a value is over its length, except an
''' over-long e-mail, which is moved into Notes.
''' </summary>
Public Class CustomersValidator
    Private sName As String = String.Empty
    Private sAddress1 As String = String.Empty
    Private sAddress2 As String = String.Empty
    Private sCity As String = String.Empty
    Private sState As String = String.Empty
    Private sZip As String = String.Empty
    Private sPhone As String = String.Empty
    Private sFax As String = String.Empty
    Private sEmail As String = String.Empty
    Private bCredit As Boolean = False
    Private bDebit As Boolean = False
    Private iLimit As Integer = 0
    Private bActive As Boolean = True
    Private iAccountType As Integer = 0
    Private bPrintReturnLabels As Boolean = False
    Private sExternalID As String = String.Empty
    Private sContact As String = String.Empty
    Private sNotes As String = String.Empty

    Public Enum Field
        Name
        Address1
        Address2
        City
        State
        Zip
        Phone
        Fax
        EMail
        Credit
        Debit
        Limit
        Active
        AccountType
        PrintReturnLabels
        ExternalID
        Contact
        Notes
    End Enum

    Public Sub setName(ByVal Name As String)
        If Name.Length > 50 Then
            Throw New ArgumentOutOfRangeException("Name", "Name must be 50 characters or fewer")
        Else
            sName = Name
        End If
    End Sub

    Public Sub setAddress1(ByVal Address1 As String)
        If Address1.Length > 50 Then
            Throw New ArgumentOutOfRangeException("Address1", "Address 1 must be 50 characters or fewer")
        Else
            sAddress1 = Address1
        End If
    End Sub

    Public Sub setAddress2(ByVal Address2 As String)
        If Address2.Length > 50 Then
            Throw New ArgumentOutOfRangeException("Address2", "Address 2 must be 50 characters or fewer")
        Else
            sAddress2 = Address2
        End If
    End Sub

    Public Sub setCity(ByVal City As String)
        If City.Length > 50 Then
            Throw New ArgumentOutOfRangeException("City", "City must be 50 characters or fewer")
        Else
            sCity = City
        End If
    End Sub

    ''' <summary>
    ''' Any length from 0 to 2 is accepted.
    ''' </summary>
    Public Sub setState(ByVal State As String)
        If State.Length > 2 Then
            Throw New ArgumentOutOfRangeException("State", "State must be 2 charaters")
        Else
            sState = State

        End If
    End Sub

    ''' <summary>
    ''' Only the length is checked, with no format rule. This differs from setReturnZip on
    ''' documents, which requires exactly 5 or 10 characters.
    ''' </summary>
    Public Sub setZip(ByVal Zip As String)
        If Zip.Length > 10 Then
            Throw New ArgumentOutOfRangeException("Zip", "Zip must be 10 characters or fewer")
        Else
            sZip = Zip
        End If
    End Sub

    Public Sub setPhone(ByVal Phone As String)
        If Phone.Length > 50 Then
            Throw New ArgumentOutOfRangeException("Phone", "Phone must be 50 characters or fewer")
        Else
            sPhone = Phone
        End If
    End Sub

    Public Sub setFax(ByVal Fax As String)
        If Fax.Length > 50 Then
            Throw New ArgumentOutOfRangeException("Fax", "Fax must me 50 characters or fewer")
        Else
            sFax = Fax
        End If
    End Sub

    ''' <summary>
    ''' An address over 100 characters is kept in Notes as "EMAIL: " plus the address, and sEmail
    ''' stays empty, so the text is not lost.
    ''' </summary>
    Public Sub setEMail(ByVal EMail As String)
        If EMail.Length > 100 Then
            setNotes("EMAIL: " + EMail)
        Else
            sEmail = EMail
        End If
    End Sub

    ''' <summary>
    ''' Only "1" and "Y" give True. The match is exact and case-sensitive, so "y", "Yes", " Y",
    ''' empty and Nothing all give False.
    ''' </summary>
    Public Sub setCredit(ByVal Credit As String)
        Dim myCredit As Boolean = False
        If Not String.IsNullOrEmpty(Credit) Then
            Select Case Credit
                Case "1"
                    myCredit = True
                Case "0"
                    myCredit = False
                Case "Y"
                    myCredit = True
                Case "N"
                    myCredit = False
                Case Else
                    myCredit = False
            End Select
        Else : myCredit = False
        End If
        bCredit = myCredit
    End Sub

    ''' <summary>
    ''' Same mapping as setCredit.
    ''' </summary>
    Public Sub setDebit(ByVal Debit As String)
        Dim myDebit As Boolean = False
        If Not String.IsNullOrEmpty(Debit) Then
            Select Case Debit
                Case "1"
                    myDebit = True
                Case "0"
                    myDebit = False
                Case "Y"
                    myDebit = True
                Case "N"
                    myDebit = False
                Case Else
                    myDebit = False
            End Select
        Else : myDebit = False
        End If
        bDebit = myDebit
    End Sub

    Public Sub setLimit(ByVal Limit As Integer)

    End Sub

    Public Sub setActive(ByVal Active As Boolean)

    End Sub

    Public Sub setAccountType(ByVal AccountType As Integer)

    End Sub

    Public Sub setPrintReturnLabels(ByVal PrintReturnLabels As Boolean)

    End Sub

    Public Sub setExternalID(ByVal ExternalID As String)
        If ExternalID.Length > 20 Then
            Throw New ArgumentOutOfRangeException("ExternalID", "External ID must be 20 characters or fewer")
        Else
            sExternalID = ExternalID
        End If
    End Sub

    Public Sub setContact(ByVal Contact As String)
        If Contact.Length > 50 Then
            Throw New ArgumentOutOfRangeException("Contact", "Contact must be 50 characters or fewer")
        Else
            sContact = Contact
        End If
    End Sub

    ''' <summary>
    ''' Appends in call order with a newline between entries. An over-long e-mail from setEMail
    ''' lands here too.
    ''' </summary>
    Public Sub setNotes(ByVal Notes As String)
        If Not String.IsNullOrEmpty(sNotes) Then
            sNotes += Environment.NewLine
            sNotes += Notes
        Else
            sNotes += Notes
        End If
    End Sub

    ''' <summary>
    ''' A name is the only required value. Without one this returns Nothing, so callers must check
    ''' before saving.
    ''' </summary>
    Public Function Validate(ByVal con As SqlConnection, ByVal l As List(Of ConversionStorage.Domain.ConversionLog)) As ConversionStorage.Domain.Customer
        If Not String.IsNullOrEmpty(sName) Then


            Return New ConversionStorage.Domain.Customer With {.CustName = sName, .CustAddress1 = sAddress1, .CustAddress2 = sAddress2, .CustCity = sCity, .CustState = sState, .CustZip = sZip, .CustPhone = sPhone, .CustFax = sFax, .CustEmail = sEmail, .CustCredit = bCredit, .CustDebit = bDebit, .CustPrintReturnLabels = bPrintReturnLabels, .ExternalID = sExternalID, .Contact = sContact, .Notes = sNotes}

        Else
            Return Nothing
        End If



    End Function

End Class
