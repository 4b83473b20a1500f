' Collects a ReportedObject's name, connection type, details and summary into one text block using
' looked-up format strings, then passes the whole text to WriteReport, reporting success when that
' call returns a result.
Imports System.Runtime.CompilerServices
Imports System.Text

Namespace DataAccess
Partial Module DiagnosticReport
    Partial Private Class ObjectDumpReporter
        Inherits ReporterBase

        <MethodImpl(MethodImplOptions.NoInlining)>
        Public Overrides Function TryBuildReport(target As ReportedObject) As Boolean
            ' The name is read once and fed to three of the format calls below.
            Dim name As String = target.Name
            Dim sb As New StringBuilder
            sb.AppendLineEx(GetString(69676))
            sb.AppendFormatEx(GetString(80110), name)
            sb.AppendLineEx(GetString(80176))
            sb.AppendLineEx(GetString(69820))
            sb.AppendFormatEx(GetString(80228), name)
            sb.AppendFormatEx(GetString(80300), name)
            ' Throws before anything is written if target.Connection is Nothing.
            sb.AppendFormatEx(GetString(70068), target.Connection.CONNTYPE)
            sb.AppendFormatEx(GetString(70126), target.Details)
            sb.AppendFormatEx(GetString(80424), target.GetSummary())
            ' Success means only that WriteReport returned something other than Nothing.
            Return WriteReport(sb.ToString) IsNot Nothing
        End Function
    End Class
End Module
End Namespace
