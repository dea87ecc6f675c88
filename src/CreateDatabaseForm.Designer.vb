Partial Friend NotInheritable Class CreateDatabaseForm

    Private ReadOnly pathTextBox As New TextBox()
    Private ReadOnly browseButton As New Button()

End Class
