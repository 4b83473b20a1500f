Imports Xunit

Public Class LogOnTests
    <Fact>
    Public Sub WrongPasswordIsRefused()
        Dim framework As New Act.Framework.ActFramework()
        ' Expects the wrong password to throw UnauthorizedAccessException and leave IsLoggedOn
        ' False afterwards.
        Assert.Throws(Of UnauthorizedAccessException)(Sub() framework.LogOn("sample.dat", "Chris", "wrong"))
        Assert.False(framework.IsLoggedOn)
    End Sub
End Class
