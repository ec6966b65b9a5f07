' Stands in for the Syncfusion grid (GridGroupingControl); it is not that product. Prints a grid's
' visible columns page by page: a header area and a footer area drawn by the caller's events, the
' column headers, a caption row before each group, the rows and the summary rows at the end.
Imports System.Drawing
Imports System.Drawing.Printing
Imports Syncfusion.Windows.Forms.Grid.Grouping

Namespace Syncfusion.GridHelperClasses

    Public Class GridPrintHeaderFooterTemplateArgs
        Inherits EventArgs
        Public Sub New(graphics As Graphics, drawRectangle As Rectangle, pageNumber As Integer, pageCount As Integer)
            Me.Graphics = graphics
            Me.DrawRectangle = drawRectangle
            Me.PageNumber = pageNumber
            Me.PageCount = pageCount
        End Sub
        Public ReadOnly Property Graphics As Graphics
        Public ReadOnly Property DrawRectangle As Rectangle
        Public ReadOnly Property PageNumber As Integer
        ''' <summary>Known on every page, the first included.</summary>
        Public ReadOnly Property PageCount As Integer
    End Class

    Public Class GridPrintDocumentAdv
        Inherits PrintDocument

        Private ReadOnly m_grid As GridGroupingControl
        ' Each line: {kind, text or record}; kind 0 = group caption, 1 = record, 2 = summary.
        Private m_lines As List(Of Object())
        Private m_next, m_page, m_pageCount, m_perPage As Integer

        Public Event DrawGridPrintHeader As EventHandler(Of GridPrintHeaderFooterTemplateArgs)
        Public Event DrawGridPrintFooter As EventHandler(Of GridPrintHeaderFooterTemplateArgs)

        Public Sub New(tableControl As GridTableControl)
            m_grid = tableControl.Owner
        End Sub

        Public Property HeaderHeight As Integer
        Public Property FooterHeight As Integer

        Protected Overrides Sub OnBeginPrint(e As PrintEventArgs)
            MyBase.OnBeginPrint(e)
            m_lines = Nothing
            m_page = 0
            m_next = 0
        End Sub

        Private Function BuildLines() As List(Of Object())
            Dim lines As New List(Of Object())
            Dim d = m_grid.TableDescriptor
            Dim groups = d.GroupedColumns.Where(Function(n) d.Columns(n) IsNot Nothing).ToList()
            Dim lastKey As String = Nothing
            For Each rec In m_grid.Table.Records
                If groups.Count > 0 Then
                    Dim key = String.Join(" / ", groups.Select(Function(n) Convert.ToString(rec.GetValue(n))))
                    If key <> lastKey Then
                        lines.Add({0, String.Join(" / ", groups.Select(Function(n) d.Columns(n).HeaderText)) & ": " & key})
                        lastKey = key
                    End If
                End If
                lines.Add({1, rec})
            Next
            For Each row In d.SummaryRows
                For Each col In row.SummaryColumns
                    lines.Add({2, row.Title, col})
                Next
            Next
            Return lines
        End Function

        Protected Overrides Sub OnPrintPage(e As PrintPageEventArgs)
            MyBase.OnPrintPage(e)
            Dim g = e.Graphics
            Dim b = e.MarginBounds
            Dim font = m_grid.TableControl.Font
            Dim rowHeight = Math.Max(m_grid.Table.DefaultRecordRowHeight, CInt(font.GetHeight(g)) + 4)
            Dim body As New Rectangle(b.Left, b.Top + HeaderHeight, b.Width, b.Height - HeaderHeight - FooterHeight)
            If m_lines Is Nothing Then
                m_lines = BuildLines()
                m_perPage = Math.Max(1, body.Height \ rowHeight - 1)
                m_pageCount = Math.Max(1, CInt(Math.Ceiling(m_lines.Count / m_perPage)))
            End If
            m_page += 1
            RaiseEvent DrawGridPrintHeader(Me, New GridPrintHeaderFooterTemplateArgs(g, New Rectangle(b.Left, b.Top, b.Width, HeaderHeight), m_page, m_pageCount))

            ' Column widths as set, shrunk together when wider than the page.
            Dim cols = m_grid.TableControl.VisibleColumnList()
            Dim total = Math.Max(1, cols.Sum(Function(c) c.Width))
            Dim scale = Math.Min(1.0, body.Width / total)
            Dim lefts As New List(Of Single)
            Dim x As Single = body.Left
            For Each c In cols
                lefts.Add(x)
                x += CSng(c.Width * scale)
            Next
            Dim y = body.Top
            Using bold As New Font(font, FontStyle.Bold), sf As New StringFormat With {.LineAlignment = StringAlignment.Center, .Trimming = StringTrimming.EllipsisCharacter, .FormatFlags = StringFormatFlags.NoWrap}
                For i = 0 To cols.Count - 1
                    DrawCell(g, cols(i).HeaderText, bold, New RectangleF(lefts(i), y, CSng(cols(i).Width * scale), rowHeight), sf, StringAlignment.Near)
                Next
                y += rowHeight
                Dim last = Math.Min(m_lines.Count, m_next + m_perPage)
                For n = m_next To last - 1
                    Dim line = m_lines(n)
                    Select Case CInt(line(0))
                        Case 0
                            DrawCell(g, CStr(line(1)), bold, New RectangleF(body.Left, y, x - body.Left, rowHeight), sf, StringAlignment.Near)
                        Case 1
                            Dim rec = DirectCast(line(1), Global.Syncfusion.Grouping.Record)
                            For i = 0 To cols.Count - 1
                                Dim st = m_grid.TableDescriptor.Columns(cols(i).Index).Appearance.AnyRecordFieldCell
                                DrawCell(g, CellText(rec.GetValue(cols(i).Name), st.Format), font, New RectangleF(lefts(i), y, CSng(cols(i).Width * scale), rowHeight), sf, Align(st.HorizontalAlignment))
                            Next
                        Case 2
                            Dim col = DirectCast(line(2), GridSummaryColumnDescriptor)
                            Dim i = cols.FindIndex(Function(c) String.Equals(c.Name, col.DataMember, StringComparison.OrdinalIgnoreCase))
                            If i < 0 Then i = cols.Count - 1
                            DrawCell(g, CStr(line(1)), bold, New RectangleF(body.Left, y, x - body.Left, rowHeight), sf, StringAlignment.Near)
                            If i >= 0 Then DrawCell(g, m_grid.SummaryText(col), bold, New RectangleF(lefts(i), y, CSng(cols(i).Width * scale), rowHeight), sf, StringAlignment.Far, False)
                    End Select
                    y += rowHeight
                Next
                m_next = last
            End Using

            RaiseEvent DrawGridPrintFooter(Me, New GridPrintHeaderFooterTemplateArgs(g, New Rectangle(b.Left, b.Bottom - FooterHeight, b.Width, FooterHeight), m_page, m_pageCount))
            e.HasMorePages = m_next < m_lines.Count
        End Sub

        Private Shared Function Align(a As Global.Syncfusion.Windows.Forms.Grid.GridHorizontalAlignment) As StringAlignment
            Return If(a = 2, StringAlignment.Far, If(a = 1, StringAlignment.Center, StringAlignment.Near))
        End Function

        Private Shared Function CellText(v As Object, fmt As String) As String
            Dim f = TryCast(v, IFormattable)
            If f IsNot Nothing AndAlso Not String.IsNullOrEmpty(fmt) Then Return f.ToString(fmt, Nothing).Trim()
            Return Convert.ToString(v)
        End Function

        Private Shared Sub DrawCell(g As Graphics, text As String, font As Font, r As RectangleF, sf As StringFormat, align As StringAlignment, Optional frame As Boolean = True)
            If frame Then g.DrawRectangle(Pens.Gray, r.X, r.Y, r.Width, r.Height)
            sf.Alignment = align
            g.DrawString(text, font, Brushes.Black, New RectangleF(r.X + 2, r.Y, r.Width - 4, r.Height), sf)
        End Sub
    End Class
End Namespace
