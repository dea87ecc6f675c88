<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class SqlEditorControl
    Inherits System.Windows.Forms.UserControl

    Private components As System.ComponentModel.IContainer

    Friend WithEvents editor As System.Windows.Forms.RichTextBox
    Friend WithEvents lstAutocomplete As System.Windows.Forms.ListBox

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.editor = New System.Windows.Forms.RichTextBox()
        Me.lstAutocomplete = New System.Windows.Forms.ListBox()
        Me.SuspendLayout()
        '
        'editor
        '
        Me.editor.AcceptsTab = True
        Me.editor.DetectUrls = False
        Me.editor.Dock = System.Windows.Forms.DockStyle.Fill
        Me.editor.Font = New System.Drawing.Font("Consolas", 10.0!)
        Me.editor.HideSelection = False
        Me.editor.Location = New System.Drawing.Point(0, 0)
        Me.editor.Name = "editor"
        Me.editor.Size = New System.Drawing.Size(600, 300)
        Me.editor.TabIndex = 0
        Me.editor.Text = ""
        Me.editor.WordWrap = False
        '
        'lstAutocomplete
        '
        Me.lstAutocomplete.Font = New System.Drawing.Font("Consolas", 10.0!)
        Me.lstAutocomplete.FormattingEnabled = True
        Me.lstAutocomplete.IntegralHeight = True
        Me.lstAutocomplete.ItemHeight = 15
        Me.lstAutocomplete.Location = New System.Drawing.Point(12, 28)
        Me.lstAutocomplete.Name = "lstAutocomplete"
        Me.lstAutocomplete.Size = New System.Drawing.Size(280, 184)
        Me.lstAutocomplete.TabIndex = 1
        Me.lstAutocomplete.Visible = False
        '
        'SqlEditorControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.lstAutocomplete)
        Me.Controls.Add(Me.editor)
        Me.Name = "SqlEditorControl"
        Me.Size = New System.Drawing.Size(600, 300)
        Me.ResumeLayout(False)

    End Sub

End Class
