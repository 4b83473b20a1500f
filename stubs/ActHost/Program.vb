' Stand-in for the CRM host program (not the host): ActHost.exe <data file> <user> <password>
' starts the host's database server (its stand-in), logs on to the data file, hands the
' application object to the add-in, and logs off (which saves the records) when the add-in's
' window closes.
Namespace ActHost
    Module Program
        Sub Main(ByVal args() As String)
            Dim server As New SqlServerStandIn.TdsServer()
            server.Start()
            Dim framework As New Act.Framework.ActFramework()
            framework.LogOn(args(0), args(1), args(2))
            Application.Run(BatchUpdater4ActAddin.AddIn.Start(New Act.UI.ActApplication(framework)))
            framework.LogOff()
            server.Stop()
        End Sub
    End Module
End Namespace
