' Stand-in for the CRM host program's field definitions (not the host): the fields that the data
' file declares for each record type.
Imports Act.Framework.MutableEntities

Namespace Act.Framework.Database
    Public Enum FieldDataType
        Character
        Currency
        [Date]
        DateTime
        [Decimal]
        Email
        Number
        Phone
        Time
        URL
        YesNo
        Memo
        Picture
        Annual
        Address
        User
        Initials
        Guid
    End Enum

    Public Enum FieldDescriptorAccess
        All
        Visible
    End Enum

    Partial Public Class FieldDescriptor
        Friend Sub New(ByVal recordType As RecordType, ByVal name As String, ByVal dataType As FieldDataType, ByVal length As Integer)
            Me.RecordType = recordType
            Me.Name = name
            FieldDataType = dataType
            Me.Length = length
        End Sub

        Public ReadOnly Property RecordType As RecordType
        Public ReadOnly Property Name As String
        Public ReadOnly Property FieldDataType As FieldDataType
        Public ReadOnly Property Length As Integer

        Public ReadOnly Property DisplayName As String
            Get
                Return Name
            End Get
        End Property

        Public ReadOnly Property TableName As String
            Get
                Return "TBL_" & RecordType.ToString().ToUpperInvariant()
            End Get
        End Property

        Public ReadOnly Property ColumnName As String
            Get
                Return Name.Replace(" ", "").ToUpperInvariant()
            End Get
        End Property

        Public Function GetValue(ByVal entity As MutableEntity) As Object
            Dim value As Object = Nothing
            If Not entity.Pending.TryGetValue(Name, value) Then entity.Values.TryGetValue(Name, value)
            Return value
        End Function

        Public Sub SetValue(ByVal entity As MutableEntity, ByVal value As Object)
            entity.Pending(Name) = value
        End Sub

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
