' Stand-in for the CRM host program's framework (not the host): where the host's database is. Its
' server is the stand-in in stubs/SqlServer on 127.0.0.1, at the port that SQLSERVER_STANDIN_PORT
' sets (default 14330).
Namespace Act.Framework

    Partial Public Class ActFramework

        ''' <summary>The host's database: named after the data file.</summary>
        Public ReadOnly Property DatabaseName As String
            Get
                Return System.IO.Path.GetFileNameWithoutExtension(DatabaseFile)
            End Get
        End Property

        ''' <summary>The log-in stays in the text after Open, so a connection can be rebuilt from it.</summary>
        Public ReadOnly Property ConnectionString As String
            Get
                Dim port As String = Environment.GetEnvironmentVariable("SQLSERVER_STANDIN_PORT")
                Return "Data Source=127.0.0.1," & If(String.IsNullOrEmpty(port), "14330", port) & ";Initial Catalog=" & DatabaseName & ";User ID=act;Password=act-host;Persist Security Info=True"
            End Get
        End Property
    End Class
End Namespace
