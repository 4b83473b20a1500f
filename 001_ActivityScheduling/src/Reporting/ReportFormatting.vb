Namespace Reporting

    Friend Enum EntryKind
        Started
        Inserted
        Updated
        Cancelled
        Completed
    End Enum

    ''' <summary>
    ''' The record kinds an update touched, and how a run ended.
    ''' </summary>
    <Flags()>
    Friend Enum EntryFlags
        Contacts = 1
        Companies = 2
        Groups = 4
        Succeeded = 8
        Failed = 16
        Aborted = 32
    End Enum

    ''' <summary>
    ''' One report entry: a step of a run (Name, Kind, Flags, Value) or an error with its time.
    ''' </summary>
    Friend Class ErrorInfo
        Public Name As String
        Public Kind As EntryKind
        Public Flags As EntryFlags
        Public Value As Object
        Public [Error] As Exception
        Public Timestamp As DateTime
    End Class

    Friend Class ReportInfo
        Public Title As String
        Public Writer As IO.TextWriter
    End Class

    ''' <summary>
    ''' Turns entries into text and writes it to Report.Writer. A formatter overrides FormatEntry,
    ''' or TryWriteReport to build and write the text itself.
    ''' </summary>
    Friend MustInherit Class FormatterBase
        Public Report As ReportInfo

        Public Overridable Function TryWriteReport(ByVal e As ErrorInfo) As Boolean
            Return WriteReport(FormatEntry(e)) IsNot Nothing
        End Function

        Public Overridable Function FormatEntry(ByVal e As ErrorInfo) As String
            Return GetMessage(e)
        End Function

        ''' <summary>
        ''' Returns the text written, or Nothing when there is no writer.
        ''' </summary>
        Protected Function WriteReport(ByVal text As String) As Object
            If Me.Report Is Nothing OrElse Me.Report.Writer Is Nothing Then Return Nothing
            Me.Report.Writer.Write(text)
            Return text
        End Function

        ''' <summary>
        ''' Width of a report line: 132 columns, or the title's length if that is longer.
        ''' </summary>
        Protected Function GetLineWidth(ByVal title As String, ByVal e As ErrorInfo) As Integer
            Return Math.Max(132, Len(title))
        End Function

        Protected Function GetSource(ByVal e As ErrorInfo) As Object
            Return e.Error
        End Function

        Protected Function GetDisplayName(ByVal source As Object) As Object
            Return source.GetType().FullName
        End Function

        Protected Function GetTimestamp(ByVal e As ErrorInfo) As DateTime
            Return e.Timestamp
        End Function

        Protected Function FormatTime(ByVal time As DateTime) As String
            Return time.ToString("s")
        End Function

        Protected Function GetMessage(ByVal e As ErrorInfo) As String
            Return e.Error.Message
        End Function

        Protected Function GetDetails(ByVal e As ErrorInfo) As String
            Return e.Error.StackTrace
        End Function

        Protected Sub AppendFormatted(ByVal builder As System.Text.StringBuilder, ByVal format As String, ByVal arg As Object)
            builder.AppendFormat(format, arg)
        End Sub

        Protected Sub AppendFormattedArgs(ByVal builder As System.Text.StringBuilder, ByVal format As String, ByVal args As Object())
            builder.AppendFormat(format, args)
        End Sub

        Protected Function BuildText(ByVal builder As System.Text.StringBuilder) As Object
            Return builder.ToString()
        End Function

        Protected Shared Function LookupString(ByVal id As Integer) As String
            Return "#" & id
        End Function

        Protected Shared Function GetText(ByVal id As Integer) As String
            Return "#" & id
        End Function
    End Class

End Namespace
