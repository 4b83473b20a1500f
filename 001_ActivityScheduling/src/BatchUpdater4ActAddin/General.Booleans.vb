' Maps a loosely typed value, such as a database field or an object with a Text property, to a
' Boolean, returning False for anything unrecognised.
Option Infer Off

Imports Act.Framework
Imports PRIRALIN
Imports System.Net.Mail
Imports Act.Shared
Imports Microsoft.VisualBasic.FileIO
Imports ACT.Framework.DataCaching

Namespace BatchUpdater4ActAddin

Partial Public Module General

    Friend Function ConvertToBoolean(ByVal e As Object) As Boolean
        If TypeOf (e) Is DBNull Then Return False
        If TypeOf (e) Is Boolean Then Return CBool(e)
        If e Is Nothing Then Return False
        ' Only positive Integers are true, so 0 and -1 give False; other numeric types such as
        ' Long go on to the Text checks.
        If TypeOf (e) Is Integer Then Return (CInt(e) > 0)

        ' e.Text is late-bound, so a value without a Text member throws and the Catch returns
        ' False.
        Try
            If e.Text.ToString = "true" Then Return True
            ' Only the first three letters are compared, so "Yesterday" also returns True.
            If LCase(Mid(e.Text.ToString, 1, 3)) = "yes" Then Return True
            If LCase(Mid(e.Text.ToString, 1, 4)) = "wahr" Then Return True
            If LCase(Mid(e.Text.ToString, 1, 8)) = "checked" Then Return True
            If Len(e.Text.ToString) = 1 And LCase(e.Text.ToString) = "x" Then Return True
            If Len(e.Text.ToString) = 1 And LCase(e.Text.ToString) = "1" Then Return True
            If Len(e.Text.ToString) = 1 And LCase(e.Text.ToString) = "j" Then Return True
            If Len(e.Text.ToString) = 2 And LCase(e.Text.ToString) = "ja" Then Return True
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

End Module

End Namespace
