' Three HTTP download helpers share one request pattern. Each builds a fresh HttpWebRequest with
' caching disabled and its own cookie container, then reads the response. DownloadBytes and
' DownloadBytesPartial read the body one byte at a time into a list. DownloadBytesPartial also
' reports a running count and stops when a caller-owned flag is set. DownloadString reads the
' whole body as text. All three catch every exception rather than throwing: the byte readers
' return the bytes gathered so far, and DownloadString returns text.
#Region "Imports"

Imports System.IO
Imports System.Net
Imports System.Net.Cache

#End Region

Namespace BatchUpdater4ActAddin
Partial Public Module General

#Region "Private Fields"

#End Region

#Region "Downloads"

    ''' <summary>
    ''' Returns the response body as a byte array. Any failure during setup, response or reading
    ''' yields the bytes collected before it, possibly an empty array, instead of an exception.
    ''' </summary>
    Friend Function DownloadBytes(url As Object) As Byte()
        ' This shared property turns off WinForms cross-thread access checks for every control in
        ' the process, not just for this call.
        Control.CheckForIllegalCrossThreadCalls = False
        Dim response As WebResponse = Nothing
        Dim responseStream As Stream = Nothing
        Dim bytes As New List(Of Byte)
        Try
            Dim key As String = ""
            If url.Contains("") Then
                key = Replace(Mid(url, 1, InStr(url, "", CompareMethod.Text)), "", "")
            Else
                key = CStr(url)
            End If
            Dim currentByte As Byte
            Dim nextByte As Integer
            Try
                Dim pending As Net.WebRequest = _pendingRequests(key)
            Catch ex As Exception
            End Try
            Dim request As HttpWebRequest = CType(WebRequest.Create(CStr(url)), HttpWebRequest)
            ' NoCacheNoStore sends every call to the server and keeps the response out of any
            ' cache, so repeated downloads always fetch fresh bytes.
            request.CachePolicy = New RequestCachePolicy(RequestCacheLevel.NoCacheNoStore)
            ' A new, empty container per call means no cookies carry over between downloads.
            request.CookieContainer = New CookieContainer()
            request.CookieContainer.GetCookies(New Uri(CStr(url)))
            ' The limit applies to the service point for this host, so it is shared by all
            ' requests to the same server.
            request.ServicePoint.ConnectionLimit = 10
            ' Pumps pending window messages before GetResponse blocks the calling thread.
            Application.DoEvents()
            ' Error status codes throw WebException here, which the outer Catch turns into an
            ' empty array.
            response = request.GetResponse()
            responseStream = response.GetResponseStream()
            currentByte = CByte(responseStream.ReadByte())
            nextByte = -1
            ' Each pass appends the current byte and then reads the next one. For a three-byte
            ' body A, B, C: A is added and B read, B is added and C read, C is added, and the next
            ' read returns -1, which exits, giving three bytes.
            While currentByte <> -1
                Try
                    bytes.Add(currentByte)
                Catch ex As Exception
                End Try
                Try
                    nextByte = responseStream.ReadByte()
                    If nextByte = -1 Then
                        Exit While
                    End If
                    If nextByte < 60000 Then
                        currentByte = CByte(nextByte)
                    End If
                Catch ex As Exception
                    ' A read failure ends the loop but keeps the bytes gathered and still closes
                    ' the stream and response.
                    Exit While
                End Try
            End While
            responseStream.Close()
            response.Close()
            Return bytes.ToArray()
        Catch ex As Exception
            If LCase(ex.Message) = LCase("") Then
                Return bytes.ToArray()
            End If
            Return bytes.ToArray()
        End Try
    End Function

    ''' <summary>
    ''' Works like DownloadBytes, but the caller's cancel variable is tested on every pass, and
    ''' byteCount is written back to the caller's variable as bytes accumulate.
    ''' </summary>
    Friend Function DownloadBytesPartial(url As Object, ByRef byteCount As Integer, ByRef cancel As Boolean) As Byte()
        Control.CheckForIllegalCrossThreadCalls = False
        Dim response As WebResponse = Nothing
        Dim responseStream As Stream = Nothing
        Dim bytes As New List(Of Byte)
        Try
            Dim key As String = ""
            If url.Contains("") Then
                key = Replace(Mid(url, 1, InStr(url, "", CompareMethod.Text)), "", "")
            Else
                key = CStr(url)
            End If
            Dim currentByte As Byte
            Dim nextByte As Integer
            Try
                Dim pending As Net.WebRequest = _pendingRequests(key)
            Catch ex As Exception
            End Try
            Dim request As HttpWebRequest = CType(WebRequest.Create(CStr(url)), HttpWebRequest)
            request.CachePolicy = New RequestCachePolicy(RequestCacheLevel.NoCacheNoStore)
            request.CookieContainer = New CookieContainer()
            request.CookieContainer.GetCookies(New Uri(CStr(url)))
            request.ServicePoint.ConnectionLimit = 10
            Application.DoEvents()
            response = request.GetResponse()
            responseStream = response.GetResponseStream()
            currentByte = CByte(responseStream.ReadByte())
            nextByte = -1
            ' With cancel already True on entry, nothing is added and an empty array is returned
            ' after the response is closed.
            While Not currentByte = -1 And Not cancel
                Try
                    bytes.Add(currentByte)
                Catch ex As Exception
                End Try
                Try
                    nextByte = responseStream.ReadByte()
                    If nextByte = -1 Then
                        Exit While
                    End If
                    If nextByte < 60000 Then
                        currentByte = CByte(nextByte)
                    End If
                Catch ex As Exception
                    Exit While
                End Try
                ' After each pass byteCount equals the number of bytes collected so far.
                byteCount = bytes.Count
            End While
            responseStream.Close()
            response.Close()
            ' On normal completion this equals the returned array's length. On the exception path
            ' byteCount keeps its last in-loop value.
            byteCount = bytes.Count
            Return bytes.ToArray()
        Catch ex As Exception
            If LCase(ex.Message) = LCase("") Then
                Return bytes.ToArray()
            End If
            Return bytes.ToArray()
        End Try
    End Function

    ''' <summary>
    ''' Returns the body as text with leading and trailing spaces trimmed. On failure it returns
    ''' either an empty string or the exception's message, so callers cannot tell error text from
    ''' content by type.
    ''' </summary>
    Friend Function DownloadString(url As Object) As String
        Dim content As String = Nothing
        Dim responseStream As Stream = Nothing
        Try
            Dim request As HttpWebRequest = CType(WebRequest.Create(CStr(url)), HttpWebRequest)
            request.Accept = ""
            request.KeepAlive = True
            request.Headers.Add("", "")
            request.CachePolicy = New RequestCachePolicy(RequestCacheLevel.NoCacheNoStore)
            ' Gzip or deflate bodies are decompressed before the reader sees them.
            request.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
            request.UserAgent = ""
            request.CookieContainer = New CookieContainer()
            request.CookieContainer.Add(New Cookie("", "", "", ""))
            request.CookieContainer.Add(New Cookie("", "", "", ""))
            request.CookieContainer.Add(New Cookie("", "", "", ""))
            request.CookieContainer.Add(New Cookie("", "", "", ""))
            request.CookieContainer.Add(New Cookie("", "", "", ""))
            request.CookieContainer.Add(New Cookie("", "", "", ""))
            request.CookieContainer.Add(New Cookie("", "", "", ""))
            request.CookieContainer.Add(New Cookie("", "", "", ""))
            request.CookieContainer.Add(New Cookie("", "", "", ""))
            request.CookieContainer.Add(New Cookie("", "", "", ""))
            Dim response As WebResponse = request.GetResponse()
            responseStream = response.GetResponseStream()
            ' StreamReader decodes as UTF-8 unless the body starts with a byte-order mark naming
            ' another encoding.
            Dim reader As New StreamReader(responseStream)
            content = Trim(reader.ReadToEnd())
            ' Closing the reader also closes the response stream it wraps.
            reader.Close()
            response.Close()
            Return content
        Catch ex As Exception
            If LCase(ex.Message) = LCase("") Then
                Return ""
            End If
            If LCase(ex.Message) = LCase("") Or LCase(ex.Message) = LCase("") Then
                Return ""
            End If
            Return ex.Message
        End Try
    End Function

#End Region

End Module
End Namespace
