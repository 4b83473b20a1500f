' Gathers helper functions that each stand alone and share no state: text scrubbing through
' chained regular expression replacements, a blank test that depends on the value's runtime type,
' an order-insensitive character comparison, picking a local IP address from the busiest active
' network interface, and joining the results list exposed by GetInvokeTarget. Most of them catch
' errors and fall back to a default result, so callers get a value instead of an exception.
Imports System.Text.RegularExpressions
Imports System.Net.NetworkInformation

Namespace PRIRALIN
Partial Public Module General

    ''' <summary>
    ''' Runs the input through a fixed sequence of ReplacePattern and Regex.Replace calls, where
    ''' each step works on the output of the one before. On any exception it logs and returns the
    ''' original input cast to String.
    ''' </summary>
    Friend Function CleanText(ByVal o) As String
        Try
            Dim pattern1, pattern2 As String
            Dim i As Integer
            Dim v As String = ReplacePattern(o, "", vbCrLf)
            v = ReplacePattern(v, "", vbCrLf)
            v = ReplacePattern(v, "", "")
            v = Regex.Replace(v, "", vbCrLf, RegexOptions.Compiled)
            v = Regex.Replace(v, "", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            v = Regex.Replace(v, "", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            v = Regex.Replace(v, "", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            v = Regex.Replace(v, "", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            v = Regex.Replace(v, "", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            v = Regex.Replace(v, "", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            v = Regex.Replace(v, "", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            v = Regex.Replace(v, "", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            v = Regex.Replace(v, "", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            v = Regex.Replace(v, "", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            v = Regex.Replace(v, "", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            v = Regex.Replace(v, "", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            v = Regex.Replace(v, "", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            v = Regex.Replace(v, "", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            v = Regex.Replace(v, "", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            v = Regex.Replace(v, "", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            v = Regex.Replace(v, vbCrLf, vbCrLf, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            v = Regex.Replace(v, "", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            v = Regex.Replace(v, "", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            v = Regex.Replace(v, "", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            v = Regex.Replace(v, "", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            v = Regex.Replace(v, "", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            v = Regex.Replace(v, "", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            v = Regex.Replace(v, "", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            v = Regex.Replace(v, "", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            v = Regex.Replace(v, "", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            v = Regex.Replace(v, "", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            v = Regex.Replace(v, "", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            v = ReplacePattern(v, "", "")
            v = Regex.Replace(v, "", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            v = Regex.Replace(v, "", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            v = Regex.Replace(v, "", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            v = Regex.Replace(v, "", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            v = Regex.Replace(v, "", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            v = Regex.Replace(v, "", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            pattern1 = ""
            pattern2 = ""
            ' The upper bound is taken once from the length of v before the loop starts. Each pass
            ' removes matches of both patterns and then makes each pattern one escaped piece
            ' longer.
            For i = 0 To Len(v) - 1
                v = ReplacePattern(v, pattern1, "")
                v = ReplacePattern(v, pattern2, "")
                pattern1 = pattern1 & Regex.Escape("")
                pattern2 = pattern2 & Regex.Escape("")
            Next
            Return v
        Catch ex As Exception
            WriteLog("")
            Return DirectCast(o, String)
        End Try
    End Function

    ''' <summary>
    ''' Treats a value as blank by its runtime type. Types not listed here, such as Single, Short or
    ''' Boolean, are never blank.
    ''' </summary>
    Friend Function IsBlankValue(ByVal o) As Boolean
        Dim r As Boolean

        ' Cases are tested in order, so the Nothing check has to come first; otherwise the later
        ' GetType calls would run on Nothing.
        Select Case True
            Case o Is Nothing
                r = True

            Case o.GetType Is GetType(String)
                r = Len(NVL(o)) = 0

            Case o.GetType Is GetType(Date) Or o.GetType Is GetType(System.DateTime)
                ' A time-only literal has the default date part, so this matches an unset Date
                ' value.
                If CDate(o) = #12:00:00 AM# Then
                    r = True
                Else
                    ' Also counts the epoch instant as blank, whether it was stored as parsed in
                    ' local time or after conversion to UTC.
                    r = CDate(o).Ticks = CDate("1/1/1970").Ticks Or CDate(o).Ticks = CDate("1/1/1970").ToUniversalTime.Ticks
                End If

            ' Zero of any of these four numeric types is blank, for example 0D or 0.0.
            Case o.GetType Is GetType(Int32) Or o.GetType Is GetType(Double) Or o.GetType Is GetType(Decimal) Or o.GetType Is GetType(Long)
                r = Val(o) = 0

            Case Else
                r = False

        End Select

        Return r
    End Function


    ''' <summary>
    ''' Returns True when both values hold the same characters in any order. For "abc" and "cab",
    ''' both sort to "abc" and the result is True. For "aab" and "abb", the sorted lists differ at
    ''' index 1 and the result is False.
    ''' </summary>
    Friend Function CompareCharSequences(ByVal first, ByVal second) As Boolean
        Dim result As Boolean
        Dim firstChars, secondChars As List(Of Char)
        Dim i As Integer
        Dim j As Integer
        ' Do ... Loop While False runs once and acts as a block that Exit Do can leave early.
        Do

            If Len(CStr(first)) <> Len(CStr(second)) Then
                result = False
                Exit Do

            End If
            firstChars = New List(Of Char)
            secondChars = New List(Of Char)

            firstChars.AddRange(first.ToString.ToCharArray)
            secondChars.AddRange(second.ToString.ToCharArray)
            ' The default Char sort is ordinal, so the comparison is case-sensitive.
            firstChars.Sort()
            secondChars.Sort()
            i = firstChars.Count - 1
            j = 0
            While j <= i
                If firstChars.Item(j) <> secondChars.Item(j) Then
                    result = False
                    Exit Do

                End If
                j += 1
            End While
            result = True

        Loop While False
        Return result


    End Function

    ''' <summary>
    ''' Returns Nothing when no interface is Up or when no address on the chosen interface passes
    ''' the filter.
    ''' </summary>
    Friend Function GetLocalIpAddress() As System.Net.IPAddress
        Dim interfaces As NetworkInterface()
        Dim i, J As Integer
        Dim busiest As NetworkInterface
        Dim address As System.Net.IPAddress
        Do
            interfaces = NetworkInterface.GetAllNetworkInterfaces
            busiest = Nothing

            For i = 0 To interfaces.Length - 1
                If interfaces(i).OperationalStatus <> OperationalStatus.Up Then
                    Continue For

                End If

                If busiest Is Nothing Then
                    busiest = interfaces(i)
                ElseIf busiest.GetIPv4Statistics.BytesSent + busiest.GetIPv4Statistics.BytesReceived < interfaces(i).GetIPv4Statistics.BytesSent + interfaces(i).GetIPv4Statistics.BytesReceived Then
                    busiest = interfaces(i)
                End If
            Next

            address = Nothing
            If busiest Is Nothing Then
                Exit Do
            End If

            ' Keeps overwriting address, so the result is the last unicast address that passes the
            ' InStr test.
            For J = 0 To busiest.GetIPProperties.UnicastAddresses.Count - 1
                If InStr(busiest.GetIPProperties.UnicastAddresses(J).Address.ToString, "", CompareMethod.Binary) = 0 Then
                    address = busiest.GetIPProperties.UnicastAddresses(J).Address
                End If
            Next

        Loop While False
        Return address


    End Function


    ''' <summary>
    ''' Joins the entries of GetInvokeTarget().Results with CRLF between them. If the target cannot
    ''' be reached, it returns an empty string.
    ''' </summary>
    Friend Function ConcatenateInvokeResults() As String
        Dim v As String = ""
        Try
            ' The count is read once, but GetInvokeTarget is called again for every item.
            For i As Integer = 0 To GetInvokeTarget().Results.Count - 1
                Try
                    ' The separator is added before the item is read, so an item that throws still
                    ' leaves its line break in the output.
                    If i > 0 Then
                        v = v & vbCrLf
                    End If
                    v = v & GetInvokeTarget().Results(i)
                Catch ex As Exception

                End Try
            Next

        Catch ex As Exception

        End Try
        Return v
    End Function

End Module
End Namespace
