Friend NotInheritable Class ScrollWatchListBox

    Inherits ListBox

    Public Delegate Sub TopIndexChangedHandler(ByVal sender As Object, ByVal e As EventArgs)

    Public Event TopIndexChanged As TopIndexChangedHandler


    Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
        MyBase.OnHandleCreated(e)

        ' Baseline at handle creation, so the initial position is not reported as a change.
        lastTopIndex = TopIndex
    End Sub


    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Dim mayScroll As Boolean =
            m.Msg = WM_VSCROLL OrElse
            m.Msg = WM_MOUSEWHEEL OrElse
            m.Msg = WM_KEYDOWN

        ' Base handling runs first because TopIndex only moves once the list box has processed the
        ' message.
        MyBase.WndProc(m)

        If mayScroll Then
            ScheduleTopIndexCheck()
        End If
    End Sub


    Private Sub ScheduleTopIndexCheck()
        If Not checkPending AndAlso IsHandleCreated Then
            If Not IsDisposed AndAlso Not Disposing Then
                checkPending = True

                Try
                    ' Checking later via the message queue lets the scroll settle, so each burst
                    ' of messages raises the event at most once.
                    BeginInvoke(New MethodInvoker(AddressOf CheckTopIndex))

                Catch e As InvalidOperationException
                    ' Clears the flag so later messages can schedule again when the handle was
                    ' lost.
                    checkPending = False
                End Try
            End If
        End If
    End Sub


    Private Sub CheckTopIndex()
        checkPending = False

        If Not IsDisposed AndAlso Not Disposing AndAlso IsHandleCreated Then
            Dim currentTopIndex As Integer = TopIndex

            If currentTopIndex <> lastTopIndex Then
                lastTopIndex = currentTopIndex
                RaiseEvent TopIndexChanged(Me, EventArgs.Empty)
            End If
        End If
    End Sub


    Private Const WM_VSCROLL As Integer = 277
    Private Const WM_MOUSEWHEEL As Integer = 522
    Private Const WM_KEYDOWN As Integer = 256


    Private lastTopIndex As Integer = -1
    Private checkPending As Boolean
End Class
