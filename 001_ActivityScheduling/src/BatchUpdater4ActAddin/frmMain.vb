Namespace BatchUpdater4ActAddin
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Private Variables "

    Private _currentTag As Object
    Private _currentMode As String
    Private WithEvents Updater As PRIRALIN.ActionEvaluator
    Private _formWidth As Integer = 296
    Private SelectedIndex As Integer = 360
    Private EntityName As String = ""
    Private BatchName As String = ""
    Private CompareValue As String = ""
    Private ConnectionName As String = ""
    Private FilterText As String = ""
    Private ActionName As String = ""
    ''' <summary>
    ''' Shared, so one flag serves every frmMain instance rather than each window, and Friend lets
    ''' other types in the assembly read and set it.
    ''' </summary>
    Friend Shared IsRunning As Boolean = False
    Private _maxCount As Integer = 99
    Private _selectedItems As New System.Collections.ArrayList()

#End Region

#Region "Windows Form Designer generated code"

    ''' <summary>
    ''' InitializeComponent must run before any control field is used, since it assigns the
    ''' WithEvents controls and their Handles clauses attach only then.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Components are released only on an explicit Dispose, not from the finalizer; the base
        ' call runs in both cases.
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
        For Each domain As Act.Framework.MetaData.DomainEnum In [Enum].GetValues(GetType(Act.Framework.MetaData.DomainEnum))
            For Each oOperator As Act.Framework.Lookups.Operator In CurrentFramework.Lookups.GetOperators(domain)
                If Not Me.cboSearchType.Items.Contains(oOperator.Name) Then Me.cboSearchType.Items.Add(oOperator.Name)
            Next
        Next
    End Sub

End Class
End Namespace
