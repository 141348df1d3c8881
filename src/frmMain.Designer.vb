Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblCaretPosition As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents sciSequence As ScintillaNET.Scintilla
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents btnStart As ToolStripButton
    Friend WithEvents btnContinue As ToolStripButton
    Friend WithEvents btnStep As ToolStripButton
    Friend WithEvents btnPreview As ToolStripButton
    Friend WithEvents btnStop As ToolStripButton
    Friend WithEvents btnHelp As ToolStripButton
    Friend WithEvents tmrClock As Timer
    Friend WithEvents btnUpdate As ToolStripButton
    Friend WithEvents btnLog As ToolStripButton
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
End Class
