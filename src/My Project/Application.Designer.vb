Namespace My

    Partial Friend Class MyApplication

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()>
        Public Sub New()
            MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
            Me.IsSingleInstance = False
            Me.EnableVisualStyles = True
            Me.SaveMySettingsOnExit = True
            Me.ShutDownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
        End Sub

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()>
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.SyvoTor.frmMain
        End Sub


        ''' <summary>
        ''' Mono runs no timer under Application.Run(form) while that form stays hidden, as frmMain
        ''' does with /noui; the loop runs without a main form here and ends when frmMain closes.
        ''' </summary>
        Protected Overrides Sub OnRun()
            Me.OnCreateMainForm()
            AddHandler Me.MainForm.FormClosed, Sub() Global.System.Windows.Forms.Application.ExitThread()
            Me.MainForm.Visible = True
            Global.System.Windows.Forms.Application.Run()
        End Sub

    End Class

End Namespace
