Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices
Imports IxviVik

Partial Friend NotInheritable Class SqlEditorControl
    Inherits UserControl

    <DllImport("user32.dll")> Private Shared Function SendMessage(ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function

    Private Const WM_SETREDRAW As Integer = &HB

    Private Shared ReadOnly SqlKeywords As String() = New String() {
        StringTable.ReadString(42939), StringTable.ReadString(42952), StringTable.ReadString(42969), StringTable.ReadString(42976),
        StringTable.ReadString(42985), StringTable.ReadString(26133), StringTable.ReadString(26371), StringTable.ReadString(42996),
        StringTable.ReadString(43005), StringTable.ReadString(31268), StringTable.ReadString(32292), StringTable.ReadString(31528),
        StringTable.ReadString(43010), StringTable.ReadString(43017), StringTable.ReadString(43028), StringTable.ReadString(31303),
        StringTable.ReadString(43033), StringTable.ReadString(43044), StringTable.ReadString(34431), StringTable.ReadString(34854),
        StringTable.ReadString(31607), StringTable.ReadString(31589), StringTable.ReadString(31533), StringTable.ReadString(32283),
        StringTable.ReadString(31551), StringTable.ReadString(43051), StringTable.ReadString(24646), StringTable.ReadString(43064),
        StringTable.ReadString(43073), StringTable.ReadString(43082), StringTable.ReadString(43091), StringTable.ReadString(43098),
        StringTable.ReadString(43109), StringTable.ReadString(34374), StringTable.ReadString(43116), StringTable.ReadString(43129),
        StringTable.ReadString(43144), StringTable.ReadString(36902), StringTable.ReadString(36882), StringTable.ReadString(34277),
        StringTable.ReadString(43157), StringTable.ReadString(43170), StringTable.ReadString(43187), StringTable.ReadString(43202),
        StringTable.ReadString(43217), StringTable.ReadString(43228), StringTable.ReadString(43245), StringTable.ReadString(43272),
        StringTable.ReadString(43303), StringTable.ReadString(43332), StringTable.ReadString(43357), StringTable.ReadString(43374),
        StringTable.ReadString(43387), StringTable.ReadString(43402), StringTable.ReadString(43419), StringTable.ReadString(43434),
        StringTable.ReadString(43445), StringTable.ReadString(43464), StringTable.ReadString(43483)}

    Public Event SqlTextChanged As CompletionHandler
    Public Delegate Sub CompletionHandler()

    Public Property EditorText() As String
        Get
            Return editor.Text
        End Get
        Set(ByVal value As String)
            ' The list is hidden before replacing the text so it is not left over stale content.
            HideAutocomplete()
            editor.Text = If(value, String.Empty)

            ' Re-apply our semantic highlighting after loading text
            HighlightSyntax()
        End Set
    End Property

    ''' <summary>
    ''' The selected text, or all the text when nothing is selected.
    ''' </summary>
    Public ReadOnly Property SelectedTextIfAny() As String
        Get
            Return If(editor.SelectionLength > 0, editor.SelectedText, editor.Text)
        End Get
    End Property

    Public Property IsReadOnly() As Boolean
        Get
            Return editor.ReadOnly
        End Get
        Set(ByVal value As Boolean)
            If editor.ReadOnly <> value Then
                HideAutocomplete()
                editor.ReadOnly = value
            End If
        End Set
    End Property

    ' Enables/disables semantic syntax coloring
    Private IsSyntaxHighlightEnabled As Boolean = True
    Public Property HighlightingEnabled() As Boolean
        Get
            Return IsSyntaxHighlightEnabled
        End Get
        Set(ByVal value As Boolean)
            If HighlightingEnabled <> value Then
                IsSyntaxHighlightEnabled = value
                HighlightSyntax()
            End If
        End Set
    End Property

    Public Sub RefreshHighlighting()
        HighlightSyntax()
    End Sub

    Private schema As DatabaseSchema
    Private queryModel As QueryDefinition
    Private currentDialect As DatabaseDialect = DatabaseDialect.SqlServer
    Private highlightingNow As Boolean
    Private handlingAuto As Boolean
    Private _ctrlSpaceTriggered As Boolean

    ''' <summary>
    ''' Hiding drops any list built from the previous schema or query.
    ''' </summary>
    Public Sub SetSchema(ByVal schemaInfo As DatabaseSchema, ByVal query As QueryDefinition, Optional ByVal dialect As DatabaseDialect = DatabaseDialect.SqlServer)
        schema = schemaInfo
        queryModel = query
        currentDialect = dialect
        HideAutocomplete()
    End Sub

    Public Sub FocusEditor()
        editor.Focus()
    End Sub

    Public Sub New()
        InitializeComponent()
        SetStyle(ControlStyles.ContainerControl, True)
        ' Keeps the list above the docked editor.
        lstAutocomplete.BringToFront()
    End Sub

    Private Sub Editor_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles editor.TextChanged
        ' HighlightSyntax sets this flag while it selects and recolours text. Change events raised
        ' during that pass are ignored, so they neither raise SqlTextChanged nor queue a list
        ' refresh.
        If highlightingNow Then
            Return
        End If

        RaiseEvent SqlTextChanged()

        If lstAutocomplete.Visible AndAlso Not handlingAuto Then
            ' Deferred so the refresh reads the caret and text after the edit has finished.
            ' handlingAuto stops insertion and list rebuilding from queuing another refresh.
            BeginInvoke(New MethodInvoker(AddressOf RefreshAutocomplete))
        End If
    End Sub

    Private Sub editor_KeyDown(sender As Object, e As KeyEventArgs) Handles editor.KeyDown
        If e.Control Then
            If e.KeyCode = Keys.Space Then
                ' The flag makes the matching KeyUp of Space return early. Without it, the Space
                ' branch in editor_KeyUp would hide the list that Ctrl+Space just opened.
                _ctrlSpaceTriggered = True
                TriggerAutocomplete()
                e.SuppressKeyPress = True
                e.Handled = True
                Return
            End If
        End If

        If lstAutocomplete.Visible Then
            Select Case e.KeyCode
                Case Keys.Down
                    ' A SelectedIndex of -1 becomes 0. The upper bound keeps the last row selected
                    ' when moving past it.
                    lstAutocomplete.SelectedIndex = Math.Min(lstAutocomplete.Items.Count - 1, Math.Max(0, lstAutocomplete.SelectedIndex + 1))
                    e.SuppressKeyPress = True
                    e.Handled = True
                Case Keys.Up
                    lstAutocomplete.SelectedIndex = Math.Max(0, lstAutocomplete.SelectedIndex - 1)
                    e.SuppressKeyPress = True
                    e.Handled = True
                Case Keys.PageDown
                    lstAutocomplete.SelectedIndex = Math.Min(lstAutocomplete.Items.Count - 1, lstAutocomplete.SelectedIndex + 8)
                    e.SuppressKeyPress = True
                    e.Handled = True
                Case Keys.PageUp
                    lstAutocomplete.SelectedIndex = Math.Max(0, lstAutocomplete.SelectedIndex - 8)
                    e.SuppressKeyPress = True
                    e.Handled = True
                Case Keys.Escape
                    HideAutocomplete()
                    e.SuppressKeyPress = True
                    e.Handled = True
                Case Keys.Enter, Keys.Tab
                    InsertSelectedAutocomplete()
                    e.SuppressKeyPress = True
                    e.Handled = True
                ' These keys are not suppressed, so the caret still moves.
                Case Keys.Left, Keys.Right, Keys.Home, Keys.End
                    ' Do not interrupt caret navigation; just close autocomplete
                    HideAutocomplete()
            End Select
        End If
    End Sub

    Private Sub editor_KeyUp(sender As Object, e As KeyEventArgs) Handles editor.KeyUp
        If e.KeyCode = Keys.Space Then
            If _ctrlSpaceTriggered Then
                _ctrlSpaceTriggered = False
                Return
            End If
        End If

        ' Handled on KeyUp so the dot is already in the text and GetPrefixState finds the
        ' qualifier before it.
        If e.KeyCode = Keys.OemPeriod Then
            TriggerAutocomplete()
            Return
        End If

        ' Space and Enter end a word. Typing otherwise re-highlights only on these keys, on
        ' EditorText, on HighlightingEnabled changes, or on RefreshHighlighting.
        If e.KeyCode = Keys.Space OrElse e.KeyCode = Keys.Enter Then
            HideAutocomplete()
            HighlightSyntax()
        End If
    End Sub

    Private Sub editor_MouseDown(sender As Object, e As MouseEventArgs) Handles editor.MouseDown
        HideAutocomplete()
    End Sub

    Private Sub editor_VScroll(sender As Object, e As EventArgs) Handles editor.VScroll
        HideAutocomplete()
    End Sub

    Private Sub editor_HScroll(sender As Object, e As EventArgs) Handles editor.HScroll
        HideAutocomplete()
    End Sub

    Private Sub editor_Leave(sender As Object, e As EventArgs) Handles editor.Leave
        ' Leave fires before focus has settled on the next control. The check is deferred so that
        ' clicking into the pick list, which takes focus from the editor, does not close it.
        BeginInvoke(New MethodInvoker(AddressOf HideAutocompleteWhenLostFocus))
    End Sub

    Private Sub lstAutocomplete_Leave(sender As Object, e As EventArgs) Handles lstAutocomplete.Leave
        BeginInvoke(New MethodInvoker(AddressOf HideAutocompleteWhenLostFocus))
    End Sub

    Private Sub lstAutocomplete_DoubleClick(sender As Object, e As EventArgs) Handles lstAutocomplete.DoubleClick
        InsertSelectedAutocomplete()
    End Sub
    Private Sub lstAutocomplete_MouseClick(sender As Object, e As MouseEventArgs) Handles lstAutocomplete.MouseClick
        If e.Button = MouseButtons.Left Then
            ' Clicks below the last row give -1 and are ignored. A click on a row has already
            ' selected it.
            Dim index As Integer = lstAutocomplete.IndexFromPoint(e.Location)
            If index >= 0 Then
                InsertSelectedAutocomplete()
            End If
        End If
    End Sub

    Private Sub lstAutocomplete_KeyDown(sender As Object, e As KeyEventArgs) Handles lstAutocomplete.KeyDown
        If e.KeyCode = Keys.Enter OrElse e.KeyCode = Keys.Tab Then
            InsertSelectedAutocomplete()
            e.SuppressKeyPress = True
            e.Handled = True
        ElseIf e.KeyCode = Keys.Escape Then
            HideAutocomplete()
            editor.Focus()
            e.SuppressKeyPress = True
            e.Handled = True
        End If
    End Sub

    Private Sub SqlEditorControl_Leave(sender As Object, e As EventArgs) Handles Me.Leave
        BeginInvoke(New MethodInvoker(AddressOf HideAutocompleteWhenLostFocus))
    End Sub

    Private Sub SqlEditorControl_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        HideAutocomplete()
    End Sub

    Private Sub TriggerAutocomplete()
        If editor.ReadOnly Then
            Return
        End If

        ' GetCurrentWordPrefix also refills the list as a side effect, so the empty check below
        ' depends on running after it.
        Dim prefix As String = GetCurrentWordPrefix()

        If lstAutocomplete.Items.Count = 0 Then
            HideAutocomplete()
            Return
        End If

        SetAutocompleteSelection(prefix)
        PositionAutocomplete()
        lstAutocomplete.Visible = True
        lstAutocomplete.BringToFront()
        editor.Focus()
    End Sub

    Private Sub RefreshAutocomplete()
        If Not lstAutocomplete.Visible Then
            Return
        End If
        ' Can run from BeginInvoke after the control has been disposed.
        If IsDisposed Then Return

        Dim prefix As String = GetCurrentWordPrefix()

        If lstAutocomplete.Items.Count = 0 Then
            HideAutocomplete()
            Return
        End If

        SetAutocompleteSelection(prefix)
        PositionAutocomplete()
    End Sub

    Private Function GetCurrentWordPrefix() As String
        Dim prefix As String = String.Empty
        handlingAuto = True

        Try
            Dim state As WordInfo = GetPrefixState()
            prefix = state.FullWord

            Dim candidates As List(Of String) = CollectSuggestionCandidates(state)
            ' Distinct keeps the first spelling it meets, and keywords are added first, so their
            ' casing wins over a table or column name that differs only in case.
            Dim ordered As List(Of String) = candidates _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .OrderBy(Function(t) t) _
            .ToList()

            ' If we are autocompleting on a partial word (e.g. "F"), filter suggestions to start with the current fragment.
            If Not String.IsNullOrWhiteSpace(state.PartialWord) Then
                ' The filter uses only the text before the caret, while the exact-match selection
                ' uses the whole word. For example, "FRO|M" filters on "FRO" and selects "FROM" if
                ' it is present.
                ordered = ordered.Where(Function(s) s.StartsWith(state.PartialWord, StringComparison.OrdinalIgnoreCase)).ToList()
            End If

            lstAutocomplete.BeginUpdate()
            Try
                lstAutocomplete.Items.Clear()
                For Each item As String In ordered
                    lstAutocomplete.Items.Add(item)
                Next
            Finally
                lstAutocomplete.EndUpdate()
            End Try
        Finally
            handlingAuto = False
        End Try

        Return prefix
    End Function

    Private Sub SetAutocompleteSelection(prefix As String)
        If lstAutocomplete.Items.Count = 0 Then
            Return
        End If

        Dim targetIndex As Integer = 0

        If Not String.IsNullOrWhiteSpace(prefix) Then
            For i As Integer = 0 To lstAutocomplete.Items.Count - 1
                Dim item As String = Convert.ToString(lstAutocomplete.Items(i))
                If String.Equals(item, prefix, StringComparison.OrdinalIgnoreCase) Then
                    targetIndex = i
                    Exit For
                End If
            Next
        End If

        ' Defaults to the first row when nothing matches exactly.
        lstAutocomplete.SelectedIndex = targetIndex
        lstAutocomplete.TopIndex = Math.Max(0, targetIndex)
    End Sub

    Private Sub PositionAutocomplete()
        Dim pos As Point = editor.GetPositionFromCharIndex(editor.SelectionStart)
        ' Keeps the list inside the client area with a small margin. For example, with a width of
        ' 600, a list width of 280 and the caret at x 400, x becomes min(316, 412) = 316. A list
        ' wider than the control starts at 2.
        Dim x As Integer = Math.Max(2, Math.Min(ClientSize.Width - lstAutocomplete.Width - 4, pos.X + 12))
        ' Places the list one font height plus 6 pixels below the caret line, clamped in the same
        ' way.
        Dim y As Integer = Math.Max(2, Math.Min(ClientSize.Height - lstAutocomplete.Height - 4, pos.Y + editor.Font.Height + 6))
        lstAutocomplete.Location = New Point(x, y)
    End Sub

    Private Sub HideAutocomplete()
        If lstAutocomplete.Visible Then
            lstAutocomplete.Visible = False
        End If
    End Sub

    Private Sub HideAutocompleteWhenLostFocus()
        If IsDisposed Then
            Return
        End If

        If editor.Focused OrElse lstAutocomplete.Focused Then
            Return
        End If

        HideAutocomplete()
    End Sub

    Private Function CollectSuggestionCandidates(state As WordInfo) As List(Of String)
        Dim items As New List(Of String)()
        items.AddRange(SqlKeywords)
        items.AddRange(DialectCatalog.GetSnippetNames(currentDialect))

        If schema IsNot Nothing Then
            items.AddRange(schema.Tables.Select(Function(c) c.Name))
        End If

        If queryModel IsNot Nothing Then
            items.AddRange(queryModel.Tables.Select(Function(c) c.DisplayName))

            Dim targetTable As String = If(state Is Nothing, String.Empty, state.Qualifier)

            ' If text preceding the dot names a table of the query, suppress the other suggestions
            ' and only show that table's columns
            If Not String.IsNullOrWhiteSpace(targetTable) Then
                ' The text before the dot may be a table's display name or its schema name,
                ' compared without case. Find returns the first table that matches.
                Dim table As QueryTable = queryModel.Tables.Find(
                Function(t) String.Equals(t.DisplayName, targetTable, StringComparison.OrdinalIgnoreCase) OrElse
                            String.Equals(t.SchemaTable.Name, targetTable, StringComparison.OrdinalIgnoreCase))
                If table IsNot Nothing Then
                    ' Other suggestions are dropped only when a table matches. An unknown
                    ' qualifier leaves the full list.
                    items.Clear()
                    items.AddRange(table.SchemaTable.Columns.Select(Function(cd) cd.Name))
                End If
            Else
                ' Column entries are the display name and column name joined by a separator read
                ' from StringTable.
                items.AddRange(queryModel.Tables _
                .SelectMany(Function(c) c.SchemaTable.Columns.Select(Function(cd) c.DisplayName & StringTable.ReadString(2112) & cd.Name)))
            End If
        End If

        Return items
    End Function

    Private Function GetPrefixState() As WordInfo
        Dim state As New WordInfo()
        Dim text As String = editor.Text
        Dim caret As Integer = Math.Max(0, Math.Min(editor.SelectionStart, text.Length))
        Dim fragmentStart As Integer = caret
        While fragmentStart > 0 AndAlso IsIdentifierChar(text(fragmentStart - 1))
            fragmentStart -= 1
        End While
        Dim fragmentEnd As Integer = caret
        While fragmentEnd < text.Length AndAlso IsIdentifierChar(text(fragmentEnd))
            fragmentEnd += 1
        End While
        ' For example, in "t.Na|me" the partial word is "Na", the full word is "Name", and the
        ' character before the fragment is ".", so the qualifier is "t".
        state.PartialWord = text.Substring(fragmentStart, caret - fragmentStart)
        state.FullWord = text.Substring(fragmentStart, fragmentEnd - fragmentStart)
        Dim dotPos As Integer = fragmentStart - 1
        If dotPos >= 0 AndAlso text(dotPos) = "."c Then
            ' dotPos - 1 may be -1, in which case ExtractQualifierBefore returns empty. Only
            ' letters, digits and underscores form a qualifier, so a name ending in another
            ' character gives empty.
            state.Qualifier = ExtractQualifierBefore(text, dotPos - 1)
        End If
        Return state
    End Function

    Private Shared Function ExtractQualifierBefore(text As String, qualifierEnd As Integer) As String
        If String.IsNullOrEmpty(text) OrElse qualifierEnd < 0 Then
            Return String.Empty
        End If

        If Not IsIdentifierChar(text(qualifierEnd)) Then
            Return String.Empty
        End If

        Dim qualifierStart As Integer = qualifierEnd
        While qualifierStart >= 0 AndAlso IsIdentifierChar(text(qualifierStart))
            qualifierStart -= 1
        End While

        ' The loop stops one character before the name, hence +1. For "ab.c" with qualifierEnd 1,
        ' the loop ends at -1 and this returns "ab".
        Return text.Substring(qualifierStart + 1, qualifierEnd - qualifierStart)
    End Function

    Private Sub GetCurrentWordBounds(ByRef wordStart As Integer, ByRef length As Integer)
        Dim text As String = editor.Text

        Dim caret As Integer = Math.Max(0, Math.Min(editor.SelectionStart, text.Length))

        wordStart = caret
        While wordStart > 0 AndAlso IsIdentifierChar(text(wordStart - 1))
            wordStart -= 1
        End While

        Dim wordEnd As Integer = caret
        While wordEnd < text.Length AndAlso IsIdentifierChar(text(wordEnd))
            wordEnd += 1
        End While

        ' Uses the same word rules as GetPrefixState, so the replaced span is the word the list
        ' was filtered on.
        length = wordEnd - wordStart
    End Sub

    Private Function GetCurrentWordQualifier() As String
        Dim dotPos As Integer = editor.SelectionStart - 1
        If dotPos < 0 OrElse editor.Text(dotPos) <> "."c Then
            Return String.Empty
        End If

        dotPos -= 1
        Dim qualifierEnd As Integer = dotPos
        While dotPos >= 0 AndAlso IsIdentifierChar(editor.Text(dotPos))
            dotPos -= 1
        End While

        Return editor.Text.Substring(dotPos + 1, qualifierEnd - dotPos)
    End Function

    Private Function GetCurrentPartialToken() As String
        Dim wordEnd As Integer = editor.SelectionStart
        Dim wordStart As Integer = wordEnd
        While wordStart > 0 AndAlso IsIdentifierChar(editor.Text(wordStart - 1))
            wordStart -= 1
        End While
        Return editor.Text.Substring(wordStart, wordEnd - wordStart)
    End Function

    Private Shared Function IsIdentifierChar(c As Char) As Boolean
        Return Char.IsLetterOrDigit(c) OrElse c = "_"c
    End Function

    Private Sub InsertSelectedAutocomplete()
        If editor.ReadOnly Then
            Return
        End If

        If Not lstAutocomplete.Visible OrElse lstAutocomplete.SelectedItem Is Nothing Then
            Return
        End If

        Dim selection As String = lstAutocomplete.SelectedItem.ToString()

        Dim wordStart As Integer = 0
        Dim wordLength As Integer = 0
        GetCurrentWordBounds(wordStart, wordLength)

        ' Replace the current full token (e.g., "FullN") with the selection
        handlingAuto = True
        Try
            editor.Select(wordStart, wordLength)
            editor.SelectedText = selection
            ' The caret goes after the inserted text. If the text ends in "()", the caret steps
            ' back one into the parentheses; inserting a 7-character "X....()" at 10 leaves the
            ' caret at 16.
            editor.SelectionStart = wordStart + selection.Length

            If selection.EndsWith("()", StringComparison.Ordinal) Then
                editor.SelectionStart -= 1
            End If
        Finally
            handlingAuto = False
        End Try

        HideAutocomplete()
        editor.Focus()
    End Sub

    ''' <summary>
    ''' Counts single quotes from the start of the text up to index, not including index. A doubled
    ''' quote inside a literal is skipped as an escaped quote, so "'it''s'" counts as one literal.
    ''' An index of 0 or less is never inside a literal.
    ''' </summary>
    Private Shared Function IsInsideStringLiteral(text As String, index As Integer) As Boolean
        If String.IsNullOrEmpty(text) OrElse index <= 0 Then
            Return False
        End If

        Dim inside As Boolean = False
        Dim i As Integer = 0
        Dim limit As Integer = Math.Min(index, text.Length)

        While i < limit
            If text(i) = "'"c Then
                If inside AndAlso i + 1 < limit Then
                    If text(i + 1) = "'"c Then
                        i += 2
                        Continue While
                    End If
                End If
                inside = Not inside
            End If
            i += 1
        End While

        Return inside
    End Function

    Private Shared Sub SetControlRedraw(ctrl As Control, enable As Boolean)
        If ctrl Is Nothing OrElse Not ctrl.IsHandleCreated Then
            Return
        End If
        ' wParam 1 turns redraw on and 0 turns it off. Painting stays off while every match is
        ' selected and coloured, then Invalidate and Update repaint once.
        SendMessage(ctrl.Handle, WM_SETREDRAW, If(enable, New IntPtr(1), IntPtr.Zero), IntPtr.Zero)
        If enable Then
            ctrl.Invalidate()
            ctrl.Update()
        End If
    End Sub

    Private Sub HighlightSyntax()
        Dim originalSelection As Integer = editor.SelectionStart
        Dim originalLength As Integer = editor.SelectionLength
        highlightingNow = True

        editor.SuspendLayout()
        SetControlRedraw(editor, False)

        Try
            ' Everything is reset to the default colour first so that text which no longer matches
            ' loses its old colour. This also runs when highlighting is off.
            editor.SelectAll()
            editor.SelectionColor = SystemColors.WindowText

            ' When syntax highlighting is disabled, leave all text in normal colors
            If Not HighlightingEnabled OrElse String.IsNullOrEmpty(editor.Text) Then
                ' Returning here still runs Finally, which restores the selection and turns redraw
                ' back on.
                Return
            End If

            ' The passes run in order: keywords, then functions, then comment lines. Later passes
            ' overwrite earlier colours, so a keyword on a comment line ends up green.
            For Each keyword As String In SqlKeywords
                For Each m As Match In Regex.Matches(editor.Text, "\b" & Regex.Escape(keyword) & "\b", RegexOptions.IgnoreCase)
                    If Not IsInsideStringLiteral(editor.Text, m.Index) Then
                        editor.Select(m.Index, m.Length)

                        editor.SelectionColor = Color.Blue
                    End If
                Next
            Next

            For Each func As String In DialectCatalog.GetSortedSnippets(currentDialect).Select(Function(f) f.Name).Distinct(StringComparer.OrdinalIgnoreCase)
                ' The match includes the "(", so only names directly followed by a parenthesis are
                ' coloured, and the parenthesis is coloured with them.
                For Each m As Match In Regex.Matches(editor.Text, "\b" & Regex.Escape(func) & "\(", RegexOptions.IgnoreCase)
                    If Not IsInsideStringLiteral(editor.Text, m.Index) Then
                        editor.Select(m.Index, m.Length)

                        editor.SelectionColor = Color.DarkCyan
                    End If
                Next
            Next

            ' Only lines whose first non-blank characters are "--" match, and this pass does not
            ' check string literals.
            For Each m As Match In Regex.Matches(editor.Text, "^\s*--.*$", RegexOptions.Multiline)
                editor.Select(m.Index, m.Length)

                editor.SelectionColor = Color.Green
            Next
        Finally
            ' The saved selection is clamped to the current text length. For example, a saved
            ' start of 50 with a text length of 40 gives start 40 and length 0.
            Dim safeStart As Integer = Math.Min(originalSelection, editor.TextLength)
            Dim safeLength As Integer = Math.Min(originalLength, Math.Max(0, editor.TextLength - safeStart))
            editor.Select(safeStart, safeLength)

            SetControlRedraw(editor, True)
            editor.ResumeLayout()
            highlightingNow = False
        End Try
    End Sub

    ''' <summary>
    ''' Describes the word at the caret: the text before the caret, the whole word, and the name
    ''' before a preceding dot.
    ''' </summary>
    Private NotInheritable Class WordInfo
        Public Qualifier As String = String.Empty
        Public PartialWord As String = String.Empty
        Public FullWord As String = String.Empty
    End Class

End Class
