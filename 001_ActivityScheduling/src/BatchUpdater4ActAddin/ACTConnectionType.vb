' Names two connection kinds, fixing their underlying integers at zero and one.
Namespace BatchUpdater4ActAddin
    Public Enum ACTConnectionType
        NetWork = 0
        Internet = 1
    End Enum
End Namespace
