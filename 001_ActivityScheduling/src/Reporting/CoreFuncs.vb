Namespace BatchUpdater4Act.CoreClasses
    Friend Module CoreFuncs

        ''' <summary>Writes the error being handled (VB's Err) to the event log.</summary>
        Friend Sub WriteError()
            Global.Reporting.DiagnosticReport.WriteToEventLogA(Err.Description, EventLogEntryType.Error)
        End Sub

    End Module
End Namespace
