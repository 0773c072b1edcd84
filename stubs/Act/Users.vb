' Stand-in for ACT!'s users, roles, features, calendar delegates, picklists and attachments (the ACT! SDK
' cannot be had here), all read from the data file except attachments, which copy the file given.
Option Strict Off
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq

Namespace Act.Framework.Users

    Public Class User
        Public ReadOnly Property ID As Guid = Guid.NewGuid()
        ''' <summary>The ID of the user's own contact.</summary>
        Public ReadOnly Property MyRecord As Guid
        Public ReadOnly Property DisplayName As String
        Public ReadOnly Property UserLogOn As String
        Public ReadOnly Property Role As Roles.Role
        Public ReadOnly Property SyncHandhelds As Boolean
        Public ReadOnly Property UseAccountingLink As Boolean

        Friend Sub New(logOn As String, displayName As String, role As Roles.Role, syncHandhelds As Boolean, useAccountingLink As Boolean, myRecord As Guid)
            UserLogOn = logOn
            Me.DisplayName = displayName
            Me.Role = role
            Me.SyncHandhelds = syncHandhelds
            Me.UseAccountingLink = useAccountingLink
            Me.MyRecord = myRecord
        End Sub
    End Class

    ''' <summary>ACTFM.Users.</summary>
    Public Class UserManager
        Private ReadOnly Store As ActStore

        Friend Sub New(store As ActStore)
            Me.Store = store
        End Sub

        Public ReadOnly Property Users As User()
            Get
                Return Store.Users.ToArray()
            End Get
        End Property

        ''' <summary>The user with this logon or display name (any case); Nothing when none.</summary>
        Public Function GetUser(name As String) As User
            Return Store.Users.FirstOrDefault(Function(u) String.Equals(u.UserLogOn, name, StringComparison.OrdinalIgnoreCase) OrElse
                                                  String.Equals(u.DisplayName, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

End Namespace

Namespace Act.Framework.Roles

    ''' <summary>A security role: the features its users may use (all of them for an "all" role).</summary>
    Public Class Role
        Friend ReadOnly Name As String
        Private ReadOnly AllFeatures As Boolean
        Private ReadOnly Features As HashSet(Of String)

        Friend Sub New(name As String, allFeatures As Boolean, features As IEnumerable(Of String))
            Me.Name = name
            Me.AllFeatures = allFeatures
            Me.Features = New HashSet(Of String)(features, StringComparer.OrdinalIgnoreCase)
        End Sub

        Public Function CanI(feature As String) As Boolean
            Return AllFeatures OrElse Features.Contains(feature)
        End Function
    End Class

End Namespace

Namespace Act.Framework.Features

    ''' <summary>The features a role can grant (ACTFM.Features).</summary>
    Public Class FeatureManager
        Public Const Contact_DeleteOthersContacts As String = "Contact_DeleteOthersContacts"
        Public Const DataExchange_ExportToExcel_ListViewsOnly As String = "DataExchange_ExportToExcel_ListViewsOnly"

        Friend Sub New()
        End Sub
    End Class

End Namespace

Namespace Act.Framework.CalendarDelegates

    ''' <summary>A user whose calendar can be scheduled on; Key is the user's ID.</summary>
    Public Class CalendarDelegateGrantor
        Public ReadOnly Property Key As Guid
        Friend ReadOnly User As Users.User

        Friend Sub New(user As Users.User)
            Me.User = user
            Key = user.ID
        End Sub
    End Class

    ''' <summary>ACTFM.CalendarDelegates. Every user grants their own calendar.</summary>
    Public Class CalendarDelegateManager
        Private ReadOnly Store As ActStore

        Friend Sub New(store As ActStore)
            Me.Store = store
        End Sub

        ''' <summary>The grantor for the user with this ID or My Record ID; Nothing when there is none.</summary>
        Public Function GetCalendarDelegateGrantorByAccessorId(accessorId As Guid) As CalendarDelegateGrantor
            Dim user = Store.Users.FirstOrDefault(Function(u) u.ID = accessorId OrElse u.MyRecord = accessorId)
            Return If(user Is Nothing, Nothing, New CalendarDelegateGrantor(user))
        End Function
    End Class

End Namespace

Namespace Act.Framework.PickLists

    Public Class PickList
        Friend ReadOnly Name As String
        Public ReadOnly Property Items As PickListItem()

        Friend Sub New(name As String, items As IEnumerable(Of String))
            Me.Name = name
            Me.Items = items.Select(Function(i) New PickListItem(i)).ToArray()
        End Sub
    End Class

    Public Class PickListItem
        Friend ReadOnly Text As String

        Friend Sub New(text As String)
            Me.Text = text
        End Sub

        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    ''' <summary>ACTFM.PickLists.</summary>
    Public Class PickListManager
        Friend ReadOnly Lists As New List(Of PickList)

        Friend Sub New()
        End Sub

        ''' <summary>The picklist of this name (any case); Nothing when none.</summary>
        Public Function GetPickList(name As String) As PickList
            Return Lists.FirstOrDefault(Function(l) String.Equals(l.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

End Namespace

Namespace Act.Framework.SupplementalFiles

    ''' <summary>The kind of record a file is attached to.</summary>
    Public Enum AttachmentMate
        Note = 0
        Activity = 1
        History = 2
    End Enum

    ''' <summary>A file attached to a record: FilePath is the database's copy, SourcePath the file given.</summary>
    Public Class Attachment
        Friend ReadOnly Mate As AttachmentMate
        Friend ReadOnly SourcePath As String
        Friend ReadOnly FilePath As String
        Friend ReadOnly DisplayName As String

        Friend Sub New(mate As AttachmentMate, sourcePath As String, filePath As String, displayName As String)
            Me.Mate = mate
            Me.SourcePath = sourcePath
            Me.FilePath = filePath
            Me.DisplayName = displayName
        End Sub
    End Class

    ''' <summary>ACTFM.SupplementalFileManager: copies attached files into the database's attachments folder.</summary>
    Public Class SupplementalFileManager
        Private ReadOnly Framework As ActFramework

        Friend Sub New(framework As ActFramework)
            Me.Framework = framework
        End Sub

        ''' <summary>The database's attachments folder (in the system temp folder).</summary>
        Friend ReadOnly Property Folder As String
            Get
                Return Path.Combine(Path.GetTempPath(), If(Framework.CurrentDatabase, "ACT") & " Attachments")
            End Get
        End Property

        ''' <summary>Copies the file into the attachments folder; throws when the file does not exist.</summary>
        Public Function CreateAttachment(mate As AttachmentMate, fileName As String, displayName As String, x As Boolean) As Attachment
            If Not File.Exists(fileName) Then Throw New FileNotFoundException("The file to attach does not exist: " & fileName, fileName)
            Directory.CreateDirectory(Folder)
            Dim copy = Path.Combine(Folder, Path.GetFileName(fileName))
            File.Copy(fileName, copy, True)
            Return New Attachment(mate, fileName, copy, displayName)
        End Function
    End Class

End Namespace
