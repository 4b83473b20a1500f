' Stand-in for the CRM host program's field definitions (not the host): the fields that the data
' file declares for each record type.
Imports Act.Framework.MutableEntities
Imports Act.Framework.Database

Namespace Act.Framework.Database
    ' The numbers are the ones the project's code casts from (0 Yes/No, 10-13 dates, ...).
    Public Enum FieldDataType
        YesNo = 0
        Character = 1
        Email = 2
        Phone = 3
        URL = 4
        Memo = 5
        Initials = 6
        Number = 7
        Currency = 8
        [Decimal] = 9
        [Date] = 10
        Annual = 11
        Time = 12
        DateTime = 13
        Picture = 14
        Guid = 15
        Address = 16
        User = 17
        Lowercase = 18
        Uppercase = 19
    End Enum

    Public Enum FieldDescriptorAccess
        All
        Visible
    End Enum

    Partial Public Class FieldDescriptor
        Inherits System.ComponentModel.PropertyDescriptor

        Friend Sub New(ByVal recordType As RecordType, ByVal name As String, ByVal dataType As FieldDataType, ByVal length As Integer)
            MyBase.New(name, Nothing)
            Me.RecordType = recordType
            FieldDataType = dataType
            _attributes(0) = New LengthAttribute(length)
        End Sub

        ''' <summary>A descriptor of the class that belongs to the record type.</summary>
        Friend Shared Function Create(ByVal recordType As RecordType, ByVal name As String, ByVal dataType As FieldDataType, ByVal length As Integer) As FieldDescriptor
            Select Case recordType
                Case RecordType.Contact
                    Return New Contacts.ContactFieldDescriptor(recordType, name, dataType, length)
                Case RecordType.Company
                    Return New Companies.CompanyFieldDescriptor(recordType, name, dataType, length)
                Case RecordType.Group
                    Return New Groups.GroupFieldDescriptor(recordType, name, dataType, length)
                Case RecordType.Opportunity
                    Return New Opportunities.OpportunityFieldDescriptor(recordType, name, dataType, length)
                Case RecordType.Note
                    Return New Notes.NoteFieldDescriptor(recordType, name, dataType, length)
                Case RecordType.History
                    Return New Histories.HistoryFieldDescriptor(recordType, name, dataType, length)
                Case Else
                    Return New MutableEntityFieldDescriptor(recordType, name, dataType, length)
            End Select
        End Function

        Public ReadOnly Property RecordType As RecordType
        Public ReadOnly Property FieldDataType As FieldDataType

        Public ReadOnly Property OperatorKind As MetaData.OperatorKind
            Get
                Select Case FieldDataType
                    Case FieldDataType.Number, FieldDataType.Decimal
                        Return MetaData.OperatorKind.Number
                    Case FieldDataType.Currency
                        Return MetaData.OperatorKind.Currency
                    Case FieldDataType.Date, FieldDataType.DateTime, FieldDataType.Annual
                        Return MetaData.OperatorKind.Date
                    Case FieldDataType.Time
                        Return MetaData.OperatorKind.Time
                    Case FieldDataType.YesNo
                        Return MetaData.OperatorKind.YesNo
                    Case FieldDataType.Picture, FieldDataType.Guid
                        Return MetaData.OperatorKind.Other
                    Case Else
                        Return MetaData.OperatorKind.Text
                End Select
            End Get
        End Property

        ' The project reads the data type under these names as well.
        Public ReadOnly Property FieldType As FieldDataType
            Get
                Return FieldDataType
            End Get
        End Property

        Public ReadOnly Property ACTFieldType As FieldDataType
            Get
                Return FieldDataType
            End Get
        End Property

        Public ReadOnly Property EntityFieldType As FieldDataType
            Get
                Return FieldDataType
            End Get
        End Property

        Public ReadOnly Property DataType As FieldDataType
            Get
                Return FieldDataType
            End Get
        End Property

        Public ReadOnly Property TableName As String
            Get
                Return "TBL_" & RecordType.ToString().ToUpperInvariant()
            End Get
        End Property

        ''' <summary>The name without spaces, in capitals; a contact's name field is FULLNAME.</summary>
        Public ReadOnly Property ColumnName As String
            Get
                If RecordType = RecordType.Contact AndAlso Name = "Contact" Then Return "FULLNAME"
                Return Name.Replace(" ", "").ToUpperInvariant()
            End Get
        End Property

        Public Overrides Function GetValue(ByVal component As Object) As Object
            Return CType(component, MutableEntity).GetValue(Name)
        End Function

        ''' <summary>Stages the value until the record's Update. A user field keeps the user's name.</summary>
        Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)
            If TypeOf value Is Users.User Then value = CType(value, Users.User).UserName
            CType(component, MutableEntity).Pending(Name) = value
        End Sub

        Public Overrides ReadOnly Property ComponentType As Type
            Get
                Return GetType(MutableEntity)
            End Get
        End Property

        Public Overrides ReadOnly Property IsReadOnly As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property PropertyType As Type
            Get
                Return GetType(Object)
            End Get
        End Property

        Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
            Return False
        End Function

        Public Overrides Sub ResetValue(ByVal component As Object)
        End Sub

        Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
            Return False
        End Function

        Public Overrides Function ToString() As String
            Return DisplayName
        End Function
    End Class

    Public Class FieldDescriptorCollection
        Inherits System.Collections.ObjectModel.ReadOnlyCollection(Of FieldDescriptor)
        Friend Sub New(ByVal items As IList(Of FieldDescriptor))
            MyBase.New(items)
        End Sub
    End Class

    Public Class LengthAttribute
        Inherits Attribute
        Public Sub New(ByVal length As Integer)
            Me.Length = length
        End Sub
        Public ReadOnly Property Length As Integer
    End Class
End Namespace

Namespace Act.Framework
    Partial Public Class FieldManager
        Private ReadOnly _framework As ActFramework

        Friend Sub New(ByVal framework As ActFramework)
            _framework = framework
        End Sub

        Public Function GetFields(ByVal recordType As RecordType, Optional ByVal access As Database.FieldDescriptorAccess = Database.FieldDescriptorAccess.All) As Database.FieldDescriptorCollection
            Return New Database.FieldDescriptorCollection(_framework.FieldList.FindAll(Function(f) f.RecordType = recordType))
        End Function
    End Class
End Namespace

Namespace Act.Framework.MutableEntities
    Public Class MutableEntityFieldDescriptor
        Inherits FieldDescriptor
        Friend Sub New(ByVal recordType As RecordType, ByVal name As String, ByVal dataType As FieldDataType, ByVal length As Integer)
            MyBase.New(recordType, name, dataType, length)
        End Sub
    End Class

    Public Class StringSizeAttribute
        Inherits Attribute
        Public Sub New(ByVal size As Integer)
            Me.Size = size
        End Sub
        Public ReadOnly Property Size As Integer
    End Class
End Namespace

Namespace Act.Framework.Contacts
    Public Class ContactFieldDescriptor
        Inherits MutableEntityFieldDescriptor
        Friend Sub New(ByVal recordType As RecordType, ByVal name As String, ByVal dataType As FieldDataType, ByVal length As Integer)
            MyBase.New(recordType, name, dataType, length)
        End Sub

        ' A field of this stand-in is no CLR property.
        Public ReadOnly Property PropertyInfo As Reflection.PropertyInfo
            Get
                Return Nothing
            End Get
        End Property
    End Class
End Namespace

Namespace Act.Framework.Companies
    Public Class CompanyFieldDescriptor
        Inherits MutableEntityFieldDescriptor
        Friend Sub New(ByVal recordType As RecordType, ByVal name As String, ByVal dataType As FieldDataType, ByVal length As Integer)
            MyBase.New(recordType, name, dataType, length)
        End Sub
    End Class
End Namespace

Namespace Act.Framework.Groups
    Public Class GroupFieldDescriptor
        Inherits MutableEntityFieldDescriptor
        Friend Sub New(ByVal recordType As RecordType, ByVal name As String, ByVal dataType As FieldDataType, ByVal length As Integer)
            MyBase.New(recordType, name, dataType, length)
        End Sub
    End Class
End Namespace

Namespace Act.Framework.Opportunities
    Public Class OpportunityFieldDescriptor
        Inherits MutableEntityFieldDescriptor
        Friend Sub New(ByVal recordType As RecordType, ByVal name As String, ByVal dataType As FieldDataType, ByVal length As Integer)
            MyBase.New(recordType, name, dataType, length)
        End Sub
    End Class
End Namespace

Namespace Act.Framework.Notes
    Public Class NoteFieldDescriptor
        Inherits MutableEntityFieldDescriptor
        Friend Sub New(ByVal recordType As RecordType, ByVal name As String, ByVal dataType As FieldDataType, ByVal length As Integer)
            MyBase.New(recordType, name, dataType, length)
        End Sub
    End Class
End Namespace

Namespace Act.Framework.Histories
    Public Class HistoryFieldDescriptor
        Inherits MutableEntityFieldDescriptor
        Friend Sub New(ByVal recordType As RecordType, ByVal name As String, ByVal dataType As FieldDataType, ByVal length As Integer)
            MyBase.New(recordType, name, dataType, length)
        End Sub
    End Class
End Namespace
