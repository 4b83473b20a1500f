' Stand-in for the CRM host program's framework (not the host): a plain in-memory CRM that reads
' its records from a data file of its own plain format and writes them back on LogOff. Written
' from this project's calls only.
'
' Data file: one record a line, fields parted by tabs; blank lines and lines starting with # are
' skipped.
'   User    <user name>  <password>  [<reference>]
'   Field   <record type>  <field name>  <FieldDataType>  <length>  [<setting>=<value> ...]
'           (settings: Mask, Default, PickList, Decimals=<places>,<scale>, DisplayName, AllowEmpty,
'           Primary, History)
'   PickList  <name>  <item>  <item> ...
'   Template  Address|Phone  <record type>  <name>
'   Delegate  <user>  <user>    (the first user's calendar is open to the second)
'   <record type>  <ID or empty>  <field name>=<value>  ...
'   Link    <ID>  <ID>          (two records that belong together, e.g. a contact and its group)
Imports System.IO
Imports Act.Framework.Database
Imports Act.Framework.Lookups
Imports Act.Framework.MutableEntities
Imports Act.Framework.Users

Namespace Act.Framework

    Public Enum RecordType
        Contact
        Company
        Group
        Opportunity
        Activity
        History
        Note
        Product
    End Enum

    Partial Public Class ActFramework
        Public ReadOnly Property DatabaseFile As String
        Friend UserList As New List(Of User)
        Friend ReadOnly Records As New Dictionary(Of RecordType, List(Of MutableEntity))
        Friend ReadOnly FieldList As New List(Of FieldDescriptor)

        Public ReadOnly Property Fields As New FieldManager(Me)
        Public ReadOnly Property Lookups As New LookupManager(Me)
        Public Property CurrentUser As User
        Public ReadOnly Property IsLoggedOn As Boolean
            Get
                Return CurrentUser IsNot Nothing
            End Get
        End Property

        Public Sub LogOn(ByVal file As String, ByVal user As String, ByVal password As String)
            Dim users As New List(Of User)
            Dim links As New List(Of String())
            Records.Clear()
            FieldList.Clear()
            ClearSettings()
            For Each kind As RecordType In [Enum].GetValues(GetType(RecordType))
                Records(kind) = New List(Of MutableEntity)
            Next
            For Each line As String In System.IO.File.ReadAllLines(file)
                If line.Trim() = "" OrElse line.StartsWith("#") Then Continue For
                Dim parts() As String = line.Split(ControlChars.Tab)
                Select Case parts(0)
                    Case "User"
                        users.Add(New User(parts(1), parts(2)) With {.Framework = Me, .Reference = If(parts.Length > 3, parts(3), "")})
                    Case "Link"
                        links.Add(parts)
                    Case "PickList", "Template", "Delegate"
                        LoadSetting(parts)
                    Case "Field"
                        FieldList.Add(FieldDescriptor.Create(CType([Enum].Parse(GetType(RecordType), parts(1)), RecordType), parts(2), CType([Enum].Parse(GetType(FieldDataType), parts(3)), FieldDataType), CInt(parts(4))).LoadSettings(parts))
                    Case Else
                        Dim entity As MutableEntity = MutableEntity.Create(Me, CType([Enum].Parse(GetType(RecordType), parts(0)), RecordType))
                        If parts(1) <> "" Then entity.ID = New Guid(parts(1))
                        For i As Integer = 2 To parts.Length - 1
                            Dim pos As Integer = parts(i).IndexOf("="c)
                            entity.Values(parts(i).Substring(0, pos)) = parts(i).Substring(pos + 1)
                        Next
                        Records(entity.RecordType).Add(entity)
                End Select
            Next
            For Each link As String() In links
                Find(New Guid(link(1))).LinkRecords({Find(New Guid(link(2)))})
            Next
            Dim found As User = users.Find(Function(u) String.Equals(u.UserName, user, StringComparison.OrdinalIgnoreCase))
            If found Is Nothing OrElse found.Password <> password Then
                Throw New UnauthorizedAccessException("Invalid user name or password.")
            End If
            UserList = users
            _DatabaseFile = file
            CurrentUser = found
        End Sub

        ''' <summary>Writes every record back to the data file and ends the session.</summary>
        Public Sub LogOff()
            If Not IsLoggedOn Then Return
            Using writer As New StreamWriter(DatabaseFile)
                For Each u As User In UserList
                    writer.WriteLine(String.Join(ControlChars.Tab, "User", u.UserName, u.Password, u.Reference))
                Next
                For Each f As FieldDescriptor In FieldList
                    writer.WriteLine(String.Join(ControlChars.Tab, "Field", f.RecordType.ToString(), f.Name, f.FieldDataType.ToString(), CStr(f.Length)) & f.SaveSettings())
                Next
                WriteSettings(writer)
                For Each list As List(Of MutableEntity) In Records.Values
                    For Each entity As MutableEntity In list
                        Dim parts As New List(Of String) From {entity.RecordType.ToString(), entity.ID.ToString()}
                        For Each pair As KeyValuePair(Of String, Object) In entity.Values
                            parts.Add(pair.Key & "=" & CStr(pair.Value))
                        Next
                        writer.WriteLine(String.Join(ControlChars.Tab, parts))
                        For Each other As MutableEntity In entity.Links
                            If entity.ID.CompareTo(other.ID) < 0 Then writer.WriteLine(String.Join(ControlChars.Tab, "Link", entity.ID.ToString(), other.ID.ToString()))
                        Next
                    Next
                Next
            End Using
            CurrentUser = Nothing
        End Sub

        Friend Function Find(ByVal id As Guid) As MutableEntity
            Return Records.Values.SelectMany(Function(l) l).First(Function(e) e.ID = id)
        End Function

        Friend Function FindUser(ByVal name As String) As User
            Return UserList.Find(Function(u) String.Equals(u.UserName, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

End Namespace

Namespace Act.Framework.Users
    Public Class User
        Friend ReadOnly Password As String

        Friend Sub New(ByVal name As String, ByVal password As String)
            UserName = name
            Me.Password = password
        End Sub

        Public Property ID As Guid = Guid.NewGuid()
        Public Property UserName As String
    End Class
End Namespace
