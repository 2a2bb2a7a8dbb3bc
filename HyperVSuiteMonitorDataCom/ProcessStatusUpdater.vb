Namespace Global.Pelvera.Windows.Application.UI

    ''' <summary>
    ''' Reports the start and cancellation of a long process to the object that handles its events;
    ''' the handler sets whether the process can be cancelled and whether its progress bar runs as a
    ''' marquee (no progress amount).
    ''' </summary>
    Public Class ProcessStatusUpdater
        Public Event ProcessStart(ByVal sender As Object, ByVal e As ProcessStartEventArgs)
        Public Event ProcessCancel(ByVal sender As Object, ByVal e As ProcessCancelEventArgs)

        Public Property CanCancel As Boolean
        Public Property MarqueeStyle As Boolean

        Public Sub New(ByVal blnCanCancel As Boolean)
            CanCancel = blnCanCancel
        End Sub
    End Class

    Public Class ProcessStartEventArgs
        Inherits EventArgs

        Public Property ProcessName As String
    End Class

    Public Class ProcessCancelEventArgs
        Inherits EventArgs
    End Class

End Namespace
