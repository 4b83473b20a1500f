' Collects a contact field, an operator, a search value, a replace value and an action, then runs
' a batch update and follows its progress. On load it fills the field and operator lists from the
' host framework and restores the user's last entries from a per-user registry key. OK copies the
' entries into private fields, calls ExecuteBatch and starts a 200 ms timer that polls the Updater
' engine. When the engine raises DoneExecuting, the window returns to its UI thread, stops the
' timer, shows the final progress and enables the controls again.
Namespace BatchUpdater4ActAddin
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Private Variables "

    Private _currentTag As Object
    Private _currentMode As String
    ''' <summary>
    ''' Declared WithEvents so that Updater_DoneExecuting can handle its event. ShowProgress reads
    ''' it on every tick, so it must not be Nothing while the timer runs.
    ''' </summary>
    Private WithEvents Updater As PRIRALIN.ActionEvaluator
    Private _formWidth As Integer = 296
    ''' <summary>
    ''' Used as the last part of the registry key that the load step reads saved entries from.
    ''' </summary>
    Private SettingsIndex As Integer = 360
    Private EntityName As String = ""
    Private FieldName As String = ""
    Private OperatorName As String = ""
    Private SearchValue As String = ""
    Private ReplaceValue As String = ""
    Private ActionName As String = ""
    ''' <summary>
    ''' Shared, so one value is common to every instance of the window.
    ''' </summary>
    Friend Shared IsRunning As Boolean = False
    Private _maxCount As Integer = 99
    Private _selectedItems As New System.Collections.ArrayList()

#End Region

#Region "Windows Form Designer generated code"

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The components container is released only on a managed dispose, but the base form is always
    ''' disposed.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (_components Is Nothing) Then
                _components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private _components As System.ComponentModel.IContainer

    Friend WithEvents grpbxRFF As System.Windows.Forms.GroupBox
    Friend WithEvents cboEntity As System.Windows.Forms.ComboBox
    Friend WithEvents cboSearchType As System.Windows.Forms.ComboBox
    Friend WithEvents cboReplaceType As System.Windows.Forms.ComboBox
    Friend WithEvents txtSearch As System.Windows.Forms.TextBox
    Friend WithEvents txtReplace As System.Windows.Forms.TextBox
    Friend WithEvents lblField As System.Windows.Forms.Label
    Friend WithEvents lblSearch As System.Windows.Forms.Label
    Friend WithEvents radAll As System.Windows.Forms.RadioButton
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdOk As System.Windows.Forms.Button
    Friend WithEvents cboField As System.Windows.Forms.ComboBox

#End Region

    'Fills the field list with the host's contact fields and the operator list with its operators
    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        For Each field As Act.Framework.Database.FieldDescriptor In CurrentFramework.Fields.GetFields(Act.Framework.RecordType.Contact)
            Me.cboField.Items.Add(field.DisplayName)
        Next
        ' Operators from every domain go into one list, and the Contains check keeps a name shared
        ' by several domains to a single entry.
        For Each domain As Act.Framework.MetaData.DomainEnum In [Enum].GetValues(GetType(Act.Framework.MetaData.DomainEnum))
            For Each oOperator As Act.Framework.Lookups.Operator In CurrentFramework.Lookups.GetOperators(domain)
                If Not Me.cboSearchType.Items.Contains(oOperator.Name) Then Me.cboSearchType.Items.Add(oOperator.Name)
            Next
        Next
        ' Saved values are matched by control name, and a control with no stored value keeps its
        ' current text.
        For Each control As System.Windows.Forms.Control In InputControls
            Dim saved As Object = GetRegistryValue(Microsoft.Win32.RegistryHive.CurrentUser, SettingsKey(SettingsIndex), control.Name)
            If saved IsNot Nothing Then control.Text = CStr(saved)
        Next
    End Sub

    'The choices the user makes, kept in the registry for the next opening
    Private ReadOnly Property InputControls As System.Windows.Forms.Control()
        Get
            Return New System.Windows.Forms.Control() {Me.cboEntity, Me.cboField, Me.cboSearchType, Me.txtSearch, Me.txtReplace, Me.cboReplaceType}
        End Get
    End Property

    ''' <summary>
    ''' For index 360 the key is Software\, then the product name, then \360.
    ''' </summary>
    Private Function SettingsKey(ByVal index As Integer) As String
        Return "Software\" & My.Application.Info.ProductName & "\" & index
    End Function

    Private Sub SaveSettings(ByVal index As Integer)
        For Each control As System.Windows.Forms.Control In InputControls
            SetRegistryValue(Microsoft.Win32.RegistryHive.CurrentUser, SettingsKey(index), control.Name, control.Text)
        Next
    End Sub

    Private Sub DisableControls()
        SetControlsEnabled(False)
    End Sub

    Private Sub SetControlsEnabled(ByVal enabled As Boolean)
        ' The group box and OK button are switched along with the input controls, so OK is never
        ' enabled while the inputs are disabled.
        For Each control As System.Windows.Forms.Control In InputControls.Concat({Me.grpbxRFF, Me.cmdOk})
            control.Enabled = enabled
        Next
    End Sub

    'The record type that the field names of the window belong to
    Private Function GetEntityDomain(ByVal entity As String) As String
        ' IsDefined matches the name case-sensitively, so any text that is not exactly a member
        ' name, empty text included, falls back to Contact.
        If [Enum].IsDefined(GetType(Act.Framework.RecordType), entity) Then Return entity
        Return Act.Framework.RecordType.Contact.ToString()
    End Function

    'OK runs the batch update with the window's choices, and the progress follows it
    Private Sub cmdOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOk.Click
        ' These copies fix the values held for this run at the moment of the click.
        EntityName = Me.cboEntity.Text
        FieldName = Me.cboField.Text
        OperatorName = Me.cboSearchType.Text
        SearchValue = Me.txtSearch.Text
        ReplaceValue = Me.txtReplace.Text
        ActionName = Me.cboReplaceType.Text
        'The progress controls lie below the choices; the window grows to show them
        Me.ClientSize = New System.Drawing.Size(Me.ClientSize.Width, Me.lblCount.Bottom + 8)
        ExecuteBatch()
        ' The timer starts only after ExecuteBatch returns, and it then ticks on the UI thread.
        _progressTimer.Start()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private WithEvents _progressTimer As New System.Windows.Forms.Timer With {.Interval = 200}

    Private Sub ShowProgress() Handles _progressTimer.Tick
        ' Raising Maximum to at least ProgressVal keeps Value within the bar's range; for example,
        ' ProgressMax 50 and ProgressVal 52 give Maximum 52.
        Me.ProgressBar1.Maximum = Math.Max(Updater.ProgressMax, Updater.ProgressVal)
        Me.ProgressBar1.Value = Updater.ProgressVal
        Me.lblProgressText.Text = Updater.CurrentEntityText
        Me.lblCount.Text = Updater.CurrentEntity & " / " & Updater.TotalEntities
    End Sub

    'The engine ends its run on its own thread; the window takes it up on its own
    Private Sub Updater_DoneExecuting() Handles Updater.DoneExecuting
        ' BeginInvoke queues RunFinished and returns at once, so the engine's thread does not wait
        ' for the window.
        Me.BeginInvoke(New System.Windows.Forms.MethodInvoker(AddressOf RunFinished))
    End Sub

    Private Sub RunFinished()
        ' The timer stops first, then one manual refresh shows the engine's final values even if
        ' they changed after the last tick.
        _progressTimer.Stop()
        ShowProgress()
        SetControlsEnabled(True)
    End Sub

End Class
End Namespace
