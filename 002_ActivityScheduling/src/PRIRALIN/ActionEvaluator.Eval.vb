' Applies one rule action to one record and, for field edits, returns the new value. Field-edit
' actions expand the Expression text and combine it with the field's current value. The history
' and note actions read a block of XML settings. They pick the contacts and linked records, then
' call AddHistoryRecord or AddNoteRecord. The limited-access actions turn lists of user names into
' accessor arrays and write them back to the record. Other actions delete records, run a regex
' over a field, or change record managers. Reads and writes go through the shared Current object,
' and the _comparisonOperator and _searchValue fields supply extra input for the remove and
' replace edits.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml
Imports Act.Framework.ActivityAccessors
Imports Act.Framework.Companies
Imports Act.Framework.Contacts
Imports Act.Framework.Groups
Imports Act.Framework.Histories
Imports Act.Framework.Lookups
Imports Act.Framework.MutableEntities
Imports Act.Framework.Notes
Imports Act.Framework.Opportunities
Imports Act.Framework.Users
Imports ActivityScheduling

Namespace PRIRALIN


    Partial Public Class ActionEvaluator

        ''' <summary>
        ''' Dispatches on Action. The five field-edit actions, and FieldActions when its code is a
        ''' field edit, return the computed value. DeleteEntity returns the string "True". Every
        ''' other path ends the function without a Return, so Eval yields Nothing. Entity is typed
        ''' Object, so calls such as GetActivityContacts and GetNoteContacts are resolved by late
        ''' binding at run time, and an entity of the wrong kind fails only when the call is made.
        ''' </summary>
        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
        Public Function Eval(ByVal Entity As Object, ByVal EntityType As PRIRALIN.EntityType, ByVal Action As PRIRALIN.Action, Optional ByVal TargetField As String = "", Optional ByVal Expression As String = "") As String

            ' Any exception not caught further in ends here with no message, and Eval returns
            ' Nothing. For example, a malformed GUID in the history settings leaves no history
            ' record and shows nothing to the user.
            Try

                Select Case Action

                    ' These actions only compute a value. Nothing in this branch writes it to the
                    ' entity. SetData has no case in the inner Select, so its result is the fully
                    ' expanded Expression.
                    Case PRIRALIN.Action.InsertData, PRIRALIN.Action.AppendData, PRIRALIN.Action.SetData, PRIRALIN.Action.ReplaceData, PRIRALIN.Action.RemoveData

                        Dim AccessorType As String = GetEntityLabel(EntityType)
                        Dim actAccessor As Object = ActivityHelpers.GetFieldDescriptor(TargetField, AccessorType, False, False)

                        Dim NewValue As String = Expression
                        NewValue = ExpandMergeTokens(NewValue, Entity)
                        NewValue = ExpandTemplate(NewValue)
                        ' The order matters. Merge tokens are expanded first, so text pulled from
                        ' the record is itself subject to template expansion and then to
                        ' MyEval.Parse. Swapping the steps changes how record values containing
                        ' template or parser syntax are treated.
                        NewValue = MyEval.Parse(NewValue)

                        ' The current field value comes from GetFieldValue each time it is needed.
                        ' The new text is combined with the field as it stands, not with a cached
                        ' copy.
                        Select Case Action
                            Case PRIRALIN.Action.AppendData 'append
                                ' Append puts the expanded text after the current value. With a
                                ' field of "abc" and an expanded expression of "x", the result is
                                ' "abcx".
                                NewValue = CStr(ActivityHelpers.GetFieldValue(Entity, TargetField, False, False, True) & NewValue)
                            Case PRIRALIN.Action.InsertData 'prepend
                                ' Insert puts the expanded text before the current value. With the
                                ' same inputs, the result is "xabc".
                                NewValue = CStr(NewValue & ActivityHelpers.GetFieldValue(Entity, TargetField, False, False, True))
                            Case PRIRALIN.Action.RemoveData  'remove
                                ' When _comparisonOperator equals either OperatorEnum value cast
                                ' from 100 or 101, the whole field value is dropped instead of
                                ' removing a substring. The operator is instance state, not a
                                ' parameter of Eval.
                                If _comparisonOperator = CType(100, OperatorEnum) Or _comparisonOperator = CType(101, OperatorEnum) Then
                                    NewValue = ""
                                Else
                                    ' VB Replace with start 1 and count -1 replaces every
                                    ' occurrence, and CompareMethod.Text makes the match
                                    ' case-insensitive. With a field of "aXbxc" and a NewValue of
                                    ' "x", the result is "abc".
                                    NewValue = Replace(CStr(ActivityHelpers.GetFieldValue(Entity, TargetField, False, False, True)), NewValue, "", 1, -1, CompareMethod.Text)
                                End If

                            Case PRIRALIN.Action.ReplaceData  'replace -- the search value in the target field is replaced with the expression

                                ' The text searched for is the instance's _searchValue, not a
                                ' parameter. With a field of "Old-old", a _searchValue of "old"
                                ' and a NewValue of "new", the case-insensitive replace gives
                                ' "new-new".
                                NewValue = Replace(CStr(ActivityHelpers.GetFieldValue(Entity, TargetField, False, False, True)), _searchValue, NewValue, 1, -1, CompareMethod.Text)

                        End Select


                        ' The caller receives the combined value. For SetData this is the
                        ' expression alone, after merge tokens, template expansion and
                        ' MyEval.Parse.
                        Return NewValue

                    ' Each supported entity type is removed through its own manager on Current.
                    ' After the Select the branch returns "True", and that includes entity types
                    ' not listed, for which nothing is deleted.
                    Case PRIRALIN.Action.DeleteEntity

                        Select Case EntityType
                            Case PRIRALIN.EntityType.Activity
                                Dim accessorInfo As IAccessorInfoAccess
                                ' Activity deletion needs an ActivityAccessor. It is built from
                                ' the user whose ID is the ManageUserID of the current user's own
                                ' contact record, as returned by GetMyRecord.
                                Dim currentUser As User = Current.Users.GetUser(Current.Contacts.GetMyRecord().ManageUserID)
                                Dim actActAcc As New ActivityAccessor(currentUser.ID, currentUser.UserName, accessorInfo)
                                Current.Activities.Delete(Entity, actActAcc, False)
                            Case PRIRALIN.EntityType.Company
                                Current.Companies.Delete(Entity)
                            Case PRIRALIN.EntityType.Contact
                                Current.Contacts.Delete(Entity)
                            Case PRIRALIN.EntityType.Group
                                Current.Groups.Delete(Entity)
                            Case PRIRALIN.EntityType.History
                                Current.Histories.Delete(Entity)
                            Case PRIRALIN.EntityType.Note
                                Current.Notes.Delete(Entity)
                            Case PRIRALIN.EntityType.Opportunity

                                ' The Version constructor parses a string read from the
                                ' LocalMachine registry hive. A major part of 11 or less leads to
                                ' Unlock only, and anything higher leads to Delete. An unparseable
                                ' string throws outside the inner Try blocks, so the outer catch
                                ' ends Eval with Nothing instead of "True". Errors from Unlock or
                                ' Delete themselves are ignored.
                                If New Version(CStr(ReadRegistryValue(Microsoft.Win32.RegistryHive.LocalMachine, "", ""))).Major <= 11 Then

                                    Try
                                        Current.Opportunities.Unlock(Entity)
                                    Catch ex As Exception
                                    End Try

                                Else

                                    Try
                                        Current.Opportunities.Delete(Entity)
                                    Catch ex As Exception
                                    End Try

                                End If

                            Case PRIRALIN.EntityType.Product
                                ' Products.Delete takes an array, so the single product goes into
                                ' a one-element array, since upper bound 0 gives length 1.
                                ' Assigning the Object Entity into a Product slot relies on a
                                ' runtime conversion.
                                Dim arrProds(0) As Product
                                arrProds(0) = Entity
                                Current.Products.Delete(arrProds)

                            Case PRIRALIN.EntityType.SecondaryContact
                                ' A secondary contact is deleted through the contacts manager, the
                                ' same way as a Contact.
                                Current.Contacts.Delete(Entity)

                        End Select
                        ' CStr(True) gives the string "True". It is returned whether or not a case
                        ' above matched.
                        Return CStr(True)

                    ' Creates history records from settings that arrive encoded in Expression. The
                    ' settings are decoded and read as XML rows. One selector string then picks
                    ' the contacts, and a second picks the linked groups, companies or
                    ' opportunities. The second selector calls AddHistoryRecord once in each of
                    ' its branches.
                    Case PRIRALIN.Action.CreateHistory

                        ' These values are set inside the row loop and read after it. Their
                        ' starting values mean that any link no branch sets reaches
                        ' AddHistoryRecord as Nothing.
                        Dim History_Contacts As ContactList = Nothing
                        Dim History_HistoryType As HistoryType = Nothing
                        Dim History_Subject As String = ""
                        Dim History_StartDate As Date = Nothing
                        Dim History_EndDate As Date = Nothing
                        Dim History_Description As String = ""
                        Dim History_AddContactsFrom As String = ""
                        Dim History_AddContactsURL As String = ""
                        Dim History_AddContactGroup As String = ""
                        Dim History_AddContactsByGroup As String = ""
                        Dim History_SetGroups As GroupList = Nothing
                        Dim History_SetCompanies As CompanyList = Nothing
                        Dim History_SetOpportunities As OpportunityList = Nothing

                        ' The history settings pass through TextTools.TextCodec.Decode before
                        ' parsing. The Regex and FieldActions branches read Expression as XML
                        ' directly, with no decode step.
                        Dim Command As String = TextTools.TextCodec.Decode(Expression, True)

                        Dim dSet As New DataSet("dSet")
                        Dim xmlSettings As New XmlReaderSettings()
                        ' With DTD processing prohibited, a document that contains a DOCTYPE
                        ' throws instead of being parsed. With XmlResolver set to Nothing, no
                        ' external resource is fetched. Any parse failure ends Eval through the
                        ' outer catch.
                        xmlSettings.DtdProcessing = DtdProcessing.Prohibit
                        xmlSettings.XmlResolver = Nothing
                        dSet.ReadXml(XmlReader.Create(New StringReader(Command), xmlSettings))
                        ' Tables(0) and Rows(0) throw when the XML yields no table or no row, so
                        ' the loop below always has at least one row to work on.
                        Dim dTable As DataTable = dSet.Tables(0)
                        Dim drValues As DataRow = dTable.Rows(0)
                        ' The enum member name drives the string comparisons below ("Company",
                        ' "Activity", "Note", "History"). Renaming a PRIRALIN.EntityType member
                        ' silently stops its branch from matching.
                        Dim EntityTypeName As String = [Enum].GetName(EntityType.GetType(), EntityType)
                        Dim I As Integer = 0

                        ' Every row writes into the same History_ variables. Only the last row's
                        ' values reach the contact and link selection after the loop, so a block
                        ' with three rows creates one record from the third row.
                        For I = 0 To dTable.Rows.Count - 1

                            drValues = dTable.Rows(I)

                            ' The history type is looked up by the text in its column. Subject,
                            ' description and the date texts are passed through
                            ' ReplaceWithEvaluator with Entity, so they can hold content drawn
                            ' from the record.
                            History_HistoryType = Current.Histories.GetHistoryType(CStr(drValues("")))
                            History_Subject = ReplaceWithEvaluator(CStr(drValues("")), Entity)

                            Dim ItemString As String = ReplaceWithEvaluator(CStr(drValues("")), Entity)
                            Dim ItemDate As Date

                            ' When the expanded text is not a valid date on its own, "12:00 AM" is
                            ' prefixed with no separator and parsing is retried. A second failure
                            ' is not caught here, so the outer catch ends Eval with no record.
                            Try
                                ItemDate = CDate(ItemString)
                            Catch ex As Exception
                                ItemDate = CDate("12:00 AM" & ItemString)
                            End Try

                            ' The start date is built in two parts. baseDate is taken from another
                            ' column and reduced to midnight. TimeVar is derived from ItemDate.
                            ' AddTicks adds TimeVar's full tick count, so the sum equals baseDate
                            ' plus TimeVar's time of day only when TimeVar's date part is the
                            ' first day of year 1. VB gives a time-only value that date, so a
                            ' midnight base plus such a 09:30 value starts at 09:30 on the base
                            ' day.
                            Try
                                Dim hourString As String = ReplaceWithEvaluator(CStr(drValues("")), Entity)
                                Dim baseDate As Date = CDate(hourString.Replace("", Now.ToShortDateString()).Replace("", Now.ToShortDateString()).Replace("", Now.ToShortDateString()).Replace("", Now.ToShortDateString()))
                                ' The round trip through ToShortDateString and CDate drops the
                                ' time of day. A baseDate of 14:45 on some day becomes 00:00 on
                                ' that day, and both conversions use the current culture.
                                baseDate = CDate(baseDate.ToShortDateString())
                                Dim TimeVar As Date = CDate(Format(ItemDate, ""))

                                History_StartDate = baseDate.AddTicks(TimeVar.Ticks)

                            Catch ex As Exception
                                ' A failure here shows a message and then carries on.
                                ' History_StartDate then keeps its previous value: the default
                                ' Date on the first row, or the value from the row before.
                                MsgBox(ex.Message & "Error converting time to date.  Couldn't set value of: " & drValues("") & vbCrLf & "" & ReplaceWithEvaluator(CStr(drValues("")), Entity) & vbCrLf & "" & ItemDate.ToString(), MsgBoxStyle.OkOnly)
                            End Try

                            ' The duration column is parsed as a TimeSpan and added to the start.
                            ' For example, "01:30:00" puts the end 90 minutes after the start. A
                            ' malformed duration throws to the outer catch, so no record is
                            ' created.
                            Dim TimeOffset As TimeSpan = TimeSpan.Parse(CStr(drValues("")))
                            History_EndDate = History_StartDate.AddTicks(TimeOffset.Ticks)

                            History_Description = ReplaceWithEvaluator(CStr(drValues("")), Entity)

                            ' Guid.Parse and CBool throw on malformed text. Because this is
                            ' outside any inner Try, a bad value ends Eval through the outer catch
                            ' before any history record is added.
                            Dim CreatedBy As Guid = Guid.Parse(CStr(drValues("")))
                            Dim IsPrivate As Boolean = CBool(drValues(""))
                            ' The four selector and reference strings are kept for the two Select
                            ' blocks after the loop. The reference strings are decoded there only
                            ' in the branches that need them.
                            History_AddContactsFrom = CStr(drValues(""))
                            History_AddContactsURL = CStr(drValues(""))
                            History_AddContactGroup = CStr(drValues(""))
                            History_AddContactsByGroup = CStr(drValues(""))

                        Next


                        ' Picks which contacts the new history record is attached to. A value that
                        ' matches no Case leaves History_Contacts as Nothing, and the record is
                        ' still created by the second selector.
                        Select Case History_AddContactsFrom

                            Case Is = "Default Contact"

                                ' GetType() Is GetType(Contact) compares exact types, so only an
                                ' entity whose runtime type is exactly Contact is attached. For
                                ' any other entity type the contact list stays Nothing.
                                If Entity.GetType() Is GetType(Contact) Then
                                    History_Contacts = Current.Contacts.GetContactList(Entity)
                                End If

                            ' Finds the contacts associated with the entity by calling a different
                            ' member for each entity type name, then keeps only the first one as a
                            ' single-item list. For an entity type name not listed, ThisContacts
                            ' stays Nothing and no contact is attached.
                            Case Is = "Current Contact Record Manager"

                                Dim ThisContact As Contact = Nothing
                                Dim ThisContacts As ContactList = Nothing

                                Select Case EntityTypeName
                                    Case Is = "Company"
                                        ThisContacts = Current.Contacts.GetContactList(Entity)
                                    Case Is = "Activity"
                                        ThisContacts = Entity.GetActivityContacts(Nothing)
                                    Case Is = "Note"
                                        ThisContacts = Entity.GetNoteContacts(Nothing)
                                    Case Is = "History"
                                        ThisContacts = Entity.GetContacts(Nothing)
                                End Select

                                ' Only index 0 is used. An empty or missing list leaves
                                ' ThisContact as Nothing, and History_Contacts is not changed.
                                If Not ThisContacts Is Nothing AndAlso ThisContacts.Count > 0 Then
                                    ThisContact = ThisContacts(0)
                                End If
                                If Not ThisContact Is Nothing Then History_Contacts = Current.Contacts.GetContactList(ThisContact)

                            ' The lookup here is the same as in the branch above. The Else branch
                            ' sets History_Contacts to Nothing explicitly, which matches its
                            ' starting value.
                            Case Is = "Record Manager"

                                Dim ThisContact As Contact = Nothing
                                Dim ThisContacts As ContactList = Nothing

                                Select Case EntityTypeName
                                    Case Is = "Company"
                                        ThisContacts = Current.Contacts.GetContactList(Entity)
                                    Case Is = "Activity"
                                        ThisContacts = Entity.GetActivityContacts(Nothing)
                                    Case Is = "Note"
                                        ThisContacts = Entity.GetNoteContacts(Nothing)
                                    Case Is = "History"
                                        ThisContacts = Entity.GetContacts(Nothing)
                                End Select

                                If Not ThisContacts Is Nothing AndAlso ThisContacts.Count > 0 Then
                                    ThisContact = ThisContacts(0)
                                End If

                                If Not ThisContact Is Nothing Then
                                    History_Contacts = Current.Contacts.GetContactList(ThisContact)
                                Else
                                    History_Contacts = Nothing
                                End If

                            ' Unlike the two branches above, the whole list of associated contacts
                            ' is attached, not just its first entry.
                            Case Is = "Reports To"

                                Select Case EntityTypeName
                                    Case Is = "Company"
                                        History_Contacts = Current.Contacts.GetContactList(Entity)
                                    Case Is = "Activity"
                                        History_Contacts = Entity.GetActivityContacts(Nothing)
                                    Case Is = "Note"
                                        History_Contacts = Entity.GetContacts(Nothing)
                                    Case Is = "History"
                                        History_Contacts = Entity.GetContacts(Nothing)
                                End Select

                            ' Attaches every contact associated with the entity, chosen by its
                            ' type name in the same way as the branch above.
                            Case Is = "Reports to One of Type:"

                                Select Case EntityTypeName
                                    Case Is = "Company"
                                        History_Contacts = Current.Contacts.GetContactList(Entity)
                                    Case Is = "Activity"
                                        History_Contacts = Entity.GetActivityContacts(Nothing)
                                    Case Is = "Note"
                                        History_Contacts = Entity.GetNoteContacts(Nothing)
                                    Case Is = "History"
                                        History_Contacts = Entity.GetContacts(Nothing)
                                End Select

                            ' The stored reference is decoded, expanded against the record with
                            ' ReplaceWithEvaluator, and resolved to contacts. Only the first
                            ' resolved contact is attached, rebuilt as a one-item list.
                            Case Is = "Specific Contact:"
                                Dim cList As ContactList = ResolveContacts(ReplaceWithEvaluator(TextTools.TextCodec.Decode(History_AddContactsURL, True), Entity))
                                If Not cList Is Nothing AndAlso cList.Count > 0 Then
                                    History_Contacts = Current.Contacts.GetContactList(cList(0))
                                End If

                            ' Every contact that ResolveContacts returns is attached. A Nothing
                            ' result passes through unchanged.
                            Case Is = "Specific Contacts By Company Record Manager:"
                                History_Contacts = ResolveContacts(ReplaceWithEvaluator(TextTools.TextCodec.Decode(History_AddContactsURL, True), Entity))

                            ' The list is built from the current user's own contact record, not
                            ' from the entity.
                            Case Is = "All Contacts"
                                History_Contacts = Current.Contacts.GetContactList(Current.Contacts.GetMyRecord())

                        End Select

                        ' Picks the linked groups, companies or opportunities. Each branch ends
                        ' with one AddHistoryRecord call, and Select Case runs only the first Case
                        ' that matches. A selector value that matches no Case creates no history
                        ' record at all.
                        Select Case History_AddContactGroup

                            Case Is = "", Is = ""
                                AddHistoryRecord(History_Contacts, History_HistoryType, History_Subject, History_StartDate, History_EndDate, History_Description, History_SetCompanies, History_SetGroups, History_SetOpportunities)

                            ' The entity itself is wrapped as the group list, so this branch
                            ' expects Entity to be a group.
                            Case Is = "Current Group"
                                History_SetGroups = Current.Groups.GetGroupList(Entity)
                                AddHistoryRecord(History_Contacts, History_HistoryType, History_Subject, History_StartDate, History_EndDate, History_Description, History_SetCompanies, History_SetGroups, History_SetOpportunities)

                            ' Attaches the groups that contain the entity as a contact. An empty
                            ' or missing result leaves the groups as Nothing, and the record is
                            ' still added.
                            Case Is = "All Groups of Current Contact"
                                Dim contactGroups As GroupList = Current.Groups.GetGroupsByContact(Entity, Nothing)

                                If Not contactGroups Is Nothing AndAlso contactGroups.Count > 0 Then
                                    History_SetGroups = contactGroups
                                End If
                                AddHistoryRecord(History_Contacts, History_HistoryType, History_Subject, History_StartDate, History_EndDate, History_Description, History_SetCompanies, History_SetGroups, History_SetOpportunities)

                            ' Errors from decoding, expanding, resolving or adding the record are
                            ' caught here and reported in a message box that includes the expanded
                            ' GroupID_String. They do not reach the silent outer catch.
                            Case Is = "Specific Groups:"

                                Dim GroupID_String As String = ""

                                Try
                                    GroupID_String = ReplaceWithEvaluator(TextTools.TextCodec.Decode(History_AddContactsByGroup, True), Entity)

                                    Dim ReferencedGroupsList As GroupList = ResolveGroups(GroupID_String)

                                    If Not ReferencedGroupsList Is Nothing Then
                                        If ReferencedGroupsList.Count > 0 Then
                                            History_SetGroups = ReferencedGroupsList
                                        End If
                                    End If

                                    AddHistoryRecord(History_Contacts, History_HistoryType, History_Subject, History_StartDate, History_EndDate, History_Description, History_SetCompanies, History_SetGroups, History_SetOpportunities)

                                Catch ex As Exception
                                    MsgBox("Error I695: Couldn't add groups specified in History_AddContactsByGroup" & vbCrLf & ex.Message & vbCrLf & "GroupID_String = " & GroupID_String, MsgBoxStyle.OkOnly)
                                End Try

                            Case Is = ""

                                ' The settings hold GUIDs separated by semicolons. For example,
                                ' "id1;id2" splits into two entries, and an array with upper bound
                                ' Length - 1 gives one slot for each. A blank or malformed entry,
                                ' such as one left by a trailing semicolon, makes New Guid throw
                                ' to the outer catch, and no record is created.
                                Dim GroupsListStringsArray() As String = Split(History_AddContactsByGroup, ";", -1, CompareMethod.Text)
                                Dim GroupsListGuidArray(GroupsListStringsArray.Length - 1) As Guid

                                For I = 0 To GroupsListStringsArray.Length - 1
                                    GroupsListGuidArray(I) = New Guid(GroupsListStringsArray(I))
                                Next

                                ' The same GUIDs are queried both as groups and as companies, so
                                ' each ID links whichever kind it names. A result replaces the
                                ' Nothing default only when it is non-empty.
                                Dim ListOfGroups As GroupList = Current.Groups.GetGroupsByID(Nothing, GroupsListGuidArray)
                                Dim Companies As CompanyList = Current.Companies.GetCompaniesByID(Nothing, GroupsListGuidArray)

                                If Not ListOfGroups Is Nothing AndAlso ListOfGroups.Count > 0 Then
                                    History_SetGroups = ListOfGroups
                                End If

                                If Not Companies Is Nothing AndAlso Companies.Count > 0 Then
                                    History_SetCompanies = Companies
                                End If
                                AddHistoryRecord(History_Contacts, History_HistoryType, History_Subject, History_StartDate, History_EndDate, History_Description, History_SetCompanies, History_SetGroups, History_SetOpportunities)

                            ' The entity is wrapped as a company list, so this branch expects
                            ' Entity to be a company.
                            Case Is = "All Groups"

                                History_SetCompanies = Current.Companies.GetCompanyList(Entity)
                                AddHistoryRecord(History_Contacts, History_HistoryType, History_Subject, History_StartDate, History_EndDate, History_Description, History_SetCompanies, History_SetGroups, History_SetOpportunities)

                            ' CType(Entity, Guid) unboxes the entity, so Entity must be a boxed
                            ' Guid here. Anything else raises InvalidCastException to the outer
                            ' catch, and no record is created.
                            Case Is = "All Groups of Specified Contact:"

                                History_SetCompanies = Current.Companies.GetCompaniesByID(Nothing, New Guid() {CType(Entity, Guid)})
                                AddHistoryRecord(History_Contacts, History_HistoryType, History_Subject, History_StartDate, History_EndDate, History_Description, History_SetCompanies, History_SetGroups, History_SetOpportunities)

                            ' The stored reference is decoded, expanded against the record and
                            ' resolved to companies. Only a non-empty result is attached.
                            Case Is = "All Groups of Contacts Related to Entity Group:"

                                Dim Companies As CompanyList = ResolveCompanies(ReplaceWithEvaluator(TextTools.TextCodec.Decode(History_AddContactsByGroup, True), Entity))
                                If Not Companies Is Nothing AndAlso Companies.Count > 0 Then
                                    History_SetCompanies = Companies
                                End If
                                AddHistoryRecord(History_Contacts, History_HistoryType, History_Subject, History_StartDate, History_EndDate, History_Description, History_SetCompanies, History_SetGroups, History_SetOpportunities)

                            Case Is = ""

                                Dim GroupsListStringsArray() As String = Split(History_AddContactsByGroup, ";", -1, CompareMethod.Text)
                                Dim GroupsListGuidArray(GroupsListStringsArray.Length - 1) As Guid

                                For I = 0 To GroupsListStringsArray.Length - 1
                                    GroupsListGuidArray(I) = New Guid(GroupsListStringsArray(I))
                                Next

                                Dim ListOfGroups As GroupList = Current.Groups.GetGroupsByID(Nothing, GroupsListGuidArray)
                                Dim Companies As CompanyList = Current.Companies.GetCompaniesByID(Nothing, GroupsListGuidArray)

                                If Not ListOfGroups Is Nothing AndAlso ListOfGroups.Count > 0 Then
                                    History_SetGroups = ListOfGroups
                                End If

                                If Not Companies Is Nothing AndAlso Companies.Count > 0 Then
                                    History_SetCompanies = Companies
                                End If
                                AddHistoryRecord(History_Contacts, History_HistoryType, History_Subject, History_StartDate, History_EndDate, History_Description, History_SetCompanies, History_SetGroups, History_SetOpportunities)

                            Case Is = ""

                                ' GetOpportunityList is tried first with a one-element array. If
                                ' it throws, GetOpportunities(Entity) is tried instead. If both
                                ' fail, the opportunities stay Nothing and the record is still
                                ' added.
                                Try
                                    History_SetOpportunities = Current.Opportunities.GetOpportunityList(New Opportunity() {Entity})
                                Catch ex As Exception
                                    Try
                                        History_SetOpportunities = Current.Opportunities.GetOpportunities(Entity)
                                    Catch ex1 As Exception
                                    End Try
                                End Try
                                AddHistoryRecord(History_Contacts, History_HistoryType, History_Subject, History_StartDate, History_EndDate, History_Description, History_SetCompanies, History_SetGroups, History_SetOpportunities)

                            Case Is = "All Companies from Opportunities Related:"

                                Try
                                    History_SetOpportunities = Current.Opportunities.GetOpportunityList(New Opportunity() {Entity})
                                Catch ex As Exception
                                    Try
                                        History_SetOpportunities = Current.Opportunities.GetOpportunities(Entity)
                                    Catch ex1 As Exception
                                    End Try
                                End Try

                                ' Companies are taken from the first linked opportunity, using
                                ' GetCompanies and then GetRelatedCompanies as a fallback. If no
                                ' opportunity was found, index 0 throws in both attempts, the
                                ' companies stay Nothing, and the record is still created.
                                Try
                                    History_SetCompanies = History_SetOpportunities(0).GetCompanies(Nothing)
                                Catch ex As Exception
                                    Try
                                        History_SetCompanies = History_SetOpportunities(0).GetRelatedCompanies(Current.Companies)
                                    Catch ex1 As Exception
                                    End Try
                                End Try
                                AddHistoryRecord(History_Contacts, History_HistoryType, History_Subject, History_StartDate, History_EndDate, History_Description, History_SetCompanies, History_SetGroups, History_SetOpportunities)

                            Case Is = ""

                                ' The decoded and expanded reference is resolved to opportunities,
                                ' and they are attached only when at least one is found.
                                Dim list As OpportunityList = ResolveOpportunities(ReplaceWithEvaluator(TextTools.TextCodec.Decode(History_AddContactsByGroup, True), Entity))
                                If Not list Is Nothing AndAlso list.Count > 0 Then
                                    History_SetOpportunities = list
                                End If
                                AddHistoryRecord(History_Contacts, History_HistoryType, History_Subject, History_StartDate, History_EndDate, History_Description, History_SetCompanies, History_SetGroups, History_SetOpportunities)

                            Case Is = "All Opportunities of Groups Where the Contact Group is a Member:"

                                ' As in the group-ID branches, the settings are split on
                                ' semicolons into GUIDs. The same IDs are then queried both as
                                ' groups and as opportunities, and a malformed entry throws to the
                                ' outer catch.
                                Dim GroupsArr() As String = Split(History_AddContactsByGroup, ";", -1, CompareMethod.Text)
                                Dim ListOfOpportunityGuids(GroupsArr.Length - 1) As Guid

                                For I = 0 To GroupsArr.Length - 1
                                    ListOfOpportunityGuids(I) = New Guid(GroupsArr(I))
                                Next

                                Dim Groups As GroupList = Current.Groups.GetGroupsByID(Nothing, ListOfOpportunityGuids)

                                Dim list As OpportunityList = Current.Opportunities.GetOpportunitiesByID(Nothing, ListOfOpportunityGuids)

                                If Not Groups Is Nothing AndAlso Groups.Count > 0 Then
                                    History_SetGroups = Groups
                                End If

                                If Not list Is Nothing AndAlso list.Count > 0 Then
                                    History_SetOpportunities = list
                                End If
                                AddHistoryRecord(History_Contacts, History_HistoryType, History_Subject, History_StartDate, History_EndDate, History_Description, History_SetCompanies, History_SetGroups, History_SetOpportunities)

                        End Select

                    ' Builds note records in the same way as the history branch: decode, XML
                    ' parse, row loop, then a contact selector and a link selector. A note has a
                    ' single date, plus a creator and a privacy flag that are passed to
                    ' AddNoteRecord.
                    Case PRIRALIN.Action.CreateNote

                        Dim Command As String = TextTools.TextCodec.Decode(Expression, True)

                        Dim dSet As New DataSet("dSet")
                        Dim xmlSettings As New XmlReaderSettings()
                        xmlSettings.DtdProcessing = DtdProcessing.Prohibit
                        xmlSettings.XmlResolver = Nothing
                        dSet.ReadXml(XmlReader.Create(New StringReader(Command), xmlSettings))

                        Dim dTable As DataTable = dSet.Tables(0)
                        Dim drValues As DataRow = dTable.Rows(0)

                        For Each currentNoteType As NoteType In Current.Notes.GetNoteTypes()
                            If currentNoteType.Name = "Other Accounts" Then
                                Exit For
                            End If
                        Next

                        Dim Note_Contacts As ContactList = Nothing
                        Dim Note_Date As Date = Nothing
                        Dim Note_Subject As String = ""
                        Dim Note_CreatedBy As Guid = Nothing
                        Dim Note_IsPrivate As Boolean = False
                        Dim Note_AddContactsFrom As String = ""
                        Dim Note_AddContactsURL As String = ""
                        Dim Note_AddContactGroup As String = ""
                        Dim Note_AddContactsByGroup As String = ""
                        Dim Note_SetGroups As GroupList = Nothing
                        Dim Note_SetCompanies As CompanyList = Nothing
                        Dim Note_SetOpportunities As OpportunityList = Nothing
                        ' J is reused both as the row index and as the index in the GUID-splitting
                        ' loops below.
                        Dim J As Integer = 0

                        Dim EntityTypeName As String = [Enum].GetName(EntityType.GetType(), EntityType)


                        ' As with history, each row overwrites the Note_ variables, so only the
                        ' last row's values are used to build the note.
                        For J = 0 To dTable.Rows.Count - 1

                            drValues = dTable.Rows(J)

                            Dim ItemString As String = ReplaceWithEvaluator(CStr(drValues("")), Entity)
                            Dim ItemDate As Date

                            ' Same date fallback as in the history branch. If the value still does
                            ' not parse after "12:00 AM" is prefixed, the outer catch ends Eval
                            ' with no note.
                            Try
                                ItemDate = CDate(ItemString)
                            Catch ex As Exception
                                ItemDate = CDate("12:00 AM" & ItemString)
                            End Try

                            ' The note date combines a date-only base with TimeVar's ticks, as the
                            ' history start date does. If this fails, a message is shown and
                            ' Note_Date keeps its previous value.
                            Try
                                Dim baseDate As Date = CDate(ReplaceWithEvaluator(CStr(drValues("").Replace("", Now.ToShortDateString()).Replace("", Now.ToShortDateString()).Replace("", Now.ToShortDateString()).Replace("", Now.ToShortDateString())), Entity))
                                baseDate = CDate(baseDate.ToShortDateString())
                                Dim TimeVar As Date = CDate(Format(ItemDate, ""))
                                Note_Date = baseDate.AddTicks(TimeVar.Ticks)
                            Catch ex As Exception
                                MsgBox(ex.Message & "Error converting time to date.  Couldn't set value of: " & drValues("") & vbCrLf & "" & ReplaceWithEvaluator(CStr(drValues("")), Entity) & vbCrLf & "" & ItemDate.ToString(), MsgBoxStyle.OkOnly)
                            End Try

                            Note_Subject = ReplaceWithEvaluator(CStr(drValues("")), Entity)
                            ' Note_CreatedBy and Note_IsPrivate go straight to AddNoteRecord. A
                            ' malformed GUID or boolean text ends Eval through the outer catch
                            ' before any note is added.
                            Note_CreatedBy = Guid.Parse(CStr(drValues("")))
                            Note_IsPrivate = CBool(drValues(""))
                            Note_AddContactsFrom = CStr(drValues(""))
                            Note_AddContactsURL = CStr(drValues(""))
                            Note_AddContactGroup = CStr(drValues(""))
                            Note_AddContactsByGroup = CStr(drValues(""))
                        Next

                        ' The contact selection works like the history branch. A selector value
                        ' that matches no Case leaves Note_Contacts as Nothing.
                        Select Case Note_AddContactsFrom

                            Case Is = "Default Contact"

                                If Entity.GetType() Is GetType(Contact) Then
                                    Note_Contacts = Current.Contacts.GetContactList(Entity)
                                End If

                            Case Is = "Current Contact Record Manager"

                                Dim ThisContact As Contact = Nothing
                                Dim ThisContacts As ContactList = Nothing

                                Select Case EntityTypeName
                                    Case Is = "Company"
                                        ThisContacts = Current.Contacts.GetContactList(Entity)
                                    Case Is = "Activity"
                                        ThisContacts = Entity.GetActivityContacts(Nothing)
                                    Case Is = "Note"
                                        ThisContacts = Entity.GetNoteContacts(Nothing)
                                    Case Is = "History"
                                        ThisContacts = Entity.GetContacts(Nothing)
                                End Select

                                If Not ThisContacts Is Nothing AndAlso ThisContacts.Count > 0 Then
                                    ThisContact = ThisContacts(0)
                                End If
                                If Not ThisContact Is Nothing Then Note_Contacts = Current.Contacts.GetContactList(ThisContact)

                            Case Is = "Record Manager"

                                Dim ThisContact As Contact = Nothing
                                Dim ThisContacts As ContactList = Nothing

                                Select Case EntityTypeName
                                    Case Is = "Company"
                                        ThisContacts = Current.Contacts.GetContactList(Entity)
                                    Case Is = "Activity"
                                        ThisContacts = Entity.GetActivityContacts(Nothing)
                                    Case Is = "Note"
                                        ThisContacts = Entity.GetNoteContacts(Nothing)
                                    Case Is = "History"
                                        ThisContacts = Entity.GetContacts(Nothing)
                                End Select

                                If Not ThisContacts Is Nothing AndAlso ThisContacts.Count > 0 Then
                                    ThisContact = ThisContacts(0)
                                End If

                                If Not ThisContact Is Nothing Then
                                    Note_Contacts = Current.Contacts.GetContactList(ThisContact)
                                Else
                                    Note_Contacts = Nothing
                                End If

                            Case Is = "Reports To"

                                Select Case EntityTypeName
                                    Case Is = "Company"
                                        Note_Contacts = Current.Contacts.GetContactList(Entity)
                                    Case Is = "Activity"
                                        Note_Contacts = Entity.GetActivityContacts(Nothing)
                                    Case Is = "Note"
                                        Note_Contacts = Entity.GetContacts(Nothing)
                                    Case Is = "History"
                                        Note_Contacts = Entity.GetContacts(Nothing)
                                End Select

                            Case Is = "Reports to One of Type:"

                                Select Case EntityTypeName
                                    Case Is = "Company"
                                        Note_Contacts = Current.Contacts.GetContactList(Entity)
                                    Case Is = "Activity"
                                        Note_Contacts = Entity.GetActivityContacts(Nothing)
                                    Case Is = "Note"
                                        Note_Contacts = Entity.GetNoteContacts(Nothing)
                                    Case Is = "History"
                                        Note_Contacts = Entity.GetContacts(Nothing)
                                End Select

                            Case Is = "Specific Contact:"
                                Dim cList As ContactList = ResolveContacts(ReplaceWithEvaluator(TextTools.TextCodec.Decode(Note_AddContactsURL, True), Entity))
                                If Not cList Is Nothing AndAlso cList.Count > 0 Then
                                    Note_Contacts = Current.Contacts.GetContactList(cList(0))
                                End If

                            Case Is = "Specific Contacts By Company Record Manager:"
                                Note_Contacts = ResolveContacts(ReplaceWithEvaluator(TextTools.TextCodec.Decode(Note_AddContactsURL, True), Entity))

                            Case Is = "All Contacts"
                                Note_Contacts = Current.Contacts.GetContactList(Current.Contacts.GetMyRecord())
                        End Select

                        ' Each branch calls AddNoteRecord once, after setting its links. A
                        ' selector value that matches no Case adds no note.
                        Select Case Note_AddContactGroup

                            Case Is = "", Is = ""
                                AddNoteRecord(Note_Contacts, Note_SetGroups, Note_SetCompanies, Note_SetOpportunities, Note_Date, Note_Subject, Note_CreatedBy, Note_IsPrivate)

                            Case Is = "Current Group"
                                Note_SetGroups = Current.Groups.GetGroupList(Entity)
                                AddNoteRecord(Note_Contacts, Note_SetGroups, Note_SetCompanies, Note_SetOpportunities, Note_Date, Note_Subject, Note_CreatedBy, Note_IsPrivate)

                            Case Is = "All Groups of Current Contact"
                                Dim contactGroups As GroupList = Current.Groups.GetGroupsByContact(Entity, Nothing)

                                If Not contactGroups Is Nothing AndAlso contactGroups.Count > 0 Then
                                    Note_SetGroups = contactGroups
                                End If
                                AddNoteRecord(Note_Contacts, Note_SetGroups, Note_SetCompanies, Note_SetOpportunities, Note_Date, Note_Subject, Note_CreatedBy, Note_IsPrivate)

                            ' Errors in this branch are reported in a message box rather than
                            ' passing silently to the outer catch.
                            Case Is = "Specific Groups:"

                                Dim GroupID_String As String = ""

                                Try
                                    GroupID_String = ReplaceWithEvaluator(TextTools.TextCodec.Decode(Note_AddContactsByGroup, True), Entity)

                                    Dim ReferencedGroupsList As GroupList = ResolveGroups(GroupID_String)

                                    If Not ReferencedGroupsList Is Nothing Then
                                        If ReferencedGroupsList.Count > 0 Then
                                            Note_SetGroups = ReferencedGroupsList
                                        End If
                                    End If

                                    AddNoteRecord(Note_Contacts, Note_SetGroups, Note_SetCompanies, Note_SetOpportunities, Note_Date, Note_Subject, Note_CreatedBy, Note_IsPrivate)

                                Catch ex As Exception
                                    MsgBox("Error I695: Couldn't add groups specified in History_AddContactsByGroup" & vbCrLf & ex.Message & vbCrLf & "GroupID_String = " & GroupID_String, MsgBoxStyle.OkOnly)
                                End Try

                            Case Is = ""

                                ' A semicolon-separated GUID list is parsed the same way as in the
                                ' history branch. Any blank or malformed entry throws to the outer
                                ' catch.
                                Dim GroupsListStringsArray() As String = Split(Note_AddContactsByGroup, ";", -1, CompareMethod.Text)
                                Dim GroupsListGuidArray(GroupsListStringsArray.Length - 1) As Guid

                                For J = 0 To GroupsListStringsArray.Length - 1
                                    GroupsListGuidArray(J) = New Guid(GroupsListStringsArray(J))
                                Next

                                Dim ListOfGroups As GroupList = Current.Groups.GetGroupsByID(Nothing, GroupsListGuidArray)
                                Dim Companies As CompanyList = Current.Companies.GetCompaniesByID(Nothing, GroupsListGuidArray)

                                If Not ListOfGroups Is Nothing AndAlso ListOfGroups.Count > 0 Then
                                    Note_SetGroups = ListOfGroups
                                End If

                                If Not Companies Is Nothing AndAlso Companies.Count > 0 Then
                                    Note_SetCompanies = Companies
                                End If
                                AddNoteRecord(Note_Contacts, Note_SetGroups, Note_SetCompanies, Note_SetOpportunities, Note_Date, Note_Subject, Note_CreatedBy, Note_IsPrivate)

                            Case Is = "All Groups"

                                Note_SetCompanies = Current.Companies.GetCompanyList(Entity)
                                AddNoteRecord(Note_Contacts, Note_SetGroups, Note_SetCompanies, Note_SetOpportunities, Note_Date, Note_Subject, Note_CreatedBy, Note_IsPrivate)

                            Case Is = "All Groups of Specified Contact:"

                                Note_SetCompanies = Current.Companies.GetCompaniesByID(Nothing, New Guid() {CType(Entity, Guid)})
                                AddNoteRecord(Note_Contacts, Note_SetGroups, Note_SetCompanies, Note_SetOpportunities, Note_Date, Note_Subject, Note_CreatedBy, Note_IsPrivate)

                            Case Is = "All Groups of Contacts Related to Entity Group:"

                                Dim Companies As CompanyList = ResolveCompanies(ReplaceWithEvaluator(TextTools.TextCodec.Decode(Note_AddContactsByGroup, True), Entity))
                                If Not Companies Is Nothing AndAlso Companies.Count > 0 Then
                                    Note_SetCompanies = Companies
                                End If
                                AddNoteRecord(Note_Contacts, Note_SetGroups, Note_SetCompanies, Note_SetOpportunities, Note_Date, Note_Subject, Note_CreatedBy, Note_IsPrivate)

                            Case Is = ""

                                Dim GroupsListStringsArray() As String = Split(Note_AddContactsByGroup, ";", -1, CompareMethod.Text)
                                Dim GroupsListGuidArray(GroupsListStringsArray.Length - 1) As Guid

                                For J = 0 To GroupsListStringsArray.Length - 1
                                    GroupsListGuidArray(J) = New Guid(GroupsListStringsArray(J))
                                Next

                                Dim ListOfGroups As GroupList = Current.Groups.GetGroupsByID(Nothing, GroupsListGuidArray)
                                Dim Companies As CompanyList = Current.Companies.GetCompaniesByID(Nothing, GroupsListGuidArray)

                                If Not ListOfGroups Is Nothing AndAlso ListOfGroups.Count > 0 Then
                                    Note_SetGroups = ListOfGroups
                                End If

                                If Not Companies Is Nothing AndAlso Companies.Count > 0 Then
                                    Note_SetCompanies = Companies
                                End If
                                AddNoteRecord(Note_Contacts, Note_SetGroups, Note_SetCompanies, Note_SetOpportunities, Note_Date, Note_Subject, Note_CreatedBy, Note_IsPrivate)

                            Case Is = ""

                                ' Uses the same two-step opportunity lookup as the history branch.
                                ' If both steps fail, Note_SetOpportunities stays Nothing.
                                Try
                                    Note_SetOpportunities = Current.Opportunities.GetOpportunityList(New Opportunity() {Entity})
                                Catch ex As Exception
                                    Try
                                        Note_SetOpportunities = Current.Opportunities.GetOpportunities(Entity)
                                    Catch ex1 As Exception
                                    End Try
                                End Try
                                AddNoteRecord(Note_Contacts, Note_SetGroups, Note_SetCompanies, Note_SetOpportunities, Note_Date, Note_Subject, Note_CreatedBy, Note_IsPrivate)

                            Case Is = "All Companies from Opportunities Related:"

                                Try
                                    Note_SetOpportunities = Current.Opportunities.GetOpportunityList(New Opportunity() {Entity})
                                Catch ex As Exception
                                    Try
                                        Note_SetOpportunities = Current.Opportunities.GetOpportunities(Entity)
                                    Catch ex1 As Exception
                                    End Try
                                End Try

                                ' If no opportunity was found, index 0 throws in both attempts,
                                ' Note_SetCompanies stays Nothing, and the note is still added.
                                Try
                                    Note_SetCompanies = Note_SetOpportunities(0).GetCompanies(Nothing)
                                Catch ex As Exception
                                    Try
                                        Note_SetCompanies = Note_SetOpportunities(0).GetRelatedCompanies(Current.Companies)
                                    Catch ex1 As Exception
                                    End Try
                                End Try
                                AddNoteRecord(Note_Contacts, Note_SetGroups, Note_SetCompanies, Note_SetOpportunities, Note_Date, Note_Subject, Note_CreatedBy, Note_IsPrivate)

                            Case Is = ""

                                Dim list As OpportunityList = ResolveOpportunities(ReplaceWithEvaluator(TextTools.TextCodec.Decode(Note_AddContactsByGroup, True), Entity))
                                If Not list Is Nothing AndAlso list.Count > 0 Then
                                    Note_SetOpportunities = list
                                End If
                                AddNoteRecord(Note_Contacts, Note_SetGroups, Note_SetCompanies, Note_SetOpportunities, Note_Date, Note_Subject, Note_CreatedBy, Note_IsPrivate)

                            Case Is = "All Opportunities of Groups Where the Contact Group is a Member:"

                                Dim GroupsArr() As String = Split(Note_AddContactsByGroup, ";", -1, CompareMethod.Text)
                                Dim ListOfOpportunityGuids(GroupsArr.Length - 1) As Guid

                                For J = 0 To GroupsArr.Length - 1
                                    ListOfOpportunityGuids(J) = New Guid(GroupsArr(J))
                                Next

                                Dim Groups As GroupList = Current.Groups.GetGroupsByID(Nothing, ListOfOpportunityGuids)

                                Dim list As OpportunityList = Current.Opportunities.GetOpportunitiesByID(Nothing, ListOfOpportunityGuids)

                                If Not Groups Is Nothing AndAlso Groups.Count > 0 Then
                                    Note_SetGroups = Groups
                                End If

                                If Not list Is Nothing AndAlso list.Count > 0 Then
                                    Note_SetOpportunities = list
                                End If
                                AddNoteRecord(Note_Contacts, Note_SetGroups, Note_SetCompanies, Note_SetOpportunities, Note_Date, Note_Subject, Note_CreatedBy, Note_IsPrivate)

                        End Select

                    ' Builds a new limited-access accessor list from user names in Expression,
                    ' separated by "|". It then compares that list with the record's current
                    ' accessors, writes the new list, and in replace mode may also change the
                    ' record manager. Each step has its own Try, so a failure in one step does not
                    ' stop the later ones.
                    Case PRIRALIN.Action.SetLimitedAccess

                        Try

                            Dim entContact As Contact = Nothing
                            Dim entCompany As Company = Nothing
                            Dim entGroup As Act.Framework.Groups.Group = Nothing
                            Dim entOpportunity As Opportunity = Nothing

                            Dim LimitedAccess_CurrentAccessorArray1() As Accessor = Nothing
                            Dim LimitedAccess_AccessNamesArray() As String = New String() {""}
                            Dim LimitedAccess_NewAccessorArray() As Accessor = Nothing
                            Dim LimitedAccess_AccessorArray() As Accessor = Nothing
                            Dim LimitedAccess_MatchCount As Integer
                            Dim counter As Integer
                            Dim counter2 As Integer

                            Dim ReplaceMode As Boolean


                            Try

                                ' Only Company, Group, Contact and Opportunity get a typed
                                ' reference. The later read and write Selects handle only those
                                ' four types, so for any other entity type no accessors are read
                                ' or written.
                                Select Case EntityType

                                    Case PRIRALIN.EntityType.Activity

                                    Case PRIRALIN.EntityType.Company
                                        entCompany = Entity
                                    Case PRIRALIN.EntityType.Group
                                        entGroup = Entity
                                    Case PRIRALIN.EntityType.Contact
                                        entContact = Entity
                                    Case PRIRALIN.EntityType.Note

                                    Case PRIRALIN.EntityType.Opportunity
                                        entOpportunity = Entity

                                End Select

                            Catch ex As Exception

                            End Try

                            ' "Remove Users" in the expression asks for replace mode. ReplaceMode
                            ' also controls whether the change check below can skip the write,
                            ' and whether the record manager is rewritten.
                            ReplaceMode = Expression.Contains("Remove Users")

                            Try
                                Expression = Expression.Replace("Remove Users", "")

                                ' In merge mode, the names of the current accessors are appended
                                ' to the requested names, giving the union. For example,
                                ' "UserA|UserB" on a record whose accessor is UserC becomes
                                ' "UserA|UserB|UserC". In replace mode only the names given in
                                ' Expression are kept.
                                If ReplaceMode = False Then

                                    Select Case EntityType

                                        Case PRIRALIN.EntityType.Contact
                                            ' The type-specific getter is tried first.
                                            ' GetAccessors is used when that getter throws or
                                            ' returns Nothing. The same two-step pattern repeats
                                            ' for each entity type and in the comparison read
                                            ' below.
                                            Try
                                                LimitedAccess_AccessorArray = Current.Contacts.GetContactAccessors(entContact)
                                            Catch ex As Exception
                                            End Try

                                            If LimitedAccess_AccessorArray Is Nothing Then
                                                Try
                                                    LimitedAccess_AccessorArray = Current.Contacts.GetAccessors(entContact)
                                                Catch ex As Exception
                                                End Try
                                            End If
                                        Case PRIRALIN.EntityType.Company
                                            Try
                                                LimitedAccess_AccessorArray = Current.Companies.GetCompanyAccessors(entCompany)
                                            Catch ex As Exception
                                            End Try

                                            If LimitedAccess_AccessorArray Is Nothing Then
                                                Try
                                                    LimitedAccess_AccessorArray = Current.Companies.GetAccessors(entCompany)
                                                Catch ex As Exception
                                                End Try
                                            End If
                                        Case PRIRALIN.EntityType.Group
                                            Try
                                                LimitedAccess_AccessorArray = Current.Groups.GetGroupAccessors(entGroup)
                                            Catch ex As Exception
                                            End Try

                                            If LimitedAccess_AccessorArray Is Nothing Then
                                                Try
                                                    LimitedAccess_AccessorArray = Current.Groups.GetAccessors(entGroup)
                                                Catch ex As Exception
                                                End Try
                                            End If

                                        Case PRIRALIN.EntityType.Opportunity
                                            Try
                                                LimitedAccess_AccessorArray = Current.Opportunities.GetOpportunityAccessors(entOpportunity)
                                            Catch ex As Exception
                                            End Try

                                            If LimitedAccess_AccessorArray Is Nothing Then
                                                Try
                                                    LimitedAccess_AccessorArray = Current.Opportunities.GetAccessors(entOpportunity)
                                                Catch ex As Exception
                                                End Try
                                            End If
                                    End Select

                                    ' The loop runs only when an accessor array was found. With
                                    ' none, Expression keeps just the names that were passed in.
                                    If Not LimitedAccess_AccessorArray Is Nothing Then
                                        For counter = 0 To LimitedAccess_AccessorArray.Length - 1
                                            Expression = Expression & "|" & LimitedAccess_AccessorArray(counter).Name.ToString()
                                        Next
                                    End If
                                End If
                            Catch ex As Exception
                                If UCase(ErrorDisplay) = "" Then
                                    MsgBox("Error I3195: SetLimitedAccess_AccessorArray could not be filled with accessors for the following entity: " & Convert.ToString(Entity) & vbCrLf & vbCrLf & "The error: " & ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.OkOnly)
                                End If
                            End Try

                            Try  'This try block was added to retrieve entity users and turn it into an array.

                                ' The new accessor array gets one slot per name. For example,
                                ' three names give upper bound 2 and length 3. Slots for names
                                ' with no matching accessor stay Nothing.
                                LimitedAccess_AccessNamesArray = Expression.Split("|"c)
                                LimitedAccess_NewAccessorArray = New Accessor(LimitedAccess_AccessNamesArray.Length - 1) {}

                            Catch ex As Exception

                            End Try

                            'This Try Block was added to match the names of users on the entity to the Accessor Table and retrieve the accessors.

                            Try
                                ' The outer loop walks the available accessors and the inner loop
                                ' walks the names. The result therefore follows the order of
                                ' GetAvailableAccessors, not the order in Expression. With
                                ' available accessors UserB, UserA and names "UserA|UserB", the
                                ' new array is UserB, UserA.
                                LimitedAccess_CurrentAccessorArray1 = Current.Contacts.GetAvailableAccessors()

                                For counter = 0 To LimitedAccess_CurrentAccessorArray1.Length - 1

                                    For counter2 = 0 To LimitedAccess_AccessNamesArray.Length - 1

                                        Try

                                            ' LCase on both sides makes the match
                                            ' case-insensitive, and the two Len(Trim(...)) tests
                                            ' skip blank names on either side.
                                            If LCase(LimitedAccess_CurrentAccessorArray1(counter).Name) = LCase(LimitedAccess_AccessNamesArray(counter2)) And Len(Trim(LimitedAccess_CurrentAccessorArray1(counter).Name)) > 0 And Len(Trim(LimitedAccess_AccessNamesArray(counter2))) > 0 Then

                                                ' LimitedAccess_MatchCount starts at 0, the Integer
                                                ' default, and counts matches. A name given twice,
                                                ' or two accessors sharing a name, can push it past
                                                ' the end of the array. That
                                                ' IndexOutOfRangeException is swallowed and the
                                                ' extra match is dropped. Slots that never receive a
                                                ' match stay Nothing and are removed further down.
                                                LimitedAccess_NewAccessorArray(LimitedAccess_MatchCount) = LimitedAccess_CurrentAccessorArray1(counter)
                                                LimitedAccess_MatchCount += 1

                                            End If
                                        Catch ex As Exception

                                        End Try

                                    Next
                                Next

                            Catch ex As Exception
                                MsgBox("Error I3211: SetLimtedAccess_CurrentAccessorArray1 could not be populated with info from from the contact" & ex.Message, MsgBoxStyle.OkOnly)
                            End Try

                            Dim String_Entity_Accessors As String = ""
                            Try
                                For i As Integer = 0 To LimitedAccess_NewAccessorArray.Length - 1
                                    String_Entity_Accessors = String_Entity_Accessors & LimitedAccess_NewAccessorArray(i).Name.ToString() & vbCrLf
                                Next
                            Catch ex As Exception
                            End Try

                            Dim ProcessChanges As Boolean = True
                            Dim SelString As String = ""
                            Dim DelString As String = ""
                            Dim AList As New ArrayList
                            Dim AList1 As New ArrayList

                            'This code will collect information in the Entity Accessor List and compare it to the new Accessors List.  If there is a change then action proceeds.  What this means is that matches will not be added to SelString or DelString lists.  Therefore if no changes then it stops.

                            Try
                                ' The record's current accessors are read again, from the record
                                ' itself, to serve as the baseline for the comparison.
                                Dim x As Integer
                                Dim LimitedAccess_CurrentAccessorArray() As Accessor = Nothing

                                Select Case EntityType
                                    Case PRIRALIN.EntityType.Contact
                                        Try
                                            LimitedAccess_CurrentAccessorArray = Current.Contacts.GetContactAccessors(entContact)
                                        Catch ex As Exception
                                        End Try

                                        If LimitedAccess_CurrentAccessorArray Is Nothing Then
                                            Try
                                                LimitedAccess_CurrentAccessorArray = Current.Contacts.GetAccessors(entContact)
                                            Catch ex As Exception
                                            End Try
                                        End If
                                    Case PRIRALIN.EntityType.Company
                                        Try
                                            LimitedAccess_CurrentAccessorArray = Current.Companies.GetCompanyAccessors(entCompany)
                                        Catch ex As Exception
                                        End Try

                                        If LimitedAccess_CurrentAccessorArray Is Nothing Then
                                            Try
                                                LimitedAccess_CurrentAccessorArray = Current.Companies.GetAccessors(entCompany)
                                            Catch ex As Exception
                                            End Try
                                        End If
                                    Case PRIRALIN.EntityType.Group
                                        Try
                                            LimitedAccess_CurrentAccessorArray = Current.Groups.GetGroupAccessors(entGroup)
                                        Catch ex As Exception
                                        End Try

                                        If LimitedAccess_CurrentAccessorArray Is Nothing Then
                                            Try
                                                LimitedAccess_CurrentAccessorArray = Current.Groups.GetAccessors(entGroup)
                                            Catch ex As Exception
                                            End Try
                                        End If
                                    Case PRIRALIN.EntityType.Opportunity
                                        Try
                                            LimitedAccess_CurrentAccessorArray = Current.Opportunities.GetOpportunityAccessors(entOpportunity)
                                        Catch ex As Exception
                                        End Try

                                        If LimitedAccess_CurrentAccessorArray Is Nothing Then
                                            Try
                                                LimitedAccess_CurrentAccessorArray = Current.Opportunities.GetAccessors(entOpportunity)
                                            Catch ex As Exception
                                            End Try
                                        End If
                                End Select

                                ' AList keeps the distinct new names in first-seen order.
                                ' SelString joins them with no separator. Slots that are Nothing
                                ' throw on .Name and are skipped by the inner catch. For new
                                ' accessors UserB and UserA, SelString is "UserBUserA" and
                                ' AList(0) is "UserB".
                                For x = 0 To LimitedAccess_NewAccessorArray.Length - 1
                                    Try
                                        If AList.IndexOf(LimitedAccess_NewAccessorArray(x).Name) < 0 Then
                                            AList.Add(LimitedAccess_NewAccessorArray(x).Name)
                                            SelString = SelString & LimitedAccess_NewAccessorArray(x).Name
                                        End If
                                    Catch ex As Exception
                                    End Try
                                Next

                                ' DelString and AList1 are built the same way from the current
                                ' accessors, with duplicate names added once.
                                If Not LimitedAccess_CurrentAccessorArray Is Nothing Then
                                    For x = 0 To LimitedAccess_CurrentAccessorArray.Length - 1
                                        If AList1.IndexOf(LimitedAccess_CurrentAccessorArray(x).Name) < 0 Then
                                            AList1.Add(LimitedAccess_CurrentAccessorArray(x).Name)
                                            DelString = DelString & LimitedAccess_CurrentAccessorArray(x).Name
                                        End If
                                    Next
                                End If

                                ' The write is skipped only when ReplaceMode is False and
                                ' HasMatchingTokens reports the two strings as matching. In
                                ' replace mode the accessors are always written.
                                If HasMatchingTokens(SelString, DelString) And Not ReplaceMode Then
                                    ProcessChanges = False
                                End If

                            Catch ex As Exception
                                MsgBox("Error I3242: Create AccessorArray didn't work" & ex.Message & "" & ex.StackTrace, MsgBoxStyle.OkOnly)
                            End Try

                            Try
                                ' The new array is compacted before it is written. Slots that are
                                ' Nothing are removed from the end toward the start, so RemoveAt
                                ' never shifts an index the loop has yet to check. Three slots
                                ' with two matches become an array of length 2.
                                Dim AccessorList As New List(Of Accessor)
                                For i As Integer = 0 To LimitedAccess_NewAccessorArray.Length - 1
                                    Try
                                        AccessorList.Add(LimitedAccess_NewAccessorArray(i))
                                    Catch ex As Exception
                                    End Try
                                Next

                                For i As Integer = AccessorList.Count - 1 To 0 Step -1
                                    If AccessorList(i) Is Nothing Then
                                        AccessorList.RemoveAt(i)
                                    End If
                                Next

                                LimitedAccess_NewAccessorArray = AccessorList.ToArray()
                            Catch ex As Exception
                                MsgBox(ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.OkOnly)
                            End Try

                            Try

                                ' If the comparison step above threw, ProcessChanges is still True
                                ' and the write goes ahead.
                                If ProcessChanges Then

                                    Select Case EntityType

                                        Case PRIRALIN.EntityType.Contact
                                            ' SetContactAccessors is tried first and SetAccessors
                                            ' is the fallback. Only when both fail is a message
                                            ' shown, with both error texts and whether the
                                            ' contact, the array and Current were Nothing.
                                            Try
                                                Current.Contacts.SetContactAccessors(entContact, LimitedAccess_NewAccessorArray)
                                            Catch ex As Exception
                                                Try
                                                    Current.Contacts.SetAccessors(entContact, LimitedAccess_NewAccessorArray)
                                                Catch ex1 As Exception
                                                    MsgBox("" & ex.Message & "" & ex1.Message & "" & CStr(entContact Is Nothing) & "" & CStr(LimitedAccess_NewAccessorArray Is Nothing) & "" & CStr(Current Is Nothing) & vbCrLf & ex.StackTrace, MsgBoxStyle.OkOnly)
                                                End Try
                                            End Try

                                            Try
                                                If ReplaceMode Then
                                                    ' In replace mode the record manager becomes
                                                    ' AList(0), the first distinct matched name, unless
                                                    ' General.CompareCharSequences already matches SelString against
                                                    ' the current manager. With no matches AList(0)
                                                    ' throws, the error is swallowed, and the manager
                                                    ' stays as it was.
                                                    If Not General.CompareCharSequences(SelString, ActivityHelpers.GetFieldValue(entContact, "Record Manager", False, False, True)) Then
                                                        ActivityHelpers.WriteFieldValue(entContact, "Record Manager", AList(0), False, False, False)
                                                    End If
                                                End If
                                            Catch ex As Exception
                                            End Try

                                            ' Update saves the contact. Its errors are ignored, so
                                            ' a failed save gives no message.
                                            Try
                                                entContact.Update()
                                            Catch ex As Exception
                                            End Try

                                        ' Same sequence as for contacts: set the accessors with a
                                        ' fallback, change the manager in replace mode, then save.
                                        ' Errors from setting accessors and from Update are
                                        ' ignored.
                                        Case PRIRALIN.EntityType.Company
                                            Try
                                                Current.Companies.SetCompanyAccessors(entCompany, LimitedAccess_NewAccessorArray)
                                            Catch ex As Exception
                                                Try
                                                    Current.Companies.SetAccessors(entCompany, LimitedAccess_NewAccessorArray)
                                                Catch ex1 As Exception
                                                End Try
                                            End Try

                                            Try
                                                If ReplaceMode Then
                                                    If Not General.CompareCharSequences(SelString, ActivityHelpers.GetFieldValue(entCompany, "Record Manager", False, False, True)) Then
                                                        ActivityHelpers.WriteFieldValue(entCompany, "Record Manager", AList(0), False, False, False)
                                                    End If
                                                End If
                                            Catch ex As Exception
                                            End Try

                                            Try
                                                entCompany.Update()
                                            Catch ex As Exception
                                            End Try

                                            Threading.Thread.Sleep(10)

                                        Case PRIRALIN.EntityType.Group
                                            Try
                                                Current.Groups.SetGroupAccessors(entGroup, LimitedAccess_NewAccessorArray)
                                            Catch ex As Exception
                                                Try
                                                    Current.Groups.SetAccessors(entGroup, LimitedAccess_NewAccessorArray)
                                                Catch ex1 As Exception
                                                End Try
                                            End Try

                                            Try
                                                If ReplaceMode Then
                                                    If Not General.CompareCharSequences(SelString, ActivityHelpers.GetFieldValue(entGroup, "Record Manager", False, False, True)) Then
                                                        ActivityHelpers.WriteFieldValue(entGroup, "Record Manager", AList(0), False, False, False)
                                                    End If
                                                End If
                                            Catch ex As Exception
                                            End Try

                                            ' Group and opportunity Update calls are not wrapped
                                            ' in their own Try. An error there reaches the catch
                                            ' below and is shown with its stack trace.
                                            entGroup.Update()

                                        Case PRIRALIN.EntityType.Opportunity
                                            Try
                                                Current.Opportunities.SetOpportunityAccessors(entOpportunity, LimitedAccess_NewAccessorArray)
                                            Catch ex As Exception
                                                Try
                                                    Current.Opportunities.SetAccessors(entOpportunity, LimitedAccess_NewAccessorArray)
                                                Catch ex1 As Exception
                                                End Try
                                            End Try

                                            Try
                                                If ReplaceMode Then
                                                    If Not General.CompareCharSequences(SelString, ActivityHelpers.GetFieldValue(entOpportunity, "Record Manager", False, False, True)) Then
                                                        ActivityHelpers.WriteFieldValue(entOpportunity, "Record Manager", AList(0), False, False, False)
                                                    End If
                                                End If
                                            Catch ex As Exception
                                            End Try

                                            entOpportunity.Update()

                                    End Select

                                End If

                            Catch ex As Exception
                                MsgBox(ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.OkOnly)
                            End Try

                        Catch ex As Exception
                            ' Catches anything that escaped the steps above. The message includes
                            ' the entity's string form.
                            MsgBox("Error I3168: SetLimitedAccess didn't process for -> " & Convert.ToString(Entity) & vbCrLf & ex.Message & "" & ex.StackTrace, MsgBoxStyle.OkOnly)
                        End Try

                    ' Runs a regex over one field and writes the result back to that field.
                    ' Expression is plain XML: column 0 of the first row holds the pattern and
                    ' column 1 holds the replacement template. No Return follows the write, so
                    ' Eval yields Nothing.
                    Case PRIRALIN.Action.Regex

                        Dim dSet As New DataSet
                        Dim dTable As New DataTable

                        Dim xmlSettings As New XmlReaderSettings()
                        xmlSettings.DtdProcessing = DtdProcessing.Prohibit
                        xmlSettings.XmlResolver = Nothing
                        ' The XML reader settings match the other branches: a DOCTYPE throws, and
                        ' no external resources are resolved. A missing table or row throws to the
                        ' outer catch, and the field is left unchanged.
                        dSet.ReadXml(XmlReader.Create(New StringReader(Expression), xmlSettings))
                        Dim RegexTable = dSet.Tables(0)

                        Dim PatternText As String = CStr(RegexTable.Rows(0)(0))
                        Dim ThingToReplaceWith As String = CStr(RegexTable.Rows(0)(1))
                        ' The pattern goes through merge tokens and template expansion before it
                        ' is compiled. Record text inserted into it therefore becomes part of the
                        ' pattern, and any regex metacharacters in that text take effect.
                        PatternText = ExpandMergeTokens(PatternText, Entity)
                        PatternText = ExpandTemplate(PatternText)

                        ' An invalid pattern makes the Regex constructor throw ArgumentException.
                        ' The outer catch then ends Eval, and the field is not written.
                        Dim PatternRegex As Regex = New Regex(PatternText)

                        Dim TargetStringToProcess As String = CStr(ActivityHelpers.GetFieldValue(Entity, TargetField, False, False, True))

                        Dim TargetStringClone As String = TargetStringToProcess


                        ' All matches are found once, against the original field text. Their Index
                        ' and Length values refer to that text.
                        Dim ListOfMatches As MatchCollection = PatternRegex.Matches(TargetStringToProcess)


                        ' Matches are processed from last to first. Each edit changes only text at
                        ' or after its own match, so the indexes of earlier matches still point at
                        ' their original characters. Example: in "ABC-XYZ-1", a match "XYZ" has
                        ' Index 4 and Length 3.
                        For I As Integer = ListOfMatches.Count - 1 To 0 Step -1

                            ' Mid is 1-based, so the matched text starts at Index + 1. In the
                            ' example, Mid(text, 5, 3) is "XYZ". The matched text goes into the
                            ' template's Replace call, and the result is then expanded with merge
                            ' tokens and the template for this match.
                            Dim ReplacementText As String = ThingToReplaceWith.Replace("", Mid(TargetStringToProcess, ListOfMatches(I).Index + 1, ListOfMatches(I).Length))

                            ReplacementText = ExpandMergeTokens(ReplacementText, Entity)
                            ReplacementText = ExpandTemplate(ReplacementText)

                            ' The clone keeps the text as it stood before this match is cut, so
                            ' the tail can be read from it after TargetStringToProcess is
                            ' shortened.
                            TargetStringClone = TargetStringToProcess
                            Try
                                ' This keeps the Index characters before the match. In the
                                ' example, Mid("ABC-XYZ-1", 1, 4) is "ABC-". If the replacement
                                ' text is "Q", the next two steps give "ABC-Q-1".
                                TargetStringToProcess = Mid(TargetStringToProcess, 1, ListOfMatches(I).Index)
                            Catch ex As Exception

                            End Try

                            Try
                                TargetStringToProcess = TargetStringToProcess & ReplacementText
                            Catch ex As Exception

                            End Try

                            Try
                                ' The tail comes from TargetStringClone, the text as it stood
                                ' before this match was cut (so later replacements are kept),
                                ' starting just past the match. In the example above the
                                ' start is 4 + 3 + 1 = 8, which gives "-1". A match that ends the
                                ' string yields an empty tail, because Mid returns an empty string
                                ' when the start lies past the end.
                                TargetStringToProcess = TargetStringToProcess & Mid(TargetStringClone, ListOfMatches(I).Index + ListOfMatches(I).Length + 1, Len(TargetStringClone))
                            Catch ex As Exception

                            End Try

                        Next

                        ' The rebuilt text is written to the same field it was read from.
                        ActivityHelpers.WriteFieldValue(Entity, TargetField, TargetStringToProcess, False, False, False)


                    ' Gives every contact of the company the company's record manager, found as
                    ' the user with the company's ManageUserID, and saves each contact. An
                    ' exception on any contact stops the rest of the loop with no message.
                    Case PRIRALIN.Action.SetContactRecordManagersBasedOnCompany

                        Try

                            Dim myCompany As Company = CType(Entity, Company)
                            Dim contacts As ContactList = myCompany.GetContacts(Nothing)

                            If Not contacts Is Nothing Then

                                For I As Integer = 0 To contacts.Count - 1

                                    Dim companyContact As Contact = contacts(I)
                                    ' GetUser is called again for each contact, using the
                                    ' company's ManageUserID each time.
                                    companyContact.RecordManager = Current.Users.GetUser(myCompany.ManageUserID)
                                    companyContact.Update()

                                Next

                            End If

                        Catch ex As Exception

                        End Try


                    ' Adds the company's record manager to the limited-access list of each of the
                    ' company's contacts. A contact whose accessors already include that name,
                    ' compared with UCase, is left unchanged.
                    Case PRIRALIN.Action.SetLimitedAccessToIncludeCompanyRecordManager

                        Try

                            Dim compRecMan As Company
                            Dim Cont As Contact
                            Dim AvailableAccessors() As Accessor
                            Dim cont_list As ContactList
                            Dim count1 As Integer
                            Dim count2 As Integer
                            Dim count3 As Integer
                            Dim I As Integer
                            Dim ContactAccessors() As Accessor
                            Dim LimitedAccess_CompanyRecManString() As String
                            Dim LimitedAccess_CompanyRecManAccessorArray() As Accessor

                            Try
                                compRecMan = CType(Entity, Company)
                            Catch ex As Exception
                            End Try

                            ' If the cast above failed, compRecMan is Nothing. GetContacts then
                            ' throws to this branch's catch, and no contact is changed.
                            cont_list = compRecMan.GetContacts(Nothing)

                            AvailableAccessors = Current.Contacts.GetAvailableAccessors()

                            ' Each contact gets a fresh name list and fresh counters. count3, the
                            ' next free slot in the new accessor array, restarts at 0 for every
                            ' contact.
                            For I = 0 To cont_list.Count - 1

                                Cont = cont_list(I)
                                ' Each contact's name list starts with the company record manager's
                                ' name, and that contact's current accessor names are appended.
                                Expression = compRecMan.RecordManagerName

                                count1 = 0
                                count2 = 0
                                count3 = 0

                                Dim IncludeLimitedAccess As Boolean

                                Try
                                    ContactAccessors = Current.Contacts.GetContactAccessors(Cont)

                                    If Not ContactAccessors Is Nothing Then
                                        For count1 = 0 To ContactAccessors.Length - 1
                                            Expression = Expression & "|" & ContactAccessors(count1).Name.ToString()
                                        Next
                                    End If
                                Catch ex As Exception
                                End Try

                                IncludeLimitedAccess = True

                                ' The record manager's name is compared with each current accessor
                                ' name, ignoring case. One match is enough to skip the contact.
                                Try
                                    If Not ContactAccessors Is Nothing Then
                                        For count1 = 0 To ContactAccessors.Length - 1
                                            If UCase(ContactAccessors(count1).Name) = UCase(compRecMan.RecordManagerName) Then
                                                IncludeLimitedAccess = False
                                                Exit For
                                            End If
                                        Next
                                    End If
                                Catch ex As Exception
                                End Try

                                If IncludeLimitedAccess Then

                                    Try
                                        ' The name list holds the manager's name followed by the
                                        ' contact's current accessor names, separated by "|". The
                                        ' accessor array gets one slot per name. Slots for names
                                        ' with no available accessor stay Nothing.
                                        LimitedAccess_CompanyRecManString = Expression.Split("|"c)
                                        LimitedAccess_CompanyRecManAccessorArray = New Accessor(LimitedAccess_CompanyRecManString.Length - 1) {}
                                    Catch ex As Exception
                                        MsgBox("Error I3502:  CompanyRecManString didn't work for " & ex.Message, MsgBoxStyle.OkOnly)
                                    End Try


                                    Try

                                        ' Names are mapped to available accessors, ignoring case,
                                        ' in the order of AvailableAccessors. If more accessors
                                        ' match than there are slots, the assignment throws and a
                                        ' message is shown. The contact is then still written with
                                        ' the slots filled so far.
                                        For count1 = 0 To AvailableAccessors.Length - 1
                                            For count2 = 0 To LimitedAccess_CompanyRecManString.Length - 1
                                                If LCase(AvailableAccessors(count1).Name) = LCase(LimitedAccess_CompanyRecManString(count2)) Then
                                                    LimitedAccess_CompanyRecManAccessorArray(count3) = AvailableAccessors(count1)
                                                    count3 += 1
                                                End If
                                            Next
                                        Next

                                    Catch ex As Exception
                                        MsgBox("Error I3211: SetLimtedAccess_CurrentAccessorArray1 could not be populated with info from from the contact" & ex.Message, MsgBoxStyle.OkOnly)
                                    End Try

                                    Try
                                        If IncludeLimitedAccess Then
                                            ' The new accessors are set and the contact is saved.
                                            ' Errors from either call are ignored.
                                            Current.Contacts.SetContactAccessors(Cont, LimitedAccess_CompanyRecManAccessorArray)
                                            Cont.Update()
                                        End If
                                    Catch ex As Exception
                                    End Try

                                End If

                            Next


                        Catch ex As Exception

                        End Try

                    ' Runs a field edit whose action code is read from XML rather than from the
                    ' Action parameter. Expression is replaced by the row's text before any
                    ' expansion. This path applies merge tokens and template expansion but not
                    ' MyEval.Parse. An action code outside the five field edits falls through, and
                    ' Eval returns Nothing.
                    Case PRIRALIN.Action.FieldActions

                        Dim dSet As New DataSet()
                        Dim xmlSettings As New XmlReaderSettings()
                        xmlSettings.DtdProcessing = DtdProcessing.Prohibit
                        xmlSettings.XmlResolver = Nothing
                        dSet.ReadXml(XmlReader.Create(New StringReader(Expression), xmlSettings))
                        Dim drValues = dSet.Tables(0)
                        ' The column value is converted to PRIRALIN.Action with CType, so it must
                        ' hold the action's numeric value. Text that cannot be converted throws to
                        ' the outer catch.
                        Dim FieldActionEnum As PRIRALIN.Action = CType(drValues.Rows(0)(""), PRIRALIN.Action)

                        Expression = CStr(drValues.Rows(0)(""))


                        Select Case FieldActionEnum

                            ' From here on, the same combine rules apply as in the field-edit
                            ' branch: append, insert, the two OperatorEnum checks for remove, and
                            ' the _searchValue replace.
                            Case PRIRALIN.Action.AppendData, PRIRALIN.Action.InsertData, PRIRALIN.Action.SetData, PRIRALIN.Action.ReplaceData, PRIRALIN.Action.RemoveData

                                Dim AccessorType As String = GetEntityLabel(EntityType)
                                Dim actAccessor As Object = ActivityHelpers.GetFieldDescriptor(TargetField, AccessorType, False, False)

                                Dim NewValue As String = Expression
                                NewValue = ExpandMergeTokens(NewValue, Entity)
                                NewValue = ExpandTemplate(NewValue)

                                Select Case FieldActionEnum
                                    Case PRIRALIN.Action.AppendData 'append
                                        NewValue = CStr(ActivityHelpers.GetFieldValue(Entity, TargetField, False, False, True) & NewValue)
                                    Case PRIRALIN.Action.InsertData 'prepend
                                        NewValue = CStr(NewValue & ActivityHelpers.GetFieldValue(Entity, TargetField, False, False, True))
                                    Case PRIRALIN.Action.RemoveData  'remove
                                        If _comparisonOperator = CType(100, OperatorEnum) Or _comparisonOperator = CType(101, OperatorEnum) Then
                                            NewValue = ""
                                        Else
                                            NewValue = Replace(CStr(ActivityHelpers.GetFieldValue(Entity, TargetField, False, False, True)), NewValue, "", 1, -1, CompareMethod.Text)
                                        End If

                                    Case PRIRALIN.Action.ReplaceData  'replace -- the search value in the target field is replaced with the expression

                                        NewValue = Replace(CStr(ActivityHelpers.GetFieldValue(Entity, TargetField, False, False, True)), _searchValue, NewValue, 1, -1, CompareMethod.Text)


                                End Select

                                Return NewValue

                        End Select


                    ' Expression is written unchanged into the "Record Manager" field, with no
                    ' merge-token or template expansion. No Return follows, so Eval yields
                    ' Nothing.
                    Case PRIRALIN.Action.SetRecordManager

                        ActivityHelpers.WriteFieldValue(Entity, "Record Manager", Expression, False, False, False)

                End Select

            Catch ex As Exception

            End Try

        End Function

    End Class

End Namespace
