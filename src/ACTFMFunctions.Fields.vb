Partial Public Module ACTFMFunctions

    ''' <summary>
    ''' The framework whose fields AllCachedFields holds.
    ''' </summary>
    Private CachedFieldsFramework As Object

    ''' <summary>
    ''' True when the record kind of ACTField has a field of that name (see GetField).
    ''' </summary>
    Public Function CheckField(ByVal ACTField As ACTField) As Boolean
        Return FindField(ACTField) IsNot Nothing
    End Function

    ''' <summary>
    ''' Fills in ACTField from the field of its record kind that its DisplayName names: the field's
    ''' own display name, its descriptor, column, table and length. A field that is not found leaves
    ''' ACTField as it was.
    ''' </summary>
    Public Function GetField(ByVal ACTField As ACTField) As ACTField
        Dim Found As ACTField = FindField(ACTField)
        If Found IsNot Nothing Then
            ACTField.DisplayName = Found.DisplayName
            ACTField.Field = Found.Field
            ACTField.ColumnName = Found.ColumnName
            ACTField.TableName = Found.TableName
            ACTField.Length = Found.Length
        End If
        Return ACTField
    End Function

    ''' <summary>
    ''' The cached field for ACTField's name and record kind; on a miss the kind's descriptors are
    ''' searched and the field found is cached. Nothing when there is no such field.
    ''' </summary>
    Private Function FindField(ByVal ACTField As ACTField) As ACTField
        If JustText(ACTField.DisplayName) = "" Then Return Nothing
        ' The cache belongs to one framework, so a new ACTFM (the host's, given on load) empties it.
        If CachedFieldsFramework IsNot ACTFM Then
            AllCachedFields.Clear()
            CachedFieldsFramework = ACTFM
        End If
        Dim Kind As String = UCase(ACTField.RequestedObjectType)
        Dim Cached As ACTField
        For Each Cached In AllCachedFields
            If UCase(Cached.RequestedObjectType) = Kind And UCase(Cached.DisplayName) = UCase(ACTField.DisplayName) Then Return Cached
        Next

        Dim Descriptor As Object = FindFieldDescriptor(GetFieldDescriptorsFor(Kind), ACTField.DisplayName)
        ' As in ACTGetDBFieldObject, contact fields missing from the contact descriptors are
        ' looked for among the secondary contact ones.
        If Descriptor Is Nothing And Kind = "CONTACT" Then
            Descriptor = FindFieldDescriptor(ACTFM.Contacts.GetSecondaryContactFieldDescriptors, ACTField.DisplayName)
        End If
        If Descriptor Is Nothing Then Return Nothing

        ' Other names of a cached field ("Address1" for "Address 1") give its cache entry.
        For Each Cached In AllCachedFields
            If UCase(Cached.RequestedObjectType) = Kind And Cached.Field Is Descriptor Then Return Cached
        Next
        Cached = New ACTField(If(CType(Descriptor.DisplayName, String), ACTField.DisplayName), ACTField.RequestedObjectType)
        Cached.Field = Descriptor
        Cached.ColumnName = CType(Descriptor.ColumnName, String)
        Cached.TableName = CType(Descriptor.TableName, String)
        Dim SchemaKind As EntityType
        If [Enum].TryParse(Kind, True, SchemaKind) Then
            ' ACTGetFieldLength gives 0 when the schema does not list the field; should it throw, the
            ' length stays 0 too.
            Try
                Cached.Length = ACTGetFieldLength(Cached.DisplayName, SchemaKind)
            Catch ex As Exception
            End Try
        End If
        AllCachedFields.Add(Cached)
        Return Cached
    End Function

    ''' <summary>
    ''' The first descriptor whose display name equals FieldName, else whose column name does, else
    ''' whose display or column name does after JustText; all ignoring case. Nothing when none does.
    ''' </summary>
    Private Function FindFieldDescriptor(ByVal Descriptors As Object(), ByVal FieldName As String) As Object
        Dim Descriptor As Object
        If Descriptors Is Nothing Then Return Nothing
        For Each Descriptor In Descriptors
            If UCase(CType(Descriptor.DisplayName, String)) = UCase(FieldName) Then Return Descriptor
        Next
        For Each Descriptor In Descriptors
            If UCase(CType(Descriptor.ColumnName, String)) = UCase(FieldName) Then Return Descriptor
        Next
        For Each Descriptor In Descriptors
            If JustText(CType(Descriptor.DisplayName, String)).ToUpper = JustText(FieldName).ToUpper Or _
                JustText(CType(Descriptor.ColumnName, String)).ToUpper = JustText(FieldName).ToUpper Then Return Descriptor
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The field descriptors of a record kind given by name (Contact, SecondaryContact, Company,
    ''' Group, Note, History, Activity, Opportunity, Product; any case), Nothing for another name.
    ''' </summary>
    Private Function GetFieldDescriptorsFor(ByVal ObjectType As String) As Object()
        Select Case UCase(ObjectType)
            Case "CONTACT" : Return ACTFM.Contacts.GetContactFieldDescriptors
            Case "SECONDARYCONTACT" : Return ACTFM.Contacts.GetSecondaryContactFieldDescriptors
            Case "COMPANY" : Return ACTFM.Companies.GetCompanyFieldDescriptors
            Case "GROUP" : Return ACTFM.Groups.GetGroupFieldDescriptors
            Case "NOTE" : Return ACTFM.Notes.GetFieldDescriptors
            Case "HISTORY" : Return ACTFM.Histories.GetFieldDescriptors
            Case "ACTIVITY" : Return ACTFM.Activities.GetFieldDescriptors
            Case "OPPORTUNITY" : Return ACTFM.Opportunities.GetFieldDescriptors
            Case "PRODUCT" : Return ACTFM.Products.GetFieldDescriptors
            Case Else : Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' ACT!'s RecordType for a record kind.
    ''' </summary>
    Public Function GetACTEntityType(ByVal TheEntityType As EntityType) As Act.Framework.RecordType
        Select Case TheEntityType
            Case EntityType.Company : Return Act.Framework.RecordType.Company
            Case EntityType.Group : Return Act.Framework.RecordType.Group
            Case EntityType.Opportunity : Return Act.Framework.RecordType.Opportunity
            Case Else : Return Act.Framework.RecordType.Contact
        End Select
    End Function

    ''' <summary>
    ''' Makes the field with the given display name of a record kind read-only or writable. A name
    ''' the kind does not have changes nothing.
    ''' </summary>
    Public Sub SetIsReadOnly(ByVal FieldDisplayName As String, ByVal TheEntityType As EntityType, ByVal IsReadOnly As Boolean)
        Dim ACTField As New ACTField(FieldDisplayName, TheEntityType.ToString)
        If CheckField(ACTField) Then GetField(ACTField).Field.IsReadOnly = IsReadOnly
    End Sub

    ''' <summary>
    ''' The field descriptors of a record kind whose type is e-mail (those with a display name).
    ''' </summary>
    Public Function ACTGetEmailFieldsForEntity(ByVal TheEntityType As EntityType) As ArrayList
        Dim EmailFields As New ArrayList
        For Each Descriptor As Object In GetFieldDescriptorsFor(TheEntityType.ToString)
            If Descriptor.DisplayName IsNot Nothing AndAlso Descriptor.ACTFieldType = Act.Framework.Database.FieldDataType.Email Then
                EmailFields.Add(Descriptor)
            End If
        Next
        Return EmailFields
    End Function

End Module
