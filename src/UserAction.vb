Imports System.Web
Imports System.Web.HttpContext
Imports System.Security.Principal


''' <summary>
''' Values are implicit, 0 to 4, in the order of ACTFMFunctions.UserAction, which CanUserDoThis takes.
''' </summary>
Public Enum UserAction
    DeleteRecords
    
    ExportToExcel
    
    RemoteAdmin
    
    HandheldSync
    AccountingLink
End Enum
