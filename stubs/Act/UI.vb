' Stand-in for the CRM host program's application object (not the host), as the host hands it
' to an add-in.
Namespace Act.UI
    Public Class ActApplication
        Public Sub New(ByVal framework As Act.Framework.ActFramework)
            ActFramework = framework
        End Sub

        Public ReadOnly Property ActFramework As Act.Framework.ActFramework
        Public ReadOnly Property ApplicationState As New ApplicationState
    End Class

    Public Class ApplicationState
    End Class
End Namespace
