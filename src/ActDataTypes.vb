Option Strict Off
Option Explicit On

Public Enum ACTConnectionType
    Network
    Internet
End Enum


''' <summary>
''' Company, Contact and Group take 0, 1 and 2 implicitly. The others are fixed, so GroupContact
''' is 11 despite its position.
''' </summary>
Public Enum ACTRecordType

    'ACT_Company
    Company
    'ACT_Contact
    Contact

    'ACT_Group
    Group

    ''' <summary>
    ''' Moving or adding an implicit member above here would change Company, Contact or Group.
    ''' </summary>
    GroupContact = 11

    'ACT_Note
    Note = 3
    'ACT_History
    History = 4
    'ACT_Activity
    Activity = 5
    'ACT_Opportunity
    Opportunity = 6
    'ACT_Product
    Product = 7
    'ACT_Contact_SEC
    SecondaryContact = 8
    'ACT_User
    User = 9
    'ACT_Picklist
    Picklist = 10
End Enum

Friend Enum RegBaseKeys 'Enumerates the Windows Registry primary access keys.
    HKCU
    HKLM
    HKCR
End Enum

Public Enum ReturnDataType
    DisplayName
    FieldName
    TableName
    FieldObject
End Enum

':stores a control & its parent
<Serializable()> _
Public Structure ACTControl
    Public Control As Windows.Forms.Control
    Public Parent As Windows.Forms.Control
End Structure
