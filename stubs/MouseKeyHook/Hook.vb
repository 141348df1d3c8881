' Stand-in for the MouseKeyHook library (Gma.System.MouseKeyHook), which NuGet does not serve here
' and which hooks Windows alone. It holds only what SyvoTor calls: Hook.GlobalEvents gives an
' IKeyboardMouseEvents whose MouseMove reports the pointer's screen position, polled on a timer,
' until Dispose.
Namespace Gma.System.MouseKeyHook

    Public Interface IKeyboardMouseEvents
        Inherits Global.System.IDisposable
        Event MouseMove As MouseEventHandler
    End Interface

    Public NotInheritable Class Hook
        Private Sub New()
        End Sub

        Public Shared Function GlobalEvents() As IKeyboardMouseEvents
            Return New PointerEvents()
        End Function
    End Class

    Friend Class PointerEvents
        Implements IKeyboardMouseEvents

        Public Event MouseMove As MouseEventHandler Implements IKeyboardMouseEvents.MouseMove

        Private WithEvents tmrPoll As New Timer With {.Interval = 15, .Enabled = True}
        Private pntLast As Global.System.Drawing.Point = Control.MousePosition

        Private Sub tmrPoll_Tick(sender As Object, e As EventArgs) Handles tmrPoll.Tick
            Dim pntNow = Control.MousePosition
            If pntNow <> pntLast Then
                pntLast = pntNow
                RaiseEvent MouseMove(Me, New MouseEventArgs(Control.MouseButtons, 0, pntNow.X, pntNow.Y, 0))
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            tmrPoll.Dispose()
        End Sub
    End Class

End Namespace
