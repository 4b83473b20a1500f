' Locates an installation folder from a registry value and reports whether particular processes
' are running on the machine. GetInstallLocation reads one LocalMachine registry value and probes
' a fixed sequence of subfolders under it. Each process check takes its own snapshot from
' Process.GetProcesses. It then compares every process against names returned by DecryptString,
' first by main module file name and then by process name. The functions share no state, so they
' can be called in any order.
Imports System.IO
Imports Microsoft.Win32

Namespace BatchUpdater4ActAddin
    Partial Module General

        ''' <summary>
        ''' Returns the first of four candidate folders that exists, tried in a fixed order, or an
        ''' empty string when none exists, so callers must treat "" as not found.
        ''' </summary>
        Friend Function GetInstallLocation() As String
            Dim installPath As String
            Dim location As String
            ' The base path comes from GetRegistryValue under HKEY_LOCAL_MACHINE, with the key and
            ' value names being the strings DecryptString returns for 38178 and 3498.
            installPath = GetRegistryValue(RegistryHive.LocalMachine, DecryptString(38178), DecryptString(3498))
            ' GetFullPath normalizes the joined path before Directory.Exists checks it. Reordering
            ' these probes changes which folder is returned when several exist.
            location = Path.GetFullPath(installPath & DecryptString(3680))
            If Directory.Exists(location) Then Return location
            location = Path.GetFullPath(installPath & DecryptString(3702))
            If Directory.Exists(location) Then Return location
            location = Path.GetFullPath(installPath & DecryptString(38222))
            If Directory.Exists(location) Then Return location
            location = Path.GetFullPath(installPath & DecryptString(38244))
            If Directory.Exists(location) Then Return location
            Return ""
        End Function

#Region " ProcessOpen "
        ''' <summary>
        ''' Tests each process against three kinds of name in turn: the name for key 38266, the name
        ''' for key 38296, and the prefix for key 38308 followed by a number.
        ''' </summary>
        Friend Function IsTargetProcessRunning() As Boolean
            Dim processes As Process()
            Dim found As Boolean
            Dim lastIndex As Integer
            Dim i As Integer
            Dim processName As String
            Dim version As Integer
            Dim currentDate As Date
            processes = Process.GetProcesses()
            found = False
            lastIndex = processes.Length - 1
            For i = 0 To lastIndex
                processName = DecryptString(38266)
                ' Reading MainModule throws for processes this one cannot inspect, such as
                ' protected system processes. The empty Catch lets the loop fall through to the
                ' ProcessName test, which needs no module access.
                Try
                    ' ModuleName is compared with the name plus the string for key 38284, while
                    ' ProcessName is compared with the bare name. Both comparisons are
                    ' case-sensitive.
                    If processes(i).MainModule.ModuleName.Equals(processName & DecryptString(38284)) Then
                        found = True
                        Exit For
                    End If
                Catch ex As Exception
                End Try
                Try
                    If processes(i).ProcessName.Equals(processName) Then
                        found = True
                        Exit For
                    End If
                Catch ex As Exception
                End Try
                If Not found Then
                    processName = DecryptString(38296)
                    Try
                        If processes(i).MainModule.ModuleName.Equals(processName & DecryptString(38284)) Then
                            found = True
                            Exit For
                        End If
                    Catch ex As Exception
                    End Try
                    Try
                        If processes(i).ProcessName.Equals(processName) Then
                            found = True
                            Exit For
                        End If
                    Catch ex As Exception
                    End Try
                End If
                If Not found Then
                    currentDate = Now
                    ' Numbered names run from the current year minus 1998 down to 7. When that
                    ' difference is 20, fourteen names ending in 20 through 7 are tried for this
                    ' process. When it is below 7, the loop body never runs.
                    For version = currentDate.Year - 1998 To 7 Step -1
                        processName = DecryptString(38308) & version.ToString()
                        Try
                            If processes(i).MainModule.ModuleName.Equals(processName & DecryptString(38284)) Then
                                found = True
                                ' This Exit For leaves only the inner numbered-name loop. The If
                                ' found check after that loop is what stops the outer scan over
                                ' processes.
                                Exit For
                            End If
                        Catch ex As Exception
                        End Try
                        Try
                            If processes(i).ProcessName.Equals(processName) Then
                                found = True
                                Exit For
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                    ' Stops scanning the remaining processes once a numbered name has matched.
                    If found Then Exit For
                End If
            Next
            Return found
        End Function
