Imports QueryDesigner
Namespace Global.IxviVik
Public Class BufferedDataGridView
    Inherits DataGridView

    Private resizing As Boolean

    Public Sub New()
        EnableBuffering(True)
    End Sub

    Private Sub EnableBuffering(ByVal enable As Boolean)
        DoubleBuffered = enable
        SetStyle(ControlStyles.OptimizedDoubleBuffer, enable)
        UpdateStyles()
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        If e.Button = Windows.Forms.MouseButtons.Left Then
            If IsOverColumnBorder(e.Location) Then
                resizing = True
                EnableBuffering(False)
            End If
        End If

        MyBase.OnMouseDown(e)
    End Sub


    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        ' Finally restores buffering even if the base handler throws.
        Try
            MyBase.OnMouseUp(e)
        Finally
            ReEnableBuffering()
        End Try
    End Sub

    ''' <summary>
    ''' Capture can be lost without a MouseUp arriving, so buffering is restored here too; the
    ''' resizing flag makes a second call harmless.
    ''' </summary>
    Protected Overrides Sub OnMouseCaptureChanged(ByVal e As EventArgs)
        MyBase.OnMouseCaptureChanged(e)
        If Not Capture Then
            ReEnableBuffering()
        End If
    End Sub

    Private Sub ReEnableBuffering()
        If resizing Then
            resizing = False
            EnableBuffering(True)
            ' Redraws everything once buffering is back on.
            Invalidate()
        End If
    End Sub

    Private Function IsOverColumnBorder(ByVal p As Point) As Boolean
        If p.Y < 0 OrElse p.Y > ColumnHeadersHeight Then
            Return False
        End If

        For Each col As DataGridViewColumn In Columns
            If col.Visible Then
                If col.Resizable <> Windows.Forms.DataGridViewTriState.False Then
                    Dim rect As Rectangle = GetColumnDisplayRectangle(col.Index, False)
                    ' A zero width means the column is not on screen.
                    If rect.Width > 0 Then
                        ' A press within 5 pixels of either edge counts, e.g. X 98 to 108 for an
                        ' edge at 103.
                        If Math.Abs(p.X - rect.Right) <= 5 Then
                            Return True
                        ElseIf Math.Abs(p.X - rect.Left) <= 5 Then
                            Return True
                        End If
                    End If
                End If
            End If
        Next

        Return False
    End Function


End Class
End Namespace
