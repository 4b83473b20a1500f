' Helper functions for cleaning HTML-like text and testing values, gathered in one shared module.
' NormalizeText runs the input through a long fixed series of regex and literal replacements. It
' collapses whitespace, cuts delimited spans and table rows, and rewrites block tags into {PAR}
' and {BR} markers; each pass works on the output of the one before it, so their order matters.
' AreEquivalentText, IsBlankValue and GetPrimaryIPAddress share no state with it or with each
' other, so each can be called on its own.
Imports System.Xml
Imports System.Xml.XPath
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports System.Reflection
Imports Act.Common.ExtensionMethods
Imports System.Drawing
Imports Act.Common
Imports System.Net.NetworkInformation


Namespace BatchUpdater4ActAddin
Partial Public Module General

    '-----------------------------------------------------------------------------------------------------------------

    Friend Function NormalizeText(ByVal e As Object) As String
        ' sCleaned is the working copy that every pass below overwrites; if any step throws, the
        ' catch block returns the untransformed input instead of a partial result.
        Dim sCleaned As String = Nz(e, "")
        Try
            ' iTag stays 0 throughout, so the searches in the span-removal loop below start at
            ' iStart and iStart + 1.
            Dim iTag = 0
            ' replace possible nonbreaking spaces with regular space
            sCleaned = sCleaned.Replace(ChrW(160), " ")
            ' Removing sets of whitespaces
            sCleaned = Regex.Replace(sCleaned, "(?:\s+)+", " ", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            sCleaned = sCleaned.Replace(Chr(13), "")
            ' Removing <options>- and <select>-tags
            sCleaned = Regex.Replace(sCleaned, "</?(select|options)\b[^>]*>", String.Empty, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            ' Each whole <tr ...>...</tr> element is removed, and the tempered token stops at the
            ' first closing tag. Without RegexOptions.Singleline, "." does not match a newline;
            ' the whitespace collapse above is what lets rows that spanned several lines match
            ' here.
            sCleaned = Regex.Replace(sCleaned, "<tr\b[^>]*>(?:(?!</tr).)*</tr>", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)

            ' With the bound at 0, the loop body runs exactly once.
            Const iLoopmax As Integer = 0

            For i = 0 To iLoopmax
                ' Removes a whole <table>...</table> block unless "</tr>" immediately follows its
                ' closing tag.
                sCleaned = Regex.Replace(sCleaned, "(<table\b[^>]*>(?:(?!</table).)*</table>)(?!</tr>)", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            Next

            ' arrStart(t) and arrEnd(t) form a pair. Everything from a start marker through the
            ' next end marker after it is cut, markers included. For "a<!--- x -->b", iStart = 1
            ' and iEnd = 9, so Remove(1, 11) leaves "ab".
            Dim arrStart As String() = {vbCrLf, vbCr, vbLf, "<!---", "<!--*", "}/*", ")/*", "*/"}
            Dim arrEnd As String() = {vbCrLf, vbCr, vbLf, "-->", "*-->", ")/*", "{/*", "*/"}

            For t = 0 To 7
                Dim iStart As Integer = 0
                Dim iEnd As Integer = 0
                Do
                    ' After a cut, iStart stays at the cut position, so the next search resumes
                    ' where the removed span began and finds adjacent spans too.
                    iStart = sCleaned.IndexOf(arrStart(t), iStart + iTag)
                    ' The end marker is searched from at least one character past the start, so
                    ' for pairs whose start and end markers are identical, the span runs between
                    ' two separate occurrences.
                    iEnd = sCleaned.IndexOf(arrEnd(t), iStart + iTag + 1)
                    If (iStart <> -1) And (iEnd <> -1) Then
                        ' The removed length adds the end marker's length so the closing delimiter
                        ' goes as well.
                        sCleaned = sCleaned.Remove(iStart, iEnd - iStart + arrEnd(t).Length)
                    End If
                Loop While ((iStart <> -1) And (iEnd <> -1))
            Next

            sCleaned = sCleaned.Replace("<tr></tr>", " ")
            ' arrSearchfor and arrReplacewith are paired by index, and the pairs are applied in
            ' array order, so an earlier replacement changes what later patterns can match. For
            ' example, "<br>" becomes "{BR}" at index 10.
            Dim arrSearchfor As String() = {"numScale prozentscale",
                                            "<font color=""#00ff00"">",
                                            "</font>",
                                            "</td>",
                                            "<td>",
                                            "<td",
                                            "<a name=""uebersetzung"">Zusammenfassung</a>",
                                            "<a name=""zusammenfassung"">Übersetzung</a>",
                                            "<title></title>",
                                            "<script language=""javascript"">document.getElementById(""fontlink"").style.display = ""none"";</script>",
                                            "<br>",
                                            "NTCData.dict.T9n.1440273453218",
                                            "<par>",
                                            "</par>",
                                            "<text>",
                                            "</text>",
                                            "<span></span>",
                                            "<div></div>",
                                            "<p></p>",
                                            "<b></b>",
                                            "<span",
                                            "</span>",
                                            "<h2></h2>",
                                            "<a>",
                                            "</td>",
                                            "<td>",
                                            "<a/>",
                                            "</a>",
                                            "<b></b>",
                                            "<i></i>",
                                            "<?xml:namespace prefix=""o"", ns = ""urn:schemas-microsoft-com:office:office"" />",
                                            "&nbsp;"}
            Dim arrReplacewith As String() = {"prozentscale",
                                              "</label>",
                                              "</label>",
                                              "</tr>",
                                              " ",
                                              " ",
                                              " ",
                                              " ",
                                              "Übersetzung: ",
                                              "",
                                              "{BR}",
                                              "",
                                              "{PAR}",
                                              "{/PAR}",
                                              "{TEXT}",
                                              "{/TEXT}",
                                              "",
                                              "",
                                              "",
                                              "<b>",
                                              "</b>",
                                              "<h2>",
                                              "",
                                              "</h2>",
                                              "",
                                              " ",
                                              "",
                                              "",
                                              "<b>",
                                              "<i>",
                                              "",
                                              " "}
            ' The bound is hard-coded to the 32 entries in each array; adding a pair means
            ' changing both arrays and this bound. Entries are used as regex patterns, not escaped
            ' literals.
            For t = 0 To 31
                sCleaned = Regex.Replace(sCleaned, arrSearchfor(t), arrReplacewith(t), RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            Next
            Dim arrtags As String() = {"<h1\b", "<h2\b", "<h3\b", "<h4\b", "<h5\b", "<h6\b", "<div\b", "<td\b", "<tr\b", "<p\b"}
            Dim itags As Integer

            For t = 0 To 4
                itags = 0
                For u = 0 To sCleaned.Length - 1
                    If sCleaned.Substring(u).StartsWith(arrtags(t)) Then
                        itags = itags + 1
                    End If
                Next
                For u = 1 To itags
                    Dim tagstart As Integer = 0
                    Dim tagend As Integer = 0
                    tagstart = sCleaned.IndexOf(arrtags(t))
                Next
            Next

            ' Each opening heading tag, with or without attributes, is reduced to a bare tag with
            ' a {PAR} marker in front, so "<h1 class=x>" becomes "{PAR}<h1>". The first
            ' alternative needs at least one character before ">", so a bare "<h1>" is caught by
            ' the second.
            sCleaned = Regex.Replace(sCleaned, "(?:<h1\b[^>]*.>|<h1>)", "{PAR}<h1>", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            sCleaned = Regex.Replace(sCleaned, "(?:<h2\b[^>]*.>|<h2>)", "{PAR}<h2>", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            sCleaned = Regex.Replace(sCleaned, "(?:<h3\b[^>]*.>|<h3>)", "{PAR}<h3>", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            sCleaned = Regex.Replace(sCleaned, "(?:<h4\b[^>]*.>|<h4>)", "{PAR}<h4>", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            sCleaned = Regex.Replace(sCleaned, "(?:<h5\b[^>]*.>|<h5>)", "{PAR}<h5>", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            sCleaned = Regex.Replace(sCleaned, "(?:<h6\b[^>]*.>|<h6>)", "{PAR}<h6>", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            ' div, td and tr openers get a {BR} marker instead of {PAR}.
            sCleaned = Regex.Replace(sCleaned, "(?:<div\b[^>]*.>|<div>)", "{BR}<div>", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            sCleaned = Regex.Replace(sCleaned, "(?:<td\b[^>]*.>|<td>)", "{BR}<td>", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            sCleaned = Regex.Replace(sCleaned, "(?:<tr\b[^>]*.>|<tr>)", "{BR}<tr>", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            sCleaned = Regex.Replace(sCleaned, "(?:<p\b[^>]*.>|<p>)", "{PAR}<p>", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            ' Only <i> tags carrying attributes match here, because a bare "<i>" has no character
            ' for "." before ">".
            sCleaned = Regex.Replace(sCleaned, "(?:<i\b[^>]*.>)", "<i>", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            sCleaned = Regex.Replace(sCleaned, "(?:<a href\b[^>]*.>)", "<a>", RegexOptions.IgnoreCase Or RegexOptions.Compiled)

            ' to fix missing tags

            arrSearchfor = {"</h1>",
                            "<h1>",
                            "<h3>", _
                            "</h3>", _
                            "<h2>", _
                            "</h2>", _
                            "<h4>", _
                            "</h4>", _
                            "<br>", _
                            "</b></b>",
                            "<b><b>",
                            "</i></i>",
                            "<i><i>",
                            "<i><b>",
                            "</b></i>",
                            "<br>",
                            "&nbsp;",
                            "<b></b>",
                            "<i></i>",
                            "<h2></h2>",
                            "<h3></h3>",
                            "<h4></h4>",
                            "<BR>",
                            "{/BR}",
                            "{BR}",
                            "<th>|</th>",
                            "<th ></th>",
                            " </TR>",
                            "  ",
                            "{PAR}"}
            arrReplacewith = {"</h1>{PAR}",
                              "{PAR}<h1>",
                              "{PAR}<h3>", _
                              "</h3>{PAR}", _
                              "{PAR}<h2>", _
                              "</h2>{PAR}", _
                              "{PAR}<h4>", _
                              "</h4>{PAR}", _
                              "<br>",
                              "<b>",
                              "</b>",
                              "<i>",
                              "</i>",
                              "</b>",
                              "<b>",
                              "</br>",
                              "",
                              "",
                              "",
                              "",
                              "",
                              "",
                              "<br>",
                              "</br>",
                              "<br>",
                              "",
                              "",
                              " </tr>",
                              " ",
                              " {PAR}"}


            ' Unlike the first table, these entries are passed through Regex.Escape and so match
            ' literally. The bound follows the array length, but both arrays must still hold the
            ' same number of entries (30 each). Regex.Replace does not rescan its own output, so a
            ' run of four spaces becomes two, and "{PAR}" gains a leading space as the last step.
            For t = 0 To arrSearchfor.Length - 1
                sCleaned = Regex.Replace(sCleaned, Regex.Escape(arrSearchfor(t)), arrReplacewith(t), RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            Next

            ' The lookahead leaves the following "</b>" in place; the whole <i>...</i> span right
            ' before it, text included, is replaced by a bare "<i>".
            sCleaned = Regex.Replace(sCleaned, "(<i\b[^>]*>(?:(?!</i).)*</i>)(?=</b>)", "<i>", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            sCleaned = Regex.Replace(sCleaned, "(?:<i>(?:(?!</i).)*<b>)(?=</i></b>)", "</b>", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            ' This mirrors the <i> case above: a <b>...</b> span directly before "</i>" becomes a
            ' bare "<b>".
            sCleaned = Regex.Replace(sCleaned, "(<b\b[^>]*>(?:(?!</b).)*</b>)(?=</i>)", "<b>", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            sCleaned = Regex.Replace(sCleaned, "(?:<b>(?:(?!</b).)*<b>)(?=</b></i>)", "</i>", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            ' Earlier passes reduced heading and anchor openers to bare tags, so these patterns
            ' catch such elements and delete them along with their contents.
            sCleaned = Regex.Replace(sCleaned, "<h2\b>(?:(?!</h2).)*</h2>", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            sCleaned = Regex.Replace(sCleaned, "<a\b>(?:(?!</a).)*</a>", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            sCleaned = Regex.Replace(sCleaned, "<h1\b>(?:(?!</h1).)*</h1>", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            ' Only "</h1>" tags left after the removal above get a paragraph marker.
            sCleaned = Regex.Replace(sCleaned, "</h1>", "</h1>{PAR}", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            sCleaned = Regex.Replace(sCleaned, "<td\b>(?:(?!</td).)*</td>", " ", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            sCleaned = Regex.Replace(sCleaned, "(<sup\b[^>]*>(?:(?!</sup).)*</sup>)(?=</b>)", " ", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            sCleaned = Regex.Replace(sCleaned, "(<table <sup>(?:(?!</sup).)*</sup>)(?=</table>)", " ", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            sCleaned = Regex.Replace(sCleaned, "<sup\b[^>]*>(?:(?!</sup).)*</sup>", " ", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            sCleaned = Regex.Replace(sCleaned, "<i\b[^>]*>(er)(?=</i>)", "<i>", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            sCleaned = Regex.Replace(sCleaned, "<td\b[^>]*>(?:(?!</td).)*</td>(?:(?!</td).)*</table>", "</table>", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            ' The first pattern strips each <font> opener that has attributes, so the second
            ' pattern only sees elements opened with a bare "<font>".
            sCleaned = Regex.Replace(sCleaned, "<font[^>]+>", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            sCleaned = Regex.Replace(sCleaned, "<font\b[^>]*>(?:(?!</font).)*</font>", " ", RegexOptions.IgnoreCase Or RegexOptions.Compiled)

            ' Drops a paragraph marker placed directly before a closing heading tag, which the
            ' heading passes above can produce.
            sCleaned = Regex.Replace(sCleaned, "{PAR}</h", "</h", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            sCleaned = Regex.Replace(sCleaned, Regex.Escape("<table {/BR} "), "{BR}</p> {BR}<table ", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            sCleaned = Regex.Replace(sCleaned, Regex.Escape("<table  "), "{BR}</p> {BR}<table ", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            sCleaned = Regex.Replace(sCleaned, "</tr><tr>", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            ' The two groups are not required to be equal, so any empty adjacent open/close pair
            ' is removed, such as "<b></b>" or even "<b></i>".
            sCleaned = Regex.Replace(sCleaned, "<(\w+)><\/(\w+)>", "", RegexOptions.IgnoreCase Or RegexOptions.Compiled)


            sCleaned = Regex.Replace(sCleaned, Regex.Escape("<table {BR} </TR> "), "{BR} {BR}</p> </table>", RegexOptions.IgnoreCase Or RegexOptions.Compiled)

            ' The scan compares "<tr>" case-sensitively, stops at the first hit, and then applies
            ' the replacement once over the whole string. That replacement has no RegexOptions, so
            ' unlike the passes above it is case-sensitive.
            For l = 0 To sCleaned.Length - 4
                If sCleaned.Substring(l, 4) = "<tr>" Then
                    sCleaned = Regex.Replace(sCleaned, "(?:<TR>(?:(?!</TR).)*<table[^>]*>(?:(?!</TR).)*</TR>)", "<table ")
                    Exit For
                End If
            Next

        Catch ex As Exception
            ' On any exception the error is logged and the original input e is returned.
            Log(ex)
            WriteToErrorLog("Error in ClearCode")
            Return DirectCast(e, String)
        End Try
        Return sCleaned
    End Function

    ''' <summary>
    ''' Tests whether two values are anagrams: same length and same characters with the same counts.
    ''' Both character lists are sorted and compared position by position. "listen" and "silent"
    ''' sort to the same sequence and return True. Sorting is by char value, so "Ab" and "ba"
    ''' differ. Any exception leaves bReturn at its default of False.
    ''' </summary>
    Friend Function AreEquivalentText(ByVal e As Object, ByVal o As Object) As Boolean
        Dim bReturn As Boolean
        Dim icollsize As Integer
        Dim charone As New List(Of Char)
        Dim chartwo As New List(Of Char)
        Try
            ' A length mismatch decides the result before any sorting is done.
            If Len(CStr(e)) = Len(CStr(o)) Then
                charone = New List(Of Char)
                chartwo = New List(Of Char)
                charone.AddRange(CStr(e).ToCharArray)
                chartwo.AddRange(CStr(o).ToCharArray)
                charone.Sort()
                chartwo.Sort()
                icollsize = charone.Count - 1

                bReturn = True
                ' After sorting, the first position where the two lists differ is enough to prove
                ' the multisets differ, so the loop exits there.
                For icolls As Integer = 0 To icollsize
                    If charone(icolls) <> chartwo(icolls) Then
                        bReturn = False
                        Exit For
                    End If
                Next
            Else
                bReturn = False
            End If
        Catch ex As Exception
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Treats Nothing, a zero-length string, sentinel dates and numeric zero as blank. Any other
    ''' type, including Single, Short and Byte, falls through to not blank.
    ''' </summary>
    Friend Function IsBlankValue(ByVal e As Object) As Boolean
        Dim isBlank As Boolean
        If e Is Nothing Then
            isBlank = True
        ElseIf e.GetType() Is GetType(String) Then
            ' empty strings count
            If Len(Nz(e)) = 0 Then
                isBlank = True
            Else
                isBlank = False
            End If
        ElseIf (e.GetType() Is GetType(Date)) Or (e.GetType() Is GetType(DateTime)) Then
            ' Oh its a date
            If CDate(e) = DateTime.MinValue Then
                isBlank = True
            ElseIf (CDate(e).Ticks = CDate("1/1/1900").Ticks) Or (CDate(e).Ticks = CDate("1/1/1900").ToUniversalTime.Ticks) Then
                isBlank = True
            Else
                isBlank = False
            End If
        ElseIf (e.GetType() Is GetType(Integer)) Or (e.GetType() Is GetType(Double)) Or (e.GetType() Is GetType(Decimal)) Or (e.GetType() Is GetType(Long)) Then
            If Val(e) = 0 Then
                isBlank = True
            Else
                isBlank = False
            End If
        Else
            ' anything else will fall through
            isBlank = False
        End If
        Return isBlank

    End Function

    ''' <summary>
    ''' Picks the fastest interface whose status is Up and returns an address from it, or Nothing if
    ''' no interface is up or none has a matching address.
    ''' </summary>
    Friend Function GetPrimaryIPAddress() As System.Net.IPAddress
        Dim objIPAddress As System.Net.IPAddress
        Dim oInterfaces() As NetworkInterface = NetworkInterface.GetAllNetworkInterfaces
        Dim oInterface As NetworkInterface = Nothing
        ' Sort the network by speed, use that one
        For nCnt As Integer = 0 To oInterfaces.Length - 1
            If oInterfaces(nCnt).OperationalStatus = OperationalStatus.Up Then
                If (oInterface Is Nothing) Then
                    oInterface = oInterfaces(nCnt)
                Else
                    ' Doubling both speeds does not change the comparison. A later interface
                    ' replaces the current one only when its Speed is strictly greater, so ties
                    ' keep the earlier one; a 100 Mbps interface followed by a 1 Gbps one selects
                    ' the second.
                    If (oInterface.Speed + oInterface.Speed >= oInterfaces(nCnt).Speed + oInterfaces(nCnt).Speed) Then
                    Else
                        'take the faster interface
                        oInterface = oInterfaces(nCnt)
                    End If
                End If
            End If
        Next
        objIPAddress = Nothing
        If oInterface Is Nothing Then
            Return objIPAddress
        End If
        Dim vAddres As System.Net.NetworkInformation.UnicastIPAddressInformationCollection
        'get properties
        vAddres = oInterface.GetIPProperties.UnicastAddresses
        For nCnt1 As Integer = 0 To vAddres.Count - 1
            ' A dot in the address text selects the IPv4 dotted form. The loop does not exit on a
            ' match, so the last such address in the collection wins.
            If vAddres.Item(nCnt1).Address.ToString.Contains(".") Then
                objIPAddress = vAddres.Item(nCnt1).Address
            End If
        Next
        Return objIPAddress
    End Function

    '---------------------------------------------------------------------------

End Module
End Namespace