#End Region

#Region " ProcessOpen "
        ''' <summary>
        ''' Uses the same two-way test for a single name, from key 38318. Returns True at the first
        ''' process that matches either way, and False when none match or the process list is empty.
        ''' </summary>
        Friend Function HasMatchingProcess() As Boolean
            Dim processes As Process()
            Dim found As Boolean
            Dim lastIndex As Integer
            Dim i As Integer
            Dim processName As String
            processes = Process.GetProcesses()
            found = False
            lastIndex = processes.Length - 1
            For i = 0 To lastIndex
                processName = DecryptString(38318)
                Try
                    If processes(i).MainModule.ModuleName.Equals(processName & DecryptString(38284)) Then
                        found = True
                        Exit For
                    End If
                Catch ex As Exception
                End Try
                Try
                    If processes(i).ProcessName.Equals(processName) Then
                        found = True
                        Exit For
                    End If
                Catch ex As Exception
                End Try
            Next
            Return found
        End Function
#End Region

#Region " ProcessOpen "
        ''' <summary>
        ''' Behaves like HasMatchingProcess except that the name comes from key 38336.
        ''' </summary>
        Friend Function AnyProcessMatches() As Boolean
            Dim processes As Process()
            Dim found As Boolean
            Dim lastIndex As Integer
            Dim i As Integer
            Dim processName As String
            processes = Process.GetProcesses()
            found = False
            lastIndex = processes.Length - 1
            For i = 0 To lastIndex
                processName = DecryptString(38336)
                Try
                    If processes(i).MainModule.ModuleName.Equals(processName & DecryptString(38284)) Then
                        found = True
                        Exit For
                    End If
                Catch ex As Exception
                End Try
                Try
                    If processes(i).ProcessName.Equals(processName) Then
                        found = True
                        Exit For
                    End If
                Catch ex As Exception
                End Try
            Next
            Return found
        End Function
#End Region

#Region " ProcessOpen "
        ''' <summary>
        ''' The name comes from key 38350. Only the ProcessName test ignores case, by lowering both
        ''' sides; the ModuleName test stays case-sensitive.
        ''' </summary>
        Friend Function HasMatchingProcessIgnoringCase() As Boolean
            Dim processes As Process()
            Dim found As Boolean
            Dim lastIndex As Integer
            Dim i As Integer
            Dim processName As String
            processes = Process.GetProcesses()
            found = False
            lastIndex = processes.Length - 1
            For i = 0 To lastIndex
                processName = DecryptString(38350)
                Try
                    If processes(i).MainModule.ModuleName.Equals(processName & DecryptString(38284)) Then
                        found = True
                        Exit For
                    End If
                Catch ex As Exception
                End Try
                Try
                    ' ToLower uses the current culture's casing rules on both sides.
                    If processes(i).ProcessName.ToLower() = processName.ToLower() Then
                        found = True
                        Exit For
                    End If
                Catch ex As Exception
                End Try
            Next
            Return found
        End Function
#End Region

#Region " ProcessOpen "
        ''' <summary>
        ''' The name comes from key 38368. The ProcessName test also accepts a second name from key
        ''' 38388, which has no ModuleName counterpart.
        ''' </summary>
        Friend Function ProcessListContainsMatch() As Boolean
            Dim processes As Process()
            Dim found As Boolean
            Dim lastIndex As Integer
            Dim i As Integer
            Dim processName As String
            processes = Process.GetProcesses()
            found = False
            lastIndex = processes.Length - 1
            For i = 0 To lastIndex
                processName = DecryptString(38368)
                Try
                    If processes(i).MainModule.ModuleName.Equals(processName & DecryptString(38284)) Then
                        found = True
                        Exit For
                    End If
                Catch ex As Exception
                End Try
                Try
                    ' Or evaluates both Equals calls before testing, unlike OrElse, so a match on
                    ' either name sets found.
                    If processes(i).ProcessName.Equals(processName) Or processes(i).ProcessName.Equals(DecryptString(38388)) Then
                        found = True
                        Exit For
                    End If
                Catch ex As Exception
                End Try
            Next
            Return found
        End Function
#End Region

    End Module
End Namespace
