' Stand-in for ACT!'s lookups (the ACT! SDK cannot be had here): criteria on lookup columns,
' evaluated for real over the records kept in the in-memory database.
Option Strict Off
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports Act.Framework.MutableEntities
Imports Act.[Shared].Collections

Namespace Act.Framework.Lookups

    ''' <summary>How a criterion joins the next one. The pairs of names are aliases.</summary>
    Public Enum LogicalOperator
        None = 0
        [Nothing] = 0
        [And] = 1
        AndOp = 1
        [Or] = 2
        OrOp = 2
    End Enum

    ''' <summary>Comparison of a criterion. Names that mean the same share a value.</summary>
    Public Enum OperatorEnum
        Contains = 0
        StartsWith = 1
        EndsWith = 2
        Equal = 3
        EqualTo = 3
        NotEqual = 4
        NotEqualTo = 4
        Greater = 5
        GreaterThan = 5
        GreaterOrEqual = 6
        GreaterThanOrEqualTo = 6
        Less = 7
        LessThan = 7
        LessOrEqual = 8
        LessThanOrEqualTo = 8
        Between = 9
        OnOrAfter = 10
        OnOrBefore = 11
        WithinLast = 12
        WithinNext = 13
        OlderThan = 14
        AfterNext = 15
        MonthEquals = 16
        DayEquals = 17
        YearEquals = 18
        IsNull = 19
        IsEmptyString = 20
        ContainsData = 100
        DoesNotContainData = 101
        NotContainsData = 101
    End Enum

    ''' <summary>Special criterion values: yes/no for yes/no fields, and the placeholder of the empty/data tests.</summary>
    Public Enum ValueEnum
        [True] = 1
        [False] = 2
        IsEmptyString = 3
        [Nothing] = 100
        ContainsData = 100
    End Enum

    ''' <summary>One condition of a lookup: (( column operator value )) joined to the next by LogicalOperator.</summary>
    Public Class Criteria
        Public Property LogicalOperator As LogicalOperator
        Public Property LeftParens As Byte
        Public Property RightParens As Byte
        Public Property Column As CriteriaColumn
        Public Property [Operator] As OperatorEnum
        Public Property Value As Object

        Public Sub New(Optional logicalOperator As Global.Act.Framework.Lookups.LogicalOperator = Global.Act.Framework.Lookups.LogicalOperator.None,
                       Optional leftParens As Byte = 0, Optional rightParens As Byte = 0,
                       Optional column As CriteriaColumn = Nothing,
                       Optional [operator] As OperatorEnum = OperatorEnum.Equal, Optional value As Object = Nothing)
            Me.LogicalOperator = logicalOperator
            Me.LeftParens = leftParens
            Me.RightParens = rightParens
            Me.Column = column
            Me.[Operator] = [operator]
            Me.Value = value
        End Sub
    End Class

    ''' <summary>The column part of a lookup column.</summary>
    Public Class LookupColumnInfo
        Public Property Name As String
        Public Property IsDisplayed As Boolean = True
        Public Property IsProtected As Boolean
    End Class

    ''' <summary>The table part of a lookup column.</summary>
    Public Class LookupTableInfo
        Public Property Name As String
    End Class

    ''' <summary>A field as lookups see it. "Secondary ..." columns test the contact's secondary contacts,
    ''' "Any ..." columns test several fields at once.</summary>
    Public Class CriteriaColumn
        Public Property DisplayName As String
        Public ReadOnly Property Column As New LookupColumnInfo()
        Public ReadOnly Property Table As New LookupTableInfo()
        ''' <summary>The fields whose values are tested.</summary>
        Friend Fields As EntityFieldDescriptor()
        ''' <summary>True when the fields are read on the secondary contacts of a contact.</summary>
        Friend Secondary As Boolean

        Friend Sub New(displayName As String, table As String, column As String, secondary As Boolean, ParamArray fields As EntityFieldDescriptor())
            Me.DisplayName = displayName
            Me.Table.Name = table
            Me.Column.Name = column
            Me.Secondary = secondary
            Me.Fields = fields
            If fields.Length = 1 Then Me.Column.IsProtected = fields(0).IsReadOnly : Me.Column.IsDisplayed = fields(0).IsBrowsable
        End Sub
    End Class

    ''' <summary>A contact query; run it with GetContacts.</summary>
    Public Class ContactLookup
        Friend ReadOnly Query As CriteriaQuery
        Friend Sub New(query As CriteriaQuery)
            Me.Query = query
        End Sub
        Public Function GetContacts() As Contacts.ContactList
            Return GetContacts(Nothing)
        End Function
        Public Function GetContacts(sort As SortCriteria()) As Contacts.ContactList
            Return New Contacts.ContactList(Query.Run(Of Contacts.Contact)(sort))
        End Function
    End Class

    ''' <summary>A company query.</summary>
    Public Class CompanyLookup
        Friend ReadOnly Query As CriteriaQuery
        Friend Sub New(query As CriteriaQuery)
            Me.Query = query
        End Sub
        Public Function GetCompanies(sort As SortCriteria()) As Companies.CompanyList
            Return New Companies.CompanyList(Query.Run(Of Companies.Company)(sort))
        End Function
    End Class

    ''' <summary>A group query.</summary>
    Public Class GroupLookup
        Friend ReadOnly Query As CriteriaQuery
        Friend Sub New(query As CriteriaQuery)
            Me.Query = query
        End Sub
        Public Function GetGroups(sort As SortCriteria()) As Groups.GroupList
            Return New Groups.GroupList(Query.Run(Of Groups.Group)(sort))
        End Function
    End Class

    ''' <summary>An opportunity query.</summary>
    Public Class OpportunityLookup
        Friend ReadOnly Query As CriteriaQuery
        Friend Sub New(query As CriteriaQuery)
            Me.Query = query
        End Sub
        Public Function GetOpportunities(sort As SortCriteria()) As Opportunities.OpportunityList
            Return New Opportunities.OpportunityList(Query.Run(Of Opportunities.Opportunity)(sort))
        End Function
    End Class

    ''' <summary>ACTFM.Lookups: the lookup columns of each record kind, and the lookups themselves.</summary>
    Public Class LookupManager
        Private ReadOnly Framework As ActFramework

        Friend Sub New(framework As ActFramework)
            Me.Framework = framework
        End Sub

        ''' <summary>One entity per record kind that has fields.</summary>
        Public Function GetEntities() As MetaData.Entity()
            Return Framework.Store.Fields.Keys.Select(Function(k) New MetaData.Entity(k)).ToArray()
        End Function

        ''' <summary>The lookup columns of an entity: its fields, and for contacts also the secondary-contact
        ''' columns ("Secondary " + field) and "Any E-mail"/"Any Phone" (every contact field of that type).</summary>
        Public Function GetColumnsByEntity(entity As MetaData.Entity) As CriteriaColumn()
            Dim store = Framework.Store
            Dim cols = store.FieldsOf(entity.Name).Where(Function(f) f.DisplayName IsNot Nothing).Select(AddressOf ColumnFor).ToList()
            If String.Equals(entity.Name, "Contact", StringComparison.OrdinalIgnoreCase) Then
                cols.AddRange(store.FieldsOf("SecondaryContact").Where(Function(f) f.DisplayName IsNot Nothing).Select(AddressOf ColumnFor))
                Dim table = store.FieldsOf("Contact").Select(Function(f) f.TableName).FirstOrDefault()
                For Each t In {Database.FieldDataType.Email, Database.FieldDataType.Phone}
                    Dim kindOf = t
                    Dim fields = store.FieldsOf("Contact").Where(Function(f) f.ACTFieldType = kindOf).ToArray()
                    Dim name = If(t = Database.FieldDataType.Email, "Any E-mail", "Any Phone")
                    If fields.Length > 0 Then cols.Add(New CriteriaColumn(name, table, name.Replace(" ", "").Replace("-", "").ToUpperInvariant(), False, fields))
                Next
            End If
            Return cols.ToArray()
        End Function

        ''' <summary>The lookup column of a field descriptor (Nothing for Nothing).</summary>
        Public Function GetCriteriaColumn(field As EntityFieldDescriptor) As CriteriaColumn
            If field Is Nothing Then Return Nothing
            Return ColumnFor(field)
        End Function

        ''' <summary>The lookup column with this table and column name (ignoring case), or Nothing.</summary>
        Public Function GetCriteriaColumn(table As String, column As String, useDisplayColumns As Boolean) As CriteriaColumn
            For Each e In GetEntities()
                For Each c In GetColumnsByEntity(e)
                    If String.Equals(c.Table.Name, table, StringComparison.OrdinalIgnoreCase) AndAlso
                        String.Equals(c.Column.Name, column, StringComparison.OrdinalIgnoreCase) Then Return c
                Next
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' includeUsers and includePrivate are ignored in this stub, so every saved contact that
        ''' meets the criteria is returned, unlike ACT!, where these flags decide whether user and
        ''' private contacts are included.
        ''' </summary>
        Public Function LookupContactsReplace(criteria As Criteria(), includeUsers As Boolean, includePrivate As Boolean) As ContactLookup
            Return New ContactLookup(New CriteriaQuery(Framework.Store, "Contact", criteria))
        End Function

        Public Function LookupCompaniesReplace(criteria As Criteria()) As CompanyLookup
            Return New CompanyLookup(New CriteriaQuery(Framework.Store, "Company", criteria))
        End Function

        Public Function LookupGroupsReplace(criteria As Criteria()) As GroupLookup
            Return New GroupLookup(New CriteriaQuery(Framework.Store, "Group", criteria))
        End Function

        ''' <summary>The single-criterion form.</summary>
        Public Function LookupGroupsReplace(value As Object, [operator] As OperatorEnum, column As CriteriaColumn) As GroupLookup
            Return LookupGroupsReplace({New Criteria(LogicalOperator.None, 0, 0, column, [operator], value)})
        End Function

        Public Function LookupOpportunitiesReplace(criteria As Criteria()) As OpportunityLookup
            Return New OpportunityLookup(New CriteriaQuery(Framework.Store, "Opportunity", criteria))
        End Function

        Private Shared Function ColumnFor(f As EntityFieldDescriptor) As CriteriaColumn
            If Not String.Equals(f.Kind, "SecondaryContact", StringComparison.OrdinalIgnoreCase) Then
                Return New CriteriaColumn(f.DisplayName, f.TableName, f.ColumnName, False, f)
            End If
            Dim name = If(f.DisplayName IsNot Nothing AndAlso f.DisplayName.IndexOf("Secondary", StringComparison.OrdinalIgnoreCase) >= 0, f.DisplayName, "Secondary " & f.DisplayName)
            Return New CriteriaColumn(name, f.TableName, f.ColumnName, True, f)
        End Function
    End Class

    ''' <summary>Criteria of one record kind, evaluated on each record: And binds before Or, parentheses group.</summary>
    Friend Class CriteriaQuery
        Private ReadOnly Store As ActStore
        Private ReadOnly Kind As String
        Private ReadOnly Tokens As New List(Of Object)
        Private Pos As Integer
        Private Record As MutableEntity

        Friend Sub New(store As ActStore, kind As String, criteria As Criteria())
            Me.Store = store
            Me.Kind = kind
            ' Slots left Nothing by a caller are skipped; unmatched parentheses are balanced.
            Dim list = If(criteria, New Criteria() {}).Where(Function(c) c IsNot Nothing).ToList()
            Dim depth = 0
            For i = 0 To list.Count - 1
                Dim c = list(i)
                If c.Column Is Nothing Then Throw New ArgumentException("Criteria(" & i & ") has no column.")
                For k = 1 To c.LeftParens : Tokens.Add("(") : depth += 1 : Next
                Tokens.Add(c)
                For k = 1 To Math.Min(CInt(c.RightParens), depth) : Tokens.Add(")") : depth -= 1 : Next
                If i < list.Count - 1 Then Tokens.Add(If(c.LogicalOperator = LogicalOperator.Or, "OR", "AND"))
            Next
            For k = 1 To depth : Tokens.Add(")") : Next
        End Sub

        ''' <summary>The saved records of the kind that match, ordered by the sort criteria. No criteria match nothing.</summary>
        Friend Function Run(Of T)(sort As SortCriteria()) As List(Of T)
            Dim hits = Store.RecordsOf(Kind).Where(AddressOf Matches).Cast(Of T)()
            Return SortCriteria.Order(hits, sort)
        End Function

        Friend Function Matches(record As MutableEntity) As Boolean
            If Tokens.Count = 0 Then Return False
            Me.Record = record
            Pos = 0
            Return ParseOr()
        End Function

        Private Function Peek() As Object
            Return If(Pos < Tokens.Count, Tokens(Pos), Nothing)
        End Function

        Private Function ParseOr() As Boolean
            Dim v = ParseAnd()
            While "OR".Equals(Peek())
                Pos += 1
                Dim r = ParseAnd()
                v = v OrElse r
            End While
            Return v
        End Function

        Private Function ParseAnd() As Boolean
            Dim v = ParseTerm()
            While "AND".Equals(Peek())
                Pos += 1
                Dim r = ParseTerm()
                v = v AndAlso r
            End While
            Return v
        End Function

        Private Function ParseTerm() As Boolean
            Dim t = Peek()
            Pos += 1
            If "(".Equals(t) Then
                Dim v = ParseOr()
                Pos += 1 ' the matching ")"
                Return v
            End If
            Return Test(CType(t, Criteria))
        End Function

        ''' <summary>One criterion on the current record. A column of several values (secondary contacts, "Any")
        ''' matches when any value does; for the negative tests every value must pass.</summary>
        Private Function Test(c As Criteria) As Boolean
            Dim records As IEnumerable(Of MutableEntity) = If(c.Column.Secondary, SecondaryContactsOf(Record), {Record})
            Dim values As New List(Of Object)
            Dim fields As New List(Of EntityFieldDescriptor)
            For Each r In records
                For Each f In c.Column.Fields
                    values.Add(f.GetValue(r)) : fields.Add(f)
                Next
            Next
            If values.Count = 0 Then values.Add(Nothing) : fields.Add(c.Column.Fields(0))
            Dim negative = c.Operator = OperatorEnum.NotEqual OrElse c.Operator = OperatorEnum.DoesNotContainData _
                OrElse c.Operator = OperatorEnum.IsNull OrElse c.Operator = OperatorEnum.IsEmptyString
            Dim hits = Enumerable.Range(0, values.Count).Count(Function(i) TestValue(values(i), fields(i), c.Operator, c.Value))
            Return If(negative, hits = values.Count, hits > 0)
        End Function

        ''' <summary>The secondary contacts of a contact.</summary>
        Private Function SecondaryContactsOf(contact As MutableEntity) As IEnumerable(Of MutableEntity)
            Return Store.RecordsOf("SecondaryContact").Where(Function(s) CType(s, Contacts.SecondaryContact).Contact Is contact)
        End Function

        Private Shared Function TestValue(v As Object, f As EntityFieldDescriptor, op As OperatorEnum, value As Object) As Boolean
            Dim empty = IsEmpty(v)
            Select Case op
                Case OperatorEnum.IsNull, OperatorEnum.IsEmptyString, OperatorEnum.DoesNotContainData : Return empty
                Case OperatorEnum.ContainsData : Return Not empty
            End Select
            If f.ACTFieldType = Database.FieldDataType.Boolean OrElse TypeOf v Is Boolean OrElse TypeOf value Is ValueEnum Then
                Dim same = ToBool(v) = ToBool(value)
                If op = OperatorEnum.Equal Then Return same
                If op = OperatorEnum.NotEqual Then Return Not same
            End If
            Dim s = Text(v), t = Text(value)
            Select Case op
                Case OperatorEnum.Contains : Return s.IndexOf(t, StringComparison.CurrentCultureIgnoreCase) >= 0
                Case OperatorEnum.StartsWith : Return s.StartsWith(t, StringComparison.CurrentCultureIgnoreCase)
                Case OperatorEnum.EndsWith : Return s.EndsWith(t, StringComparison.CurrentCultureIgnoreCase)
            End Select
            If empty Then Return op = OperatorEnum.NotEqual
            Select Case op
                Case OperatorEnum.Equal : Return Compare(v, f, value) = 0
                Case OperatorEnum.NotEqual : Return Compare(v, f, value) <> 0
                Case OperatorEnum.Greater : Return Compare(v, f, value) > 0
                Case OperatorEnum.GreaterOrEqual : Return Compare(v, f, value) >= 0
                Case OperatorEnum.Less : Return Compare(v, f, value) < 0
                Case OperatorEnum.LessOrEqual : Return Compare(v, f, value) <= 0
                Case OperatorEnum.Between
                    Dim range = BetweenParts(value)
                    Return range.Length = 2 AndAlso Compare(v, f, range(0)) >= 0 AndAlso Compare(v, f, range(1)) <= 0
            End Select
            Dim d = ToDate(v)
            If Not d.HasValue Then Return False
            Dim day = d.Value.Date, today = Date.Today
            Select Case op
                Case OperatorEnum.OnOrAfter, OperatorEnum.OnOrBefore
                    Dim other = ToDate(value)
                    If Not other.HasValue Then Return False
                    Return If(op = OperatorEnum.OnOrAfter, day >= other.Value.Date, day <= other.Value.Date)
                Case OperatorEnum.WithinLast : Return day >= today.AddDays(-Val(t)) AndAlso day <= today
                Case OperatorEnum.WithinNext : Return day >= today AndAlso day <= today.AddDays(Val(t))
                Case OperatorEnum.OlderThan : Return day < today.AddDays(-Val(t))
                Case OperatorEnum.AfterNext : Return day > today.AddDays(Val(t))
                Case OperatorEnum.MonthEquals : Return day.Month = MonthOf(t)
                Case OperatorEnum.DayEquals : Return day.Day = CInt(Val(t))
                Case OperatorEnum.YearEquals : Return day.Year = CInt(Val(t))
            End Select
            Throw New ArgumentException("Unknown operator " & CInt(op) & ".")
        End Function

        ''' <summary>Compares a field value with a criterion value as dates (by day when the value has no time),
        ''' numbers or text ignoring case.</summary>
        Private Shared Function Compare(v As Object, f As EntityFieldDescriptor, value As Object) As Integer
            Dim type = CInt(f.ACTFieldType)
            If TypeOf v Is Date OrElse (type >= 10 AndAlso type <= 13) Then
                Dim a = ToDate(v), b = ToDate(value)
                If a.HasValue AndAlso b.HasValue Then
                    If b.Value.TimeOfDay = TimeSpan.Zero Then Return a.Value.Date.CompareTo(b.Value)
                    Return a.Value.CompareTo(b.Value)
                End If
            End If
            If (ValueComparer.IsNumber(v) OrElse (type >= 7 AndAlso type <= 9)) AndAlso IsNumeric(v) AndAlso IsNumeric(value) Then
                Return CDec(v).CompareTo(CDec(value))
            End If
            Return String.Compare(Text(v).Trim(), Text(value).Trim(), StringComparison.CurrentCultureIgnoreCase)
        End Function

        Private Shared Function IsEmpty(v As Object) As Boolean
            Return v Is Nothing OrElse IsDBNull(v) OrElse (TypeOf v Is String AndAlso CStr(v).Trim() = "")
        End Function

        Private Shared Function Text(v As Object) As String
            If v Is Nothing OrElse IsDBNull(v) Then Return ""
            Return v.ToString()
        End Function

        Private Shared Function ToBool(v As Object) As Boolean
            If v Is Nothing OrElse IsDBNull(v) Then Return False
            If TypeOf v Is ValueEnum Then Return CType(v, ValueEnum) = ValueEnum.True
            If TypeOf v Is Boolean Then Return CBool(v)
            If IsNumeric(v) Then Return CDec(v) <> 0
            Return {"TRUE", "YES", "Y", "ON"}.Contains(v.ToString().Trim().ToUpperInvariant())
        End Function

        Private Shared Function ToDate(v As Object) As Date?
            If TypeOf v Is Date Then Return CDate(v)
            If TypeOf v Is String AndAlso IsDate(v) Then Return CDate(v)
            Return Nothing
        End Function

        ''' <summary>The two ends of a Between value: a two-element array, or text "a and b", "a|b", "a;b" or "a,b".</summary>
        Private Shared Function BetweenParts(value As Object) As Object()
            If TypeOf value Is Array AndAlso Not TypeOf value Is String Then Return DirectCast(value, Array).Cast(Of Object)().ToArray()
            For Each sep In {" and ", "|", ";", ","}
                Dim parts = Text(value).Split({sep}, StringSplitOptions.None)
                If parts.Length = 2 Then Return parts.Select(Function(p) CObj(p.Trim())).ToArray()
            Next
            Return {}
        End Function

        Private Shared Function MonthOf(t As String) As Integer
            If IsNumeric(t) Then Return CInt(t)
            Dim names = CultureInfo.CurrentCulture.DateTimeFormat
            For m = 1 To 12
                If String.Equals(names.GetMonthName(m), t.Trim(), StringComparison.CurrentCultureIgnoreCase) OrElse
                    String.Equals(names.GetAbbreviatedMonthName(m), t.Trim(), StringComparison.CurrentCultureIgnoreCase) Then Return m
            Next
            Return 0
        End Function
    End Class

End Namespace
