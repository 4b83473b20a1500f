Namespace BatchUpdater4ActAddin
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents radLookup As System.Windows.Forms.RadioButton
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents lblProgressText As System.Windows.Forms.Label
    Friend WithEvents lblCount As System.Windows.Forms.Label

End Class
End Namespace
