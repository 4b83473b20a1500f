Namespace BatchUpdater4ActAddin
    ''' <summary>
    ''' The add-in's start: the host hands in its application object, which the window and the
    ''' helper modules read back as CurrentApplication and CurrentFramework.
    ''' </summary>
    Public Module AddIn
        Public CurrentApplication As Act.UI.ActApplication
        Public CurrentFramework As Act.Framework.ActFramework

        Public Function Start(ByVal application As Act.UI.ActApplication) As frmMain
            CurrentApplication = application
            CurrentFramework = application.ActFramework
            Start = New frmMain()
            Start.Show()
        End Function
    End Module
End Namespace
