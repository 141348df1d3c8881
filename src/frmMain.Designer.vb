Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.ssStatus = New System.Windows.Forms.StatusStrip()
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblCaretPosition = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsToolbar = New System.Windows.Forms.ToolStrip()
        Me.btnNew = New System.Windows.Forms.ToolStripButton()
        Me.btnOpen = New System.Windows.Forms.ToolStripButton()
        Me.btnSave = New System.Windows.Forms.ToolStripButton()
        Me.btnSaveAs = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnStop = New System.Windows.Forms.ToolStripButton()
        Me.btnStart = New System.Windows.Forms.ToolStripButton()
        Me.btnContinue = New System.Windows.Forms.ToolStripButton()
        Me.btnStep = New System.Windows.Forms.ToolStripButton()
        Me.btnPreview = New System.Windows.Forms.ToolStripButton()
        Me.btnHelp = New System.Windows.Forms.ToolStripButton()
        Me.btnUpdate = New System.Windows.Forms.ToolStripButton()
        Me.btnLog = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.diaOpen = New System.Windows.Forms.OpenFileDialog()
        Me.diaSave = New System.Windows.Forms.SaveFileDialog()
        Me.tmrClock = New System.Windows.Forms.Timer(Me.components)
        Me.sciSequence = New ScintillaNET.Scintilla()
        Me.ssStatus.SuspendLayout()
        Me.tsToolbar.SuspendLayout()
        Me.SuspendLayout()
        '
        'ssStatus
        '
        Me.ssStatus.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStatus, Me.lblCaretPosition})
        Me.ssStatus.Location = New System.Drawing.Point(0, 569)
        Me.ssStatus.Name = "ssStatus"
        Me.ssStatus.ShowItemToolTips = True
        Me.ssStatus.Size = New System.Drawing.Size(1008, 22)
        Me.ssStatus.TabIndex = 0
        Me.ssStatus.Text = "StatusStrip1"
        '
        'lblStatus
        '
        Me.lblStatus.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(0, 17)
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblCaretPosition
        '
        Me.lblCaretPosition.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.lblCaretPosition.Name = "lblCaretPosition"
        Me.lblCaretPosition.Size = New System.Drawing.Size(993, 17)
        Me.lblCaretPosition.Spring = True
        Me.lblCaretPosition.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'tsToolbar
        '
        Me.tsToolbar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnNew, Me.btnOpen, Me.btnSave, Me.btnSaveAs, Me.ToolStripSeparator1, Me.btnStop, Me.btnStart, Me.btnContinue, Me.btnStep, Me.btnPreview, Me.btnHelp, Me.btnUpdate, Me.btnLog, Me.ToolStripSeparator2})
        Me.tsToolbar.Location = New System.Drawing.Point(0, 0)
        Me.tsToolbar.Name = "tsToolbar"
        Me.tsToolbar.Size = New System.Drawing.Size(1008, 25)
        Me.tsToolbar.TabIndex = 1
        '
        'btnNew
        '
        Me.btnNew.Image = CType(resources.GetObject("btnNew.Image"), System.Drawing.Image)
        Me.btnNew.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnNew.Name = "btnNew"
        Me.btnNew.Size = New System.Drawing.Size(51, 22)
        Me.btnNew.Text = "New"
        Me.btnNew.ToolTipText = "Create a new sequence (Ctrl +N)"
        '
        'btnOpen
        '
        Me.btnOpen.Image = CType(resources.GetObject("btnOpen.Image"), System.Drawing.Image)
        Me.btnOpen.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnOpen.Name = "btnOpen"
        Me.btnOpen.Size = New System.Drawing.Size(56, 22)
        Me.btnOpen.Text = "Open"
        Me.btnOpen.ToolTipText = "Open an existing sequence (Ctrl + O)"
        '
        'btnSave
        '
        Me.btnSave.Image = CType(resources.GetObject("btnSave.Image"), System.Drawing.Image)
        Me.btnSave.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(51, 22)
        Me.btnSave.Text = "Save"
        Me.btnSave.ToolTipText = "Save this sequence (Ctrl + S)"
        '
        'btnSaveAs
        '
        Me.btnSaveAs.Image = CType(resources.GetObject("btnSaveAs.Image"), System.Drawing.Image)
        Me.btnSaveAs.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnSaveAs.Name = "btnSaveAs"
        Me.btnSaveAs.Size = New System.Drawing.Size(67, 22)
        Me.btnSaveAs.Text = "Save As"
        Me.btnSaveAs.ToolTipText = "Save this sequence with a new filename (Ctrl + Shift + S)"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 25)
        '
        'btnStop
        '
        Me.btnStop.Image = CType(resources.GetObject("btnStop.Image"), System.Drawing.Image)
        Me.btnStop.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnStop.Name = "btnStop"
        Me.btnStop.Size = New System.Drawing.Size(51, 22)
        Me.btnStop.Text = "Stop"
        Me.btnStop.ToolTipText = "Stop this sequence (Esc) / Reset all devices, clear all variables, and clear the " &
    "display window (Esc, Esc)"
        '
        'btnStart
        '
        Me.btnStart.Image = CType(resources.GetObject("btnStart.Image"), System.Drawing.Image)
        Me.btnStart.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnStart.Name = "btnStart"
        Me.btnStart.Size = New System.Drawing.Size(51, 22)
        Me.btnStart.Text = "Start"
        Me.btnStart.ToolTipText = "Play this sequence from line 1 (F1)"
        '
        'btnContinue
        '
        Me.btnContinue.Image = CType(resources.GetObject("btnContinue.Image"), System.Drawing.Image)
        Me.btnContinue.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnContinue.Name = "btnContinue"
        Me.btnContinue.Size = New System.Drawing.Size(76, 22)
        Me.btnContinue.Text = "Continue"
        Me.btnContinue.ToolTipText = "Play this sequence from the current line (F2)"
        '
        'btnStep
        '
        Me.btnStep.Image = CType(resources.GetObject("btnStep.Image"), System.Drawing.Image)
        Me.btnStep.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnStep.Name = "btnStep"
        Me.btnStep.Size = New System.Drawing.Size(50, 22)
        Me.btnStep.Text = "Step"
        Me.btnStep.ToolTipText = "Play the current line only and move to the next line (F3)"
        '
        'btnPreview
        '
        Me.btnPreview.Image = CType(resources.GetObject("btnPreview.Image"), System.Drawing.Image)
        Me.btnPreview.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnPreview.Name = "btnPreview"
        Me.btnPreview.Size = New System.Drawing.Size(68, 22)
        Me.btnPreview.Text = "Preview"
        Me.btnPreview.ToolTipText = "Play the current line only (F4)"
        '
        'btnHelp
        '
        Me.btnHelp.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.btnHelp.Image = CType(resources.GetObject("btnHelp.Image"), System.Drawing.Image)
        Me.btnHelp.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.Size = New System.Drawing.Size(52, 22)
        Me.btnHelp.Text = "Help"
        Me.btnHelp.ToolTipText = "Get help from the SyvoTor website"
        '
        'btnUpdate
        '
        Me.btnUpdate.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.btnUpdate.Image = CType(resources.GetObject("btnUpdate.Image"), System.Drawing.Image)
        Me.btnUpdate.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(116, 22)
        Me.btnUpdate.Text = "Update Available"
        Me.btnUpdate.ToolTipText = "Download the latest version of SyvoTor"
        Me.btnUpdate.Visible = False
        '
        'btnLog
        '
        Me.btnLog.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.btnLog.Image = CType(resources.GetObject("btnLog.Image"), System.Drawing.Image)
        Me.btnLog.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnLog.Name = "btnLog"
        Me.btnLog.Size = New System.Drawing.Size(47, 22)
        Me.btnLog.Text = "Log"
        Me.btnLog.Visible = False
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(6, 25)
        '
        'tmrClock
        '
        Me.tmrClock.Enabled = True
        Me.tmrClock.Interval = 50
        '
        'sciSequence
        '
        Me.sciSequence.Dock = System.Windows.Forms.DockStyle.Fill
        Me.sciSequence.HScrollBar = False
        Me.sciSequence.Location = New System.Drawing.Point(0, 25)
        Me.sciSequence.Name = "sciSequence"
        Me.sciSequence.Size = New System.Drawing.Size(1008, 544)
        Me.sciSequence.TabIndex = 3
        Me.sciSequence.UseTabs = False
        '
        'frmMain
        '
        Me.AllowDrop = True
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1008, 591)
        Me.Controls.Add(Me.sciSequence)
        Me.Controls.Add(Me.tsToolbar)
        Me.Controls.Add(Me.ssStatus)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "SyvoTor"
        Me.ssStatus.ResumeLayout(False)
        Me.ssStatus.PerformLayout()
        Me.tsToolbar.ResumeLayout(False)
        Me.tsToolbar.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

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
