' Provides pieces for parsing SQL script text. ScriptContext is a script node with settable
' properties and a child list. LineParser has two shared text helpers: one finds where a statement
' ends, the other blanks out pattern matches. FindStatementEnd walks the text token by token and
' tracks nesting and toggle state to decide which tokens may end a statement. BlankOutMatches
' overwrites matches with spaces of the same length, so character offsets in its result still
' match the input.
Imports System.Text.RegularExpressions
Imports CryptoSupport

Namespace DataAccess
Partial Friend Module SqlScripts
#Region "   ---   Class  --------------------------------------------------------------------------------------------------------"

   ''' <summary>
   ''' A node that owns a list of child ScriptNode entries and keeps a back-reference to its parent,
   ''' with settable title, comment, name, key, metadata, scope and enabled flag.
   ''' </summary>
   Private Class ScriptContext
      Inherits ScriptNode
      Implements INode

      Private _children As List(Of ScriptNode)
      Private _title As String
      Private _comment As String
      Private _name As String
      Private _metadata As MetadataInfo
      Private _key As String
      Private _scope As ScopeInfo
      Private _parent As ScriptNode
      Private _isEnabled As Boolean

      ''' <summary>
      ''' New contexts start enabled, with no parent, scope None and an empty child list. Name, Key
      ''' and Metadata keep their default Nothing until a caller sets them.
      ''' </summary>
      Public Sub New()

         Me.Comment = Nothing
         Me.Title = Nothing
         Me.IsEnabled = True
         Me.Parent = Nothing
         Me.Scope = ScopeInfo.None
         Me.Children = New List(Of ScriptNode)()

      End Sub

      Public Property Children As List(Of ScriptNode) Implements INode.Children
         Get
            Return _children
         End Get
         Set(ByVal value As List(Of ScriptNode))
            _children = value
         End Set
      End Property

      Public Property Name As String Implements INode.Name
         Get
            Return _name
         End Get
         Set(ByVal value As String)
            _name = value
         End Set
      End Property

      Public Property Metadata As MetadataInfo Implements INode.Metadata
         Get
            Return _metadata
         End Get
         Set(ByVal value As MetadataInfo)
            _metadata = value
         End Set
      End Property

      Public Property Key As String Implements INode.Key
         Get
            Return _key
         End Get
         Set(ByVal value As String)
            _key = value
         End Set
      End Property

      Public Property Title As String Implements INode.Title
         Get
            Return _title
         End Get
         Set(ByVal value As String)
            _title = value
         End Set
      End Property

      Public Property Comment As String Implements INode.Comment
         Get
            Return _comment
         End Get
         Set(ByVal value As String)
            _comment = value
         End Set
      End Property

      Public Property Scope As ScopeInfo Implements INode.Scope
         Get
            Return _scope
         End Get
         Set(ByVal value As ScopeInfo)
            _scope = value
         End Set
      End Property

      Public Property Parent As ScriptNode Implements INode.Parent
         Get
            Return _parent
         End Get
         Set(ByVal value As ScriptNode)
            _parent = value
         End Set
      End Property

      Public Property IsEnabled As Boolean Implements INode.IsEnabled
         Get
            Return _isEnabled
         End Get
         Set(ByVal value As Boolean)
            _isEnabled = value
         End Set
      End Property

   End Class

   Partial Private Class LineParser

