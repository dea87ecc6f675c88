Partial Friend NotInheritable Class QueryDesignerForm
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Managed components are released only on an explicit Dispose call, not during
        ' finalization, when they may already be collected.
        If disposing Then
            If _components IsNot Nothing Then
                _components.Dispose()
            End If
        End If
        ' The base call must run in both cases so the form releases its own resources.
        MyBase.Dispose(disposing)
    End Sub
End Class
