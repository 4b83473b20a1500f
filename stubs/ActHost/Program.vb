' Stand-in for the CRM host program (not the host): ActHost.exe <data file> <user> <password> [Field=Value]
' starts the host's database server (its stand-in), logs on to the data file, hands the
' application object to the add-in, and logs off (which saves the records) when the add-in's
' window closes. With Field=Value, the contacts whose field equals the value are the host's
' current contact lookup.
Namespace ActHost
    Module Program
        Sub Main(ByVal args() As String)
            Dim server As New SqlServerStandIn.TdsServer()
            server.Start()
            Dim framework As New Act.Framework.ActFramework()
            framework.LogOn(args(0), args(1), args(2))
            Dim host As New Act.UI.ActApplication(framework)
            If args.Length > 3 Then
                Dim pair() As String = args(3).Split(New Char() {"="c}, 2)
                Dim criteria As New Act.Framework.Lookups.Criteria(Act.Framework.Lookups.LogicalOperator.None, 0, 0, framework.Lookups.GetCriteriaColumn("TBL_CONTACT", pair(0), True), Act.Framework.Lookups.OperatorEnum.EqualTo, pair(1))
                host.ApplicationState.CurrentContactLookup = framework.Lookups.LookupContactsReplace({criteria}, True, False).GetContacts(Nothing)
            End If
            Application.Run(BatchUpdater4ActAddin.AddIn.Start(host))
            framework.LogOff()
            server.Stop()
        End Sub
    End Module
End Namespace
