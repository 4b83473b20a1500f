Namespace PRIRALIN

    Partial Public Module General

        ''' <summary>
        ''' Scans all processes for the first whose trimmed main window title or process name
        ''' matches the base name or a name carrying a version number. It asks that one process to
        ''' close, then force-stops it. Only the first match is acted on.
        ''' </summary>
        Friend Sub KillMatchingProcessesA()
            Dim processes As Process() = Process.GetProcesses()
            Dim target As Process = Nothing

            Dim lastIndex, i As Integer
            Dim name As String
            Dim version As Integer

            lastIndex = processes.Length - 1

            For i = 0 To lastIndex
                name = GetString(33752)

                ' Reading a window title can throw for processes this account cannot inspect.
                ' Swallowing it lets the scan move on to the next process.
                Try
                    If processes(i).MainWindowTitle.Trim = name & GetString(33770) Then
                        target = processes(i)
                        Exit For
                    End If
                Catch ex As Exception
                End Try

                Try
                    If processes(i).ProcessName = name Then
                        target = processes(i)
                        Exit For
                    End If
                Catch ex As Exception
                End Try

                ' Version candidates count down from the current year minus 1998 to 7. For
                ' example, in 2010 it tries 12, 11, 10, 9, 8 and 7.
                version = Now.Year - 1998
                While version >= 7
                    name = GetString(33794) & CStr(version)

                    Try
                        If processes(i).MainWindowTitle.Trim = name & GetString(33770) Then
                            target = processes(i)
                            ' Exit While leaves only the version loop. The check after the loop
                            ' then ends the outer scan.
                            Exit While
                        End If
                    Catch ex As Exception
                    End Try

                    Try
                        If processes(i).ProcessName = name Then
                            target = processes(i)
                            Exit While
                        End If
                    Catch ex As Exception
                    End Try

                    version += -1
                End While

                ' Without this, the next process would run and could overwrite the match already
                ' found.
                If target IsNot Nothing Then Exit For
            Next

            If target IsNot Nothing Then
                ' This asks the process to close its main window so it can shut down normally
                ' before being forced.
                target.CloseMainWindow()

                Try
                    Dim startTime As Date = Now

                    ' VB's And evaluates both operands on every pass. The process gets up to 15
                    ' seconds, polled every 100 ms, to exit by itself.
                    Do While Not target.HasExited And New TimeSpan(Now.Ticks - startTime.Ticks).TotalSeconds < 15
                        Threading.Thread.Sleep(100)
                    Loop

                    ' Kill is repeated every 3 seconds until HasExited reports true. Any
                    ' exception, such as access denied, ends the whole wait silently.
                    Do While Not target.HasExited
                        target.Kill()
                        startTime = Now
                        Do While Not target.HasExited And New TimeSpan(Now.Ticks - startTime.Ticks).TotalSeconds < 3
                            Threading.Thread.Sleep(100)
                        Loop
                    Loop
                Catch ex As Exception
                End Try
            End If

        End Sub

        ''' <summary>
        ''' Same close-then-force sequence as KillMatchingProcessesA, but it matches a single name
        ''' with no version variants.
        ''' </summary>
        Friend Sub WaitAndKillMatchingProcesses()
            Dim processes As Process() = Process.GetProcesses()
            Dim target As Process = Nothing

            Dim lastIndex, i As Integer
            Dim name As String

            lastIndex = processes.Length - 1

            For i = 0 To lastIndex
                name = GetString(33804)

                Try
                    If processes(i).MainWindowTitle.Trim = name & GetString(33770) Then
                        target = processes(i)
                        Exit For
                    End If
                Catch ex As Exception
                End Try

                Try
                    If processes(i).ProcessName = name Then
                        target = processes(i)
                        Exit For
                    End If
                Catch ex As Exception
                End Try
            Next

            If target IsNot Nothing Then
                target.CloseMainWindow()

                Try
                    Dim startTime As Date = Now

                    Do While Not target.HasExited And New TimeSpan(Now.Ticks - startTime.Ticks).TotalSeconds < 15
                        Threading.Thread.Sleep(100)
                    Loop

                    Do While Not target.HasExited
                        target.Kill()
                        startTime = Now
                        Do While Not target.HasExited And New TimeSpan(Now.Ticks - startTime.Ticks).TotalSeconds < 3
                            Threading.Thread.Sleep(100)
                        Loop
                    Loop
                Catch ex As Exception
                End Try
            End If

        End Sub

        ''' <summary>
        ''' Same close-then-force sequence, but for a different single name with no version
        ''' variants.
        ''' </summary>
        Friend Sub KillProcessesWithRetry()
            Dim processes As Process() = Process.GetProcesses()
            Dim target As Process = Nothing

            Dim lastIndex, i As Integer
            Dim name As String

            lastIndex = processes.Length - 1

            For i = 0 To lastIndex
                name = GetString(33822)

                Try
                    If processes(i).MainWindowTitle.Trim = name & GetString(33770) Then
                        target = processes(i)
                        Exit For
                    End If
                Catch ex As Exception
                End Try

                Try
                    If processes(i).ProcessName = name Then
                        target = processes(i)
                        Exit For
                    End If
                Catch ex As Exception
                End Try
            Next

            If target IsNot Nothing Then
                target.CloseMainWindow()

                Try
                    Dim startTime As Date = Now

                    Do While Not target.HasExited And New TimeSpan(Now.Ticks - startTime.Ticks).TotalSeconds < 15
                        Threading.Thread.Sleep(100)
                    Loop

                    Do While Not target.HasExited
                        target.Kill()
                        startTime = Now
                        Do While Not target.HasExited And New TimeSpan(Now.Ticks - startTime.Ticks).TotalSeconds < 3
                            Threading.Thread.Sleep(100)
                        Loop
                    Loop
                Catch ex As Exception
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Same close-then-force sequence, but for a different single name with no version
        ''' variants.
        ''' </summary>
        Friend Sub TerminateMatchingProcesses()
            Dim processes As Process() = Process.GetProcesses()
            Dim target As Process = Nothing

            Dim lastIndex, i As Integer
            Dim name As String

            lastIndex = processes.Length - 1

            For i = 0 To lastIndex
                name = GetString(33836)

                Try
                    If processes(i).MainWindowTitle.Trim = name & GetString(33770) Then
                        target = processes(i)
                        Exit For
                    End If
                Catch ex As Exception
                End Try

                Try
                    If processes(i).ProcessName = name Then
                        target = processes(i)
                        Exit For
                    End If
                Catch ex As Exception
                End Try
            Next

            If target IsNot Nothing Then
                target.CloseMainWindow()

                Try
                    Dim startTime As Date = Now

                    Do While Not target.HasExited And New TimeSpan(Now.Ticks - startTime.Ticks).TotalSeconds < 15
                        Threading.Thread.Sleep(100)
                    Loop

                    Do While Not target.HasExited
                        target.Kill()
                        startTime = Now
                        Do While Not target.HasExited And New TimeSpan(Now.Ticks - startTime.Ticks).TotalSeconds < 3
                            Threading.Thread.Sleep(100)
                        Loop
                    Loop
                Catch ex As Exception
                End Try
            End If
        End Sub

    End Module

End Namespace
