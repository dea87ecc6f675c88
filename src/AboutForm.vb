Friend Class AboutForm

    Private Sub OkButton_Click(sender As Object, e As EventArgs) Handles OkButton.Click
        Me.Close()
    End Sub

    Private Sub About_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.LabVersion.Text = "Version " & GetVersion()
    End Sub

    Private Sub LabWeb_Click(sender As Object, e As EventArgs) Handles LabWeb.Click
        OpenUrl("http://blog.example")
        Me.Close()
    End Sub

    Private Sub LabMail_Click(sender As Object, e As EventArgs) Handles LabMail.Click
        OpenUrl("mailto:author@mail.example")
        Me.Close()
    End Sub

    Private Sub OpenUrl(url As String)

        Dim process As Process = Nothing

        Try

            process = New Process
            process.StartInfo.FileName = url
            process.StartInfo.WindowStyle = ProcessWindowStyle.Maximized
            ' UseShellExecute lets the shell hand http: and mailto: to the default browser or mail
            ' program; any launch failure is swallowed.
            process.StartInfo.UseShellExecute = True
            process.Start()

        Catch

        Finally
            ' Disposing frees only this handle; the started program keeps running.
            If process IsNot Nothing Then
                process.Dispose()
                process = Nothing
            End If
        End Try

    End Sub

    Private Function GetVersion() As String
        Try
            Return (System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString())
        Catch
            Return "0.00"
        End Try
    End Function

End Class
