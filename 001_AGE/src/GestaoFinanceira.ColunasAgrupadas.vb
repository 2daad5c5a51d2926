' Builds the pivoted result view of the financial search: a body grid bound to dtPesquisa's
' columns and a separate header grid carrying titles, total rows and group colours, all driven by
' the XML layout named in clsPesquisa.layout. Columns split into a block of fixed leading columns,
' one per Corner element, followed by repeating groups of clsPesquisa.colspan columns, and most
' sections apply their element list to each group in turn. The last group of every data row is
' overwritten with per-position sums of the earlier groups before column totals are taken, so the
' totals include it. Afterwards optional post-processing routines run, toolbar buttons are enabled
' from clsPesquisa.botoeira and the Excel layout is kept in xeExcel.
Imports System.Data.SqlClient
Imports Galdenix
Imports Frags.Utilitarios
Imports Frags.Utilitarios.Funcoes
Imports Frags.Utilitarios.Mensagem
Imports System.Windows.Forms.DataVisualization.Charting

Partial Public Class GestaoFinanceira
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' dg's columns are addressed both by name and by the same ordinal as in dtPesquisa, so the
    ''' grid's column order must match the table's; dgh receives a clone of every dg column.
    ''' </summary>
    Private Sub SpanColumns(dg As MeGrid.Grid, dgh As MeGrid.Grid)
        Dim pxx As XElement = OForm.Controls.OpenXElement(clsPesquisa.layout, ETL.Global.PathXML)
        Dim pJ As Integer = dtPesquisa.Columns.Count - 1
        Dim cxx As XElement = pxx.Element("Corner")
        ' ptr is both the number of fixed columns and the ordinal of the first grouped column,
        ' which holds only when the Corner entries name the table's leading columns.
        Dim ptr As Integer = cxx.Elements.Count
        Dim clargura As Integer

        For Each par In cxx.Elements
            Dim pc As String = par.Attribute("Name").Value
            dg.Columns(pc).ReadOnly = True
            dg.Columns(pc).Visible = Convert.ToBoolean(par.Attribute("Visible").Value)
            dg.Columns(pc).HeaderText = par.Attribute("Text").Value
            dg.Columns(pc).Width = Convert.ToInt32(par.Attribute("Width").Value)
            dg.Columns(pc).DefaultCellStyle.Alignment = Convert.ToInt32(par.Attribute("Alignment").Value)
        Next

        clargura = dg.Columns.Item(clsPesquisa.colresize).Width
        '++++++++CABEÇALHO +++++++
        Dim hcorner = pxx.Element("Data")
        ' Each Data element styles one column of a group, in order; with ptr=2 and colspan=3 the
        ' groups start at 2, 5 and 8, and the second element styles columns 3, 6 and 9.
        For i = ptr To pJ Step clsPesquisa.colspan
            Dim referencia As Integer = i

            For Each par In hcorner.Elements
                dg.Columns(referencia).ReadOnly = True
                dg.Columns(referencia).Width = Convert.ToInt32(par.Attribute("Width").Value)
                dg.Columns(referencia).DefaultCellStyle.Alignment = Convert.ToInt32(par.Attribute("Alignment").Value)
                dg.Columns(referencia).DefaultCellStyle.Format = par.Attribute("Format").Value

                referencia += 1
            Next

        Next


        '+++++++STICKY+++++++++++
        For Each dr As DataRow In dtPesquisa.Rows
            ' The last colspan columns receive sums by position; with ptr=2, colspan=3 and pJ=10,
            ' maximo is 8, so column 8 = col 2 + col 5, column 9 = col 3 + col 6 and column 10 =
            ' col 4 + col 7.
            Dim maximo As Integer = (pJ + 1 - clsPesquisa.colspan)
            Dim minimo As Integer = 0

            For i = maximo To pJ
                Dim soma As Decimal = 0
                For j = ptr + minimo To (pJ - clsPesquisa.colspan) Step clsPesquisa.colspan
                    ' Null cells are skipped; others go through their text form, so they must
                    ' parse as Decimal.
                    If dr(j) IsNot DBNull.Value Then
                        soma = soma + Convert.ToDecimal(dr(j).ToString)
                    End If

                Next
                dr(i) = soma
                minimo += 1
            Next
        Next

        '+++++++++++++GRID COLUMN HEADER++++++++++
        dgh.ScrollBars = ScrollBars.None
        ' Cloning copies width, format and alignment from dg, so both grids stay column-aligned;
        ' sorting is turned off in the header grid.
        For Each pa As DataGridViewColumn In dg.Columns

            dgh.Columns.Add(pa.Clone())
            dgh.Columns.Item(pa.Name).SortMode = DataGridViewColumnSortMode.NotSortable
            dgh.Columns.Item(pa.Name).ReadOnly = True

        Next

        Dim hcxx As XElement = pxx.Element("HCorner")
        For Each Col In hcxx.Elements
            Dim pc As String = Col.Attribute("Name").Value
            dgh.Columns.Item(pc).HeaderText = Col.Attribute("Text").Value
            dgh.Columns.Item(pc).HeaderCell.Style.Alignment = Convert.ToInt32(Col.Attribute("Alignment").Value)
            dgh.Columns.Item(pc).DefaultCellStyle.Alignment = Convert.ToInt32(Col.Attribute("Alignment").Value)
            ' ForeColor is read only when BackColor is present, and then it must exist as well.
            If Not Col.Attribute("BackColor") Is Nothing Then
                dgh.Columns.Item(pc).HeaderCell.Style.BackColor = Drawing.ColorTranslator.FromHtml(Col.Attribute("BackColor").Value)
                dgh.Columns.Item(pc).HeaderCell.Style.SelectionBackColor = Drawing.ColorTranslator.FromHtml(Col.Attribute("BackColor").Value)
                dgh.Columns.Item(pc).HeaderCell.Style.ForeColor = Drawing.ColorTranslator.FromHtml(Col.Attribute("ForeColor").Value)
            End If

        Next

        Dim hcorner0 = pxx.Element("HData")
        Dim pivot As Integer = 0
        If Not hcorner0.Attribute("sumpivot") Is Nothing Then
            ' The attribute text is converted to Integer here; only the value 1 later triggers
            ' PivotSumNode.
            pivot = hcorner0.Attribute("sumpivot").Value
        End If

        Dim k As Integer = ptr
        Do Until k > pJ - 1
            Dim referencia As Integer = k
            For Each par In hcorner0.Elements
                dgh.Columns.Item(referencia).ReadOnly = True
                ' Header titles come from the table's column names with trailing underscores
                ' removed.
                dgh.Columns.Item(referencia).HeaderText = dtPesquisa.Columns(referencia).ColumnName.TrimEnd("_")

                dgh.Columns.Item(referencia).HeaderCell.Style.Alignment = Convert.ToInt32(par.Attribute("HAlignment").Value)
                dgh.Columns.Item(referencia).DefaultCellStyle.Alignment = Convert.ToInt32(par.Attribute("Alignment").Value)
                dgh.Columns.Item(referencia).DefaultCellStyle.Format = par.Attribute("Format").Value
                referencia += 1
            Next
            k += clsPesquisa.colspan
        Loop


        Dim hprox = pxx.Element("HTotal")
        If Not hprox Is Nothing Then
            Dim hpr As XElement = pxx.Element("HTotal")
            ' pr is the index of the row, among those added below, that receives the column
            ' totals.
            Dim pr As Integer = Convert.ToInt32(hpr.Attribute("row").Value)
            Dim prr As Integer = 0
            Dim pout As Integer = hpr.Elements.Count

            ' One header row is added per HTotal child element; each child's elements fill cells
            ' of that row by column name.
            dgh.Rows.Add(pout)
            For Each pel As XElement In hpr.Elements
                For Each pc As XElement In pel.Elements
                    Dim pns As String = pc.Attribute("Name").Value

                    dgh.Rows.Item(prr).Cells(pns).Value = pc.Attribute("Text").Value
                    dgh.Rows.Item(prr).Cells(pns).Style.Alignment = Convert.ToInt32(pc.Attribute("Alignment").Value)
                    Dim newnivel As New DataGridViewCellStyle()
                    newnivel.BackColor = Drawing.ColorTranslator.FromHtml(pc.Attribute("BackColor").Value)
                    newnivel.ForeColor = Drawing.ColorTranslator.FromHtml(pc.Attribute("ForeColor").Value)
                    newnivel.SelectionBackColor = Drawing.ColorTranslator.FromHtml(pc.Attribute("SelectionBackColor").Value)
                    newnivel.SelectionForeColor = Drawing.ColorTranslator.FromHtml(pc.Attribute("SelectionForeColor").Value)
                    ' Each cell gets its own copy of the built style, so later per-cell changes
                    ' don't spread.
                    dgh.Rows.Item(prr).Cells(pns).Style = New DataGridViewCellStyle(newnivel)
                Next
                prr += 1
            Next

            ' Both branches write the same totals into row pr, one per column from ptr to pJ.
            Select Case curVisao.Name
                Case "cmdCDC"
                    Dim ar = AGEDeclares.EPC.FConta.Split(".")
                    For i = ptr To pJ
                        Dim ColumnName As String = dtPesquisa.Columns(i).ColumnName
                        ' Field(Of Decimal) requires the column to hold Decimal values; null cells
                        ' are filtered out first, so an all-null column totals 0.
                        Dim soma = Aggregate dr In dtPesquisa Where Not IsDBNull(dr(ColumnName)) Into Sum(dr.Field(Of Decimal)(ColumnName))

                        dgh.Rows(pr).Cells(i).Value = soma
                    Next

                Case Else
                    For i = ptr To pJ
                        Dim ColumnName As String = dtPesquisa.Columns(i).ColumnName
                        Dim soma = Aggregate dr In dtPesquisa Where Not IsDBNull(dr(ColumnName)) Into Sum(dr.Field(Of Decimal)(ColumnName))

                        dgh.Rows(pr).Cells(i).Value = soma
                    Next
            End Select


        End If

        '++++++++++CHAMADA BOTAO+++++
        If Not clsPesquisa.callpopafter = "" Then
            ' Items are matched case-insensitively; an empty item, e.g. from a doubled comma, runs
            ' SaldoBancario, and unknown items are ignored.
            For Each item As String In clsPesquisa.callpopafter.Split(",")
                Select Case item.ToLower
                    Case "", "saldobancario"
                        SaldoBancario(dgh, ptr, clsPesquisa.colstotal)
                    Case "weekdayheadercolumns"
                        WeekDayHeaderColumns(dgh, ptr + 0)
                    Case "diamesanoheader"
                        DiaMesAnoHeader(dgh, ptr + 0)
                End Select
            Next
        End If


        '+++++++++++PIVOT SOMA LINHAS++++++++
        If pivot = 1 Then
            ' PivotSumNode is given the ordinal of the column right after clsPesquisa.fixedcol,
            ' plus the ColorNivel element.
            Dim narea As Integer = dtPesquisa.Columns.Item(clsPesquisa.fixedcol).Ordinal + 1
            PivotSumNode(dtPesquisa, narea, pxx.Element("ColorNivel"))
        End If

        '+++++++COR SPAN COLUMNS++++++++

        If Not pxx.Element("SpanColor") Is Nothing Then
            Dim ncor As Integer = 0
            Dim ncol As Integer = 0
            For i = ptr To pJ - 1 Step clsPesquisa.colspan
                ' ncor alternates 0, 1, 0, 1 across groups, so SpanColor needs at least two
                ' children and only its first two are used.
                Dim par = pxx.Element("SpanColor").Elements.ToArray()(ncor)
                Dim origin As Integer = i
                Dim limite As Integer = i + clsPesquisa.colspan - 1
                ncol = origin
                Do Until ncol > limite
                    dgh.Columns(ncol).HeaderCell.Style.BackColor = Drawing.ColorTranslator.FromHtml(par.Attribute("BackColor").Value)
                    dgh.Columns(ncol).HeaderCell.Style.SelectionBackColor = dgh.Columns(ncol).HeaderCell.Style.BackColor
                    dgh.Columns(ncol).HeaderCell.Style.ForeColor = Drawing.ColorTranslator.FromHtml(par.Attribute("ForeColor").Value)
                    Dim newnivel As New DataGridViewCellStyle()
                    newnivel.BackColor = dgh.Columns(ncol).HeaderCell.Style.BackColor
                    newnivel.ForeColor = dgh.Columns(ncol).HeaderCell.Style.ForeColor
                    newnivel.SelectionBackColor = Drawing.ColorTranslator.FromHtml(par.Attribute("SelectionBackColor").Value)
                    newnivel.SelectionForeColor = Drawing.ColorTranslator.FromHtml(par.Attribute("SelectionForeColor").Value)
                    For Each dgrow As DataGridViewRow In dgh.Rows
                        ' Every header-grid row in the column shares the same style instance,
                        ' overriding styles set from HTotal.
                        dgrow.Cells(ncol).Style = newnivel

                    Next
                    ncol += 1
                Loop
                ncor += 1
                If ncor > 1 Then
                    ncor = 0
                End If
            Next

            '+++HORIZONTAL MERGE CELL COLUMNS HIDRAULICO+++++++
            Dim parspan = pxx.Element("HSpanCol")
            ' HSpanCol is read only when SpanColor exists, and must then be present with a row
            ' attribute.
            Dim rowspan As Integer = parspan.Attribute("row").Value
            Dim colspan As Integer = 0

            For r = ptr To pJ - 1 Step clsPesquisa.colspan
                colspan = r
                For Each par In parspan.Elements
                    ' The current cell style is copied so colours from the span pass survive and
                    ' only the alignment changes.
                    Dim prevstyle As New DataGridViewCellStyle(dgh.Rows(rowspan).Cells(colspan).Style)
                    prevstyle.Alignment = Convert.ToInt32(par.Attribute("Alignment").Value)
                    ' Each HSpanCol child writes its text into the next cell of the group,
                    ' starting at the group's first column.
                    dgh.Rows(rowspan).Cells(colspan).Value = par.Attribute("Text").Value
                    dgh.Rows(rowspan).Cells(colspan).Style = New DataGridViewCellStyle(prevstyle)
                    colspan += 1
                Next
            Next

        End If

        '++++++++++++++++OPERAÇÕES BOTAO++++++++

        Dim botoeira As Panel = Me.Controls.Find("Botoeira", True).FirstOrDefault
        ' All buttons in the Botoeira panel, found at any depth, are disabled first so only those
        ' listed below end up enabled.
        Dim listBotoeira As List(Of Galdenix.Button) = botoeira.Controls.OfType(Of Galdenix.Button)().OrderBy(Function(B) B.TabIndex).ToList

        For Each cmd As Galdenix.Button In listBotoeira
            cmd.Enabled = False
        Next
        ' Leading commas are stripped so the list does not start with an empty name.
        clsPesquisa.botoeira = clsPesquisa.botoeira.TrimStart(",")
        If dtPesquisa.Rows.Count > 0 And Not clsPesquisa.botoeira = "" Then
            For Each item As String In clsPesquisa.botoeira.Split(",")
                ' Names are looked up only among the direct children of the Botoeira panel inside
                ' Result; names with no match are skipped.
                Dim cmd As Control = Me.Controls("Result").Controls("Botoeira").Controls.Find(item, False).FirstOrDefault
                If Not cmd Is Nothing Then
                    cmd.Enabled = True
                End If
            Next
        End If

        '+++++++++++EXCELEXPORT++++++++
        If Not pxx.Element("Excel") Is Nothing Then
            ' A new XElement copies the Excel section, so the stored layout does not stay attached
            ' to the loaded document.
            xeExcel = New XElement(pxx.Element("Excel"))
        Else
            xeExcel = Nothing
        End If


    End Sub


End Class
