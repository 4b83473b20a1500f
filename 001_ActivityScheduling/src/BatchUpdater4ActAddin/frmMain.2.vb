Namespace BatchUpdater4ActAddin

    Partial Public Class frmMain
        Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
            Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
            Me.grpProfileSelect = New System.Windows.Forms.GroupBox
            Me.rdoFilesFromFilters = New System.Windows.Forms.RadioButton
            Me.rdoFilesFromList = New System.Windows.Forms.RadioButton
            Me.cmbAttributeValueFilterAndSub = New System.Windows.Forms.ComboBox
            Me.cmbSourceProfileFolder = New System.Windows.Forms.ComboBox
            Me.cmbAttributeValueFilterOn = New System.Windows.Forms.ComboBox
            Me.cmbActiveProfile = New System.Windows.Forms.ComboBox
            Me.txtBaseProfilePath = New System.Windows.Forms.TextBox
            Me.txtSourceProfileFolder = New System.Windows.Forms.TextBox
            Me.btnCancel = New System.Windows.Forms.Button
            Me.btnFilterDetails = New System.Windows.Forms.Button
            Me.lblSourceProfileFolder = New System.Windows.Forms.Label
            Me.lblAttrValueFilterOn = New System.Windows.Forms.Label
            Me.pbrProgress = New System.Windows.Forms.ProgressBar
            Me.lblProgress = New System.Windows.Forms.Label
            Me.lblBaseProfilePath = New System.Windows.Forms.Label
            Me.grpProfileSelect.SuspendLayout()
            Me.SuspendLayout()
            '
            'grpProfileSelect
            '
            Me.grpProfileSelect.Controls.Add(Me.rdoFilesFromFilters)
            Me.grpProfileSelect.Controls.Add(Me.rdoFilesFromList)
            Me.grpProfileSelect.FlatStyle = System.Windows.Forms.FlatStyle.System
            Me.grpProfileSelect.Location = New System.Drawing.Point(8, 8)
            Me.grpProfileSelect.Name = "grpProfileSelect"
            Me.grpProfileSelect.Size = New System.Drawing.Size(226, 80)
            Me.grpProfileSelect.TabIndex = 10
            Me.grpProfileSelect.TabStop = False
            Me.grpProfileSelect.Text = ""
            '
            'rdoFilesFromFilters
            '
            Me.rdoFilesFromFilters.FlatStyle = System.Windows.Forms.FlatStyle.System
            Me.rdoFilesFromFilters.Location = New System.Drawing.Point(16, 48)
            Me.rdoFilesFromFilters.Name = "rdoFilesFromFilters"
            Me.rdoFilesFromFilters.Size = New System.Drawing.Size(207, 21)
            Me.rdoFilesFromFilters.TabIndex = 2
            Me.rdoFilesFromFilters.Text = "Files from filter"
            '
            'rdoFilesFromList
            '
            Me.rdoFilesFromList.FlatStyle = System.Windows.Forms.FlatStyle.System
            Me.rdoFilesFromList.Location = New System.Drawing.Point(16, 24)
            Me.rdoFilesFromList.Name = "rdoFilesFromList"
            Me.rdoFilesFromList.Size = New System.Drawing.Size(207, 21)
            Me.rdoFilesFromList.TabIndex = 1
            Me.rdoFilesFromList.Text = "Files from list"
            '
            'cmbAttributeValueFilterAndSub
            '
            Me.cmbAttributeValueFilterAndSub.Items.AddRange(New Object() {"", "", ""})
            Me.cmbAttributeValueFilterAndSub.Location = New System.Drawing.Point(108, 5)
            Me.cmbAttributeValueFilterAndSub.Name = "cmbAttributeValueFilterAndSub"
            Me.cmbAttributeValueFilterAndSub.Size = New System.Drawing.Size(100, 21)
            Me.cmbAttributeValueFilterAndSub.Sorted = True
            Me.cmbAttributeValueFilterAndSub.TabIndex = 0
            Me.cmbAttributeValueFilterAndSub.Text = ""
            '
            'cmbSourceProfileFolder
            '
            Me.cmbSourceProfileFolder.Location = New System.Drawing.Point(8, 112)
            Me.cmbSourceProfileFolder.Name = "cmbSourceProfileFolder"
            Me.cmbSourceProfileFolder.Size = New System.Drawing.Size(224, 21)
            Me.cmbSourceProfileFolder.Sorted = True
            Me.cmbSourceProfileFolder.TabIndex = 3
            '
            'cmbAttributeValueFilterOn
            '
            Me.cmbAttributeValueFilterOn.Items.AddRange(New Object() {"", "", "", "", "", "", "", "", "", "", "", ""})
            Me.cmbAttributeValueFilterOn.Location = New System.Drawing.Point(88, 136)
            Me.cmbAttributeValueFilterOn.Name = "cmbAttributeValueFilterOn"
            Me.cmbAttributeValueFilterOn.Size = New System.Drawing.Size(144, 21)
            Me.cmbAttributeValueFilterOn.Sorted = True
            Me.cmbAttributeValueFilterOn.TabIndex = 4
            '
            'cmbActiveProfile
            '
            Me.cmbActiveProfile.Items.AddRange(New Object() {"", "", "", "", "", ""})
            Me.cmbActiveProfile.Location = New System.Drawing.Point(8, 184)
            Me.cmbActiveProfile.Name = "cmbActiveProfile"
            Me.cmbActiveProfile.Size = New System.Drawing.Size(224, 21)
            Me.cmbActiveProfile.Sorted = True
            Me.cmbActiveProfile.TabIndex = 6
            '
            'txtBaseProfilePath
            '
            Me.txtBaseProfilePath.Location = New System.Drawing.Point(8, 160)
            Me.txtBaseProfilePath.Name = "txtBaseProfilePath"
            Me.txtBaseProfilePath.Size = New System.Drawing.Size(224, 20)
            Me.txtBaseProfilePath.TabIndex = 5
            '
            'txtSourceProfileFolder
            '
            Me.txtSourceProfileFolder.Location = New System.Drawing.Point(8, 208)
            Me.txtSourceProfileFolder.Name = "txtSourceProfileFolder"
            Me.txtSourceProfileFolder.Size = New System.Drawing.Size(224, 20)
            Me.txtSourceProfileFolder.TabIndex = 7
            '
            'btnCancel
            '
            Me.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
            Me.btnCancel.Location = New System.Drawing.Point(168, 232)
            Me.btnCancel.Name = "btnCancel"
            Me.btnCancel.Size = New System.Drawing.Size(64, 24)
            Me.btnCancel.TabIndex = 9
            Me.btnCancel.Text = "Cancel"
            '
            'btnFilterDetails
            '
            Me.btnFilterDetails.FlatStyle = System.Windows.Forms.FlatStyle.System
            Me.btnFilterDetails.Location = New System.Drawing.Point(96, 232)
            Me.btnFilterDetails.Name = "btnFilterDetails"
            Me.btnFilterDetails.Size = New System.Drawing.Size(64, 24)
            Me.btnFilterDetails.TabIndex = 8
            Me.btnFilterDetails.Text = "Filter"
            '
            'lblSourceProfileFolder
            '
            Me.lblSourceProfileFolder.FlatStyle = System.Windows.Forms.FlatStyle.System
            Me.lblSourceProfileFolder.Location = New System.Drawing.Point(8, 96)
            Me.lblSourceProfileFolder.Name = "lblSourceProfileFolder"
            Me.lblSourceProfileFolder.Size = New System.Drawing.Size(87, 16)
            Me.lblSourceProfileFolder.TabIndex = 8
            Me.lblSourceProfileFolder.Text = "Source profile folder [:]"
            '
            'lblAttrValueFilterOn
            '
            Me.lblAttrValueFilterOn.Location = New System.Drawing.Point(8, 136)
            Me.lblAttrValueFilterOn.Name = "lblAttrValueFilterOn"
            Me.lblAttrValueFilterOn.Size = New System.Drawing.Size(136, 22)
            Me.lblAttrValueFilterOn.TabIndex = 9
            Me.lblAttrValueFilterOn.Text = "Attribute value filter on"
            Me.lblAttrValueFilterOn.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'pbrProgress
            '
            Me.pbrProgress.Location = New System.Drawing.Point(8, 280)
            Me.pbrProgress.Name = "pbrProgress"
            Me.pbrProgress.Size = New System.Drawing.Size(226, 21)
            Me.pbrProgress.TabIndex = 10
            '
            'lblProgress
            '
            Me.lblProgress.Location = New System.Drawing.Point(8, 264)
            Me.lblProgress.Name = "lblProgress"
            Me.lblProgress.Size = New System.Drawing.Size(226, 16)
            Me.lblProgress.TabIndex = 11
            Me.lblProgress.Text = "Progress"
            '
            'lblBaseProfilePath
            '
            Me.lblBaseProfilePath.Location = New System.Drawing.Point(8, 304)
            Me.lblBaseProfilePath.Name = "lblBaseProfilePath"
            Me.lblBaseProfilePath.Size = New System.Drawing.Size(226, 16)
            Me.lblBaseProfilePath.TabIndex = 12
            Me.lblBaseProfilePath.Text = "Base profile path [:]"
            '
            'frmMain
            '
            Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
            Me.ClientSize = New System.Drawing.Size(241, 264)
            Me.Controls.Add(Me.cmbAttributeValueFilterAndSub)
            Me.Controls.Add(Me.lblBaseProfilePath)
            Me.Controls.Add(Me.lblProgress)
            Me.Controls.Add(Me.pbrProgress)
            Me.Controls.Add(Me.lblSourceProfileFolder)
            Me.Controls.Add(Me.btnFilterDetails)
            Me.Controls.Add(Me.btnCancel)
            Me.Controls.Add(Me.txtSourceProfileFolder)
            Me.Controls.Add(Me.txtBaseProfilePath)
            Me.Controls.Add(Me.cmbActiveProfile)
            Me.Controls.Add(Me.cmbAttributeValueFilterOn)
            Me.Controls.Add(Me.cmbSourceProfileFolder)
            Me.Controls.Add(Me.grpProfileSelect)
            Me.Controls.Add(Me.lblAttrValueFilterOn)
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
            Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            Me.Name = "frmMain"
            Me.ShowInTaskbar = False
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
            Me.Text = ""
            Me.grpProfileSelect.ResumeLayout(False)
            Me.ResumeLayout(False)
            Me.PerformLayout()

        End Sub

#End Region

    End Class

End Namespace
