' Lays out a pivoted search result in the dgHeader and FGrade grids. The cols element of xeSpan
' names the columns that bound the pivot block and has one child per measure. Each pivot group
' spans clsPesquisa.colspan adjacent columns, one per measure in child order. HeaderColSpan sizes,
' formats and titles the columns, TotalRows fills the per-measure total columns, and
' HeaderRowTotal labels measures and alternates group colours. All index arithmetic assumes
' dtPesquisa's columns follow that interleaved layout.
Imports System.Globalization

Partial Public Class GestaoVendas
    Inherits System.Windows.Forms.Form

    Private Sub HeaderColSpan()
        Dim xeSpanCol = New XElement(xeSpan.Element("cols"))
        ' Measure k of a group starting at ordinal c sits at c + k. E.g. with after at ordinal 2,
        ' colspan 3 and three measures, measure 0 uses columns 3, 6, 9… and measure 1 uses 4, 7,
        ' 10….
        Dim iColPivotIni As Integer = Me.dtPesquisa.Columns(xeSpanCol.Attribute("after").Value).Ordinal + 1
        Dim iColPivotFim As Integer
        Dim iColTotal As Integer = Me.dtPesquisa.Columns.Count - 1
        ' Without a before column the pivot block runs to the last column, and the second loop
        ' below then has no columns to visit.
        If Me.dtPesquisa.Columns.Contains(xeSpanCol.Attribute("before").Value) Then
            iColPivotFim = Me.dtPesquisa.Columns(xeSpanCol.Attribute("before").Value).Ordinal - 1
        Else
            iColPivotFim = iColTotal
        End If
        Dim iTextAlign As Integer = xeSpanCol.@TextAlign
        Dim dataAte As Date = Me.Controls("Dialog").Controls("Pesquisas").Controls("Ate").Text
        Dim nColSpan As Integer = clsPesquisa.colspan
        Dim nRowTotal As Integer = clsPesquisa.rowtotal - 1

        ' Keeps the header row index from going negative when rowtotal is 0.
        If nRowTotal < 0 Then nRowTotal = 0
        For Each xeColSpan In xeSpanCol.Elements
            If xeColSpan.Attribute("format") Is Nothing Then
                ' Children without a format get an N-format built from their decimal attribute.
                ' The change lands on the copy made above, not on xeSpan itself.
                xeColSpan.SetAttributeValue("format", $"N{ETL.Global.drDecimal(xeColSpan.@decimal)}")
            End If
        Next

        Dim nRow = 0
        Dim colName As String
        For Each xeCol In xeSpanCol.Elements
            Dim dtIni As Date = Me.Controls("Dialog").Controls("Pesquisas").Controls("De").Text
            ' DayOfWeek counts from Sunday as 0, so weeks run Sunday to Saturday.
            Dim dtWeekIni As Date = dtIni.AddDays(-dtIni.DayOfWeek)
            Dim dtWeekEnd As Date = dtWeekIni.AddDays(6)
            Dim dtColName As Date
            ' nRow is the current measure's offset inside each group. dtIni is re-read for every
            ' measure, so each measure's columns get the same date headers.
            For nCol = iColPivotIni To iColPivotFim Step nColSpan
                colName = Me.dtPesquisa.Columns(nCol + nRow).ColumnName
                Me.dgHeader.Columns(colName).Width = xeCol.@Width
                Me.dgHeader.Columns(colName).Visible = True
                Me.dgHeader.Columns(colName).HeaderCell.Style.Alignment = iTextAlign
                ' Alignment and format go on the row at rowtotal - 1, which is the header grid's
                ' totals row.
                Me.dgHeader.Rows(nRowTotal).Cells(colName).Style.Alignment = xeCol.@TextAlign
                Me.dgHeader.Rows(nRowTotal).Cells(colName).Style.Format = xeCol.@format

                Me.FGrade.Columns(colName).Width = xeCol.@Width
                Me.FGrade.Columns(colName).Visible = True
                Me.FGrade.Columns(colName).DefaultCellStyle.Alignment = xeCol.@TextAlign
                Me.FGrade.Columns(colName).DefaultCellStyle.Format = xeCol.@format

                'TEMPO
                Select Case nTempo
                    Case 1
                        ' Day columns are named yyyyMMdd, possibly padded with trailing
                        ' underscores. ParseExact throws if a name does not match.
                        dtColName = System.DateTime.ParseExact(colName.TrimEnd("_"), "yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
                        Me.dgHeader.Columns(colName).HeaderText = dtColName.ToString("dd/MM/yyyy")
                    Case 2
                        ' If De is a Wednesday, the first header runs Wednesday to Saturday and
                        ' the next starts on Sunday. The last week is cut short at the Ate date.
                        If dtWeekEnd > dataAte Then
                            dtWeekEnd = dataAte
                        End If
                        Me.dgHeader.Columns(colName).HeaderText = dtIni.ToString("dd/MM") & "-" & dtWeekEnd.ToString("dd/MM")
                        Me.dgHeader.Columns(colName).ToolTipText = dtIni.ToString("dd/MM/yyyy") & " á " & dtWeekEnd.ToString("dd/MM/yyyy")
                        dtIni = dtWeekEnd.AddDays(1)
                        dtWeekEnd = dtIni.AddDays(6)
                    Case 3
                        dtColName = System.DateTime.ParseExact(colName.TrimEnd("_"), "yyyyMM", Globalization.CultureInfo.InvariantCulture)
                        Me.dgHeader.Columns(colName).HeaderText = dtColName.ToString("MM/yyyy")
                End Select
                'TEMPO
                'ROWSENDER
                Me.dgHeader.Columns(colName).HeaderCell.Tag = New XElement("row", From x In xeCol.Attributes Where x.Name.ToString.ToLower = x.Name.ToString)
                'ROWSENDER
            Next
            nRow += 1
        Next

        nRow = 0
        For Each xeCol In xeSpanCol.Elements
            ' Columns from the before column onward hold the totals. Their header is the column
            ' name without trailing underscores.
            For nCol = iColPivotFim + 1 To iColTotal Step nColSpan
                colName = Me.dtPesquisa.Columns(nCol + nRow).ColumnName
                Me.dgHeader.Columns(colName).HeaderText = colName.TrimEnd("_")
                Me.dgHeader.Columns(colName).Width = xeCol.@Width
                Me.dgHeader.Columns(colName).Visible = True
                Me.dgHeader.Columns(colName).HeaderCell.Style.Alignment = iTextAlign
                Me.dgHeader.Rows(nRowTotal).Cells(colName).Style.Alignment = xeCol.@TextAlign
                Me.dgHeader.Rows(nRowTotal).Cells(colName).Style.Format = xeCol.@format

                Me.FGrade.Columns(colName).Width = xeCol.@Width
                Me.FGrade.Columns(colName).Visible = True
                Me.FGrade.Columns(colName).DefaultCellStyle.Alignment = xeCol.@TextAlign
                Me.FGrade.Columns(colName).DefaultCellStyle.Format = xeCol.@format

                'ROWSENDER
                Me.dgHeader.Columns(colName).HeaderCell.Tag = New XElement("row", From x In xeCol.Attributes Where x.Name.ToString.ToLower = x.Name.ToString)
                'ROWSENDER
            Next
            nRow += 1
        Next

    End Sub

    Private Sub TotalRows()
        Dim xeSpanCol = New XElement(Me.xeSpan.Element("cols"))
        Dim iColPivotIni As Integer = Me.dtPesquisa.Columns(xeSpanCol.Attribute("after").Value).Ordinal + 1
        Dim iColPivotFim As Integer = Me.dtPesquisa.Columns.Count - 1
        Dim iColPivotSpan As Integer = Me.dtPesquisa.Columns(xeSpanCol.Attribute("before").Value).Ordinal - 1
        Dim nColSpan As Integer = clsPesquisa.colspan
        ' Unlike HeaderColSpan, this needs the before column to exist, because it marks both the
        ' end of the pivot block and the first total column.
        For Each row As System.Data.DataRow In dtPesquisa.Rows
            Dim nRow = 0
            For Each xeCol In xeSpanCol.Elements
                Dim nTotal As Decimal = 0
                For nCol = iColPivotIni To iColPivotSpan Step nColSpan
                    Dim colName = Me.dtPesquisa.Columns(nCol + nRow).ColumnName
                    ' Null cells are skipped, so a measure with only nulls gets a total of 0.
                    If Not row(colName) Is DBNull.Value Then
                        nTotal += row(colName)
                    End If
                Next
                ' The total for measure k goes to the before column's ordinal plus k. E.g. before
                ' at ordinal 12 puts measure 1's total in column 13.
                Dim colNamex = Me.dtPesquisa.Columns(iColPivotSpan + 1 + nRow).ColumnName
                row(colNamex) = nTotal
                nRow += 1
            Next
        Next
    End Sub
    Private Sub SumCols()
        Dim nRowTotal As Integer = clsPesquisa.rowtotal - 1
        ' The row index passed on is the same totals row that HeaderColSpan formats.
        OGrid.Funcs.SumRowsCols(dgHeader, dtPesquisa, nRowTotal)
    End Sub
    Private Sub HeaderRowTotal()
        Dim xeSpanRow = New XElement(xeSpan.Element("cols"))
        Dim iTextAlign As Integer = xeSpanRow.@TextAlign
        Dim nFromCol As Integer = Me.dtPesquisa.Columns(xeSpanRow.Attribute("after").Value).Ordinal + 1
        Dim nToCol As Integer = Me.dtPesquisa.Columns.Count - 1
        ' Measure labels go one row above the totals row, so rowtotal must be at least 2.
        Dim nRowTotal As Integer = clsPesquisa.rowtotal - 2
        Dim colSpan As Integer = clsPesquisa.colspan
        Dim nRow = 0
        For Each xeRow In xeSpanRow.Elements
            Dim RowTotal As Decimal = 0
            Dim nColor = 1
            For nColIx = nFromCol To nToCol Step colSpan
                ' Each measure's Text is written into every column of its offset, across both the
                ' pivot block and the total columns.
                Me.dgHeader.Rows(nRowTotal).Cells(nColIx + nRow).Value = xeRow.@Text
                Me.dgHeader.Rows(nRowTotal).Cells(nColIx + nRow).Style.Alignment = iTextAlign
                Me.dgHeader.Columns(nColIx + nRow).HeaderCell.Style.BackColor = ColorTranslator.FromHtml(xeSpan.Attribute($"BackColor{nColor}").Value)
                Me.dgHeader.Columns(nColIx + nRow).HeaderCell.Style.ForeColor = ColorTranslator.FromHtml(xeSpan.Attribute($"ForeColor{nColor}").Value)
                ' Colour pairs 1 and 2 alternate from group to group. The pair restarts at 1 for
                ' each measure, so every measure's first group uses BackColor1 and ForeColor1.
                nColor += 1
                If nColor > 2 Then nColor = 1
            Next
            nRow += 1
        Next
        'CORNERTOTAL
        Dim xeCornerTotal = New XElement(xeSpan.Element("cornertotal"))
        ' Cells in the label row are addressed by column name and receive the fixed text given in
        ' cornertotal.
        For Each xeCell In xeCornerTotal.Elements
            Me.dgHeader.Rows(nRowTotal).Cells(xeCell.@Name).Value = xeCell.@Text
        Next
        'CORNERTOTAL
    End Sub
    Private Sub PaintGroupColumns()
        'GRUPOCOLUNAS
        Dim colFGrade = From C As DataGridViewColumn In Me.FGrade.Columns Where OGrid.XECol.Attribute(C, "backcolor") <> ""
        For Each colGrupo As DataGridViewColumn In colFGrade
            Me.dgHeader.Columns(colGrupo.Name).HeaderCell.Style.BackColor = ColorTranslator.FromHtml(OGrid.XECol.Attribute(colGrupo, "backcolor"))
            Me.dgHeader.Columns(colGrupo.Name).HeaderCell.Style.ForeColor = ColorTranslator.FromHtml(OGrid.XECol.Attribute(colGrupo, "forecolor"))
        Next
        'GRUPOCOLUNAS
    End Sub
End Class
