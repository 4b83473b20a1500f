' Pairs two control references in one serializable value type.
Namespace Forms.Layout
    <Serializable()> _
    Friend Structure ControlPair
        Public FirstControl As Control
        Public SecondControl As Control
    End Structure
End Namespace
