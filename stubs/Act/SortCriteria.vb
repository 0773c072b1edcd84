' Stand-in for ACT!'s sort criteria (the ACT! SDK cannot be had here): one field and a direction,
' used to order the records that a lookup or a list returns.
Option Strict Off
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Linq
Imports Act.Framework.MutableEntities

Namespace Act.[Shared].Collections

    ''' <summary>Orders records by the value of one field.</summary>
    Public Class SortCriteria
        ''' <summary>The field descriptor to sort by (Nothing when the caller found no field: then it does not sort).</summary>
        Friend ReadOnly Field As EntityFieldDescriptor
        Friend ReadOnly Direction As ListSortDirection

        Public Sub New(field As Object, direction As ListSortDirection)
            Me.Field = TryCast(field, EntityFieldDescriptor)
            Me.Direction = direction
        End Sub

        ''' <summary>The records ordered by the criteria in turn (the first is the primary key); a stable sort.</summary>
        Friend Shared Function Order(Of T)(items As IEnumerable(Of T), sort As IEnumerable(Of SortCriteria)) As List(Of T)
            Dim ordered As IOrderedEnumerable(Of T) = Nothing
            If sort IsNot Nothing Then
                For Each s In sort
                    If s Is Nothing OrElse s.Field Is Nothing Then Continue For
                    Dim f = s.Field
                    Dim key As Func(Of T, Object) = Function(r) f.GetValue(r)
                    Dim desc = s.Direction = ListSortDirection.Descending
                    If ordered Is Nothing Then
                        ordered = If(desc, items.OrderByDescending(key, ValueComparer.Instance), items.OrderBy(key, ValueComparer.Instance))
                    Else
                        ordered = If(desc, ordered.ThenByDescending(key, ValueComparer.Instance), ordered.ThenBy(key, ValueComparer.Instance))
                    End If
                Next
            End If
            Return If(ordered, items).ToList()
        End Function
    End Class

    ''' <summary>Compares field values: empty first, then dates, numbers, or text ignoring case.</summary>
    Friend Class ValueComparer
        Implements IComparer(Of Object)
        Public Shared ReadOnly Instance As New ValueComparer()

        Public Function Compare(x As Object, y As Object) As Integer Implements IComparer(Of Object).Compare
            Dim ex = x Is Nothing OrElse IsDBNull(x), ey = y Is Nothing OrElse IsDBNull(y)
            If ex OrElse ey Then Return If(ex, 0, 1) - If(ey, 0, 1)
            If TypeOf x Is Date AndAlso TypeOf y Is Date Then Return CDate(x).CompareTo(CDate(y))
            If IsNumber(x) AndAlso IsNumber(y) Then Return CDec(x).CompareTo(CDec(y))
            Return String.Compare(x.ToString(), y.ToString(), StringComparison.CurrentCultureIgnoreCase)
        End Function

        Friend Shared Function IsNumber(v As Object) As Boolean
            Return TypeOf v Is Byte OrElse TypeOf v Is Short OrElse TypeOf v Is Integer OrElse TypeOf v Is Long _
                OrElse TypeOf v Is Decimal OrElse TypeOf v Is Double OrElse TypeOf v Is Single
        End Function
    End Class

End Namespace
