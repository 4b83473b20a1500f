Imports Xunit

Public Class WindowTests
    ''' <summary>A fresh copy of the sample data, with the extra lines at its end.</summary>
    Friend Shared Function SampleCopy(Optional ByVal extraLines As String = "") As String
        Dim file As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(file, IO.File.ReadAllText("sample.dat") & extraLines)
        Return file
    End Function

    ''' <summary>A host logged on to a fresh copy of the sample data.</summary>
    Friend Shared Function LogOnToSample(Optional ByVal extraLines As String = "") As Act.Framework.ActFramework
        Dim framework As New Act.Framework.ActFramework()
        framework.LogOn(SampleCopy(extraLines), "Chris", "chris")
        Return framework
    End Function

    ''' <summary>Closes the message boxes that are open now, from any thread.</summary>
    Friend Shared Sub CloseMessageBoxes()
        For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name.Contains("MessageBox")).ToArray()
            box.BeginInvoke(New MethodInvoker(AddressOf box.Close))
        Next
    End Sub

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

Public Class WindowRunTests
    ' Field reads ask the host's database server first.
    Implements IClassFixture(Of SqlServerFixture)

    ''' <summary>
    ''' Sets the window's controls, presses OK and waits until the run gives the controls back.
    ''' The engine shows its errors from the window (hidden literals make its merge-token step
    ''' fail on every record), so message boxes are closed as they come.
    ''' </summary>
    Private Shared Function RunFromWindow(ByVal field As String, ByVal operatorName As String, ByVal value As String, ByVal action As String, Optional ByVal listedName As String = Nothing) As BatchUpdater4ActAddin.frmMain
        Dim host As New Act.UI.ActApplication(WindowTests.LogOnToSample())
        Dim form As BatchUpdater4ActAddin.frmMain = BatchUpdater4ActAddin.AddIn.Start(host)
        If listedName IsNot Nothing Then
            ' "Files from list": the host's current lookup holds that one contact.
            host.ApplicationState.CurrentContactLookup = New Act.Framework.Contacts.ContactList(host.ActFramework.Contacts.GetContactList(Nothing).Where(Function(c) c.ToString() = listedName))
            form.radLookup.Checked = True
        End If
        form.cboField.Text = field
        form.cboSearchType.Text = operatorName
        form.txtSearch.Text = value
        form.cboReplaceType.Text = action
        form.cmdOk.PerformClick()
        ' While the engine's thread shows its boxes, this thread pumps no messages of its own.
        Dim engine As PRIRALIN.ActionEvaluator = CType(form.GetType().GetField("_Updater", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(form), PRIRALIN.ActionEvaluator)
        Dim limit As Date = Now.AddSeconds(60)
        Do Until engine.IsDone OrElse Now > limit
            WindowTests.CloseMessageBoxes()
            Threading.Thread.Sleep(10)
        Loop
        Do Until form.cmdOk.Enabled OrElse Now > limit
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Assert.True(form.cmdOk.Enabled)
        form.Close()
        Return form
    End Function

    Private Shared Function Cities() As String()
        Dim city As Act.Framework.Database.FieldDescriptor = CurrentFrameworkOfWindow().Fields.GetFields(Act.Framework.RecordType.Contact).First(Function(f) f.Name = "City")
        Return CurrentFrameworkOfWindow().Contacts.GetContactList(Nothing).Select(Function(c) CStr(city.GetValue(c))).ToArray()
    End Function

    Private Shared Function CurrentFrameworkOfWindow() As Act.Framework.ActFramework
        Return BatchUpdater4ActAddin.AddIn.CurrentFramework
    End Function

    <Fact>
    Public Sub OkRunsTheChosenActionOverTheMatchingRecords()
        ' An action name that no label matches leaves the first action, which removes the
        ' expression; with "Is not empty" it clears the field.
        Dim form As BatchUpdater4ActAddin.frmMain = RunFromWindow("City", "Is not empty", "", "Remove")
        Assert.All(Cities(), Sub(c) Assert.Equal("", c))
        Assert.Equal("5 / 5", form.lblCount.Text)
        Assert.True(form.ClientRectangle.Contains(form.lblCount.Bounds))
    End Sub

    <Fact>
    Public Sub FilesFromListRunsOverTheHostsCurrentLookupOnly()
        Dim form As BatchUpdater4ActAddin.frmMain = RunFromWindow("City", "Is not empty", "", "Remove", "Pat")
        Assert.Equal({"Boston", "Boston", "Denver", "Denver", ""}, Cities())
        Assert.Equal("1 / 1", form.lblCount.Text)
    End Sub

    <Fact>
    Public Sub AnOperatorTheFieldLacksIsTakenFromTheNextTable()
        ' "Greater than" is no text operator; the date operators have it.
        Dim form As BatchUpdater4ActAddin.frmMain = RunFromWindow("City", "Greater than", "C", "")
        Assert.Equal("2 / 2", form.lblCount.Text)
    End Sub

    <Fact>
    Public Sub AnOperatorNoTableHasStartsNoRun()
        Dim form As BatchUpdater4ActAddin.frmMain = BatchUpdater4ActAddin.AddIn.Start(New Act.UI.ActApplication(WindowTests.LogOnToSample()))
        form.cboField.Text = "City"
        form.cboSearchType.Text = "Sounds like"
        form.cmdOk.PerformClick()
        Assert.True(form.cmdOk.Enabled)
        form.Close()
    End Sub
End Class
