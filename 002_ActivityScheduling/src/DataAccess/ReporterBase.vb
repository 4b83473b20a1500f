Namespace DataAccess

    Friend Class ReportedConnection
        Public CONNTYPE As PRIRALIN.ACTConnectionType
    End Class

    ''' <summary>
    ''' An object to report on: its name, the connection it uses and a details text.
    ''' </summary>
    Friend Class ReportedObject
        Public Name As String
        Public Connection As ReportedConnection
        Public Details As String

        ''' <summary>
        ''' The first line of Details.
        ''' </summary>
        Public Function GetSummary() As String
            Return Split(Me.Details & vbLf, vbLf)(0).TrimEnd(ChrW(13))
        End Function
    End Class

    ''' <summary>
    ''' Builds a report on an object and writes it to Writer.
    ''' </summary>
    Friend MustInherit Class ReporterBase
        Public Writer As IO.TextWriter

        Public Overridable Function TryBuildReport(ByVal target As ReportedObject) As Boolean
            Return WriteReport(target.GetSummary()) IsNot Nothing
        End Function

        ''' <summary>
        ''' Returns the text written, or Nothing when there is no writer.
        ''' </summary>
        Protected Function WriteReport(ByVal text As String) As Object
            If Me.Writer Is Nothing Then Return Nothing
            Me.Writer.Write(text)
            Return text
        End Function

        Protected Shared Function GetString(ByVal id As Integer) As String
            Return "#" & id
        End Function
    End Class

    Friend Module StringBuilderExtensions
        <System.Runtime.CompilerServices.Extension()>
        Friend Function AppendLineEx(ByVal sb As System.Text.StringBuilder, ByVal text As String) As System.Text.StringBuilder
            Return sb.AppendLine(text)
        End Function

        <System.Runtime.CompilerServices.Extension()>
        Friend Function AppendFormatEx(ByVal sb As System.Text.StringBuilder, ByVal format As String, ByVal arg As Object) As System.Text.StringBuilder
            Return sb.AppendFormat(format, arg).AppendLine()
        End Function
    End Module

End Namespace
