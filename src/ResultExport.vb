Imports System.Text

''' <summary>
''' Turns a result table into delimited text or an HTML table, for the clipboard or a file.
''' </summary>
Friend Module ResultExport

    ''' <summary>Puts the table on the clipboard as tab-delimited text, which spreadsheets paste as cells.</summary>
    Public Sub CopyForExcel(table As DataTable)
        Clipboard.SetText(ToDelimited(table, ControlChars.Tab))
    End Sub

    Public Sub CopyCsv(table As DataTable, delimiter As Char)
        Clipboard.SetText(ToDelimited(table, delimiter))
    End Sub

    ''' <summary>
    ''' A header row and one line per row. A value holding the delimiter, a quote or a line
    ''' break is put in quotes, with its quotes doubled; DBNull gives an empty value.
    ''' </summary>
    Public Function ToDelimited(table As DataTable, delimiter As Char) As String
        Dim quote = Function(value As String) If(value.IndexOfAny(New Char() {delimiter, """"c, ControlChars.Cr, ControlChars.Lf}) < 0, value, """" & value.Replace("""", """""") & """")
        Dim lines As New List(Of String) From {String.Join(delimiter, table.Columns.Cast(Of DataColumn)().Select(Function(c) quote(c.ColumnName)))}
        For Each row As DataRow In table.Rows
            lines.Add(String.Join(delimiter, row.ItemArray.Select(Function(v) quote(Convert.ToString(v)))))
        Next
        Return String.Join(ControlChars.CrLf, lines) & ControlChars.CrLf
    End Function

    ''' <summary>
    ''' Puts the HTML table on the clipboard in the clipboard's HTML format (a header with the
    ''' UTF-8 byte offsets of the fragment), and its markup as plain text.
    ''' </summary>
    Public Sub CopyHtml(table As DataTable)
        Dim fragment = ToHtml(table)
        Const header As String = "Version:0.9" & vbCrLf & "StartHTML:{0:D10}" & vbCrLf & "EndHTML:{1:D10}" & vbCrLf & "StartFragment:{2:D10}" & vbCrLf & "EndFragment:{3:D10}" & vbCrLf
        Const prefix As String = "<html><body><!--StartFragment-->"
        Const suffix As String = "<!--EndFragment--></body></html>"
        Dim startHtml = String.Format(header, 0, 0, 0, 0).Length
        Dim startFragment = startHtml + Encoding.UTF8.GetByteCount(prefix)
        Dim endFragment = startFragment + Encoding.UTF8.GetByteCount(fragment)
        Dim endHtml = endFragment + Encoding.UTF8.GetByteCount(suffix)
        Dim data As New DataObject()
        data.SetData(DataFormats.Html, String.Format(header, startHtml, endHtml, startFragment, endFragment) & prefix & fragment & suffix)
        data.SetData(DataFormats.Text, fragment)
        Clipboard.SetDataObject(data, True)
    End Sub

    ''' <summary>A table with a header row of the column names; names and values are HTML-encoded.</summary>
    Public Function ToHtml(table As DataTable) As String
        Dim encode = Function(value As Object) Convert.ToString(value).Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;")
        Dim html As New StringBuilder("<table><tr>")
        For Each column As DataColumn In table.Columns
            html.Append("<th>").Append(encode(column.ColumnName)).Append("</th>")
        Next
        html.Append("</tr>")
        For Each row As DataRow In table.Rows
            html.Append("<tr>")
            For Each value In row.ItemArray
                html.Append("<td>").Append(encode(value)).Append("</td>")
            Next
            html.Append("</tr>")
        Next
        Return html.Append("</table>").ToString()
    End Function

End Module
