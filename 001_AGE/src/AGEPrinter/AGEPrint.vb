Imports System.Drawing.Printing

Namespace AGEPrinter
''' <summary>
''' Classe AGEPrint permite impressão de DataGridView em funçõe de um arquivo xml de definições
''' resultante ocorre uma impressão em modo paisagem condensada, para maior nível de informação.
''' </summary>
Public Class AGEPrint
    'Coluna que será testado em laço principal para visualização do valor '' na coluna.
    'Desta forma sabe que foi chegado no final do grid para finalizar linha de totalização.
    'Par a evitar trechos de '' em meio aos dados dos DataGrids.
    Public ExitLoop As String = ""
    'Nr do último registro que deve ser impresso neste loop, utilizado em result sets com totalização.
    Public RowTotal As Integer = 0
    Public PaginaAtual As Integer = 1 'No. da pagina impressa
    Public CurRow As Integer = 0 'linha atual do DataGrid sendo impressa.
    'DataGrids utilizados para extração e visualização do conteúdo impresso
    Public GridPrint As System.Windows.Forms.DataGridView 'Contem as informações a serem impressas.
    Public GridTotal As System.Windows.Forms.DataGridView 'Contem as totalizações, implica em grid que tem um result set individual
    'pois as somas e colunas distintas obrigam à duas datas grid neste formato
    Public xmlPrint As Xml.XmlNodeList 'Documento XML lido do arquivo xml da impressão
    Public HeaderText As String 'cabeçalho em negrito principal
    Public HPrint As String 'subtítulo
    ''' <summary>
    ''' Inicia o ciclo de impressão
    ''' </summary>
    Public Sub InitPrint()
        Dim saveLimit As Integer = RowTotal
        ' Rows 0 to RowTotal make up the header block drawn by PrintCabecalho, so the body starts
        ' after them. With RowTotal = 0 it starts at row 0.
        CurRow = IIf(RowTotal = 0, 0, RowTotal + 1)

        PaginaAtual = 1
        Dim dlgprinter As New PrintDialog
        ' Cancel returns before the references are cleared, so GridPrint, GridTotal and xmlPrint
        ' stay set.
        If (dlgprinter.ShowDialog = System.Windows.Forms.DialogResult.Cancel) Then Exit Sub
        Dim printdoc As New System.Drawing.Printing.PrintDocument
        printdoc.PrinterSettings = dlgprinter.PrinterSettings
        printdoc.DefaultPageSettings.Landscape = True
        AddHandler printdoc.PrintPage, AddressOf GradePrint
        Dim printdoc2 As New System.Drawing.Printing.PrintDocument
        printdoc2.PrinterSettings = dlgprinter.PrinterSettings
        printdoc2.DefaultPageSettings.Landscape = True
        ' Both documents draw through GradePrint and share CurRow and PaginaAtual.
        AddHandler printdoc2.PrintPage, AddressOf GradePrint
        Dim printdlg As New PrintPreviewDialog
        With printdlg
            .Document = printdoc2
            .WindowState = FormWindowState.Maximized
            .PrintPreviewControl.Zoom = 1
            .Text = Me.HeaderText
            .ShowDialog()
        End With
        ' Focus runs before the references are cleared. The caller must set GridPrint, GridTotal
        ' and xmlPrint again before the next InitPrint.
        GridPrint.Focus()
        GridPrint = Nothing
        GridTotal = Nothing
        xmlPrint = Nothing
        ' RowTotal is put back so a later run starts from the same header and body split.
        RowTotal = saveLimit
    End Sub
    ''' <summary>
    ''' Gera pagina para impressao.
    ''' </summary>
    ''' <param name="sender">Standard</param>
    ''' <param name="Relatorio">Standard</param>
    Private Sub GradePrint(ByVal sender As Object, ByVal Relatorio As System.Drawing.Printing.PrintPageEventArgs)
        ' With no rows left, this page is left blank and ends the document.
        If CurRow > GridPrint.Rows.Count - 1 Then
            Relatorio.HasMorePages = False
            Exit Sub
        End If
        Dim left As Single = Relatorio.MarginBounds.Left
        Dim top As Single = Relatorio.MarginBounds.Top
        Dim right As Single = Relatorio.MarginBounds.Right
        Dim bottom As Single = Relatorio.MarginBounds.Bottom
        Dim fontev As New Font("Verdana", 12, FontStyle.Bold)
        Dim fonteh As New Font("Verdana", 8, FontStyle.Regular)
        Dim fonted As New Font("Verdana", 9, FontStyle.Regular)
        ' This is the number of 9 pt lines that fit between the margins, less two. For example,
        ' 650 units / 15 per line - 2 = 41.3, which converts to 41.
        Dim maxrow As Integer = CType(Relatorio.MarginBounds.Height / fonted.GetHeight(Relatorio.Graphics) - 2, Integer)
        Dim LinhaAtual As Integer = maxrow + 1
        Dim Quebra As Integer = 0
        Dim TopGrid As Integer = top
        Dim Propriedades As String = ""
        Dim FormatPrint As New StringFormat(StringFormatFlags.LineLimit)
        Dim dprint As New DataTable
        dprint.Columns.Add("Top", GetType(Integer))
        dprint.Columns.Add("Left", GetType(Decimal))
        dprint.Columns.Add("Col", GetType(Integer))
        dprint.Columns.Add("Width", GetType(Integer))
        ' Only layout nodes with top greater than zero print. Each needs top, left, datafield and
        ' notifybw attributes, and datafield must match a GridPrint column name.
        For j = 0 To xmlPrint.Count - 1
            If Val(xmlPrint(j).Attributes("top").InnerText) > 0 Then
                Propriedades = xmlPrint(j).Attributes("datafield").InnerText
                ' A notifybw of 0 or a non-numeric value falls back to the grid column's own
                ' width.
                Dim curwidth As Integer = CInt(Val(xmlPrint(j).Attributes("notifybw").InnerText))
                If curwidth = 0 Then curwidth = GridPrint.Columns(Propriedades).Width
                ' The left attribute is an offset added to the left margin, so the layout is
                ' relative to the printable area.
                dprint.Rows.Add(Val(xmlPrint(j).Attributes("top").Value), Relatorio.MarginBounds.Left + xmlPrint(j).Attributes("left").Value, GridPrint.Columns(Propriedades).Index, curwidth)
            End If
        Next
        ' Sorting by Top then Left draws fields in reading order. Only whole-number tops are used
        ' for the heading lines.
        dprint.DefaultView.Sort = "Top,Left"
        dprint = dprint.DefaultView.ToTable()
        Dim i As Integer = 0
        Dim Salto As Integer = 0
        ' This row's height sizes every cell rectangle. A RowTotal of 0 or 1 uses row 0.
        Dim RowTotalCab As Integer = IIf(RowTotal > 1, RowTotal + 1, 0) 'registro inicial do grid totais
        Dim curGrid As DataGridView = GridPrint
        Dim curSize As SizeF = Nothing
        Dim coltop As Integer = 0
        Dim colwidth As Integer = 0
        curSize = Relatorio.Graphics.MeasureString("H", curGrid.Font)
        ' When GridTotal is set, the header carries a totals line taken from GridTotal row 0.
        If GridTotal Is Nothing Then
            LinhaAtual = PrintCabecalho(2, dprint, Relatorio, fontev, curGrid.Font) 'imprime cabeçalho do grid
        Else
            LinhaAtual = GridCabecalho(2, dprint, Relatorio, fontev, curGrid.Font)
        End If
        For i = CurRow To GridPrint.Rows.Count - 1
            ' ExitLoop must name a GridPrint column. The first row whose formatted value there is
            ' empty ends the body. Setting i to Rows.Count makes the test after the loop treat the
            ' report as finished.
            If curGrid.Rows(i).Cells(ExitLoop).FormattedValue = "" Then
                i = GridPrint.Rows.Count
                Exit For
            End If
            left = Relatorio.MarginBounds.Left
            ' Salto adds a quarter line per printed row. With 16-unit lines, after four rows the
            ' next row sits one whole extra line lower.
            TopGrid = top + LinhaAtual * curGrid.Font.GetHeight(Relatorio.Graphics) + Salto
            For Each row As DataRow In dprint.Rows
                coltop = Int(row("top") - dprint.Rows(0)("top"))
                colwidth = row("Width")
                Dim rec As New RectangleF(CSng(Int(row("left"))), CSng(TopGrid + coltop * curGrid.Font.GetHeight(Relatorio.Graphics)), colwidth, curGrid.Rows(RowTotalCab).Height)
                ' Only MiddleRight and MiddleCenter are mapped. Any other alignment, including
                ' TopRight or BottomRight, prints left-aligned.
                Dim PrintAlign = curGrid.Columns(row("Col")).DefaultCellStyle.Alignment
                If PrintAlign = DataGridViewContentAlignment.MiddleRight Then
                    FormatPrint = New StringFormat
                    FormatPrint.Alignment = StringAlignment.Far
                ElseIf PrintAlign = DataGridViewContentAlignment.MiddleCenter Then
                    FormatPrint = New StringFormat
                    FormatPrint.Alignment = StringAlignment.Center
                Else
                    FormatPrint = New StringFormat
                    FormatPrint.Alignment = StringAlignment.Near
                End If
                Relatorio.Graphics.DrawString(curGrid.Rows(i).Cells(row("Col")).FormattedValue.ToString, curGrid.Font, Brushes.Black, rec, FormatPrint)
                left += curGrid.Columns(row("Col")).Width + CInt(curSize.Width)
            Next
            LinhaAtual += (coltop + 1) 'avanca linha
            Quebra += (coltop + 1)
            Salto += curGrid.Font.GetHeight(Relatorio.Graphics) / 4 'reduz um pouco o espacamento
            ' The page break counts body rows plus the quarter lines added through Salto. With a
            ' 16-unit line and maxrow 41, row 34 gives 34 + Int(136 / 16) = 42 > 41, so about 34
            ' rows fit on a page.
            If Quebra + Int(Salto / curGrid.Font.GetHeight(Relatorio.Graphics)) > maxrow Then 'Verifica se quebra pagina e imprime
                i += 1
                CurRow = i 'linha atual a ser impressad proxima página
                Exit For
            End If
        Next
        left = Relatorio.MarginBounds.Left
        LinhaAtual += 1
        TopGrid = top + LinhaAtual * curGrid.Font.GetHeight(Relatorio.Graphics)
        curGrid = Nothing
        ' The footer rule, date and page number go 5 units below the bottom margin, outside the
        ' area used by the body.
        bottom += 5
        If i > GridPrint.Rows.Count - 1 Then
            Dim bodyTotal As Integer = 3 * GridPrint.Font.GetHeight(Relatorio.Graphics)
            CurRow = i
            If TopGrid + bodyTotal < Relatorio.MarginBounds.Height Then
                TopGrid = bottom - bodyTotal 'title card final posição fixa no rodapé
            Else
                TopGrid = bottom 'título posicionado logo após o último registro.
            End If
            Relatorio.Graphics.DrawLine(Pens.Black, left, bottom, right, bottom)
            Relatorio.Graphics.DrawString(DateTime.Now, fonteh, Brushes.Black, left, bottom, New StringFormat())
            ' The page number starts 50 units left of the right margin.
            Relatorio.Graphics.DrawString("Pag. " & PaginaAtual.ToString(), fonteh, Brushes.Black, right - 50, bottom, New StringFormat())
            Relatorio.HasMorePages = False
            PaginaAtual = 1
            Quebra = 1
            ' Resetting the page number and start row on the last page lets the preview's Print
            ' button run GradePrint again from the first body row. Both documents share this
            ' state.
            CurRow = IIf(RowTotal > 0, RowTotal + 1, 0)
        Else
            Relatorio.Graphics.DrawLine(Pens.Black, Relatorio.MarginBounds.Left, bottom, right, bottom)
            Relatorio.Graphics.DrawString(DateTime.Now, fonteh, Brushes.Black, Relatorio.MarginBounds.Left, bottom, New StringFormat())
            Relatorio.Graphics.DrawString("Pag. " & PaginaAtual.ToString(), fonteh, Brushes.Black, right - 50, bottom, New StringFormat())
            PaginaAtual += 1
            Relatorio.HasMorePages = True
        End If
        bottom -= 5
        FormatPrint.Dispose()
        fontev.Dispose()
        fonteh.Dispose()
        fonted.Dispose()
    End Sub
    ''' <summary>
    ''' Imprime cabeçalho do grid de acordo com definições do DataGridView em uso na impressão de dados
    ''' </summary>
    ''' <param name="LinhaAtual">Linha corrente do grid em impressão</param>
    ''' <param name="dt">Definição do conjunto de colunas definidas e com propriedades a serem utilizados na impressão</param>
    ''' <param name="Relatorio">Variável da página de impressão atual</param>
    ''' <param name="fontetitulo">Font utilizado para títulos nomes de coluna</param>
    ''' <param name="fontenormal">Font para demais elementos do cabeçário e detalhe da grid de impressão</param>
    Private Function PrintCabecalho(ByVal LinhaAtual As Integer, dt As DataTable, ByVal Relatorio As System.Drawing.Printing.PrintPageEventArgs, fontetitulo As Font, fontenormal As Font, Optional ByVal strHeader As String = "") As Integer
        Dim left As Single = Relatorio.MarginBounds.Left
        Dim top As Single = Relatorio.MarginBounds.Top
        Dim right As Single = Relatorio.MarginBounds.Right
        Dim bottom As Single = Relatorio.MarginBounds.Bottom
        Dim iTop As Integer = CInt(top)
        Dim FormatPrint As New StringFormat(StringFormatFlags.LineLimit)
        Dim rec As RectangleF
        Dim curSize As SizeF = Nothing
        curSize = Relatorio.Graphics.MeasureString("H", fontenormal)
        left = Relatorio.MarginBounds.Left
        Relatorio.Graphics.DrawString(Me.HeaderText & strHeader, fontetitulo, Brushes.Red, left, top, New StringFormat())
        ' The title rule is drawn 5 units above the subtitle line.
        iTop = top + LinhaAtual * fontenormal.GetHeight(Relatorio.Graphics) - 5
        Relatorio.Graphics.DrawLine(Pens.Black, Relatorio.MarginBounds.Left, iTop, right, iTop)
        iTop += 5
        Relatorio.Graphics.DrawString(Me.HPrint, fontenormal, Brushes.Black, left, iTop, New StringFormat())
        LinhaAtual += 1
        iTop = top + LinhaAtual * fontenormal.GetHeight(Relatorio.Graphics) + 5
        Relatorio.Graphics.DrawLine(Pens.Black, Relatorio.MarginBounds.Left, iTop, right, iTop)
        LinhaAtual += 1
        iTop = top + LinhaAtual * fontenormal.GetHeight(Relatorio.Graphics)
        Dim RowTotalCab As Integer = IIf(RowTotal > 1, RowTotal + 1, 0) 'registro inicial do grid totais
        Dim Width As Integer = 0
        Dim curGrid As DataGridView = GridPrint
        ' One heading line is drawn for i = 0, then RowTotal lines of values from GridPrint rows 0 to RowTotal - 1.
        ' Each takes two line steps, with a rule between.
        For i = 0 To RowTotal
            left = Relatorio.MarginBounds.Left
            If i = 1 Then 'exibe o sotal com ponto sem linha
                ' The first value line sits 7.5 units lower to separate it from the headings.
                iTop = iTop + 7.5
            End If
            For Each row As DataRow In dt.Rows
                ' Fields with a fractional top are left out of the heading lines.
                If row("top") - Int(row("top")) = 0 Then
                    Width = row("Width")
                    rec = New RectangleF(Int(row("Left")), iTop, Width, curGrid.Rows(RowTotalCab).Height)
                    Dim PrintAlign = curGrid.Columns(row("Col")).DefaultCellStyle.Alignment
                    If PrintAlign = DataGridViewContentAlignment.MiddleRight Then
                        FormatPrint = New StringFormat
                        FormatPrint.Alignment = StringAlignment.Far
                    ElseIf PrintAlign = DataGridViewContentAlignment.MiddleCenter Then
                        FormatPrint = New StringFormat
                        FormatPrint.Alignment = StringAlignment.Center
                    Else
                        FormatPrint = New StringFormat
                        FormatPrint.Alignment = StringAlignment.Near
                    End If
                    'print titulos
                    If i = 0 Then
                        Relatorio.Graphics.DrawString(curGrid.Columns(row("Col")).HeaderText, curGrid.Font, Brushes.Black, rec, FormatPrint)
                    Else
                        Relatorio.Graphics.DrawString(curGrid.Rows(i - 1).Cells(row("Col")).FormattedValue.ToString, curGrid.Font, Brushes.Black, rec, FormatPrint)
                    End If

                    left += Width + CInt(curSize.Width)
                End If
            Next
            LinhaAtual += 1
            iTop = top + LinhaAtual * fontenormal.GetHeight(Relatorio.Graphics) + 5
            Relatorio.Graphics.DrawLine(Pens.Black, Relatorio.MarginBounds.Left, iTop, right, iTop)
            LinhaAtual += 1
        Next
        curGrid = Nothing
        Return LinhaAtual
    End Function
    ''' <summary>
    ''' Imprime cabeçalho do grid de acordo com definições do DataGridView em uso na impressão de dados
    ''' </summary>
    ''' <param name="LinhaAtual">Linha corrente do grid em impressão</param>
    ''' <param name="dt">Definição do conjunto de colunas definidas e com propriedades a serem utilizados na impressão</param>
    ''' <param name="Relatorio">Variável da página de impressão atual</param>
    ''' <param name="fontetitulo">Font utilizado para títulos nomes de coluna</param>
    ''' <param name="fontenormal">Font para demais elementos do cabeçário e detalhe da grid de impressão</param>
    Private Function GridCabecalho(ByVal LinhaAtual As Integer, dt As DataTable, ByVal Relatorio As System.Drawing.Printing.PrintPageEventArgs, fontetitulo As Font, fontenormal As Font, Optional ByVal strHeader As String = "") As Integer
        Dim left As Single = Relatorio.MarginBounds.Left
        Dim top As Single = Relatorio.MarginBounds.Top
        Dim right As Single = Relatorio.MarginBounds.Right
        Dim bottom As Single = Relatorio.MarginBounds.Bottom
        Dim iTop As Integer = CInt(top)
        Dim FormatPrint As New StringFormat(StringFormatFlags.LineLimit)
        Dim rec As RectangleF
        Dim curSize As SizeF = Nothing
        curSize = Relatorio.Graphics.MeasureString("H", fontenormal)
        left = Relatorio.MarginBounds.Left
        Relatorio.Graphics.DrawString(Me.HeaderText & strHeader, fontetitulo, Brushes.Red, left, top, New StringFormat())
        iTop = top + LinhaAtual * fontenormal.GetHeight(Relatorio.Graphics) - 5
        Relatorio.Graphics.DrawLine(Pens.Black, Relatorio.MarginBounds.Left, iTop, right, iTop)
        iTop += 5
        Relatorio.Graphics.DrawString(Me.HPrint, fontenormal, Brushes.Black, left, iTop, New StringFormat())
        LinhaAtual += 1
        iTop = top + LinhaAtual * fontenormal.GetHeight(Relatorio.Graphics) + 5
        Relatorio.Graphics.DrawLine(Pens.Black, Relatorio.MarginBounds.Left, iTop, right, iTop)
        LinhaAtual += 1
        iTop = top + LinhaAtual * fontenormal.GetHeight(Relatorio.Graphics)
        Dim RowTotalCab As Integer = GridTotal.Rows.Count
        ' This local RowTotal hides the field and is 0, so cell heights come from GridPrint row 0.
        Dim RowTotal As Integer = 0
        Dim Width As Integer = 0
        Dim curGrid As DataGridView = GridPrint
        left = Relatorio.MarginBounds.Left
        For Each row As DataRow In dt.Rows
            If row("top") - Int(row("top")) = 0 Then
                Width = row("Width")
                rec = New RectangleF(Int(row("Left")), iTop, Width, curGrid.Rows(RowTotal).Height)
                Dim PrintAlign = curGrid.Columns(row("Col")).DefaultCellStyle.Alignment
                If PrintAlign = DataGridViewContentAlignment.MiddleRight Then
                    FormatPrint = New StringFormat
                    FormatPrint.Alignment = StringAlignment.Far
                ElseIf PrintAlign = DataGridViewContentAlignment.MiddleCenter Then
                    FormatPrint = New StringFormat
                    FormatPrint.Alignment = StringAlignment.Center
                Else
                    FormatPrint = New StringFormat
                    FormatPrint.Alignment = StringAlignment.Near
                End If
                'print titulos
                Relatorio.Graphics.DrawString(curGrid.Columns(row("Col")).HeaderText, curGrid.Font, Brushes.Black, rec, FormatPrint)
                left += Width + CInt(curSize.Width)
            End If
        Next
        LinhaAtual += 1
        iTop = top + LinhaAtual * fontenormal.GetHeight(Relatorio.Graphics) + 5
        Relatorio.Graphics.DrawLine(Pens.Black, Relatorio.MarginBounds.Left, iTop, right, iTop)
        LinhaAtual += 1
        curGrid = Nothing
        ' iTop is not recomputed from LinhaAtual here, so the totals line sits 7.5 units below the
        ' rule under the headings.
        iTop += 7.5
        'cabeçalho do grid principal com os campos alinhamentos e justificativas
        Dim curGrid2 As DataGridView = GridPrint
        left = Relatorio.MarginBounds.Left
        For Each row As DataRow In dt.Rows
            If row("top") - Int(row("top")) = 0 Then
                Width = row("Width")
                rec = New RectangleF(Int(row("Left")), iTop, Width, curGrid2.Rows(RowTotal).Height)
                Dim PrintAlign = curGrid2.Columns(row("Col")).DefaultCellStyle.Alignment
                If PrintAlign = DataGridViewContentAlignment.MiddleRight Then
                    FormatPrint = New StringFormat
                    FormatPrint.Alignment = StringAlignment.Far
                ElseIf PrintAlign = DataGridViewContentAlignment.MiddleCenter Then
                    FormatPrint = New StringFormat
                    FormatPrint.Alignment = StringAlignment.Center
                Else
                    FormatPrint = New StringFormat
                    FormatPrint.Alignment = StringAlignment.Near
                End If
                'print titulos
                Dim curColumn As String = Me.GridPrint.Columns(row("Col")).Name
                ' GridTotal cells are looked up by the GridPrint column name, so GridTotal needs a
                ' column with the name of each printed column.
                Relatorio.Graphics.DrawString(Me.GridTotal.Rows(0).Cells(curColumn).FormattedValue.ToString, curGrid2.Font, Brushes.Black, rec, FormatPrint)
                left += Width + CInt(curSize.Width)
            End If
        Next
        LinhaAtual += 1
        iTop = top + LinhaAtual * fontenormal.GetHeight(Relatorio.Graphics) + 5
        Relatorio.Graphics.DrawLine(Pens.Black, Relatorio.MarginBounds.Left, iTop, right, iTop)
        LinhaAtual += 1
        curGrid2 = Nothing
        Return LinhaAtual
    End Function
End Class
End Namespace
