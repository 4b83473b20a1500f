' Stand-in for the CRM host program's field definitions (not the host): each field keeps its
' settings as attributes, the pick lists and the address and phone templates, and the lock that
' schema changes need. Written from this project's calls.
Imports System.IO
Imports Act.Framework.Database
Imports Act.Framework.PickLists

Namespace Act.Framework
    ' Why the database is locked.
    Public Enum DatabaseLockReason
        AddField = 4
        UpdateField = 6
    End Enum

    ''' <summary>The database's schema lock: one holder at a time.</summary>
    Public Class DatabaseManager
        Friend IsLocked As Boolean

        Public Sub LockDatabase(ByVal reason As DatabaseLockReason)
            If IsLocked Then Throw New InvalidOperationException("The database is already locked.")
            IsLocked = True
        End Sub

        Public Sub UnlockDatabase()
            IsLocked = False
        End Sub
    End Class

    ''' <summary>The address and phone templates; adding one needs the database locked.</summary>
    Public Class TemplateManager
        Inherits System.Collections.ObjectModel.Collection(Of FieldTemplate)
        Private ReadOnly _framework As ActFramework

        Friend Sub New(ByVal framework As ActFramework)
            _framework = framework
        End Sub

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As FieldTemplate)
            _framework.CheckLocked()
            If Me.Any(Function(t) t.RecordType = item.RecordType AndAlso String.Equals(t.Name, item.Name, StringComparison.OrdinalIgnoreCase)) Then Throw New ArgumentException("A template named " & item.Name & " exists already.")
            MyBase.InsertItem(index, item)
        End Sub

        Friend Sub Load(ByVal item As FieldTemplate)
            Items.Add(item)
        End Sub
    End Class

    Partial Public Class ActFramework
        Public ReadOnly Property Database As New DatabaseManager
        Public ReadOnly Property PickLists As New PickListManager
        Public ReadOnly Property Templates As New TemplateManager(Me)

        Friend Sub CheckLocked()
            If Not Database.IsLocked Then Throw New InvalidOperationException("Lock the database before changing its fields.")
        End Sub

        Friend Sub ClearSettings()
            Delegates.Clear()
            PickLists.Clear()
            Templates.Clear()
        End Sub

        ''' <summary>A PickList, Template or Delegate line of the data file.</summary>
        Friend Sub LoadSetting(ByVal parts() As String)
            Select Case parts(0)
                Case "PickList"
                    PickLists.Add(New PickList(parts(1), parts.Skip(2)))
                Case "Template"
                    Templates.Load(FieldTemplate.Create(parts(1), parts(3), CType([Enum].Parse(GetType(RecordType), parts(2)), RecordType)))
                Case Else
                    Delegates.Add(New String() {parts(1), parts(2)})
            End Select
        End Sub

        Friend Sub WriteSettings(ByVal writer As StreamWriter)
            For Each list As PickList In PickLists
                writer.WriteLine(String.Join(ControlChars.Tab, New String() {"PickList", list.Name}.Concat(list.Items.Select(Function(i) i.Value))))
            Next
            For Each template As FieldTemplate In Templates
                writer.WriteLine(String.Join(ControlChars.Tab, "Template", If(TypeOf template Is AddressTemplate, "Address", "Phone"), template.RecordType.ToString(), template.Name))
            Next
            For Each pair As String() In Delegates
                writer.WriteLine(String.Join(ControlChars.Tab, "Delegate", pair(0), pair(1)))
            Next
        End Sub
    End Class

    Partial Public Class FieldManager
        ''' <summary>
        ''' Saves a field's changed settings, or adds a new field as its record type's descriptor.
        ''' Needs the database locked; a new field may not take the name of another.
        ''' </summary>
        Public Sub UpdateField(ByVal field As FieldDescriptor)
            _framework.CheckLocked()
            If _framework.FieldList.Exists(Function(f) f Is field) Then Return
            If _framework.FieldList.Exists(Function(f) f.RecordType = field.RecordType AndAlso String.Equals(f.Name, field.Name, StringComparison.OrdinalIgnoreCase)) Then Throw New ArgumentException("A field named " & field.Name & " exists already.")
            _framework.FieldList.Add(field.Typed())
        End Sub

        Public Sub Update(ByVal field As FieldDescriptor)
            UpdateField(field)
        End Sub
    End Class
End Namespace

Namespace Act.Framework.Database
    Partial Public Class FieldDescriptor
        ' Every field has a length, a mask, a default value and decimal places.
        Private ReadOnly _attributes As New FieldAttributeCollection From {New LengthAttribute(0), New MaskAttribute(""), New DefaultValueAttribute(""), New DecimalPrecisionAttribute(0, 0)}
        Private _displayName As String

        ''' <summary>A new field; Fields.UpdateField adds it.</summary>
        Public Sub New(ByVal name As String, ByVal recordType As RecordType, ByVal dataType As FieldDataType)
            Me.New(recordType, name, dataType, 0)
        End Sub

        Public Shadows ReadOnly Property Attributes As FieldAttributeCollection
            Get
                Return _attributes
            End Get
        End Property

        Public ReadOnly Property Length As Integer
            Get
                Return _attributes.OfType(Of LengthAttribute)().Last().Length
            End Get
        End Property

        Public Property AllowEmpty As Boolean = True
        Public Property IsPrimary As Boolean
        Public Property KeepsHistory As Boolean

        Public Overrides ReadOnly Property DisplayName As String
            Get
                Return If(_displayName, Name)
            End Get
        End Property

        ''' <summary>Gives the field another display name; its values stay under its name.</summary>
        Public Sub Rename(ByVal displayName As String)
            _displayName = displayName
        End Sub

        ''' <summary>This field as its record type's descriptor class.</summary>
        Friend Function Typed() As FieldDescriptor
            If [GetType]() IsNot GetType(FieldDescriptor) Then Return Me
            Dim field As FieldDescriptor = Create(RecordType, Name, FieldDataType, 0)
            field._attributes.Clear()
            For Each attribute As Attribute In _attributes
                field._attributes.Add(attribute)
            Next
            field._displayName = _displayName
            field.AllowEmpty = AllowEmpty
            field.IsPrimary = IsPrimary
            field.KeepsHistory = KeepsHistory
            Return field
        End Function

        ''' <summary>Takes the settings of a Field line of the data file (its sixth column on).</summary>
        Friend Function LoadSettings(ByVal parts() As String) As FieldDescriptor
            For Each part As String In parts.Skip(5)
                Dim value As String = part.Substring(part.IndexOf("="c) + 1)
                Select Case part.Substring(0, part.IndexOf("="c))
                    Case "Mask"
                        SetSetting(New MaskAttribute(value))
                    Case "Default"
                        SetSetting(New DefaultValueAttribute(value))
                    Case "PickList"
                        SetSetting(New PickListAttribute(value))
                    Case "Decimals"
                        SetSetting(New DecimalPrecisionAttribute(CInt(value.Split(","c)(0)), CInt(value.Split(","c)(1))))
                    Case "DisplayName"
                        _displayName = value
                    Case "AllowEmpty"
                        AllowEmpty = CBool(value)
                    Case "Primary"
                        IsPrimary = CBool(value)
                    Case "History"
                        KeepsHistory = CBool(value)
                End Select
            Next
            Return Me
        End Function

        Private Sub SetSetting(ByVal setting As Attribute)
            For i As Integer = 0 To _attributes.Count - 1
                If _attributes(i).GetType() Is setting.GetType() Then
                    _attributes(i) = setting
                    Return
                End If
            Next
            _attributes.Add(setting)
        End Sub

        ''' <summary>The settings columns of the field's data-file line.</summary>
        Friend Function SaveSettings() As String
            Dim settings As New List(Of String)
            For Each attribute As Attribute In _attributes
                If TypeOf attribute Is MaskAttribute Then settings.Add("Mask=" & CType(attribute, MaskAttribute).Mask)
                If TypeOf attribute Is DefaultValueAttribute Then settings.Add("Default=" & CType(attribute, DefaultValueAttribute).Value)
                If TypeOf attribute Is PickListAttribute Then settings.Add("PickList=" & CType(attribute, PickListAttribute).PickList)
                If TypeOf attribute Is DecimalPrecisionAttribute Then settings.Add("Decimals=" & CType(attribute, DecimalPrecisionAttribute).MaxDecimalPlaces & "," & CType(attribute, DecimalPrecisionAttribute).Scale)
            Next
            If _displayName IsNot Nothing Then settings.Add("DisplayName=" & _displayName)
            settings.Add("AllowEmpty=" & AllowEmpty)
            settings.Add("Primary=" & IsPrimary)
            settings.Add("History=" & KeepsHistory)
            Return String.Concat(settings.Select(Function(s) ControlChars.Tab & s))
        End Function
    End Class

    Partial Public Class FieldDescriptor
        ' Another name the project uses.
        Public ReadOnly Property Target As String
            Get
                Return ColumnName
            End Get
        End Property
    End Class

    Partial Public Class FieldDescriptorCollection
        ''' <summary>The field of that name; Nothing when there is none.</summary>
        Default Public Overloads ReadOnly Property Item(ByVal name As String) As FieldDescriptor
            Get
                Return Me.FirstOrDefault(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
    End Class

    ''' <summary>A field's settings; they can be replaced one by one.</summary>
    Public Class FieldAttributeCollection
        Inherits System.Collections.ObjectModel.Collection(Of Attribute)

        ''' <summary>The first setting of that type; Nothing when the field has none.</summary>
        Default Public Overloads ReadOnly Property Item(ByVal type As Type) As Attribute
            Get
                Return Me.FirstOrDefault(Function(a) type.IsInstanceOfType(a))
            End Get
        End Property
    End Class

    Public Class PickListAttribute
        Inherits Attribute
        Public Sub New(ByVal pickList As String)
            Me.PickList = pickList
        End Sub

        ''' <summary>The name of the field's pick list.</summary>
        Public ReadOnly Property PickList As String

        Public ReadOnly Property Name As String
            Get
                Return PickList
            End Get
        End Property
    End Class

    Public Class MaskAttribute
        Inherits Attribute
        Public Sub New(ByVal mask As String)
            Me.Mask = mask
        End Sub
        Public ReadOnly Property Mask As String
    End Class

    Public Class DefaultValueAttribute
        Inherits Attribute
        Public Sub New(ByVal value As String)
            Me.Value = value
        End Sub
        Public ReadOnly Property Value As String
    End Class

    ''' <summary>The digits of a number field, and those right of the decimal point.</summary>
    Public Class DecimalPrecisionAttribute
        Inherits Attribute
        Public Sub New(ByVal maxDecimalPlaces As Integer, ByVal scale As Integer)
            Me.MaxDecimalPlaces = maxDecimalPlaces
            Me.Scale = scale
        End Sub
        Public ReadOnly Property MaxDecimalPlaces As Integer
        Public ReadOnly Property Scale As Integer

        ' Other names the project uses.
        Public ReadOnly Property Length As Integer
            Get
                Return MaxDecimalPlaces
            End Get
        End Property

        Public ReadOnly Property Precision As Integer
            Get
                Return Scale
            End Get
        End Property
    End Class

    ''' <summary>A group of fields that a record type gets under one name: an address or a phone number.</summary>
    Public MustInherit Class FieldTemplate
        Protected Sub New(ByVal name As String, ByVal recordType As RecordType)
            Me.Name = name
            Me.RecordType = recordType
        End Sub
        Public ReadOnly Property Name As String
        Public ReadOnly Property RecordType As RecordType

        Friend Shared Function Create(ByVal kind As String, ByVal name As String, ByVal recordType As RecordType) As FieldTemplate
            If kind = "Address" Then Return New AddressTemplate(name, recordType)
            Return New PhoneTemplate(name, recordType)
        End Function
    End Class

    Public Class AddressTemplate
        Inherits FieldTemplate
        Public Sub New(ByVal name As String, ByVal recordType As RecordType)
            MyBase.New(name, recordType)
        End Sub
    End Class

    Public Class PhoneTemplate
        Inherits FieldTemplate
        Public Sub New(ByVal name As String, ByVal recordType As RecordType)
            MyBase.New(name, recordType)
        End Sub
    End Class
End Namespace

Namespace Act.Framework.PickLists
    Public Class PickListItem
        Friend Sub New(ByVal value As String)
            Me.Value = value
        End Sub
        Public ReadOnly Property Value As String
    End Class

    Public Class PickListItemCollection
        Inherits System.Collections.ObjectModel.Collection(Of PickListItem)
    End Class

    Public Class PickList
        Friend Sub New(ByVal name As String, ByVal items As IEnumerable(Of String))
            Me.Name = name
            For Each item As String In items
                Me.Items.Add(New PickListItem(item))
            Next
        End Sub
        Public ReadOnly Property Name As String
        Public ReadOnly Property Items As New PickListItemCollection
    End Class

    Public Class PickListManager
        Inherits System.Collections.ObjectModel.Collection(Of PickList)

        ''' <summary>The pick list of that name; Nothing when there is none.</summary>
        Public Function GetPickList(ByVal name As String) As PickList
            Return Me.FirstOrDefault(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Default Public Overloads ReadOnly Property Item(ByVal name As String) As PickList
            Get
                Return GetPickList(name)
            End Get
        End Property
    End Class
End Namespace
