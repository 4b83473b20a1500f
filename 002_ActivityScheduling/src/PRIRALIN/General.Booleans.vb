' Converts a loosely typed value to Boolean. DBNull and Nothing give False, a Boolean passes
' through unchanged, and an Integer is True only when positive. Any other value is read late-bound
' through CallByName, and its string form goes through a chain of prefix and length tests.
#Region "Imports"

Imports System.IO.Ports
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Reflection
Imports System.Security.Permissions

Imports Microsoft.Win32

Imports Act.Win32.WinAPI
Imports Act.Shared
Imports Act.Shared.Collections
Imports PRIRALIN.KLib.Convert
Imports PRIRALIN.KLib.Forms
Imports PRIRALIN.KLib.Objects
Imports PRIRALIN.KLib.String
Imports PRIRALIN.KLib.Directory
Imports PRIRALIN.KLib.Registry

#End Region

Namespace PRIRALIN
Partial Public Module General

#Region "Forms"

#Region "DataGrid"
#End Region


#End Region

    ''' <summary>
    ''' Never throws, because each typed branch returns and the late-bound branch traps every
    ''' exception.
    ''' </summary>
    Friend Function ConvertToBool(o As Object) As Boolean
        If TypeOf o Is DBNull Then
            Return False
        ElseIf TypeOf o Is Boolean Then
            Return CBool(o)
        ElseIf o Is Nothing Then
            Return False
        ElseIf TypeOf o Is Integer Then
            ' Only strictly positive values count: 5 gives True, while 0 and -2 give False. Long
            ' and Short skip this branch.
            If CInt(o) > 0 Then
                Return True
            Else
                Return False
            End If
        End If

        Try
            If CallByName(o, "", CallType.Get).ToString() = "" Then
                Return True
            ElseIf UCase(Mid(CallByName(o, "", CallType.Get).ToString(), 1, 3)) = "" Then
                Return True
            ElseIf UCase(Mid(CallByName(o, "", CallType.Get).ToString(), 1, 4)) = "" Then
                Return True
            ElseIf UCase(Mid(CallByName(o, "", CallType.Get).ToString(), 1, 8)) = "" Then
                Return True
            ElseIf Len(CallByName(o, "", CallType.Get).ToString()) = 1 And UCase(CallByName(o, "", CallType.Get).ToString()) = "" Then
                Return True
            ElseIf Len(CallByName(o, "", CallType.Get).ToString()) = 1 And UCase(CallByName(o, "", CallType.Get).ToString()) = "" Then
                Return True
            ElseIf Len(CallByName(o, "", CallType.Get).ToString()) = 1 And UCase(CallByName(o, "", CallType.Get).ToString()) = "" Then
                Return True
            ElseIf Len(CallByName(o, "", CallType.Get).ToString()) = 2 And UCase(CallByName(o, "", CallType.Get).ToString()) = "" Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' Any failure of the member read or ToString yields False.
            Return False
        End Try
    End Function

End Module
End Namespace
