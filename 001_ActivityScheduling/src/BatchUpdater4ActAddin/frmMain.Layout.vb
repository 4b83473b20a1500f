Namespace BatchUpdater4ActAddin

    Partial Public Class frmMain
        Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
            Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
            Me.grpbxRFF = New System.Windows.Forms.GroupBox
            Me.radAll = New System.Windows.Forms.RadioButton
            Me.radLookup = New System.Windows.Forms.RadioButton
            Me.cboEntity = New System.Windows.Forms.ComboBox
            Me.cboField = New System.Windows.Forms.ComboBox
            Me.cboSearchType = New System.Windows.Forms.ComboBox
            Me.cboReplaceType = New System.Windows.Forms.ComboBox
            Me.txtSearch = New System.Windows.Forms.TextBox
            Me.txtReplace = New System.Windows.Forms.TextBox
            Me.cmdCancel = New System.Windows.Forms.Button
            Me.cmdOk = New System.Windows.Forms.Button
            Me.lblField = New System.Windows.Forms.Label
            Me.lblSearch = New System.Windows.Forms.Label
            Me.ProgressBar1 = New System.Windows.Forms.ProgressBar
            Me.lblProgressText = New System.Windows.Forms.Label
            Me.lblCount = New System.Windows.Forms.Label
            Me.grpbxRFF.SuspendLayout()
            Me.SuspendLayout()
            '
            'grpbxRFF
            '
            Me.grpbxRFF.Controls.Add(Me.radAll)
            Me.grpbxRFF.Controls.Add(Me.radLookup)
            Me.grpbxRFF.FlatStyle = System.Windows.Forms.FlatStyle.System
            Me.grpbxRFF.Location = New System.Drawing.Point(8, 8)
            Me.grpbxRFF.Name = "grpbxRFF"
            Me.grpbxRFF.Size = New System.Drawing.Size(226, 80)
            Me.grpbxRFF.TabIndex = 10
            Me.grpbxRFF.TabStop = False
            Me.grpbxRFF.Text = ""
            '
            'radAll
            '
            Me.radAll.FlatStyle = System.Windows.Forms.FlatStyle.System
            Me.radAll.Location = New System.Drawing.Point(16, 48)
            Me.radAll.Name = "radAll"
            Me.radAll.Size = New System.Drawing.Size(207, 21)
            Me.radAll.TabIndex = 2
            Me.radAll.Text = "Files from filter"
            '
            'radLookup
            '
            Me.radLookup.FlatStyle = System.Windows.Forms.FlatStyle.System
            Me.radLookup.Location = New System.Drawing.Point(16, 24)
            Me.radLookup.Name = "radLookup"
            Me.radLookup.Size = New System.Drawing.Size(207, 21)
            Me.radLookup.TabIndex = 1
            Me.radLookup.Text = "Files from list"
            '
            'cboEntity
            '
            Me.cboEntity.Items.AddRange(New Object() {"", "", ""})
            Me.cboEntity.Location = New System.Drawing.Point(108, 5)
            Me.cboEntity.Name = "cboEntity"
            Me.cboEntity.Size = New System.Drawing.Size(100, 21)
            Me.cboEntity.Sorted = True
            Me.cboEntity.TabIndex = 0
            Me.cboEntity.Text = ""
            '
            'cboField
            '
            Me.cboField.Location = New System.Drawing.Point(8, 112)
            Me.cboField.Name = "cboField"
            Me.cboField.Size = New System.Drawing.Size(224, 21)
            Me.cboField.Sorted = True
            Me.cboField.TabIndex = 3
            '
            'cboSearchType
            '
            Me.cboSearchType.Items.AddRange(New Object() {"", "", "", "", "", "", "", "", "", "", "", ""})
            Me.cboSearchType.Location = New System.Drawing.Point(88, 136)
            Me.cboSearchType.Name = "cboSearchType"
            Me.cboSearchType.Size = New System.Drawing.Size(144, 21)
            Me.cboSearchType.Sorted = True
            Me.cboSearchType.TabIndex = 4
            '
            'cboReplaceType
            '
            Me.cboReplaceType.Items.AddRange(New Object() {"", "", "", "", "", ""})
            Me.cboReplaceType.Location = New System.Drawing.Point(8, 184)
            Me.cboReplaceType.Name = "cboReplaceType"
            Me.cboReplaceType.Size = New System.Drawing.Size(224, 21)
            Me.cboReplaceType.Sorted = True
            Me.cboReplaceType.TabIndex = 6
            '
            'txtSearch
            '
            Me.txtSearch.Location = New System.Drawing.Point(8, 160)
            Me.txtSearch.Name = "txtSearch"
            Me.txtSearch.Size = New System.Drawing.Size(224, 20)
            Me.txtSearch.TabIndex = 5
            '
            'txtReplace
            '
            Me.txtReplace.Location = New System.Drawing.Point(8, 208)
            Me.txtReplace.Name = "txtReplace"
            Me.txtReplace.Size = New System.Drawing.Size(224, 20)
            Me.txtReplace.TabIndex = 7
            '
            'cmdCancel
            '
            Me.cmdCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
            Me.cmdCancel.Location = New System.Drawing.Point(168, 232)
            Me.cmdCancel.Name = "cmdCancel"
            Me.cmdCancel.Size = New System.Drawing.Size(64, 24)
            Me.cmdCancel.TabIndex = 9
            Me.cmdCancel.Text = "Cancel"
            '
            'cmdOk
            '
            Me.cmdOk.FlatStyle = System.Windows.Forms.FlatStyle.System
            Me.cmdOk.Location = New System.Drawing.Point(96, 232)
            Me.cmdOk.Name = "cmdOk"
            Me.cmdOk.Size = New System.Drawing.Size(64, 24)
            Me.cmdOk.TabIndex = 8
            Me.cmdOk.Text = "Filter"
            '
            'lblField
            '
            Me.lblField.FlatStyle = System.Windows.Forms.FlatStyle.System
            Me.lblField.Location = New System.Drawing.Point(8, 96)
            Me.lblField.Name = "lblField"
            Me.lblField.Size = New System.Drawing.Size(87, 16)
            Me.lblField.TabIndex = 8
            Me.lblField.Text = "Source profile folder [:]"
            '
            'lblSearch
            '
            Me.lblSearch.Location = New System.Drawing.Point(8, 136)
            Me.lblSearch.Name = "lblSearch"
            Me.lblSearch.Size = New System.Drawing.Size(136, 22)
            Me.lblSearch.TabIndex = 9
            Me.lblSearch.Text = "Attribute value filter on"
            Me.lblSearch.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'ProgressBar1
            '
            Me.ProgressBar1.Location = New System.Drawing.Point(8, 280)
            Me.ProgressBar1.Name = "ProgressBar1"
            Me.ProgressBar1.Size = New System.Drawing.Size(226, 21)
            Me.ProgressBar1.TabIndex = 10
            '
            'lblProgressText
            '
            Me.lblProgressText.Location = New System.Drawing.Point(8, 264)
            Me.lblProgressText.Name = "lblProgressText"
            Me.lblProgressText.Size = New System.Drawing.Size(226, 16)
            Me.lblProgressText.TabIndex = 11
            Me.lblProgressText.Text = "Progress"
            '
            'lblCount
            '
            Me.lblCount.Location = New System.Drawing.Point(8, 304)
            Me.lblCount.Name = "lblCount"
            Me.lblCount.Size = New System.Drawing.Size(226, 16)
            Me.lblCount.TabIndex = 12
            Me.lblCount.Text = "Base profile path [:]"
            '
            'frmMain
            '
            Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
            Me.ClientSize = New System.Drawing.Size(241, 264)
            Me.Controls.Add(Me.cboEntity)
            Me.Controls.Add(Me.lblCount)
            Me.Controls.Add(Me.lblProgressText)
            Me.Controls.Add(Me.ProgressBar1)
            Me.Controls.Add(Me.lblField)
            Me.Controls.Add(Me.cmdOk)
            Me.Controls.Add(Me.cmdCancel)
            Me.Controls.Add(Me.txtReplace)
            Me.Controls.Add(Me.txtSearch)
            Me.Controls.Add(Me.cboReplaceType)
            Me.Controls.Add(Me.cboSearchType)
            Me.Controls.Add(Me.cboField)
            Me.Controls.Add(Me.grpbxRFF)
            Me.Controls.Add(Me.lblSearch)
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
            Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            Me.Name = "frmMain"
            Me.ShowInTaskbar = False
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
            Me.Text = ""
            Me.grpbxRFF.ResumeLayout(False)
            Me.ResumeLayout(False)
            Me.PerformLayout()

        End Sub

#End Region

    End Class

End Namespace
