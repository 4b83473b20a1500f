Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Microsoft.Win32

Namespace PRIRALIN
    Partial Public Module General

        ''' <summary>
        ''' Nothing and DBNull give ""; anything else its text.
        ''' </summary>
        Friend Function NVL(ByVal o As Object) As String
            If o Is Nothing OrElse TypeOf o Is DBNull Then Return ""
            Return CStr(o)
        End Function

        ''' <summary>
        ''' Keeps the digits of the text; the flags also keep the culture's decimal separator, a
        ''' leading minus sign and group separators. "-1,234.5x" gives "12345" with no flags.
        ''' </summary>
        Friend Function LngVal(ByVal s As Object, ByVal bDecimal As Boolean, ByVal bNegative As Boolean, ByVal bGroup As Boolean) As String
            Dim nf As NumberFormatInfo = CultureInfo.CurrentCulture.NumberFormat
            Dim r As String = ""
            For Each c As Char In NVL(s)
                If (c >= "0"c And c <= "9"c) Or (bDecimal And CStr(c) = nf.NumberDecimalSeparator) Or (bNegative And CStr(c) = nf.NegativeSign And r = "") Or (bGroup And CStr(c) = nf.NumberGroupSeparator) Then
                    r = r & c
                End If
            Next
            Return r
        End Function

        Public Function CleanNumber(ByVal s As Object, ByVal bDecimal As Boolean, ByVal bNegative As Boolean, ByVal bGroup As Boolean) As String
            Return LngVal(s, bDecimal, bNegative, bGroup)
        End Function

        Public Function ConvertString(ByVal s As Object, ByVal bDecimal As Boolean, ByVal bNegative As Boolean, ByVal bGroup As Boolean) As String
            Return LngVal(s, bDecimal, bNegative, bGroup)
        End Function

        Friend ReadOnly Property cdateseparator As String
            Get
                Return CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator
            End Get
        End Property

        Friend ReadOnly Property ctimeseparator As String
            Get
                Return CultureInfo.CurrentCulture.DateTimeFormat.TimeSeparator
            End Get
        End Property

        Friend Function ReplacePattern(ByVal text As Object, ByVal pattern As String, ByVal replacement As String) As String
            Return Regex.Replace(NVL(text), pattern, replacement)
        End Function

        ''' <summary>
        ''' The results that ConcatenateInvokeResults joins.
        ''' </summary>
        Friend Class InvokeTarget
            Public ReadOnly Results As New List(Of Object)
        End Class

        Private _invokeTarget As New InvokeTarget

        Friend Function GetInvokeTarget() As InvokeTarget
            Return _invokeTarget
        End Function

        Friend Sub WriteLog(ByVal text As String)
            Trace.WriteLine(text)
        End Sub

        ''' <summary>
        ''' Reads a value; Nothing when the key or the value is missing.
        ''' </summary>
        Public Function GetRegistryValue(ByVal objHive As RegistryHive, ByVal strSubKey As Object, ByVal strFieldName As Object) As Object
            Using rk As RegistryKey = RegistryKey.OpenBaseKey(objHive, RegistryView.Default).OpenSubKey(CStr(strSubKey))
                If rk Is Nothing Then Return Nothing
                Return rk.GetValue(CStr(strFieldName))
            End Using
        End Function

        Public Function ReadRegistryValue(ByVal objHive As RegistryHive, ByVal strSubKey As Object, ByVal strFieldName As Object) As Object
            Return GetRegistryValue(objHive, strSubKey, strFieldName)
        End Function

        ''' <summary>
        ''' Writes a value, creating each key along the "a\b\c" path. Errors reach the caller;
        ''' bError is not used.
        ''' </summary>
        Public Function SetRegistryValue(ByVal objHive As RegistryHive, ByVal strSubKey As Object, ByVal strFieldName As Object, ByVal aFieldValue As Object, Optional ByVal bError As Boolean = False) As Boolean
            Using rk As RegistryKey = RegistryKey.OpenBaseKey(objHive, RegistryView.Default).CreateSubKey(CStr(strSubKey))
                rk.SetValue(CStr(strFieldName), aFieldValue)
            End Using
            Return True
        End Function

    End Module
End Namespace
