Namespace ActivityScheduling
	Partial Module ActivityHelpers

        Public Function GetKindFromType(ByVal o As Type) As DataKind
            ' Any type name matched by no case below stays String.
            Dim i As DataKind = DataKind.String

            Select Case CStr(fTwbUEptSlArSOFtR5P(q1KH7SGpLGZBFRsPJt3(o)))
                Case uJaZTU98mZZ3w0tj9N(20466), uJaZTU98mZZ3w0tj9N(19656) : i = DataKind.Boolean
                Case uJaZTU98mZZ3w0tj9N(20146), uJaZTU98mZZ3w0tj9N(20116) : i = DataKind.String
                Case uJaZTU98mZZ3w0tj9N(20162), uJaZTU98mZZ3w0tj9N(19596), uJaZTU98mZZ3w0tj9N(20240), uJaZTU98mZZ3w0tj9N(20268), uJaZTU98mZZ3w0tj9N(20282), uJaZTU98mZZ3w0tj9N(20212), uJaZTU98mZZ3w0tj9N(20296), uJaZTU98mZZ3w0tj9N(20194) : i = DataKind.Int32
                Case uJaZTU98mZZ3w0tj9N(20356), uJaZTU98mZZ3w0tj9N(19624), uJaZTU98mZZ3w0tj9N(20340), uJaZTU98mZZ3w0tj9N(20310) : i = DataKind.Decimal
                Case uJaZTU98mZZ3w0tj9N(20374), uJaZTU98mZZ3w0tj9N(20400) : i = DataKind.DateTime
                Case uJaZTU98mZZ3w0tj9N(20412), uJaZTU98mZZ3w0tj9N(20446) : i = DataKind.NullableBoolean
            End Select

            Return i
        End Function

        Public Function GetKindOfValue(ByVal o As Object) As DataKind
            Dim i As DataKind = DataKind.String

            ' Select Case True runs only the first TypeOf test that holds. Nothing matches none
            ' and stays String.
            Select Case True
                Case TypeOf o Is String : i = DataKind.String
                Case TypeOf o Is Integer : i = DataKind.Int32
                ' Only Double maps to Decimal here. A Decimal, Single or Long value falls through
                ' to String.
                Case TypeOf o Is Double : i = DataKind.Decimal
                Case TypeOf o Is Date : i = DataKind.DateTime
                Case TypeOf o Is Boolean : i = DataKind.Boolean
            End Select

            Return i
        End Function

    End Module
End Namespace
