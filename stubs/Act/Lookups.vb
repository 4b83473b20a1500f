' Stand-in for the CRM host program's search operators (not the host): each value domain offers
' the operators that make sense for it.
Namespace Act.Framework.Lookups
    Public Enum OperatorEnum
        EqualTo
        NotEqualTo
        Contains
        DoesNotContain
        StartsWith
        EndsWith
        LessThan
        LessThanOrEqualTo
        GreaterThan
        GreaterThanOrEqualTo
        IsEmpty
        IsNotEmpty
    End Enum

    Public Class [Operator]
        Friend Sub New(ByVal value As OperatorEnum, ByVal name As String)
            OperatorEnum = value
            Me.Name = name
        End Sub

        Public ReadOnly Property OperatorEnum As OperatorEnum
        Public ReadOnly Property Name As String

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Partial Public Class LookupManager
        Private ReadOnly _framework As ActFramework
        Private Shared ReadOnly Names() As String = {"Equal to", "Not equal to", "Contains", "Does not contain", "Starts with", "Ends with", "Less than", "Less than or equal to", "Greater than", "Greater than or equal to", "Is empty", "Is not empty"}

        Friend Sub New(ByVal framework As ActFramework)
            _framework = framework
        End Sub

        Public Function GetOperators(ByVal domain As MetaData.DomainEnum) As [Operator]()
            Dim values() As OperatorEnum
            Select Case domain
                Case MetaData.DomainEnum.Text
                    values = {OperatorEnum.EqualTo, OperatorEnum.NotEqualTo, OperatorEnum.Contains, OperatorEnum.DoesNotContain, OperatorEnum.StartsWith, OperatorEnum.EndsWith, OperatorEnum.IsEmpty, OperatorEnum.IsNotEmpty}
                Case MetaData.DomainEnum.Number, MetaData.DomainEnum.Currency, MetaData.DomainEnum.Date, MetaData.DomainEnum.Time
                    values = {OperatorEnum.EqualTo, OperatorEnum.NotEqualTo, OperatorEnum.LessThan, OperatorEnum.LessThanOrEqualTo, OperatorEnum.GreaterThan, OperatorEnum.GreaterThanOrEqualTo, OperatorEnum.IsEmpty, OperatorEnum.IsNotEmpty}
                Case MetaData.DomainEnum.YesNo
                    values = {OperatorEnum.EqualTo, OperatorEnum.NotEqualTo}
                Case MetaData.DomainEnum.Other
                    values = {OperatorEnum.EqualTo, OperatorEnum.NotEqualTo, OperatorEnum.IsEmpty, OperatorEnum.IsNotEmpty}
                Case Else
                    values = {}
            End Select
            Return Array.ConvertAll(values, Function(v) New [Operator](v, Names(v)))
        End Function
    End Class
End Namespace

Namespace Act.Framework.MetaData
    Public Enum DomainEnum
        None
        Text
        Number
        [Date]
        Time
        YesNo
        Currency
        Other
    End Enum
End Namespace
