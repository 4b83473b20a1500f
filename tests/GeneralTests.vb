Imports System.IO
Imports System.Net
Imports Microsoft.Win32
Imports Xunit
Imports B4A = BatchUpdater4ActAddin.General
Imports PG = PRIRALIN.General

''' <summary>
''' The General modules of both parts. Hidden names come back as "#id" markers, so the process
''' tests start copies of sleep under those names, and registry tests work under a test key of
''' HKEY_CURRENT_USER.
''' </summary>
Public Class GeneralTests
    Implements IDisposable

    Private Const TestKey As String = "Software\GeneralTests"
    Private ReadOnly _folders As New List(Of String)

    Public Sub Dispose() Implements IDisposable.Dispose
        Registry.CurrentUser.DeleteSubKeyTree(TestKey, False)
        For Each folder As String In _folders
            Directory.Delete(folder, True)
        Next
    End Sub

    ''' <summary>
    ''' Starts a copy of sleep whose process name is the given name.
    ''' </summary>
    Private Function StartNamed(name As String) As Process
        Dim file As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), name)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.Copy("/bin/sleep", file)
        Dim p As Process = Process.Start(New ProcessStartInfo(file, "30") With {.UseShellExecute = False})
        Threading.Thread.Sleep(300)
        _folders.Add(Path.GetDirectoryName(file))
        Return p
    End Function

    ''' <summary>
    ''' Serves one request on 127.0.0.1 with the given body and returns the URL to ask.
    ''' </summary>
    Private Shared Function Serve(body As Byte()) As String
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim url As String = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port & "/"
        probe.Stop()
        Dim listener As New HttpListener()
        listener.Prefixes.Add(url)
        listener.Start()
        Threading.Tasks.Task.Run(Sub()
                                     Dim context As HttpListenerContext = listener.GetContext()
                                     context.Response.ContentLength64 = body.Length
                                     context.Response.KeepAlive = False
                                     context.Response.OutputStream.Write(body, 0, body.Length)
                                     context.Response.Close()
                                     listener.Close()
                                 End Sub)
        Return url & "file"
    End Function

    ' ---- one test a job ----

    <Fact>
    Public Sub CleansHtmlText()
        ' Attributes dropped, a non-breaking space and runs of spaces made one space, tables removed.
        Assert.Equal("<br><div>one two three", B4A.NormalizeText("<div class=""c"">one" & ChrW(160) & "two   three<br></div><table><tr><td>x</td></tr></table>"))
        ' Each search entry is replaced by its own partner: the entity becomes a space.
        Assert.Equal("one two", B4A.NormalizeText("one&nbsp;two"))
        ' The twin's patterns are hidden (empty), so its chain only adds line breaks around the text.
        Assert.Equal("ab", PG.CleanText("ab").Replace(vbCr, "").Replace(vbLf, ""))
    End Sub

    <Fact>
    Public Sub ConvertsLooseValues()
        Assert.True(B4A.ConvertToBoolean(New With {.Text = "Yes"}))
        Assert.Equal(New Date(2024, 1, 15, 10, 30, 0), B4A.ParseDate("2024-01-15 10:30"))
        Assert.True(B4A.IsBlankValue(""))
        Assert.True(B4A.AreEquivalentText("listen", "silent"))
        Assert.True(PG.ConvertToBool(1))
        Dim dtf As Globalization.DateTimeFormatInfo = Globalization.CultureInfo.CurrentCulture.DateTimeFormat
        Assert.Equal(New Date(2024, 1, 15, 10, 30, 0), PG.ConvertToDateTime("2024" & dtf.DateSeparator & "01" & dtf.DateSeparator & "15 10" & dtf.TimeSeparator & "30"))
        Assert.True(PG.IsBlankValue(0))
        Assert.True(PG.CompareCharSequences("listen", "silent"))
    End Sub

    <Fact>
    Public Sub DateCodesPickFromTheWordLists()
        ' Both word lists are hidden (empty), so every code is the two empty words.
        Assert.Equal(" ", B4A.FormatDateCode(New Date(2024, 1, 15)))
        Assert.Equal(" ", B4A.GenerateKey())
    End Sub

    <Fact>
    Public Sub FindsInstallFolderAndHostProcess()
        Dim root As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        _folders.Add(root & B4A.DecryptString(3702))
        _folders.Add(root & B4A.DecryptString(38222))
        Directory.CreateDirectory(root & B4A.DecryptString(3702))
        Directory.CreateDirectory(root & B4A.DecryptString(38222))
        Try
            B4A.SetRegistryValue(RegistryHive.LocalMachine, B4A.DecryptString(38178), B4A.DecryptString(3498), root)
            ' The second subfolder is the first of the four that exists.
            Assert.Equal(root & B4A.DecryptString(3702), B4A.GetInstallLocation())
        Finally
            Registry.LocalMachine.DeleteSubKeyTree(B4A.DecryptString(38178), False)
        End Try

        ' A versioned host name: the base name followed by this year minus 1998.
        Dim host As String = B4A.DecryptString(38308) & (Now.Year - 1998)
        Assert.False(B4A.IsTargetProcessRunning())
        Dim p As Process = StartNamed(host)
        Try
            Assert.True(B4A.IsTargetProcessRunning())
        Finally
            p.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub ClosesTheMatchingProcess()
        Dim p As Process = StartNamed(PG.GetString(33804))
        Try
            PG.WaitAndKillMatchingProcesses()
            Assert.True(p.HasExited)
        Finally
            If Not p.HasExited Then p.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub DownloadsFromUrl()
        Dim body As Byte() = {65, 0, 66, 255, 67}
        Assert.Equal(body, B4A.DownloadBytes(Serve(body)))
        Dim count As Integer
        Assert.Equal(body, B4A.DownloadBytesPartial(Serve(body), count, False))
        Assert.Equal(5, count)
    End Sub

    <Fact>
    Public Sub ReadsNetworkState()
        Dim address As IPAddress = B4A.GetPrimaryIPAddress()
        Dim up = NetworkInformation.NetworkInterface.GetAllNetworkInterfaces().Where(Function(n) n.OperationalStatus = NetworkInformation.OperationalStatus.Up)
        If up.Any() Then
            Assert.Equal(Sockets.AddressFamily.InterNetwork, address.AddressFamily)
            Assert.Contains(up, Function(n) n.GetIPProperties().UnicastAddresses.Any(Function(a) a.Address.Equals(address)))
        Else
            Assert.Null(address)
        End If
        ' The twin's address filter is hidden (empty), and InStr finds "" in every address.
        Assert.Null(PG.GetLocalIpAddress())
        ' wininet.dll is Windows only.
        Assert.Throws(Of DllNotFoundException)(Function() B4A.IsNetworkConnected())

        PG.GetInvokeTarget().Results.AddRange({"one", "two"})
        Try
            Assert.Equal("one" & vbCrLf & "two", PG.ConcatenateInvokeResults())
        Finally
            PG.GetInvokeTarget().Results.Clear()
        End Try
    End Sub

    <Fact>
    Public Sub WritesAndReadsRegistry()
        Assert.True(B4A.TrySetRegistryValue(RegistryHive.CurrentUser, TestKey & "\a\b", "text", "value"))
        Assert.True(B4A.SetRegistryValue(RegistryHive.CurrentUser, TestKey & "\a", "text", "other"))
        Assert.True(B4A.SaveRegistryIntValue(RegistryHive.CurrentUser, TestKey & "\a\b", "count", 7))
        Assert.True(B4A.WriteRegistryIntValue(RegistryHive.CurrentUser, TestKey & "\c", "count", 8))
        Assert.Equal("value", B4A.GetRegistryValue(RegistryHive.CurrentUser, TestKey & "\a\b", "text"))
        Assert.Equal("other", B4A.GetRegistryValue(RegistryHive.CurrentUser, TestKey & "\a", "text"))
        Assert.Equal(7, B4A.GetRegistryValue(RegistryHive.CurrentUser, TestKey & "\a\b", "count"))
        Assert.Equal(8, B4A.GetRegistryValue(RegistryHive.CurrentUser, TestKey & "\c", "count"))

        Assert.True(PG.SetRegistryValue(RegistryHive.CurrentUser, TestKey & "\d\e", "path", "folder", False))
        Assert.Equal("folder", PG.GetRegistryValue(RegistryHive.CurrentUser, TestKey & "\d\e", "path"))
        Assert.Equal("folder", PG.ReadRegistryValue(RegistryHive.CurrentUser, TestKey & "\d\e", "path"))
    End Sub

    ' ---- rules and error paths ----

    <Fact>
    Public Sub BooleanRules()
        ' Only lower-case "true" matches exactly; prefixes count; a plain String has no Text.
        Assert.False(B4A.ConvertToBoolean(New With {.Text = "True"}))
        Assert.True(B4A.ConvertToBoolean(New With {.Text = "Yesterday"}))
        Assert.True(B4A.ConvertToBoolean(New With {.Text = "X"}))
        Assert.False(B4A.ConvertToBoolean(New With {.Text = "xx"}))
        Assert.False(B4A.ConvertToBoolean("yes"))
        Assert.False(B4A.ConvertToBoolean(0))
        Assert.False(B4A.ConvertToBoolean(DBNull.Value))
        ' The twin reads a hidden member name, so only the typed checks answer.
        Assert.False(PG.ConvertToBool(New With {.Text = "yes"}))
        Assert.False(PG.ConvertToBool(-1))
        Assert.True(PG.ConvertToBool(True))
        Assert.False(PG.ConvertToBool(Nothing))
    End Sub

    <Fact>
    Public Sub DateRules()
        ' Eight digits: yyyymmdd first, then mmddyyyy; the date is kept as read, not shifted as if
        ' it were UTC (which would also make its Kind Local).
        For Each d As Date In {B4A.ParseDate("20240115"), B4A.ParseDate("01152024"), PG.ConvertToDateTime("20240115"), PG.ConvertToDateTime("01152024")}
            Assert.Equal(New Date(2024, 1, 15), d)
            Assert.Equal(DateTimeKind.Unspecified, d.Kind)
        Next
        ' Nine to eleven digits are seconds after 1 January 1970 UTC.
        Assert.Equal(New Date(2001, 9, 9, 1, 46, 40, DateTimeKind.Utc).ToLocalTime(), B4A.ParseDate("1000000000"))
        ' The ISODATE wrapper is taken off before the fields are read.
        Assert.Equal(New Date(2024, 5, 6, 7, 30, 15), B4A.ParseDate("ISODATE(""2024-05-06T07:30:15Z"")"))
        ' A month name that holds the "sep" marker is a date, not the marker.
        Assert.Equal(New Date(2024, 9, 15), B4A.ParseDate("15 sep 2024"))
        ' Day 31 passes the range check, CDate refuses 31 February, and so does the fallback.
        Assert.Equal(DateTime.MinValue, B4A.ParseDate("20240231"))
        Assert.Equal(DateTime.MinValue, PG.ConvertToDateTime("20240231"))
        Assert.Equal(DateTime.MinValue, B4A.ParseDate(DBNull.Value))
        Assert.Equal(DateTime.MinValue, PG.ConvertToDateTime("  "))
        Assert.Equal(DateTime.MinValue, B4A.ParseDate("no date"))
    End Sub

    <Fact>
    Public Sub BlankAndAnagramRules()
        Assert.True(B4A.IsBlankValue(New Date(1900, 1, 1)))
        Assert.True(B4A.IsBlankValue(0D))
        Assert.False(B4A.IsBlankValue(0.0F))
        Assert.False(B4A.IsBlankValue("0"))
        Assert.True(PG.IsBlankValue(New Date(1970, 1, 1)))
        Assert.False(PG.IsBlankValue(New Date(1900, 1, 1)))
        Assert.True(PG.IsBlankValue(Nothing))
        Assert.False(B4A.AreEquivalentText("aab", "abb"))
        Assert.False(B4A.AreEquivalentText("abc", "abcd"))
        Assert.False(PG.CompareCharSequences("abc", "CAB"))
        Assert.True(PG.CompareCharSequences("", ""))
    End Sub

    <Fact>
    Public Sub DownloadErrorPaths()
        ' A refused connection gives no bytes.
        Assert.Empty(B4A.DownloadBytes("http://127.0.0.1:1/file"))
        ' Cancel set before the start stops the download before any byte is kept.
        Dim count As Integer = -1
        Assert.Empty(B4A.DownloadBytesPartial(Serve({1, 2, 3}), count, True))
        Assert.Equal(0, count)
        ' The request's header name is hidden (empty), which .NET refuses, so the text is the error.
        Dim message As String = B4A.DownloadString(Serve({72, 105}))
        Assert.NotEqual("Hi", message)
        Assert.Contains("name", message)
    End Sub

    <Fact>
    Public Sub RegistryWriteFailures()
        Dim badHive As RegistryHive = CType(12345, RegistryHive)
        ' Hive 0 falls back to HKEY_CURRENT_USER in the MsgBox variant only.
        Assert.True(B4A.TrySetRegistryValue(0, TestKey, "zero", 1, True))
        Assert.Equal(1, B4A.GetRegistryValue(RegistryHive.CurrentUser, TestKey, "zero"))
        ' bError True suppresses the message box and reports False.
        Assert.False(B4A.TrySetRegistryValue(badHive, TestKey, "x", 1, True))
        Assert.False(B4A.SaveRegistryIntValue(badHive, TestKey, "x", 1))
        Assert.False(B4A.WriteRegistryIntValue(badHive, TestKey, "x", 1))
        Assert.Throws(Of NullReferenceException)(Function() B4A.SetRegistryValue(badHive, TestKey, "x", 1))
        Assert.Null(B4A.GetRegistryValue(RegistryHive.CurrentUser, TestKey & "\missing", "x"))
        Assert.Null(PG.ReadRegistryValue(RegistryHive.CurrentUser, TestKey, "missing"))
    End Sub

    <Fact>
    Public Sub SecondAndVersionedProcessNames()
        ' Only ProcessListContainsMatch also takes a second name.
        Dim p As Process = StartNamed(B4A.DecryptString(38388))
        Try
            Assert.True(B4A.ProcessListContainsMatch())
            Assert.False(B4A.HasMatchingProcess())
        Finally
            p.Kill()
        End Try
        ' The killers act on a versioned name as well.
        p = StartNamed(PG.GetString(33794) & (Now.Year - 1998))
        Try
            PG.KillMatchingProcessesA()
            Assert.True(p.HasExited)
        Finally
            If Not p.HasExited Then p.Kill()
        End Try
    End Sub

End Class
