' Lays out a pivoted query result in two grids of the GestaoNF form and handles the pick callbacks
' of its lookup text boxes. SpanColumns reads an XML layout that describes fixed leading columns
' and repeating groups of clsPesquisa.colspan time columns. It formats the data grid, fills the
' trailing total columns of dtPesquisa, then builds the header grid as a column-for-column clone
' with group captions, colours and total rows. It finishes through AjustedgHeader, which sizes the
' header container and, when a resizable column is configured, calls ResizeCol to keep that
' column's width equal in FGrade and dgHeader. MountPTCols puts the pivot column lists built by
' QueryPivot.PTColSpan into SQL tokens, and the Esc and Pos functions copy values from a picked
' grid row or a table into related sibling controls.
Imports Galdenix
Imports FragsRegEx
Imports AGEClass
Imports AGE.AGEForms
Imports AGEDeclares

Partial Public Class GestaoNF
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Columns of dg are reached both by name and by index, and the index loops assume each dg
    ''' column has the same ordinal as its dtPesquisa column.
    ''' </summary>
    Private Sub SpanColumns(dg As MeGrid.Grid, dgh As MeGrid.Grid)
        ' Function para titulação e spaning das colunas quando há sub-consulta de tempo (PT)
        Dim xClass As System.Xml.Linq.XElement = OForm.Controls.OpenXElement(clsPesquisa.layout, ETL.Global.PathXML)
        Dim TCol As Integer = dtPesquisa.Columns.Count - 1
        Dim xepc As System.Xml.Linq.XElement = xClass.Element("Corner")
        ' ic, the number of Corner entries, is later used as the index of the first pivoted
        ' column, so the Corner columns must be the leading columns of the table.
        Dim ic As Integer = xepc.Elements.Count
        Dim wcol As Integer
        For Each xecp As System.Xml.Linq.XElement In xepc.Elements
            Dim colname As String = xecp.Attribute("Name").Value
            dg.Columns(colname).ReadOnly = True
            dg.Columns(colname).Visible = Convert.ToBoolean(xecp.Attribute("Visible").Value)
            dg.Columns(colname).HeaderText = xecp.Attribute("Text").Value
            dg.Columns(colname).Width = Convert.ToInt32(xecp.Attribute("Width").Value)
            ' Alignment is stored in the XML as the integer value of a
            ' DataGridViewContentAlignment member.
            dg.Columns(colname).DefaultCellStyle.Alignment = Convert.ToInt32(xecp.Attribute("Alignment").Value)
        Next
        wcol = dg.Columns(clsPesquisa.colresize).Width

        Dim xepd As System.Xml.Linq.XElement = xClass.Element("Data")
        ' Each pass formats one time group that starts at column i, applying the Data entries in
        ' order to columns i, i+1 and so on, so the Data entries describe one group column by
        ' column.
        For i = ic To TCol Step clsPesquisa.colspan
            Dim j As Integer = i
            For Each xedp As System.Xml.Linq.XElement In xepd.Elements
                dg.Columns(j).ReadOnly = True
                dg.Columns(j).Width = Convert.ToInt32(xedp.Attribute("Width").Value)
                dg.Columns(j).DefaultCellStyle.Alignment = Convert.ToInt32(xedp.Attribute("Alignment").Value)
                dg.Columns(j).DefaultCellStyle.Format = xedp.Attribute("Format").Value
                j += 1
            Next
        Next

        ' Totalizando grade DataTable
        For Each dr As System.Data.DataRow In dtPesquisa.Rows
            ' The last colspan columns hold totals, and each total column sums the same position
            ' in every earlier group. With ic=2, colspan=3 and TCol=10, the total columns are 8, 9
            ' and 10: for i=8 the inner loop visits j=2 and 5, for i=9 j=3 and 6, and for i=10 j=4
            ' and 7. DBNull cells add nothing.
            For i As Integer = TCol + 1 - clsPesquisa.colspan To TCol
                Dim dv As Decimal = 0
                For j As Integer = ic + (i - (TCol + 1 - clsPesquisa.colspan)) To TCol - clsPesquisa.colspan Step clsPesquisa.colspan
                    If dr(j) IsNot DBNull.Value Then dv += Convert.ToDecimal(dr(j).ToString)
                Next
                dr(i) = dv
            Next
        Next

        ' Reformatando TTColPageHeader - DataGridView
        dgh.ScrollBars = ScrollBars.None
        Dim dgcol As DataGridViewColumn
        ' Every data column is cloned so the header grid lines up column for column with the data
        ' grid. Sorting is switched off because the header grid only displays captions and totals.
        For Each dgcol In dg.Columns
            dgh.Columns.Add(dgcol.Clone)
            dgh.Columns(dgcol.Name).SortMode = DataGridViewColumnSortMode.NotSortable
            dgh.Columns(dgcol.Name).ReadOnly = True
        Next

        ' HCorner sets the header captions of the fixed columns. Colours are applied only when
        ' BackColor is present, and in that case ForeColor must be present too.
        Dim xepcorner As System.Xml.Linq.XElement = xClass.Element("HCorner")
        For Each xecp As System.Xml.Linq.XElement In xepcorner.Elements
            Dim colname As String = xecp.Attribute("Name").Value
            dgh.Columns(colname).HeaderText = xecp.Attribute("Text").Value
            dgh.Columns(colname).HeaderCell.Style.Alignment = Convert.ToInt32(xecp.Attribute("Alignment").Value)
            dgh.Columns(colname).DefaultCellStyle.Alignment = Convert.ToInt32(xecp.Attribute("Alignment").Value)
            If xecp.Attribute("BackColor") IsNot Nothing Then
                dgh.Columns(colname).HeaderCell.Style.BackColor = ColorTranslator.FromHtml(xecp.Attribute("BackColor").Value)
                dgh.Columns(colname).HeaderCell.Style.SelectionBackColor = ColorTranslator.FromHtml(xecp.Attribute("BackColor").Value)
                dgh.Columns(colname).HeaderCell.Style.ForeColor = ColorTranslator.FromHtml(xecp.Attribute("ForeColor").Value)
            End If
        Next

        Dim xephead As System.Xml.Linq.XElement = xClass.Element("HData")
        Dim sumpivot As Integer = 0
        ' sumpivot is optional and stays 0 when the attribute is absent.
        If xephead.Attribute("sumpivot") IsNot Nothing Then sumpivot = xephead.Attribute("sumpivot").Value
        Dim hcol As Integer = ic
        ' Each group gets the HData styles column by column. Its caption is the dtPesquisa column
        ' name without trailing underscores, so "Jan_" shows as "Jan". Groups start at ic and stop
        ' once the start passes TCol-1.
        Do Until hcol > TCol - 1
            Dim j As Integer = hcol
            For Each xehp As System.Xml.Linq.XElement In xephead.Elements
                dgh.Columns(j).ReadOnly = True
                dgh.Columns(j).HeaderText = dtPesquisa.Columns(j).ColumnName.TrimEnd("_"c)
                dgh.Columns(j).HeaderCell.Style.Alignment = Convert.ToInt32(xehp.Attribute("HAlignment").Value)
                dgh.Columns(j).DefaultCellStyle.Alignment = Convert.ToInt32(xehp.Attribute("Alignment").Value)
                dgh.Columns(j).DefaultCellStyle.Format = xehp.Attribute("Format").Value
                j += 1
            Next
            hcol += clsPesquisa.colspan
        Loop

        ' HTotal is optional. Each child element becomes one header row (lrow), and each
        ' grandchild styles one named cell in that row. The row attribute picks which of these
        ' rows receives the computed totals, so it must be smaller than the number of children.
        If xClass.Element("HTotal") IsNot Nothing Then
            Dim TrHead As System.Xml.Linq.XElement = xClass.Element("HTotal")
            Dim nrw As Integer = Convert.ToInt32(TrHead.Attribute("row").Value)
            Dim lrow As Integer = 0
            Dim lcol As Integer = TrHead.Elements.Count
            ' Rows.Add with an Integer adds that many empty rows.
            dgh.Rows.Add(lcol)
            For Each xetrhd As System.Xml.Linq.XElement In TrHead.Elements
                For Each xehd As System.Xml.Linq.XElement In xetrhd.Elements
                    Dim colname As String = xehd.Attribute("Name").Value
                    dgh.Rows.Item(lrow).Cells.Item(colname).Value = xehd.Attribute("Text").Value
                    dgh.Rows.Item(lrow).Cells.Item(colname).Style.Alignment = Convert.ToInt32(xehd.Attribute("Alignment").Value)
                    Dim newCellStyle As New DataGridViewCellStyle
                    newCellStyle.BackColor = ColorTranslator.FromHtml(xehd.Attribute("BackColor").Value)
                    newCellStyle.ForeColor = ColorTranslator.FromHtml(xehd.Attribute("ForeColor").Value)
                    newCellStyle.SelectionBackColor = ColorTranslator.FromHtml(xehd.Attribute("SelectionBackColor").Value)
                    newCellStyle.SelectionForeColor = ColorTranslator.FromHtml(xehd.Attribute("SelectionForeColor").Value)
                    dgh.Rows.Item(lrow).Cells.Item(colname).Style = New DataGridViewCellStyle(newCellStyle)
                Next
                lrow += 1
            Next

            ' Totalizando grade no Header
            If nPesquisa.Substring(0, 2) = "4_" Then
                For k = ic To TCol
                    Dim colName As String = dtPesquisa.Columns(k).ColumnName
                    Dim FConta() As String = AGEDeclares.EPC.FConta.Split(".")
                    Dim Totalizador As Decimal = (From row In dtPesquisa
                                                  Where row.Item(colName) = FConta(0)
                                                  Select CDec(row.Item("VRRateado")) * CDec(row.Item("CFValor"))).Sum()
                    dgh.Rows.Item(nrw).Cells.Item(k).Value = Totalizador
                Next
            Else
                ' Otherwise the total is built in two passes: the first stores the sum of Total
                ' over rows marked "T" in that column, and the second subtracts the sum over rows
                ' marked "P" from that stored value. Running the passes in the other order would
                ' lose the "T" sums.
                For k = ic To TCol
                    Dim colName As String = dtPesquisa.Columns(k).ColumnName
                    Dim Totalizador As Decimal = (From row In dtPesquisa
                                                  Where row.Item(colName) = "T"
                                                  Select CDec(row.Item("Total"))).Sum()
                    dgh.Rows.Item(nrw).Cells.Item(k).Value = Totalizador
                Next
                For k = ic To TCol
                    Dim colName As String = dtPesquisa.Columns(k).ColumnName
                    Dim Totalizador As Decimal = (From row In dtPesquisa
                                                  Where row.Item(colName) = "P"
                                                  Select CDec(row.Item("Total"))).Sum()
                    dgh.Rows.Item(nrw).Cells.Item(k).Value -= Totalizador
                Next
            End If
        End If

        If clsPesquisa.callpopafter <> "" Then
            Dim aFuncsPopulate() As String = clsPesquisa.callpopafter.Split(",")
            For Each f As String In aFuncsPopulate
                f.ToLower()
            Next
        End If

        Dim cstf As Integer
        If sumpivot = 1 Then
            ' cstf is the ordinal just after clsPesquisa.fixedcol and is set only when sumpivot is
            ' 1.
            cstf = dtPesquisa.Columns(clsPesquisa.fixedcol).Ordinal + 1
        End If

        ' ip alternates between 0 and 1, so consecutive groups take the first and second SpanColor
        ' entries in turn. When there is more than one group, at least two entries are needed.
        ' Every header row cell of a group receives the same cstyle object.
        If xClass.Element("SpanColor") IsNot Nothing Then
            Dim ip As Integer = 0
            Dim jo As Integer = 0
            For i As Integer = ic To TCol - 1 Step clsPesquisa.colspan
                Dim xpc As System.Xml.Linq.XElement = xClass.Element("SpanColor").Elements.ToArray(ip)
                For jo = i To i + clsPesquisa.colspan - 1
                    dgh.Columns(jo).HeaderCell.Style.BackColor = ColorTranslator.FromHtml(xpc.Attribute("BackColor").Value)
                    dgh.Columns(jo).HeaderCell.Style.SelectionBackColor = dgh.Columns(jo).HeaderCell.Style.BackColor
                    dgh.Columns(jo).HeaderCell.Style.ForeColor = ColorTranslator.FromHtml(xpc.Attribute("ForeColor").Value)
                    Dim cstyle As New DataGridViewCellStyle
                    cstyle.BackColor = dgh.Columns(jo).HeaderCell.Style.BackColor
                    cstyle.ForeColor = dgh.Columns(jo).HeaderCell.Style.ForeColor
                    cstyle.SelectionBackColor = ColorTranslator.FromHtml(xpc.Attribute("SelectionBackColor").Value)
                    cstyle.SelectionForeColor = ColorTranslator.FromHtml(xpc.Attribute("SelectionForeColor").Value)
                    For Each dgr As DataGridViewRow In dgh.Rows
                        dgr.Cells(jo).Style = cstyle
                    Next
                Next
                ip += 1
                If ip > 1 Then ip = 0
            Next
            ' HSpanCol is read only inside the SpanColor branch and is required there. For each
            ' group, it writes the Text of its entries into consecutive cells of row nRow. The
            ' existing style is copied first, so the SpanColor colours stay and only the alignment
            ' changes.
            Dim xehsp As System.Xml.Linq.XElement = xClass.Element("HSpanCol")
            Dim nRow As Integer = xehsp.Attribute("row").Value
            Dim jp As Integer = 0
            For i As Integer = ic To TCol - 1 Step clsPesquisa.colspan
                jp = i
                For Each xehd As System.Xml.Linq.XElement In xehsp.Elements
                    Dim nCellStyle As New DataGridViewCellStyle(dgh.Rows(nRow).Cells(jp).Style)
                    nCellStyle.Alignment = Convert.ToInt32(xehd.Attribute("Alignment").Value)
                    dgh.Rows(nRow).Cells(jp).Value = xehd.Attribute("Text").Value
                    dgh.Rows(nRow).Cells(jp).Style = New DataGridViewCellStyle(nCellStyle)
                    jp += 1
                Next
            Next
        End If

        ' This call must come after the header rows are added, because the header height is
        ' computed from the rows present at that moment.
        AjustedgHeader()

        ' The Botoeira panel is searched recursively. All of its buttons are disabled, and then
        ' only cmdReport is enabled again, when clsPesquisa.report is "1".
        Dim pl As Panel = Me.Controls.Find("Botoeira", True).FirstOrDefault

        Dim botoeira As List(Of Galdenix.Button) = pl.Controls.OfType(Of Galdenix.Button).OrderBy(Function(B) B.TabIndex).ToList()

        For Each b As Galdenix.Button In botoeira
            b.Enabled = False
        Next

        pl.Controls("cmdReport").Enabled = clsPesquisa.report = "1"

    End Sub
    ''' <summary>
    ''' Sets the header container to the column header height plus every row height, so the header
    ''' grid, whose scrollbars are off, shows all of its rows.
    ''' </summary>
    Private Sub AjustedgHeader()
        Dim hs As Integer = dgHeader.ColumnHeadersHeight
        For Each hrow As DataGridViewRow In dgHeader.Rows
            hs += hrow.Height
        Next
        dgHeader.Parent.Height = hs
        If clsPesquisa.colresize <> "" Then ResizeCol()
    End Sub
    ''' <summary>
    ''' Sets the resizable column to WColResize minus the vertical scrollbar width when that
    ''' scrollbar is shown. Convert.ToInt32 turns True into 1 and False into 0, so a visible
    ''' 17-pixel bar gives sbw=17 and a hidden one gives 0. The header column copies the width.
    ''' BorderHeader takes the scrollbar width and is visible only together with the scrollbar.
    ''' </summary>
    Private Sub ResizeCol()
        Dim vscrolbar As VScrollBar = FGrade.Controls.OfType(Of VScrollBar).SingleOrDefault()
        Dim sbw As Integer = vscrolbar.Width * Convert.ToInt32(vscrolbar.Visible)
        FGrade.Columns(clsPesquisa.colresize).Width = WColResize - sbw
        Dim Bh As Control = Me.Controls.Find("BorderHeader", True).FirstOrDefault
        With dgHeader
            .Columns(clsPesquisa.colresize).Width = FGrade.Columns(clsPesquisa.colresize).Width
            If sbw <> 0 Then
                Bh.Width() = Math.Abs(sbw)
            End If
            Bh.Visible = vscrolbar.Visible
        End With
    End Sub

    ''' <summary>
    ''' Returns sql unchanged when ColSpan is 0. Otherwise PTColSpan receives the EmissaoDe and
    ''' EmissaoAte texts, nTempo, ColSpan and Comando and fills PT. PT(0) replaces every :ptCols:,
    ''' and PT(i) replaces :ptColsi: for i from 1 to ColSpan, ignoring case. The closing colon keeps
    ''' :ptCols1: from matching inside :ptCols10:.
    ''' </summary>
    Private Function MountPTCols(ColSpan As Integer, sql As String, nTempo As Integer, Optional Comando As String = "") As String
        Dim MontaSELECT As String = ""
        If ColSpan = 0 Then Return sql
        ' Para pivotar em pt os dados apresentados, adicionando uma coluna na tabela concatenando a Data com tempoPT 
        ' Usará um array para cada extremidade ActiveCell + OffSet oPt > 0 or Offset oPt < 0
        Dim PT(ColSpan + 1) As String
        QueryPivot.PTColSpan(Me.Controls("EmissaoDe").Text, Me.Controls("EmissaoAte").Text, nTempo, ColSpan, PT, Comando)
        sql = Replace(sql, ":ptCols:", PT(0), 1, -1, CompareMethod.Text)
        ' Após mapear os PT (posições das colunas em PT-tempo mapeadas linha a linha, sem os pivots)
        ' Verificamos se há as tokens :ptCols1: ~ :ptColsN: no SQL e substituímos as mesmas.
        For i As Integer = 1 To ColSpan
            sql = Replace(sql, ":ptCols" & CStr(i) & ":", PT(i), 1, -1, CompareMethod.Text)
        Next
        MontaSELECT = ""
        Erase PT
        Return sql
    End Function

    ''' <summary>
    ''' Returns the hours from the current row's document date and emission time until now, or 0
    ''' when the date cell is empty. The time is padded to four digits and "00" is appended before
    ''' the ##:##:## mask: 930 becomes "0930", then "093000".
    ''' </summary>
    Private Function CalcTempo() As Integer
        If FGrade.CurrentRow.Cells("ComprovanteDT").FormattedValue = "" Then Return 0
        Dim DHAtual As DateTime = Now.ToString("yyyy-MM-ddTHH:mm:ss")
        Dim DHNF = FGrade.CurrentRow.Cells("ComprovanteDT").FormattedValue & " " & OForm.ext.FormatMask(String.Format("{0:0000}", FGrade.CurrentRow.Cells("ComprovanteHEmissao").Value) & "00", "##:##:##")
        Return DateDiff(DateInterval.Hour, DHNF, DHAtual)

    End Function
    ''' <summary>
    ''' Handles a pick from a grid row. It copies the formatted cell from the column named after
    ''' sender, fills the sibling ProjetoNr and shows DSProjeto as a tooltip. The row must be bound
    ''' through a DataRowView.
    ''' </summary>
    Private Function EscPJ(sender As Control, dgr As DataGridViewRow) As Boolean
        sender.Text = dgr.Cells(sender.Name).FormattedValue
        Dim dr As DataRow = CType(dgr.DataBoundItem, DataRowView).Row
        sender.Parent.Controls("ProjetoNr").Text = dr("ProjetoNr")

        TTForm.SetToolTip(sender, dr("DSProjeto").ToString)
        Return True
    End Function
    ''' <summary>
    ''' Fills every sibling TextBox whose relation tag matches sender's from the first row of dt, so
    ''' dt must hold at least one row.
    ''' </summary>
    Private Function PosProjeto(sender As TextBox, dt As DataTable) As Boolean
        Dim rel As String = OForm.XETag.Attribute(sender, "relation")
        Dim crs = OForm.Controls.SelectCtrls(sender.Parent.Controls.OfType(Of TextBox), "relation", False, {rel})
        OForm.Funcs.DROfControls(crs, dt.Rows(0))
        Return True
    End Function
    ''' <summary>
    ''' Copies the picked value and MovimentoNr from the bound row, then sets the purchase or sales
    ''' checkboxes through PosEscES.
    ''' </summary>
    Private Function EscES(sender As Control, dgr As DataGridViewRow) As Boolean
        sender.Text = dgr.Cells(sender.Name).FormattedValue
        Dim dr As DataRow = CType(dgr.DataBoundItem, DataRowView).Row
        sender.Parent.Controls("MovimentoNr").Text = dr("MovimentoNr")
        PosEscES(sender, dr("MovimentoNr"))
        Return True
    End Function
    ''' <summary>
    ''' Mov 0 checks cbCompras, and any other number checks cbVendas, so exactly one of the two
    ''' stays checked. PopOperacao and PopUso are called only after the checkboxes are set.
    ''' </summary>
    Private Sub PosEscES(sender As Control, Mov As Integer)
        Select Case Mov
            Case 0
                CType(sender.Parent.Controls("cbCompras"), Check).Checked = True
                CType(sender.Parent.Controls("cbVendas"), Check).Checked = False
            Case Else
                CType(sender.Parent.Controls("cbVendas"), Check).Checked = True
                CType(sender.Parent.Controls("cbCompras"), Check).Checked = False
        End Select
        PopOperacao()
        PopUso()
    End Sub
    ''' <summary>
    ''' Works like PosCDC, but takes its values from the data row behind the picked grid row instead
    ''' of from a table.
    ''' </summary>
    Private Function EscCDC(sender As Control, dgr As DataGridViewRow) As Boolean
        ' Registro do DGridView já editado e associado ao TextBox para o preenchimento dos demais campos do Txt
        sender.Text = dgr.Cells(sender.Name).FormattedValue
        Dim rel As String = OForm.XETag.Attribute(sender, "relation")
        Dim crs = OForm.Controls.SelectCtrls(sender.Parent.Controls.OfType(Of TextBox), "relation", False, {rel})
        Dim dr As DataRow = CType(dgr.DataBoundItem, DataRowView).Row
        OForm.Funcs.DROfControls(crs, dr)
        Return True
    End Function
    Private Function PosCDC(sender As TextBox, dt As DataTable) As Boolean
        Dim rel As String = OForm.XETag.Attribute(sender, "relation")
        Dim crs = OForm.Controls.SelectCtrls(sender.Parent.Controls.OfType(Of TextBox), "relation", False, {rel})
        OForm.Funcs.DROfControls(crs, dt.Rows(0))
        Return True
    End Function
End Class
