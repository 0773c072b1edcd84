''' <summary>
''' One ACT! field of one record kind. The constructors only note the requested name and kind;
''' GetField fills in the rest.
''' </summary>
Public Class ACTField
    ''' <summary>The field's name: as requested, and the field's own display name after GetField.</summary>
    Public DisplayName As String
    ''' <summary>The record kind asked for, e.g. "Contact", "Company" or "SECONDARYCONTACT".</summary>
    Public RequestedObjectType As String
    ''' <summary>The ACT! field descriptor.</summary>
    Public Field As Object
    Public ColumnName As String
    Public TableName As String
    ''' <summary>The most characters the field holds, 0 when the schema gives no size.</summary>
    Public Length As Integer

    Public Sub New(ByVal FieldName As String, ByVal ObjectType As String)
        DisplayName = FieldName
        RequestedObjectType = ObjectType
    End Sub

    ''' <summary>
    ''' The record kind is the record's type name, e.g. "Contact" for a contact. A String passed
    ''' here is taken as the kind itself.
    ''' </summary>
    Public Sub New(ByVal FieldName As String, ByVal Record As Object)
        DisplayName = FieldName
        If TypeOf Record Is String Then
            RequestedObjectType = Record
        Else
            RequestedObjectType = Record.GetType.Name
        End If
    End Sub
End Class
