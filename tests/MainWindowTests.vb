Imports System.IO

' The tests show windows and message boxes, and find them through Application.OpenForms, which
' every thread shares: they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class MainWindowTests

    <Fact>
    Public Sub ProgramOpensTheMainWindowAfterTheLicenceDialog()
        ' Points the layout store at a new temporary file, so closing the main window writes there
        ' and not to the user's settings.
        IxviVik.UiSettingsStore.SettingsFile = Path.Combine(Path.GetTempPath(), "qd_layout_" & Guid.NewGuid().ToString("N") & ".xml")
        Dim licenceShown As Boolean
        Dim shownParts As String = Nothing
        ' Every 200 ms the tick inspects the open forms while Program.Main runs below, and Main
        ' returns only after the tick has closed the main window.
        Using timer As New Timer() With {.Interval = 200}
            AddHandler timer.Tick,
                Sub()
                    Dim about = Application.OpenForms.OfType(Of AboutForm)().FirstOrDefault()
                    If about IsNot Nothing Then
                        ' The licence dialog is closed as a user would close it.
                        licenceShown = True
                        about.Close()
                        Return
                    End If
                    Dim main = Application.OpenForms.OfType(Of QueryDesignerForm)().FirstOrDefault()
                    ' The main window is closed only after the licence dialog has been seen, so a
                    ' main window shown without it is not closed here.
                    If main IsNot Nothing AndAlso main.Visible AndAlso licenceShown Then
                        timer.Stop()
                        ' The names of the visible parts are joined in this fixed order, so one
                        ' assertion checks both which parts show and what they are named.
                        shownParts = String.Join(",", {main.Toolbar, main.tree, main.diagram, main.grid, main.editor, main.status}.Where(Function(c) c.Visible).Select(Function(c) c.Name))
                        main.Close()
                    End If
                End Sub
            timer.Start()
            Program.Main()
        End Using
        Assert.True(licenceShown)
        Assert.Equal("tool,tree,diagram,grid,editor,status", shownParts)
        ' Closing saved the layout.
        Assert.True(IxviVik.UiSettingsStore.LoadMainSplitterDistance().HasValue)
        File.Delete(IxviVik.UiSettingsStore.SettingsFile)
    End Sub

    <Fact>
    Public Sub LayoutSavedIsLoadedBackAndUnsetGivesNothing()
        IxviVik.UiSettingsStore.SettingsFile = Path.Combine(Path.GetTempPath(), "qd_layout_" & Guid.NewGuid().ToString("N") & ".xml")
        ' With no file yet, the sizes load as Nothing, and the two options fall back to True and
        ' False.
        Assert.Null(IxviVik.UiSettingsStore.LoadTreePanelWidth())
        Assert.Null(IxviVik.UiSettingsStore.LoadMainSplitterDistance())
        Assert.True(IxviVik.UiSettingsStore.LoadQuoteOnlyWhenContainsSpaces())
        Assert.False(IxviVik.UiSettingsStore.LoadIncludeSchemaNames())
        ' As the loads below confirm, the arguments map to the tree width, the main and lower
        ' splitter distances, the quote option, the schema-names option and the language name.
        IxviVik.UiSettingsStore.SaveLayout(210, 180, 140, False, True, "str13570")
        Assert.Equal(210, IxviVik.UiSettingsStore.LoadTreePanelWidth())
        Assert.Equal(180, IxviVik.UiSettingsStore.LoadMainSplitterDistance())
        Assert.Equal(140, IxviVik.UiSettingsStore.LoadLowerSplitterDistance())
        Assert.False(IxviVik.UiSettingsStore.LoadQuoteOnlyWhenContainsSpaces())
        Assert.True(IxviVik.UiSettingsStore.LoadIncludeSchemaNames())
        Assert.Equal("str13570", IxviVik.UiSettingsStore.LoadLanguageName())
        File.Delete(IxviVik.UiSettingsStore.SettingsFile)
    End Sub

End Class
