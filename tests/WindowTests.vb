Imports Xunit

Public Class WindowTests
    ''' <summary>A host logged on to a fresh copy of the sample data.</summary>
    Friend Shared Function LogOnToSample() As Act.Framework.ActFramework
        Dim file As String = IO.Path.GetTempFileName()
        IO.File.Copy("sample.dat", file, True)
        Dim framework As New Act.Framework.ActFramework()
        framework.LogOn(file, "Chris", "chris")
        Return framework
    End Function

    <Fact>
    Public Sub StartOpensTheWindowWithFieldsAndOperators()
        Dim form As BatchUpdater4ActAddin.frmMain = BatchUpdater4ActAddin.AddIn.Start(New Act.UI.ActApplication(LogOnToSample()))
        Try
            Assert.True(form.Visible)
            Assert.True(form.cboField.Items.Contains("City"))
            Assert.True(form.cboSearchType.Items.Contains("Contains"))
        Finally
            form.Close()
        End Try
    End Sub
End Class
