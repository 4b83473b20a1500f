' Declares plain enumerations for connection kind, search mode, scope, user actions, entity kinds
' and record actions, with no behaviour of their own.
Namespace PRIRALIN
#Region " Enums "
#Region "Miscellaneous"
    Public Enum ACTConnectionType
        NetWork
        Internet
    End Enum

    Public Enum SAKSearchType
        Basic
        Advanced
    End Enum

    Public Enum Scope
        Current
        CurrentLookup
        All
    End Enum

    ''' <summary>
    ''' Members carry implicit values 0 to 4 in listed order, so inserting one mid-list shifts every
    ''' later value, e.g. AccountingLink from 4 to 5.
    ''' </summary>
    Public Enum UserAction
        DeleteRecords
        ExportToExcel
        RemoteAdmin
        HandheldSync
        AccountingLink
    End Enum

    Public Enum EntityType
        Company
        Contact
        Group
        Note
        History
        Activity
        Opportunity
        Product
        SecondaryContact
    End Enum

    ''' <summary>
    ''' Each action has an explicit number from 0 to 20; ReplaceData is 5 though listed before
    ''' SetData, and Add and Update are AppendData and SetData under the window's names.
    ''' </summary>
    Public Enum Action
        RemoveData = 0
        InsertData = 1
        AppendData = 2
        ReplaceData = 5
        SetData = 3
        DeleteEntity = 4
        SetLimitedAccess = 6
        CreateNote = 7
        CreateHistory = 8
        CreateActivity = 9
        CreateOpportunity = 10
        Regex = 11
        SetContactRecordManagersBasedOnCompany = 12
        DataManipulation = 13
        SetLimitedAccessToIncludeCompanyRecordManager = 14
        FieldActions = 15
        SetRecordManager = 16
        ''' <summary>
        ''' Add equals 2 and Update equals 3, so converting those numbers back to text may give
        ''' either name.
        ''' </summary>
        Add = AppendData
        Update = SetData
        ''' <summary>
        ''' Numbering resumes at 17, the next unused value after SetRecordManager's 16.
        ''' </summary>
        DeactivateRecords = 17
        DeactivateRecordsWorkspace = 18
        ReactivateRecords = 19
        UpdateWorkspace = 20
    End Enum
#End Region
#End Region
End Namespace
