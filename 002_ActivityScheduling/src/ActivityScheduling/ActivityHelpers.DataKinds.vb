Namespace ActivityScheduling
	Partial Module ActivityHelpers

        Public Function GetKindFromType(ByVal o As Type) As DataKind
            Dim i As DataKind = DataKind.String

            ' The trimmed, lowercased full type name is compared with texts fetched through
            ' GetText, so matching ignores case and surrounding spaces; a name matching no case
            ' keeps the String default.
            Select Case LCase(Trim(o.FullName))
                Case GetText(20466), GetText(19656) : i = DataKind.Boolean
                Case GetText(20146), GetText(20116) : i = DataKind.String
                Case GetText(20162), GetText(19596), GetText(20240), GetText(20268), GetText(20282), GetText(20212), GetText(20296), GetText(20194) : i = DataKind.Int32
                Case GetText(20356), GetText(19624), GetText(20340), GetText(20310) : i = DataKind.Decimal
                Case GetText(20374), GetText(20400) : i = DataKind.DateTime
                Case GetText(20412), GetText(20446) : i = DataKind.NullableBoolean
            End Select

            Return i
        End Function

        Public Function GetKindOfValue(ByVal o As Object) As DataKind
            Dim i As DataKind = DataKind.String

            ' Select Case True takes the first TypeOf test that holds; Nothing or any unlisted
            ' type, such as Long, stays String.
            Select Case True
                Case TypeOf o Is String : i = DataKind.String
                Case TypeOf o Is Integer : i = DataKind.Int32
                ' Only Double values map to the Decimal kind here.
                Case TypeOf o Is Double : i = DataKind.Decimal
                Case TypeOf o Is Date : i = DataKind.DateTime
                Case TypeOf o Is Boolean : i = DataKind.Boolean
            End Select

            Return i
        End Function

    End Module
End Namespace
