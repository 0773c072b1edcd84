''' <summary>
''' Custom fields of incoming record data: Fields and Values are parallel lists, so Values(i) is the
''' value of the field named Fields(i).
''' </summary>
Public MustInherit Class ACTRecordData
    Public Fields As New List(Of String)
    Public Values As New List(Of String)

    ''' <summary>The number of custom fields.</summary>
    Public ReadOnly Property FieldCount As Integer
        Get
            Return Fields.Count
        End Get
    End Property
End Class

''' <summary>
''' Incoming data for one contact (ACTCreateContact, ACTUpdateContact).
''' </summary>
Public Class ACTContact
    Inherits ACTRecordData
    Public FullName, FirstName, LastName, Company As String
    Public Address1, Address2, Address3, City, State, Zip As String
    Public IDStatus, Phone, Mobile, Email As String
    ''' <summary>When the data was last edited, as date text; blank when unknown.</summary>
    Public EditDate As String
End Class

''' <summary>
''' Incoming data for one company (ACTCreateCompany, ACTUpdateCompany).
''' </summary>
Public Class ACTCompany
    Inherits ACTRecordData
    Public Name As String
    Public Address1, Address2, Address3, City, State, Zip, Country As String
    Public Phone, Fax, Website As String
    ''' <summary>When the data was last edited, as date text; blank when unknown.</summary>
    Public EditDate As String
End Class

''' <summary>
''' Incoming data for one group (ACTCreateGroup).
''' </summary>
Public Class ACTGroup
    Inherits ACTRecordData
    Public Name As String
End Class
