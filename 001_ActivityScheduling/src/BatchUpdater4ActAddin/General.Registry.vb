Imports Microsoft.Win32

Namespace BatchUpdater4ActAddin
Partial Public Module General

#Region " Connectivity "

    ''' <summary>
    ''' Checks whether the computer currently has a network connection.
    ''' </summary>
    ''' <returns>True when a LAN, modem or proxy connection is present, or RAS is installed.</returns>
    ''' <remarks></remarks>
    Friend Function IsNetworkConnected() As Boolean
        Dim lFlags As Long

        ' When the call reports failure, the flags are not examined and the result is False.
        If InternetGetConnectedState(lFlags, 0) Then
            ' Only bits 2, 1, 4 and 16 count as connected. Any other combination of flags gives
            ' False, even when the call itself succeeds.
            If (lFlags And 2) <> 0 Then
                ' LAN connection
                IsNetworkConnected = True
            ElseIf (lFlags And 1) <> 0 Then
                ' Modem connection
                IsNetworkConnected = True
            ElseIf (lFlags And 4) <> 0 Then
                ' Proxy connection
                IsNetworkConnected = True
            ElseIf (lFlags And 16) <> 0 Then
                ' RAS installed
                IsNetworkConnected = True
            Else
                IsNetworkConnected = False
            End If
        Else
            IsNetworkConnected = False
        End If
    End Function

#End Region

#Region " Registry Functions "

    ''' <summary>
    ''' Writes a value to the registry, creating each key along the path, with configurable options for whether errors are shown.
    ''' </summary>
    ''' <param name="objHive">The RegistryHive in which to write the value. 0 means HKEY_CURRENT_USER.</param>
    ''' <param name="strSubKey">The path to the key to write to.</param>
    ''' <param name="strFieldName">The name of the field to write.</param>
    ''' <param name="aFieldValue">The value to write.</param>
    ''' <param name="bError">True to suppress the error message.</param>
    ''' <returns>Whether the value was written.</returns>
    ''' <remarks></remarks>
    Friend Function TrySetRegistryValue(ByVal objHive As RegistryHive, ByVal strSubKey As Object, ByVal strFieldName As Object, ByVal aFieldValue As Object, Optional ByVal bError As Boolean = False) As Boolean
        Dim rk As RegistryKey = Nothing
        Dim rkSub As RegistryKey = Nothing
        Dim Patharray() As String

        Try
            ' # Assign the RegistryKey Hive # 
            If objHive = 0 Then
                ' 0 is not a defined RegistryHive member, so a caller that leaves the hive unset
                ' writes under HKEY_CURRENT_USER here. The other routines have no such fallback.
                objHive = RegistryHive.CurrentUser
            End If
            rk = Nothing
            rkSub = Nothing

            ' A hive not listed here leaves rk as Nothing, so the first CreateSubKey throws and
            ' the routine reports failure.
            Select Case objHive
                Case RegistryHive.ClassesRoot
                    rk = Registry.ClassesRoot
                Case RegistryHive.CurrentUser
                    rk = Registry.CurrentUser
                Case RegistryHive.LocalMachine
                    rk = Registry.LocalMachine
                Case RegistryHive.Users
                    rk = Registry.Users
                Case RegistryHive.PerformanceData
                    rk = Registry.PerformanceData
                Case RegistryHive.CurrentConfig
                    rk = Registry.CurrentConfig
                Case RegistryHive.DynData
                    rk = Registry.PerformanceData
            End Select

            '# Separate the keys into an array #
            Patharray = Split(CStr(strSubKey), "\", -1, CompareMethod.Text)

            '# Now that the array is set up, we can use it to iteratively walk down the registry.
            Dim I As Int32
            ' Each pass descends one level. For example, "A\B\C" splits into three names: A is
            ' created or opened under the root, then B under A, then C under B, and the value
            ' lands in C.
            For I = 0 To Patharray.Length - 1
                If rkSub IsNot Nothing Then
                    ' CreateSubKey makes the key when it is missing and leaves an existing one
                    ' intact. The key is then reopened writable so the next level and SetValue can
                    ' write through it.
                    rkSub.CreateSubKey(Patharray(I))
                    rkSub = rkSub.OpenSubKey(Patharray(I), True)
                Else
                    rk.CreateSubKey(Patharray(I))
                    rkSub = rk.OpenSubKey(Patharray(I), True)
                End If
            Next
            ' Split always yields at least one name, so the loop has set rkSub before this call.
            ' The stored registry type follows the runtime type of aFieldValue: an Integer becomes
            ' a DWORD and a String a string value.
            rkSub.SetValue(strFieldName, aFieldValue)
            Return True
        Catch ex As Exception
            If bError = False Then
                ' The hive name shown is the one after the 0 fallback.
                MsgBox("Error while attempting to write the value for field '" & CStr(strFieldName) & "' in hive '" & [Enum].GetName(GetType(RegistryHive), objHive) & "':" & vbNewLine & ex.Message)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes a value to the registry, creating each key along the path.
    ''' </summary>
    ''' <param name="objHive">The RegistryHive in which to write the value.</param>
    ''' <param name="strSubKey">The path to the key to write to.</param>
    ''' <param name="strFieldName">The name of the field to write.</param>
    ''' <param name="aFieldValue">The value to write.</param>
    ''' <param name="bError">Not used.</param>
    ''' <returns>True once the value has been written.</returns>
    ''' <remarks></remarks>
    Friend Function SetRegistryValue(ByVal objHive As RegistryHive, ByVal strSubKey As Object, ByVal strFieldName As Object, ByVal aFieldValue As Object, Optional ByVal bError As Boolean = False) As Boolean
        Dim rk As RegistryKey = Nothing
        Dim rkPS As RegistryKey = Nothing
        Dim Patharray() As String

        ' With no Try here, any registry error, including a hive not listed, reaches the caller as
        ' an exception instead of a False result.
        Select Case objHive
            Case RegistryHive.ClassesRoot
                rk = Registry.ClassesRoot
            Case RegistryHive.CurrentUser
                rk = Registry.CurrentUser
            Case RegistryHive.LocalMachine
                rk = Registry.LocalMachine
            Case RegistryHive.Users
                rk = Registry.Users
            Case RegistryHive.PerformanceData
                rk = Registry.PerformanceData
            Case RegistryHive.CurrentConfig
                rk = Registry.CurrentConfig
            Case RegistryHive.DynData
                rk = Registry.PerformanceData
        End Select

        '# Find the proper subkey #
        Patharray = Split(CStr(strSubKey), "\", -1, CompareMethod.Text)

        '# Now that the array is set up, we can use it to iteratively walk down the registry.
        Dim I As Int32
        For I = 0 To Patharray.Length - 1
            If rkPS IsNot Nothing Then
                rkPS.CreateSubKey(Patharray(I))
                rkPS = rkPS.OpenSubKey(Patharray(I), True)
            Else
                rk.CreateSubKey(Patharray(I))
                rkPS = rk.OpenSubKey(Patharray(I), True)
            End If
        Next
        rkPS.SetValue(strFieldName, aFieldValue)
        ' This is reached only after a successful write, so this routine never returns False.
        Return True
    End Function

    ''' <summary>
    ''' Writes an integer value to the registry, creating each key along the path.
    ''' </summary>
    ''' <param name="objHive">The RegistryHive in which to write the value.</param>
    ''' <param name="strSubKey">The path to the key to write to.</param>
    ''' <param name="strFieldName">The name of the field to write.</param>
    ''' <param name="iFieldValue">The value to write.</param>
    ''' <returns>Whether the value was written.</returns>
    ''' <remarks></remarks>
    Friend Function SaveRegistryIntValue(ByVal objHive As RegistryHive, ByVal strSubKey As Object, ByVal strFieldName As Object, ByVal iFieldValue As Integer) As Boolean
        Dim Patharray() As String

        Try
            Dim rk As RegistryKey = Nothing
            Dim rkPS As RegistryKey = Nothing

            Select Case objHive
                Case RegistryHive.ClassesRoot
                    rk = Registry.ClassesRoot
                Case RegistryHive.CurrentUser
                    rk = Registry.CurrentUser
                Case RegistryHive.LocalMachine
                    rk = Registry.LocalMachine
                Case RegistryHive.Users
                    rk = Registry.Users
                Case RegistryHive.PerformanceData
                    rk = Registry.PerformanceData
                Case RegistryHive.CurrentConfig
                    rk = Registry.CurrentConfig
                Case RegistryHive.DynData
                    rk = Registry.PerformanceData
            End Select

            '# Find the proper subkey #
            Patharray = Split(CStr(strSubKey), "\", -1, CompareMethod.Text)

            Dim I As Int32
            For I = 0 To Patharray.Length - 1
                If rkPS IsNot Nothing Then
                    rkPS.CreateSubKey(Patharray(I))
                    rkPS = rkPS.OpenSubKey(Patharray(I), True)
                Else
                    rk.CreateSubKey(Patharray(I))
                    rkPS = rk.OpenSubKey(Patharray(I), True)
                End If
            Next
            ' iFieldValue is an Integer, so the value is always stored as a DWORD.
            rkPS.SetValue(strFieldName, iFieldValue)
            Return True
        Catch ex As Exception
            ' Every failure, including a hive not listed, is swallowed here with no message to the
            ' user.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes an integer value to the registry, creating each key along the path.
    ''' </summary>
    ''' <param name="objHive">The RegistryHive in which to write the value.</param>
    ''' <param name="strSubKey">The path to the key to write to.</param>
    ''' <param name="strFieldName">The name of the field to write.</param>
    ''' <param name="iFieldValue">The value to write.</param>
    ''' <returns>Whether the value was written.</returns>
    ''' <remarks></remarks>
    Friend Function WriteRegistryIntValue(ByVal objHive As RegistryHive, ByVal strSubKey As Object, ByVal strFieldName As Object, ByVal iFieldValue As Integer) As Boolean
        Dim Patharray() As String

        Try
            Dim rk As RegistryKey = Nothing
            Dim rkPS As RegistryKey = Nothing

            Select Case objHive
                Case RegistryHive.ClassesRoot
                    rk = Registry.ClassesRoot
                Case RegistryHive.CurrentUser
                    rk = Registry.CurrentUser
                Case RegistryHive.LocalMachine
                    rk = Registry.LocalMachine
                Case RegistryHive.Users
                    rk = Registry.Users
                Case RegistryHive.PerformanceData
                    rk = Registry.PerformanceData
                Case RegistryHive.CurrentConfig
                    rk = Registry.CurrentConfig
                Case RegistryHive.DynData
                    rk = Registry.PerformanceData
            End Select

            '# Find the proper subkey #
            Patharray = Split(CStr(strSubKey), "\", -1, CompareMethod.Text)

            Dim I As Int32
            For I = 0 To Patharray.Length - 1
                If rkPS IsNot Nothing Then
                    rkPS.CreateSubKey(Patharray(I))
                    rkPS = rkPS.OpenSubKey(Patharray(I), True)
                Else
                    rk.CreateSubKey(Patharray(I))
                    rkPS = rk.OpenSubKey(Patharray(I), True)
                End If
            Next
            ' iFieldValue is an Integer, so the value is always stored as a DWORD.
            rkPS.SetValue(strFieldName, iFieldValue)
            Return True
        Catch ex As Exception
            ' Every failure, including a hive not listed, is swallowed here with no message to the
            ' user.
            Return False
        End Try
    End Function

#End Region

End Module
End Namespace
