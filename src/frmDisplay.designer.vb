<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDisplay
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDisplay))
        Me.picClose = New System.Windows.Forms.PictureBox()
        Me.picMaximizeRestore = New System.Windows.Forms.PictureBox()
        Me.tmrPointer = New System.Windows.Forms.Timer(Me.components)
        CType(Me.picClose, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picMaximizeRestore, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'picClose
        '
        Me.picClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.picClose.BackColor = System.Drawing.Color.Transparent
        Me.picClose.Image = CType(resources.GetObject("picClose.Image"), System.Drawing.Image)
        Me.picClose.Location = New System.Drawing.Point(260, 8)
        Me.picClose.Name = "picClose"
        Me.picClose.Size = New System.Drawing.Size(16, 16)
        Me.picClose.TabIndex = 0
        Me.picClose.TabStop = False
        Me.picClose.Visible = False
        '
        'picMaximizeRestore
        '
        Me.picMaximizeRestore.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.picMaximizeRestore.BackColor = System.Drawing.Color.Transparent
        Me.picMaximizeRestore.Image = CType(resources.GetObject("picMaximizeRestore.Image"), System.Drawing.Image)
        Me.picMaximizeRestore.Location = New System.Drawing.Point(238, 8)
        Me.picMaximizeRestore.Name = "picMaximizeRestore"
        Me.picMaximizeRestore.Size = New System.Drawing.Size(16, 16)
        Me.picMaximizeRestore.TabIndex = 1
        Me.picMaximizeRestore.TabStop = False
        Me.picMaximizeRestore.Visible = False
        '
        'tmrPointer
        '
        Me.tmrPointer.Interval = 3000
        '
        'frmDisplay
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(284, 262)
        Me.ControlBox = False
        Me.Controls.Add(Me.picMaximizeRestore)
        Me.Controls.Add(Me.picClose)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmDisplay"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.Text = "Display"
        CType(Me.picClose, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picMaximizeRestore, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents picClose As PictureBox
    Friend WithEvents picMaximizeRestore As PictureBox
    Friend WithEvents tmrPointer As Timer
End Class
