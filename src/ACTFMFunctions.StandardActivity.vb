Partial Public Module ACTFMFunctions

  ' Procedure for creating new activity.
  Public Function ACTCreateActivity(ByVal Contact As Act.Framework.Contacts.Contact, ByVal StartDateTime As Date, ByVal EndDateTime As Date, _
                                    ByVal ActivityType As Act.Framework.Activities.StandardActivityType, ByVal Regarding As String, _
                                    Optional ByVal IsTimeless As Boolean = False, Optional ByVal IsAlarmed As Boolean = False, Optional ByVal AlarmLeadMinutes As Integer = 0, _
                                    Optional ByVal Details As String = "", Optional ByVal RecordManager As String = "") As Boolean

    ' Any error in a later step skips the rest, including Update, and returns False.
    On Error GoTo ErrHandler

    Dim Activity As Act.Framework.Activities.ActivityTemplate
    Dim ActType As Act.Framework.Activities.ActivityType

    ' Create new activity.
    Activity = ACTFM.Activities.CreateActivity
    ' Stays Nothing when ActivityType is none of the three cases below, so Type is then assigned
    ' Nothing.
    ActType = Nothing


    ' Set contact and regarding of activity.
    Activity.ActivityContacts.Add(Contact)
    Activity.Regarding = GStr(Regarding)

    ' Set the start date/time of the activity.
    Activity.StartTime = StartDateTime
    Activity.EndTime = EndDateTime

    ' Figure out the activity type.
    Select Case ActivityType
      Case Act.Framework.Activities.StandardActivityType.Call : ActType = ACTFM.Activities.GetActivityType("Call")
      Case Act.Framework.Activities.StandardActivityType.Meeting : ActType = ACTFM.Activities.GetActivityType("Meeting")
      Case Act.Framework.Activities.StandardActivityType.ToDo : ActType = ACTFM.Activities.GetActivityType("To-Do")
    End Select


    Activity.Type = ActType

    Activity.IsTimeless = IsTimeless

    ' Set alarm of activity.
    If IsAlarmed = True Then
      Activity.IsAlarmed = True
      ' AlarmLeadMinutes is used only when IsAlarmed is True and is ignored otherwise.
      Activity.LeadMinutes = AlarmLeadMinutes
    End If

    ' An empty name leaves the creator at its default; otherwise the named user becomes the record
    ' manager.
    If RecordManager <> "" Then
      Activity.SetCreateUserID(ACTFM.Users.GetUser(RecordManager).ID)
    End If

    ' Set the details of the activity.
    Activity.Details = Details

    ' Save the activity.
    Activity.Update()

    Return True

ErrHandler:

    Return False
  End Function

End Module
