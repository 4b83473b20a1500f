' Builds a detailed error report from an ErrorInfo by filling a fixed sequence of looked-up format
' strings with the source's display name, the formatted timestamp, the message and the details,
' then passes the finished text to WriteReport.
Namespace Reporting
    Partial Module DiagnosticReport
        Partial Private Class DetailedReportFormatter
            Inherits FormatterBase

            Public Overrides Function TryWriteReport(ByVal e As ErrorInfo) As Boolean
                Dim typeName As String
                Dim builder As System.Text.StringBuilder

                ' The display name is resolved once and reused by three lines below; DirectCast
                ' throws if GetDisplayName returns a non-String object.
                typeName = DirectCast(GetDisplayName(GetSource(e)), String)
                builder = New System.Text.StringBuilder()

                ' Empty argument arrays are for lines that take no values.
                AppendFormattedArgs(builder, LookupString(66184), New Object() {})
                AppendFormatted(builder, LookupString(76618), typeName)
                AppendFormattedArgs(builder, LookupString(76684), New Object() {})
                AppendFormattedArgs(builder, LookupString(66328), New Object() {})
                AppendFormatted(builder, LookupString(76736), typeName)
                AppendFormatted(builder, LookupString(76808), typeName)
                AppendFormatted(builder, LookupString(66576), FormatTime(GetTimestamp(e)))
                AppendFormatted(builder, LookupString(66634), GetMessage(e))
                AppendFormatted(builder, LookupString(76932), GetDetails(e))

                ' Returns True only when WriteReport gives back a non-Nothing result.
                Return WriteReport(DirectCast(BuildText(builder), String)) IsNot Nothing
            End Function
        End Class

    End Module
End Namespace
