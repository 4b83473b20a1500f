' Names five user actions that can be referred to by value.
Namespace BatchUpdater4ActAddin
    Public Enum UserAction
        ''' <summary>
        ''' No explicit values are given, so these take 0 through 4 in declaration order, and
        ''' reordering them changes the numbers.
        ''' </summary>
        DeleteRecords
        ExportToExcel
        RemoteAdmin
        HandheldSync
        AccountingLink
    End Enum
End Namespace
