Imports System.Runtime.CompilerServices

Namespace PRIRALIN
Partial Public Class ActionEvaluator

    ' Whether error messages are hidden

    ''' <summary>
    ''' Determine whether text is a valid entry for the type of obj
    ''' </summary>
    ''' <param name="o">control to be checked against</param>
    ''' <param name="s">text to be checked</param>
    ''' <returns>true or false</returns>
    <MethodImpl(MethodImplOptions.NoInlining)> _
    Private Function IsValidComponent(ByVal o As Object, ByVal s As String) As Boolean

        Dim names As String = Nothing
        Dim items() As String
        Dim found As Boolean

        Try

            ' A Nothing o throws here and ends in the catch, which returns False.
            Dim sO As String = o.GetType.ToString() ' Get the class type

            ' Pick the list by the class type
            If sO = "KQCSerialUI.cButton" Then

                names = ""

            ElseIf sO = "KQCSerialUI.cCheck" Then

                names = ""

            ElseIf sO = "" Then

                names = ""

            End If

            ' A prefix before vbLf picks the list instead
            If s.Contains(vbLf) Then

                Dim prefix As String = ""
                ' InStr is 1-based, so the prefix is the text before the first vbLf: "ab" & vbLf &
                ' "cd" gives 3, and Mid takes "ab".
                prefix = Mid(s, 1, InStr(s, vbLf, CompareMethod.Text) - 1)

                Dim key As String = Trim(prefix)

                ' If no case matches, the class-type list stays and s keeps its prefix line.
                Select Case key

                    Case "", "", "", ""

                        names = ""
                        ' Replace uses the untrimmed prefix so it matches the text exactly, and it
                        ' removes every occurrence, not just the first.
                        s = Replace(s, prefix & vbLf, "")

                    Case "", "", ""

                        names = ""
                        s = Replace(s, prefix & vbLf, "")

                    Case "", ""

                        names = ""
                        s = Replace(s, prefix & vbLf, "")

                End Select

            End If

            ' Split into array
            items = ActivityScheduling.ActivityHelpers.SplitNames(names, SplitOptions.SplitMode.None, True, False)
            found = False

            ' Check each item
            For i As Integer = 0 To items.Length - 1

                ' Both sides are trimmed, so surrounding spaces never cause a mismatch.
                If Trim(items(i)) = Trim(s) Then

                    found = True
                    Exit For

                End If

            Next

            Return found

        Catch ex As Exception

            If Not _hideErrors Then

                MsgBox("Sth wrong on Level 1: want to find " & s & " is null is " & CStr(o Is Nothing) & " and is: " & ex.ToString & " and error: " & ex.Message, MsgBoxStyle.OkOnly, Nothing)

            End If

        End Try

        Return False

    End Function

End Class
End Namespace
