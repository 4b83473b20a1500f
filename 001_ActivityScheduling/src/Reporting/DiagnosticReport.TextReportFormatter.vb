' Builds the text of one report entry as a single string by appending fragments fetched through
' GetText by numeric id. The output is built in order: a fixed opening block, then a kind-specific
' line ending in a computed width, then a second fixed block, then a kind-specific line padded
' with dashes to lineWidth, and finally a closing block. The details text is built in the first
' kind switch and reused in the second, so the two switches must stay in that order.
Imports System.Text

Namespace Reporting
    Partial Friend Module DiagnosticReport
        Partial Private Class TextReportFormatter
            Inherits FormatterBase

            ''' <summary>
            ''' For Inserted and Updated entries, ToString is called on e.Value, so it must be
            ''' non-null. Kinds other than the four handled ones get only the fixed blocks.
            ''' </summary>
            Public Overrides Function FormatEntry(ByVal e As ErrorInfo) As String
                Dim label As String
                Dim title As String
                Dim details As String
                Dim lineWidth As Integer
                Dim sb As StringBuilder

                label = GetText(54570)
                title = Me.Report.Title
                details = String.Empty
                ' Computed once, before any text is built. Each dash run in the second switch is
                ' lineWidth minus the characters already on its line. New String throws
                ' ArgumentOutOfRangeException if that count is negative, so lineWidth must cover
                ' the longest such line.
                lineWidth = GetLineWidth(title, e)

                sb = New StringBuilder
                ' Every fragment goes through AppendFormat even without arguments, so each fetched
                ' text is parsed as a composite format string. Literal braces must be doubled, and
                ' a placeholder with no matching argument throws FormatException.
                sb.AppendFormat(GetText(80016))
                sb.AppendFormat(GetText(80050))
                sb.AppendFormat(GetText(88046))
                sb.AppendFormat(GetText(88256))
                sb.AppendFormat(GetText(77336), e.Name)
                sb.AppendFormat(GetText(88374))
                sb.AppendFormat(GetText(88420))
                sb.AppendFormat(GetText(80408))
                sb.AppendFormat(GetText(80482))
                sb.AppendFormat(GetText(88466))
                sb.AppendFormat(GetText(80654))
                sb.AppendFormat(GetText(80482))
                sb.AppendFormat(GetText(88466))
                sb.AppendFormat(GetText(80742))
                sb.AppendFormat(GetText(80482))
                sb.AppendFormat(GetText(88466))
                sb.AppendFormat(GetText(80826))
                sb.AppendFormat(GetText(80482))
                sb.AppendFormat(GetText(88548))
                sb.AppendFormat(GetText(80984))
                sb.AppendFormat(GetText(88630))
                ' This title-and-label header run is emitted again, unchanged, after the second
                ' kind switch.
                sb.AppendFormat(GetText(87346), title)
                sb.AppendFormat(GetText(87418), title)
                sb.AppendFormat(GetText(87544), title)
                sb.AppendFormat(GetText(87782), label)
                sb.AppendFormat(GetText(87834), e.Name)
                sb.AppendFormat(GetText(88678))
                sb.AppendFormat(GetText(88738))
                sb.AppendFormat(GetText(81596))
                sb.AppendFormat(GetText(81646))
                sb.AppendFormat(GetText(81688))
                sb.AppendFormat(GetText(70242))
                sb.AppendFormat(GetText(70288))
                sb.AppendFormat(GetText(81930))
                sb.AppendFormat(GetText(81984))
                sb.AppendFormat(GetText(81998))
                sb.AppendFormat(GetText(70652))

                Select Case e.Kind
                    Case EntryKind.Started
                        ' The final argument is 42 plus the lengths of label and name, so a
                        ' 5-character label and a 7-character name give 54.
                        sb.AppendFormat(GetText(88802), label, e.Name, 42 + (Len(label) + Len(e.Name)))

                    ' For Updated, details joins the Contacts, Companies and Groups texts in that
                    ' order, with the separator only between parts present, and stays empty if no
                    ' flag is set. For Inserted, it uses the same text as the Groups part.
                    Case EntryKind.Inserted, EntryKind.Updated
                        If e.Kind = EntryKind.Updated Then
                            If (e.Flags And EntryFlags.Contacts) <> 0 Then
                                details &= GetText(82316)
                            End If
                            If (e.Flags And EntryFlags.Companies) <> 0 Then
                                If details <> String.Empty Then
                                    details &= GetText(5432)
                                End If
                                details &= GetText(82332)
                            End If
                            If (e.Flags And EntryFlags.Groups) <> 0 Then
                                If details <> String.Empty Then
                                    details &= GetText(5432)
                                End If
                                details &= GetText(82300)
                            End If
                        Else
                            details = GetText(82300)
                        End If

                        ' IIf evaluates both GetText branches. The width counts label twice and
                        ' adds 10 for Inserted or 3 for Updated. With label 5, name 7, details 6
                        ' and value "12", Inserted gives 81 + (10 + 7 + 6 + 2 + 10) = 116.
                        sb.AppendFormat(GetText(89460), label, e.Name, e.Value.ToString(), IIf(e.Kind = EntryKind.Inserted, GetText(83154), GetText(83178)), details, 81 + (Len(label) * 2 + Len(e.Name) + Len(details) + Len(e.Value.ToString()) + IIf(e.Kind = EntryKind.Inserted, 10, 3)))

                    Case EntryKind.Cancelled
                        sb.AppendFormat(GetText(89090), label, e.Name, 83 + (Len(label) + Len(e.Name)))

                    Case EntryKind.Completed
                        ' Flags are matched by exact equality, not as a bitmask. A combined or
                        ' unlisted value leaves details empty, and the later tests treat that like
                        ' a failure.
                        Select Case e.Flags
                            Case EntryFlags.Succeeded
                                details = GetText(82688)
                            Case EntryFlags.Failed
                                details = GetText(82702)
                            Case EntryFlags.Aborted
                                details = GetText(82776)
                        End Select

                        ' Only the success text drops the extra fragment and its 6 counted
                        ' characters.
                        sb.AppendFormat(GetText(89850), label, e.Name, details, IIf(details = GetText(82688), "", GetText(83480)), 53 + (Len(label) + Len(e.Name) + Len(details) + IIf(details = GetText(82688), 0, 6)))
                End Select

                sb.AppendFormat(GetText(71016))
                sb.AppendFormat(GetText(83496))
                sb.AppendFormat(GetText(90172))
                sb.AppendFormat(GetText(83672))
                sb.AppendFormat(GetText(70288))
                sb.AppendFormat(GetText(71226))
                sb.AppendFormat(GetText(71238))
                sb.AppendFormat(GetText(71286))
                sb.AppendFormat(GetText(83740))

                Select Case e.Kind
                    Case EntryKind.Started
                        ' With lineWidth 60, label 5 and name 7, this gives 60 - 53 = 7 dashes.
                        sb.AppendFormat(GetText(83808), label, e.Name, New String("-"c, lineWidth - (41 + Len(label) + Len(e.Name))))

                    Case EntryKind.Inserted, EntryKind.Updated
                        ' The IIf term makes the expression Object, hence the CInt. The dash count
                        ' shrinks as details and the value text grow.
                        sb.AppendFormat(GetText(83936), label, e.Name, e.Value.ToString(), IIf(e.Kind = EntryKind.Inserted, GetText(83154), GetText(83178)), details, New String("-"c, CInt(lineWidth - (80 + Len(label) * 2 + Len(details) + Len(e.Value.ToString()) + IIf(e.Kind = EntryKind.Inserted, 10, 3)))))

                    Case EntryKind.Cancelled
                        sb.AppendFormat(GetText(84166), label, e.Name, New String("-"c, lineWidth - (82 + Len(label) + Len(e.Name))))

                    Case EntryKind.Completed
                        ' Success reserves 29 characters and any other outcome 11. The trailing
                        ' arguments give one text for Aborted, another for success and none
                        ' otherwise, plus a last fragment left out only on success.
                        sb.AppendFormat(GetText(84376), label, e.Name, details, IIf(details = GetText(82688), "", GetText(83480)), New String("-"c, CInt(lineWidth - (60 + Len(label) + Len(e.Name) + Len(details) + IIf(details = GetText(82688), 29, 11)))), IIf(details = GetText(82776), GetText(84566), IIf(details = GetText(82688), GetText(84584), "")), IIf(details = GetText(82688), "", GetText(84646)))
                End Select

                sb.AppendFormat(GetText(90342))
                sb.AppendFormat(GetText(88630))
                sb.AppendFormat(GetText(87346), title)
                sb.AppendFormat(GetText(87418), title)
                sb.AppendFormat(GetText(87544), title)
                sb.AppendFormat(GetText(87782), label)
                ' From here the closing block uses no entry data.
                sb.AppendFormat(GetText(90452))
                sb.AppendFormat(GetText(87978))
                sb.AppendFormat(GetText(88738))
                sb.AppendFormat(GetText(84906))
                sb.AppendFormat(GetText(90508))
                sb.AppendFormat(GetText(85130))
                sb.AppendFormat(GetText(85174))
                sb.AppendFormat(GetText(85354))
                sb.AppendFormat(GetText(85412))
                sb.AppendFormat(GetText(70242))
                sb.AppendFormat(GetText(85474))
                sb.AppendFormat(GetText(81930))
                sb.AppendFormat(GetText(70440))
                sb.AppendFormat(GetText(85582))
                sb.AppendFormat(GetText(85766))
                sb.AppendFormat(GetText(78914))
                sb.AppendFormat(GetText(90652))
                sb.AppendFormat(GetText(86058))
                sb.AppendFormat(GetText(70652))
                sb.AppendFormat(GetText(86140))
                sb.AppendFormat(GetText(86310))
                sb.AppendFormat(GetText(86472))
                sb.AppendFormat(GetText(71016))
                sb.AppendFormat(GetText(86520))
                sb.AppendFormat(GetText(86618))
                sb.AppendFormat(GetText(71226))
                sb.AppendFormat(GetText(71238))
                sb.AppendFormat(GetText(71286))
                sb.AppendFormat(GetText(86728))
                sb.AppendFormat(GetText(86874))

                Return sb.ToString()
            End Function

        End Class
    End Module
End Namespace
