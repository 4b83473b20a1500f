Imports System.Globalization
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Namespace BatchUpdater4ActAddin

    ' Types that the Win32 declares in General.vb name.
    Friend Delegate Function EnumWindowsProc(ByVal hWnd As IntPtr, ByVal lParam As Integer) As Boolean

    Friend Enum UniversalNameInfo
        UniversalNameInfoLevel = 1
        RemoteNameInfoLevel = 2
    End Enum

    Friend Enum GetWindowCommand
        First = 0
        Last = 1
        [Next] = 2
        Previous = 3
        Owner = 4
        Child = 5
    End Enum

    <StructLayout(LayoutKind.Sequential)>
    Friend Structure DllVersionInfo
        Public cbSize As Integer
        Public dwMajorVersion As Integer
        Public dwMinorVersion As Integer
        Public dwBuildNumber As Integer
        Public dwPlatformID As Integer
    End Structure

    Partial Public Module General

        ''' <summary>
        ''' Nothing and DBNull give the default; anything else its text.
        ''' </summary>
        Friend Function Nz(ByVal e As Object, Optional ByVal sDefault As String = "") As String
            If e Is Nothing OrElse TypeOf e Is DBNull Then Return sDefault
            Return CStr(e)
        End Function

        ''' <summary>
        ''' Keeps the digits of the text; the flags also keep the culture's decimal separator, a
        ''' leading minus sign and group separators. "-1,234.5x" gives "12345" with no flags.
        ''' </summary>
        Friend Function GetNumericPart(ByVal s As Object, ByVal bDecimal As Boolean, ByVal bNegative As Boolean, ByVal bGroup As Boolean) As String
            Dim nf As NumberFormatInfo = CultureInfo.CurrentCulture.NumberFormat
            Dim r As String = ""
            For Each c As Char In Nz(s)
                If (c >= "0"c And c <= "9"c) Or (bDecimal And CStr(c) = nf.NumberDecimalSeparator) Or (bNegative And CStr(c) = nf.NegativeSign And r = "") Or (bGroup And CStr(c) = nf.NumberGroupSeparator) Then
                    r = r & c
                End If
            Next
            Return r
        End Function

        Friend Function EncodeValue(ByVal s As Object, ByVal bDecimal As Boolean, ByVal bNegative As Boolean, ByVal bGroup As Boolean) As String
            Return GetNumericPart(s, bDecimal, bNegative, bGroup)
        End Function

        Friend Sub WriteToErrorLog(ByVal text As String)
            Trace.WriteLine(text)
        End Sub

        Friend Sub Log(ByVal ex As Exception)
            WriteToErrorLog(ex.ToString())
        End Sub

        ''' <summary>
        ''' Reads a value; Nothing when the key or the value is missing.
        ''' </summary>
        Friend Function GetRegistryValue(ByVal objHive As RegistryHive, ByVal strSubKey As Object, ByVal strFieldName As Object) As Object
            Using rk As RegistryKey = RegistryKey.OpenBaseKey(objHive, RegistryView.Default).OpenSubKey(CStr(strSubKey))
                If rk Is Nothing Then Return Nothing
                Return rk.GetValue(CStr(strFieldName))
            End Using
        End Function

    End Module
End Namespace
