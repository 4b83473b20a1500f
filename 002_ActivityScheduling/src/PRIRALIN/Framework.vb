Namespace PRIRALIN
    ''' <summary>
    ''' Keeps the host framework that the engine works on; every name the files use for it reads
    ''' the one object that BootstrapManager stored.
    ''' </summary>
    Friend Module Framework

        ''' <summary>
        ''' This is the only storage, and every accessor below returns it. It is Nothing before
        ''' BootstrapManager runs and again after UnloadActFramework.
        ''' </summary>
        Private _framework As Act.Framework.ActFramework

        ''' <summary>
        ''' A second call replaces the stored framework without any check.
        ''' </summary>
        Public Sub BootstrapManager(ByVal framework As Act.Framework.ActFramework)
            _framework = framework
        End Sub

        Public Function GetActFramework() As Act.Framework.ActFramework
            Return _framework
        End Function

        Public ReadOnly Property Current As Act.Framework.ActFramework
            Get
                Return _framework
            End Get
        End Property

        Public ReadOnly Property CurrentFramework As Act.Framework.ActFramework
            Get
                Return _framework
            End Get
        End Property

        ''' <summary>
        ''' These helpers use the framework passed to them, not the stored one.
        ''' </summary>
        Public Function GetDB(ByVal framework As Act.Framework.ActFramework) As String
            Return framework.DatabaseFile
        End Function

        Public Function GetCurrentUser(ByVal framework As Act.Framework.ActFramework) As Act.Framework.Users.User
            Return framework.CurrentUser
        End Function

        Public Function GetUsername(ByVal user As Act.Framework.Users.User) As String
            Return user.UserName
        End Function

        Public Function AreWeLoggedOn(ByVal framework As Act.Framework.ActFramework) As Boolean
            Return framework.IsLoggedOn
        End Function

        Public Sub UnloadActFramework(ByVal framework As Act.Framework.ActFramework)
            ' LogOff runs first, so if it throws, the stored reference is kept. Afterwards the
            ' stored field is cleared even when the argument is a different framework instance.
            framework.LogOff()
            _framework = Nothing
        End Sub

    End Module
End Namespace
