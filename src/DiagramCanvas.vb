Imports IxviVik

''' <summary>
''' The design surface: one card per query table, with join lines painted from the bound query's
''' joins between the rows of the two joined columns. Card positions are kept in scrolled-content
''' coordinates, so they do not depend on where the canvas is scrolled.
''' </summary>
Friend Class DiagramCanvas
    Inherits Panel

    Public Event TableDropped(table As TableInfo, location As Point)
    Public Event ColumnActivated(table As QueryTable, column As ColumnInfo)
    Public Event QueryChanged()

    Private _query As QueryDefinition
    Private ReadOnly cards As New Dictionary(Of Guid, TableCard)()
    Private ReadOnly joinMenu As New ContextMenuStrip()
    Private menuJoin As QueryJoin

    Public Sub New()
        DoubleBuffered = True
        joinMenu.Items.Add(Localizer.Translate("DiagramCanvas.EditJoin", "Edit join..."), Nothing, Sub() EditJoin(menuJoin))
        joinMenu.Items.Add(Localizer.Translate("DiagramCanvas.RemoveJoin", "Remove join"), Nothing, Sub() RemoveJoin(menuJoin))
    End Sub

    Public Sub SetQuery(query As QueryDefinition)
        LoadQuery(query)
    End Sub

    Public Sub SetQueryDesign(query As QueryDefinition)
        LoadQuery(query)
    End Sub

    ''' <summary>
    ''' Binds the canvas to the query and rebuilds every card from its tables.
    ''' </summary>
    Public Sub LoadQuery(query As QueryDefinition)
        _query = query
        SuspendLayout()
        For Each card In cards.Values.ToList()
            card.Dispose()
        Next
        cards.Clear()
        For Each table In query.Tables
            AddCard(table)
        Next
        ResumeLayout()
        Invalidate()
    End Sub

    Public Sub AddTable(table As QueryTable)
        _query.Tables.Add(table)
        AddCard(table)
        RaiseEvent QueryChanged()
    End Sub

    ''' <summary>
    ''' Shows the current table names and marks the columns the query uses.
    ''' </summary>
    Public Sub RefreshColumns()
        For Each card In cards.Values
            card.Title.Text = card.Table.ToString()
            card.List.Invalidate()
        Next
        Invalidate()
    End Sub

    Private Sub AddCard(table As QueryTable)
        Dim card As New TableCard(Me, table)
        card.Bounds = New Rectangle(table.Position + New Size(AutoScrollPosition), table.CardSize)
        cards(table.Id) = card
        Controls.Add(card)
        card.BringToFront()
    End Sub

    ''' <summary>
    ''' Removes the table with its joins and the query columns that use it.
    ''' </summary>
    Friend Sub RemoveTable(table As QueryTable)
        _query.Joins.RemoveAll(Function(j) j.LeftTable Is table OrElse j.RightTable Is table)
        _query.Columns.RemoveAll(Function(c) c.Table Is table)
        _query.Tables.Remove(table)
        If _query.TargetTableId = table.Id Then _query.TargetTableId = Nothing
        cards(table.Id).Dispose()
        cards.Remove(table.Id)
        Invalidate()
        RaiseEvent QueryChanged()
    End Sub

    ''' <summary>
    ''' A column dragged from one card and dropped on a column of another card joins the two. A drop
    ''' on the card it came from does nothing.
    ''' </summary>
    Friend Sub DropColumn(source As ColumnDragData, targetTable As QueryTable, targetColumn As String)
        Dim sourceTable = _query.Tables.FirstOrDefault(Function(t) t.Id = source.TableId)
        If sourceTable Is Nothing OrElse sourceTable Is targetTable Then Return
        _query.Joins.Add(New QueryJoin() With {.LeftTable = sourceTable, .LeftColumn = source.ColumnName, .RightTable = targetTable, .RightColumn = targetColumn})
        Invalidate()
        RaiseEvent QueryChanged()
    End Sub

    Private Sub ActivateColumn(table As QueryTable, column As ColumnInfo)
        RaiseEvent ColumnActivated(table, column)
    End Sub

    ''' <summary>
    ''' Stores a moved or resized card's bounds in its table; nothing is raised when they did not
    ''' change. A card dragged above or left of the content is put back at its edge.
    ''' </summary>
    Private Sub CardChanged(card As TableCard)
        Dim position As New Point(Math.Max(0, card.Left - AutoScrollPosition.X), Math.Max(0, card.Top - AutoScrollPosition.Y))
        card.Location = position + New Size(AutoScrollPosition)
        If position = card.Table.Position AndAlso card.Size = card.Table.CardSize Then Return
        card.Table.Position = position
        card.Table.CardSize = card.Size
        Invalidate()
        RaiseEvent QueryChanged()
    End Sub

    Private Sub EditJoin(join As QueryJoin)
        Using editor As New JoinEditorForm(join)
            If editor.ShowDialog(Me) = DialogResult.OK Then
                Invalidate()
                RaiseEvent QueryChanged()
            End If
        End Using
    End Sub

    Private Sub RemoveJoin(join As QueryJoin)
        _query.Joins.Remove(join)
        Invalidate()
        RaiseEvent QueryChanged()
    End Sub

    Protected Overrides Sub OnDragOver(e As DragEventArgs)
        MyBase.OnDragOver(e)
        e.Effect = If(e.Data.GetDataPresent(GetType(TableInfo)), DragDropEffects.Copy, DragDropEffects.None)
    End Sub

    Protected Overrides Sub OnDragDrop(e As DragEventArgs)
        MyBase.OnDragDrop(e)
        Dim table = TryCast(e.Data.GetData(GetType(TableInfo)), TableInfo)
        If table IsNot Nothing Then
            RaiseEvent TableDropped(table, PointToClient(New Point(e.X, e.Y)) - New Size(AutoScrollPosition))
        End If
    End Sub

    Protected Overrides Sub OnScroll(se As ScrollEventArgs)
        MyBase.OnScroll(se)
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseDoubleClick(e As MouseEventArgs)
        MyBase.OnMouseDoubleClick(e)
        Dim join = JoinAt(e.Location)
        If join IsNot Nothing Then EditJoin(join)
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        menuJoin = JoinAt(e.Location)
        If e.Button = MouseButtons.Right AndAlso menuJoin IsNot Nothing Then joinMenu.Show(Me, e.Location)
    End Sub

    ''' <summary>
    ''' Outer joins are drawn dashed.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        If _query Is Nothing Then Return
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        For Each join In _query.Joins
            Dim points = JoinPoints(join)
            If points Is Nothing Then Continue For
            Using pen As New Pen(Color.DimGray, 2)
                If join.JoinType <> QueryJoinType.InnerJoin Then pen.DashStyle = Drawing2D.DashStyle.Dash
                e.Graphics.DrawLines(pen, points)
            End Using
        Next
    End Sub

    ''' <summary>
    ''' The join's line: from the facing side of one card at the column's row, with a short stub
    ''' out of each card. Nothing when either table has no card.
    ''' </summary>
    Private Function JoinPoints(join As QueryJoin) As Point()
        Dim a As TableCard = Nothing, b As TableCard = Nothing
        If Not cards.TryGetValue(join.LeftTable.Id, a) OrElse Not cards.TryGetValue(join.RightTable.Id, b) Then Return Nothing
        Dim aFirst = a.Left + a.Width \ 2 <= b.Left + b.Width \ 2
        Dim stub = If(aFirst, 12, -12)
        Dim start As New Point(If(aFirst, a.Right, a.Left), a.RowY(join.LeftColumn))
        Dim finish As New Point(If(aFirst, b.Left, b.Right), b.RowY(join.RightColumn))
        Return {start, New Point(start.X + stub, start.Y), New Point(finish.X - stub, finish.Y), finish}
    End Function

    Private Function JoinAt(p As Point) As QueryJoin
        For Each join In _query.Joins
            Dim points = JoinPoints(join)
            If points Is Nothing Then Continue For
            For i = 1 To points.Length - 1
                If DistanceToSegment(p, points(i - 1), points(i)) <= 4 Then Return join
            Next
        Next
        Return Nothing
    End Function

    Private Shared Function DistanceToSegment(p As Point, a As Point, b As Point) As Double
        Dim dx As Double = b.X - a.X, dy As Double = b.Y - a.Y
        Dim lengthSquared = dx * dx + dy * dy
        Dim t = If(lengthSquared = 0, 0, Math.Max(0, Math.Min(1, ((p.X - a.X) * dx + (p.Y - a.Y) * dy) / lengthSquared)))
        Return Math.Sqrt((p.X - a.X - t * dx) ^ 2 + (p.Y - a.Y - t * dy) ^ 2)
    End Function

    ''' <summary>
    ''' A table on the canvas: a title that moves the card, a close button, and the schema columns
    ''' (keys in bold, columns used by the query shaded). A column is double-clicked to add it to
    ''' the query, or dragged onto another card's column to join. The strip along the right and
    ''' bottom edges resizes the card.
    ''' </summary>
    Private NotInheritable Class TableCard
        Inherits Panel

        Public ReadOnly Table As QueryTable
        Public WithEvents Title As New Label()
        Public WithEvents List As New ScrollWatchListBox()
        Private WithEvents closeButton As New Label()
        Private ReadOnly canvas As DiagramCanvas
        Private ReadOnly columns As List(Of ColumnInfo)
        Private grip As Point
        Private dragIndex As Integer = -1

        Public Sub New(owner As DiagramCanvas, table As QueryTable)
            canvas = owner
            Me.Table = table
            columns = table.SchemaTable.Columns.OrderBy(Function(c) c.Ordinal).ToList()
            BorderStyle = BorderStyle.FixedSingle
            BackColor = SystemColors.Window
            Padding = New Padding(0, 0, 5, 5)
            Cursor = Cursors.SizeNWSE
            Title.Dock = DockStyle.Top
            Title.Height = 20
            Title.BackColor = Color.SteelBlue
            Title.ForeColor = Color.White
            Title.TextAlign = ContentAlignment.MiddleLeft
            Title.Cursor = Cursors.SizeAll
            Title.Text = table.ToString()
            closeButton.Dock = DockStyle.Right
            closeButton.Width = 18
            closeButton.Text = "x"
            closeButton.TextAlign = ContentAlignment.MiddleCenter
            closeButton.Cursor = Cursors.Hand
            Title.Controls.Add(closeButton)
            List.Dock = DockStyle.Fill
            List.BorderStyle = BorderStyle.None
            List.IntegralHeight = False
            List.DrawMode = DrawMode.OwnerDrawFixed
            List.AllowDrop = True
            List.Cursor = Cursors.Default
            List.Items.AddRange(columns.ToArray())
            Controls.AddRange(New Control() {List, Title})
        End Sub

        ''' <summary>
        ''' The canvas Y of the column's row, kept within the list when the row is scrolled out of
        ''' view; the list's top for an unknown column.
        ''' </summary>
        Public Function RowY(columnName As String) As Integer
            Dim index = columns.FindIndex(Function(c) String.Equals(c.Name, columnName, StringComparison.OrdinalIgnoreCase))
            Dim y = If(index < 0, 0, (index - List.TopIndex) * List.ItemHeight + List.ItemHeight \ 2)
            Return Top + List.Top + Math.Max(0, Math.Min(List.ClientSize.Height, y))
        End Function

        Private Sub closeButton_Click(sender As Object, e As EventArgs) Handles closeButton.Click
            ' Queued, so the card is not disposed inside its own click.
            canvas.BeginInvoke(New MethodInvoker(Sub() canvas.RemoveTable(Table)))
        End Sub

        Private Sub Title_MouseDown(sender As Object, e As MouseEventArgs) Handles Title.MouseDown
            grip = e.Location
            BringToFront()
        End Sub

        Private Sub Title_MouseMove(sender As Object, e As MouseEventArgs) Handles Title.MouseMove
            If e.Button = MouseButtons.Left Then
                Location = New Point(Left + e.X - grip.X, Top + e.Y - grip.Y)
                canvas.Invalidate()
            End If
        End Sub

        Private Sub Title_MouseUp(sender As Object, e As MouseEventArgs) Handles Title.MouseUp
            canvas.CardChanged(Me)
        End Sub

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            If e.Button = MouseButtons.Left Then
                Size = New Size(Math.Max(120, e.X + 5), Math.Max(60, e.Y + 5))
                canvas.Invalidate()
            End If
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            MyBase.OnMouseUp(e)
            canvas.CardChanged(Me)
        End Sub

        Private Sub List_DrawItem(sender As Object, e As DrawItemEventArgs) Handles List.DrawItem
            If e.Index < 0 Then Return
            Dim column = columns(e.Index)
            e.DrawBackground()
            If (e.State And DrawItemState.Selected) = 0 AndAlso canvas._query.Columns.Any(Function(c) c.Table Is Table AndAlso String.Equals(c.SourceColumn, column.Name, StringComparison.OrdinalIgnoreCase)) Then
                e.Graphics.FillRectangle(Brushes.LightSteelBlue, e.Bounds)
            End If
            Using font As New Font(e.Font, If(column.IsPrimaryKey, FontStyle.Bold, FontStyle.Regular))
                TextRenderer.DrawText(e.Graphics, column.NameAndType, font, e.Bounds, e.ForeColor, TextFormatFlags.Left Or TextFormatFlags.VerticalCenter)
            End Using
        End Sub

        Private Sub List_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles List.MouseDoubleClick
            Dim index = List.IndexFromPoint(e.Location)
            If index >= 0 Then canvas.ActivateColumn(Table, columns(index))
        End Sub

        Private Sub List_MouseDown(sender As Object, e As MouseEventArgs) Handles List.MouseDown
            dragIndex = List.IndexFromPoint(e.Location)
            grip = e.Location
        End Sub

        Private Sub List_MouseMove(sender As Object, e As MouseEventArgs) Handles List.MouseMove
            If e.Button = MouseButtons.Left AndAlso dragIndex >= 0 AndAlso (Math.Abs(e.X - grip.X) > SystemInformation.DragSize.Width OrElse Math.Abs(e.Y - grip.Y) > SystemInformation.DragSize.Height) Then
                Dim index = dragIndex
                dragIndex = -1
                List.DoDragDrop(New ColumnDragData(Table.Id, columns(index).Name), DragDropEffects.Link)
            End If
        End Sub

        Private Sub List_DragOver(sender As Object, e As DragEventArgs) Handles List.DragOver
            e.Effect = If(e.Data.GetDataPresent(GetType(ColumnDragData)), DragDropEffects.Link, DragDropEffects.None)
        End Sub

        Private Sub List_DragDrop(sender As Object, e As DragEventArgs) Handles List.DragDrop
            Dim index = List.IndexFromPoint(List.PointToClient(New Point(e.X, e.Y)))
            If index >= 0 Then canvas.DropColumn(CType(e.Data.GetData(GetType(ColumnDragData)), ColumnDragData), Table, columns(index).Name)
        End Sub

        Private Sub List_TopIndexChanged(sender As Object, e As EventArgs) Handles List.TopIndexChanged
            canvas.Invalidate()
        End Sub

    End Class

End Class