#Region "   ---   Hàm  --------------------------------------------------------------------------------------------------------"

      ''' <summary>
      ''' The private constructor means the class is used only through its shared functions.
      ''' </summary>
      Private Sub New()
      End Sub

      ''' <summary>
      ''' Returns an offset measured from startIndex, not from the start of the whole text, so
      ''' callers add startIndex to get an absolute position. If nothing ends the statement, the
      ''' result is the summed length of every token plus one per line break.
      ''' </summary>
      Public Shared Function FindStatementEnd(ByVal startIndex As Integer, ByVal text As Object, ByVal ignoreTerminators As Boolean) As Integer

         Dim position As Integer
         Dim depth As Integer
         Dim inToggle As Boolean
         Dim inBlock As Boolean
         Dim isDone As Boolean
         Dim keyword As String
         Dim token As String
         Dim tokenizer As Regex
         Dim line As String
         Dim lines() As String
         Dim lineIndex As Integer
         Dim tokens() As String
         Dim tokenIndex As Integer
         Dim ch As String

         position = 0
         depth = 0
         inToggle = False
         inBlock = False
         isDone = False
         keyword = Nothing
         token = Nothing

         tokenizer = New Regex(CryptoHelper.DecryptString(94690))
         ' Cuts the text at startIndex, so every position below counts from that point.
         text = DirectCast(text, String).Substring(startIndex)
         ' Lines are split on LF only, so a CR stays at the end of each line's text. The LF before
         ' each line after the first is counted at the line's start.
         lines = DirectCast(text, String).Split(New Char() {ChrW(10)})

         For lineIndex = 0 To lines.Length - 1
            If lineIndex > 0 Then position += 1
            line = lines(lineIndex)
            ' Each token's length is added to position, so position follows the text only as far
            ' as the split pieces cover each line.
            tokens = tokenizer.Split(line)

            For tokenIndex = 0 To tokens.Length - 1
               token = tokens(tokenIndex).ToLower()

               ' Empty tokens and the separator token are skipped for state changes, but their
               ' length is still counted further down.
               If token <> "" AndAlso token <> CryptoHelper.DecryptString(1316) Then

                  ' An opening marker outside a toggled region raises the nesting depth.
                  ' Terminators and keywords are ignored while depth is open.
                  If token.StartsWith(CryptoHelper.DecryptString(10856)) AndAlso Not inToggle Then
                     depth += 1
                     inBlock = True

                  ElseIf (token.StartsWith(CryptoHelper.DecryptString(10862)) Or _
                          token.EndsWith(CryptoHelper.DecryptString(10862))) AndAlso Not inToggle Then
                     ' The block stays open until depth falls to zero or below. A closing marker
                     ' with no matching opening makes depth negative without reopening the block.
                     depth -= 1
                     If depth <= 0 Then
                        inBlock = False
                     End If

                  ElseIf (token.StartsWith(CryptoHelper.DecryptString(2396)) Or _
                          token.EndsWith(CryptoHelper.DecryptString(2396)) Or _
                          token.IndexOf(CryptoHelper.DecryptString(2396)) > 0) AndAlso Not inBlock Then
                     ' A token that contains the toggle marker anywhere flips the toggled state
                     ' once, even if the marker appears more than once in it.
                     If Not inToggle Then
                        inToggle = True
                     Else
                        inToggle = False
                     End If

                  ElseIf Not inBlock AndAlso Not inToggle Then
                     ' When ignoreTerminators is True, only the keyword phrase below can end the
                     ' statement.
                     If Not ignoreTerminators Then
                        If token.StartsWith(CryptoHelper.DecryptString(33236)) OrElse _
                           token.StartsWith(CryptoHelper.DecryptString(10850)) Then
                           isDone = True
                        End If
                     End If

                     If Not isDone Then
                        ' Matching keyword tokens are joined with the separator into one phrase.
                        ' The phrase is never cleared, so keywords met earlier in the scan stay
                        ' part of it.
                        If token.Trim() = CryptoHelper.DecryptString(94724) Or _
                           token.Trim() = CryptoHelper.DecryptString(94736) Then

                           If keyword <> "" Then
                              keyword &= CryptoHelper.DecryptString(1316)
                           End If
                           keyword &= token

                           If String.Equals(keyword.Trim(), CryptoHelper.DecryptString(94760)) Then
                              ' Sets position five characters before the start of the token that
                              ' completed the phrase. The trimming loop below then adjusts it
                              ' further.
                              position -= 5
                              isDone = True
                           End If
                        End If
                     End If
                  End If
               End If

               ' At this point position is the start of the token that ended the statement,
               ' because its length has not been added yet.
               If isDone Then
                  ch = ""
                  ' Mid is 1-based. The loop steps back over the listed characters and
                  ' beyond-the-end results (""), then moves forward one onto the first character
                  ' that is not in the set. It stops at the start of the text.
                  Do
                     If position <= 1 Then Exit Do
                     position -= 1
                     ch = Mid(text, position, 1)

                     If Not (ch = "" OrElse ch = CryptoHelper.DecryptString(1316) OrElse _
                             ch = CryptoHelper.DecryptString(28504) OrElse ch = CryptoHelper.DecryptString(94794) OrElse _
                             ch = CryptoHelper.DecryptString(28524) OrElse ch = CryptoHelper.DecryptString(28518)) Then
                        position += 1
                     End If
                  Loop While ch = CryptoHelper.DecryptString(94794) OrElse ch = CryptoHelper.DecryptString(28524) OrElse _
                             ch = CryptoHelper.DecryptString(28518) OrElse ch = "" OrElse _
                             ch = CryptoHelper.DecryptString(1316) OrElse ch = CryptoHelper.DecryptString(28504)

                  ' Stops the token loop. The isDone check after the loop then ends the line loop
                  ' as well.
                  Exit For
               End If

               position += token.Length
            Next

            If isDone Then
               Exit For
            End If
         Next

         tokenizer = Nothing

         Return position
      End Function


      ''' <summary>
      ''' Blanks out two kinds of match with spaces. Text length and all offsets stay the same, so
      ''' FindStatementEnd positions taken from the result still hold in the original text.
      ''' </summary>
      Public Shared Function BlankOutMatches(ByVal source As Object) As String

         Dim result As String
         Dim pattern As Regex
         Dim firstMatch As Match
         Dim secondMatch As Match

         ' Both patterns are matched against the unchanged source, so a second-pass match may
         ' overlap text the first pass already blanked.
         result = DirectCast(source, String)
         ' Singleline lets the first pattern's matches run across line breaks.
         pattern = New Regex(CryptoHelper.DecryptString(69078), RegexOptions.Singleline)

         ' Removing a match and inserting the same number of spaces keeps each later match's Index
         ' valid in result.
         For Each firstMatch In pattern.Matches(source, 0)
            result = result.Remove(firstMatch.Index, firstMatch.Length)
            result = result.Insert(firstMatch.Index, New String(" "c, firstMatch.Length))
         Next

         ' Multiline makes line anchors work per line. ExplicitCapture and IgnorePatternWhitespace
         ' change only how the pattern is read, not the blanking.
         pattern = New Regex(CryptoHelper.DecryptString(69126), _
                     RegexOptions.IgnoreCase Or RegexOptions.Multiline Or _
                     RegexOptions.ExplicitCapture Or RegexOptions.IgnorePatternWhitespace)

         For Each secondMatch In pattern.Matches(source, 0)
            result = result.Remove(secondMatch.Index, secondMatch.Length)
            result = result.Insert(secondMatch.Index, New String(" "c, secondMatch.Length))
         Next

         ' For example, a 7-character match at index 3 becomes seven spaces at index 3, and the
         ' string keeps its total length.
         Return result
      End Function

#End Region

   End Class

#End Region

End Module
End Namespace
