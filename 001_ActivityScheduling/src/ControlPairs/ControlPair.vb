' Keeps a left and a right Windows Forms control together as one value.
Imports System.Windows.Forms
Namespace ControlPairs
    <Serializable> _
    Friend Structure ControlPair
        Public LeftControl As Control
        Public RightControl As Control
    End Structure
End Namespace
