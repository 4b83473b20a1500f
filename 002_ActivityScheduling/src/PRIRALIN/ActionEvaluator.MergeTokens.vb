' Helpers for a text-merging class: comparing two strings by character-code sums, mapping entity
' types to display labels, and expanding "[FirstContact]" merge tokens in a text. Tokens are
' expanded with field values read from a source object, which may first be switched to the
' contact's company or first group. Errors are caught and shown in a message box unless
' _hideErrors is set, and the method then returns what it had assigned so far.
Imports System.Runtime.CompilerServices
Imports Act.Framework
Imports Act.Framework.Contacts
Imports Act.Framework.Companies
Imports Act.Framework.Groups

Namespace PRIRALIN
Partial Public Class ActionEvaluator

    <MethodImpl(MethodImplOptions.NoInlining)> _
    Private Function HasMatchingTokens(ByVal first As String, ByVal second As String) As Boolean
        ' Each string is reduced to the sum of its Asc character codes and only the sums are
        ' compared, so anagrams match: "ab" gives 97+98=195 and "ba" gives 98+97=195, so the
        ' result is True. An empty string gives Len-1 = -1, its loop never runs and its sum is 0.
        Dim result As Boolean
        Dim index, firstSum, secondSum, firstLast, secondLast As Integer

        firstSum = 0
        secondSum = 0
        firstLast = Len(first) - 1
        For index = 0 To firstLast
            firstSum += Asc(first.Chars(index))
        Next

        secondLast = Len(second) - 1
        For index = 0 To secondLast
            secondSum += Asc(second.Chars(index))
        Next

        If firstSum <> secondSum Then
            result = False
        Else
            result = True
        End If

        Return result
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)> _
    Private Function GetEntityLabel(ByVal entity As EntityType) As String
        ' Contact and SecondaryContact both map to "Contact". Any other entity value matches no
        ' case, so label is never assigned and the function returns Nothing.
        Dim label As String
        Try
            Select Case entity
                Case EntityType.Company
                    label = "Company"

                Case EntityType.Note
                    label = "Notes"

                Case EntityType.Group
                    label = "Groups"

                Case EntityType.Contact
                    label = "Contact"

                Case EntityType.Opportunity
                    label = "Opportunities"

                Case EntityType.Product
                    label = "Product"

                Case EntityType.Activity
                    label = "Activity"

                Case EntityType.History
                    label = "Interaction History"

                Case EntityType.SecondaryContact
                    label = "Contact"
            End Select

        Catch ex As Exception
            If Not Me._hideErrors Then
                MsgBox("Report.EntityFriendlyName" & vbCrLf & ex.Message)
            End If
        End Try

        Return label
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)> _
    Private Function ExpandMergeTokens(ByVal text As String, ByVal source As Object) As String
        ' progress is included in the error message, so the failing stage is reported with the
        ' exception.
        Dim result, progress As String
        Dim original As Object
        Dim startPos, length As Integer
        Dim token, fullToken, value, prefix As String
        Dim sourceContact As Contact
        Dim linkedCompany As Company
        Dim groupContact As Contact
        Dim contactGroups As GroupList

        Try
            ' The caller's source is kept so that each token can start again from it.
            original = source
            progress = ""

            ' The search is case-insensitive (CompareMethod.Text), so the marker is found in any
            ' capitalisation.
            Do While InStr(text, "[FirstContact]", CompareMethod.Text) > 0
                ' Any redirection to a company or group made for the previous token is undone
                ' here.
                source = original
                progress = ""
                startPos = InStr(text, "[FirstContact]", CompareMethod.Text) + 1
                length = InStr(text, "", CompareMethod.Text) - startPos
                token = Mid(text, startPos, length)
                fullToken = token
                progress = ""

                ' When the token carries a prefix, the prefix picks which record related to the
                ' contact supplies the field.
                If InStr(token, "", CompareMethod.Text) > 0 Then
                    progress = ""
                    progress = ""
                    progress = ""
                    prefix = Trim(Mid(token, 1, InStr(token, "", CompareMethod.Text) - 1))

                    Select Case prefix
                        Case "", "", "", ""
                            ' The source must be a Contact here. If it has no linked company, the
                            ' token is cleared, which gives an empty value.
                            sourceContact = CType(source, Contact)
                            linkedCompany = GetActFramework().Companies.GetCompany(sourceContact)
                            If linkedCompany Is Nothing Then
                                token = ""
                            Else
                                source = linkedCompany
                            End If

                        Case "", ""
                            groupContact = CType(source, Contact)
                            ' Only the first group is used. With no groups, the source stays the
                            ' contact itself.
                            contactGroups = GetActFramework().Groups.GetGroups(groupContact, Nothing)
                            If contactGroups.Count > 0 Then
                                source = contactGroups(0)
                            End If
                    End Select

                    progress = ""
                    ' The prefix is removed only when the token was not cleared above.
                    If token <> "" Then
                        token = Mid(token, InStr(token, "", CompareMethod.Text) + 1, Len(token))
                    End If
                End If

                progress = ""
                progress = ""
                If token = "" Then
                    progress = ""
                    value = ""
                Else
                    progress = ""
                    value = ActivityScheduling.ActivityHelpers.GetFieldValue(source, token, False, False, True)
                End If

                progress = ""
                ' The four named tokens are replaced even when IsValidComponent rejects them.
                ' Their text comes from a property read by CallByName on the source, not from
                ' value.
                If IsValidComponent(source, fullToken) Or fullToken.Equals("Investment") Or fullToken.Equals("Platform Provider") Or fullToken.Equals("Deal") Or fullToken.Equals("Fund of Funds") Then
                    progress = ""
                    If fullToken.Equals("Investment") Or fullToken.Equals("Platform Provider") Or fullToken.Equals("Deal") Or fullToken.Equals("Fund of Funds") Then
                        ' A count of -1 replaces every case-insensitive occurrence at once, so
                        ' repeated tokens are resolved in a single pass.
                        text = Replace(text, "[FirstContact]" & fullToken & "", CallByName(source, "", CallType.Get).ToString(), 1, -1, CompareMethod.Text)
                    Else
                        text = Replace(text, "[FirstContact]" & fullToken & "", value, 1, -1, CompareMethod.Text)
                    End If
                Else
                    progress = ""
                    ' Rejected tokens are not given a value. The marker is replaced with a
                    ' rewrapped copy of the token text instead.
                    text = Replace(text, "[FirstContact]" & fullToken & "", "" & fullToken & "", 1, -1, CompareMethod.Text)
                End If
            Loop

            progress = ""
            ' These calls use String.Replace, which is case-sensitive, unlike the Text-compare
            ' calls in the loop. The "[FirstContact]" marker is written back only after the loop
            ' has ended, so it cannot start another pass.
            text = text.Replace("", "[FirstContact]")
            text = text.Replace("", "")
            text = text.Replace("", "")
            text = text.Replace("", "")
            text = text.Replace("", "")
            result = text
        Catch ex As Exception
            If Not Me._hideErrors Then
                MsgBox("Report.GetAddressBlockText" & vbCrLf & progress & vbCrLf & ex.Message)
            End If
        End Try

        Return result
    End Function
End Class
End Namespace
