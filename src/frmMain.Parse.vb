Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private Sub ParseSequence()
    End Sub

End Class
