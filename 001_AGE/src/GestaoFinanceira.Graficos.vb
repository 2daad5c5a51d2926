' Backs the financial grid form's toolbar actions: expanding account levels, launching reports,
' exporting to Excel, drilling a period cell into detail rows, and building charts from XML
' definitions. Most handlers read the current row and cell of FGrade, with the period type taken
' from the last character of nPesquisa, where M, D and W give the period layout. The report
' handlers fill Mula.argReport just before FReport.MontarReport and empty it afterwards. IChart
' fills dsChart and records chartActive, and the binding helpers later look up dsChart tables by
' name.
Imports ACBrLib.NFe
Imports ACBrLib.MDFe
Imports System.Reflection
Imports System.Xml.Linq
Imports System.IO.Compression
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Windows.Forms.DataVisualization


Partial Public Class GestaoFinanceira
    Inherits System.Windows.Forms.Form

    Private Function NivelExpand(sender As Galdenix.Button) As Boolean
        With FGrade
            If .CurrentRow.Cells("ContaContabil").FormattedValue.ToString.Length <> EPC.FConta.Length Then
                Dim Desdobramento = EPC.FConta.Split(".")
                Dim Linha As String = .CurrentRow.Cells("ContaContabil").FormattedValue
                Dim Coluna = .CurrentCell.ColumnIndex
                Dim dgr = (From r As DataGridViewRow In FGrade.Rows Select r).FirstOrDefault(Function(r) r.Cells("ContaContabil").FormattedValue.ToString = Linha)
                If Not dgr Is Nothing Then
                    Dim Tam = dgr.Cells("ContaContabil").FormattedValue.ToString.Length
                    Dim rowHide As List(Of DataGridViewRow) = (From r As DataGridViewRow In FGrade.Rows Select r).Where(Function(r) r.Cells("ContaContabil").FormattedValue.ToString.StartsWith(Linha + ".")).ToList
                    For Each xdgr As DataGridViewRow In rowHide
                        xdgr.Visible = True
                    Next
                End If
                RepaintNode(Desdobramento(0).Length)
                ResizeCol()
                FindConta(Linha, Coluna)
            End If
        End With
        Return True
    End Function

    Private Function IReport(sender As Control, elem As XElement) As Boolean
        Dim ret As Boolean
        ret = True
        ' A non-numeric report value is treated as a report name. A numeric value instead opens a
        ' browse configured through sender.Tag.
        If Not IsNumeric(Me.clsPesquisa.report) Then
            ' Tab-separated fields: report, the "GestaoFinanceira;" key with nPesquisa, the grid
            ' header text, and the form title.
            Mula.argReport = (Me.clsPesquisa.report & Chr(9) & "GestaoFinanceira;" & nPesquisa & Chr(9) & Me.Controls("HGrade").Text & Chr(9) & Me.Text)
            FReport.MontarReport(Me.Controls, Me.FGrade.CurrentRow, "", 1, "")
            Mula.argReport = ""
            FReport.Dispose()
            Cursor.Current = Cursors.Default
        Else
            ' xmlbrowse is set only for the ClickBrowse call and then cleared, so the Tag keeps
            ' its other attributes.
            elem.@xmlbrowse = elem.@defaultvalue
            sender.Tag = elem.ToString
            Call New AGEForms.FormControls().ClickBrowse(sender, New EventArgs)
            ' Tag is parsed again because ClickBrowse receives the control and may rewrite its
            ' Tag.
            elem = XElement.Parse(sender.Tag.ToString)
            elem.@xmlbrowse = ""
            sender.Tag = elem.ToString
        End If
        Return ret
    End Function

    Private Function IPMP(sender As Control) As Boolean
        Cursor.Current = Cursors.WaitCursor
        Dim ret As Boolean = True
        ' Same flow as IPMR, using a fixed report file and the CPMP key.
        Mula.argReport = "GF-CPMP.rdl" + Chr(9) + "GestaoFinanceira;" + "CPMP" + Chr(9) + "Composição Prazo Médio de Pagamento" + Chr(9) + Me.Text
        FReport.MontarReport(Me.Controls, Me.FGrade.CurrentRow, "", 1, "")
        Mula.argReport = ""
        FReport.Dispose()

        Cursor.Current = Cursors.Default
        Return ret
    End Function

    Private Function IPMR(sender As Control) As Boolean
        Cursor.Current = Cursors.WaitCursor
        Dim ret As Boolean = True
        Mula.argReport = "GF-CPMR.rdl" + Chr(9) + "GestaoFinanceira;" + "CPMR" + Chr(9) + "Composição Prazo Médio de Recebimento" + Chr(9) + Me.Text
        FReport.MontarReport(Me.Controls, Me.FGrade.CurrentRow, "", 1, "")
        Mula.argReport = ""
        FReport.Dispose()

        Cursor.Current = Cursors.Default
        Return ret
    End Function

    ''' <summary>
    ''' The caller must have filled Mula.argReport beforehand. This only runs the report, clears the
    ''' argument and restores the cursor.
    ''' </summary>
    Private Sub ShowReport()
        FReport.MontarReport(Me.Controls, Me.FGrade.CurrentRow, "", 1, "")
        Mula.argReport = ""
        FReport.Dispose()

        Cursor.Current = Cursors.Default
    End Sub

    Private Function ExportExcel(sender As Galdenix.Button) As Boolean
        ' Nothing happens unless an Excel layout has been loaded into xeExcel. The result is False
        ' on both paths.
        If Not xeExcel Is Nothing Then
            Me.Cursor = Cursors.WaitCursor
            AGEControls.GridHeaderDetailExcell(dgHeader, FGrade, dtPesquisa, xeExcel, HGrade.Text)
            Me.Cursor = Cursors.Default
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns start and end dates as dd/MM/yyyy strings for the current period column. In the D
    ''' case only the start is filled.
    ''' </summary>
    Private Function DefineInicioFim() As (String, String)
        Dim dtInicio As (String, String) = ("", "")
        'Define inicio Periodo
        Dim Inicio As Integer = FGrade.Columns(clsPesquisa.fixedcol).Index + 1
        Dim Fim As Integer = FGrade.Columns("Total").Index - 1

        Dim pc = CStr(nPesquisa.Last)
        Select Case pc
            Case "M"
                ' The first period column takes the dialog's "De" date, and any other column takes
                ' day 1 of the month named by its header.
                dtInicio.Item1 = IIf(CType(FGrade, DataGridView).CurrentCell.ColumnIndex = Inicio, Me.Controls("Dialog").Controls("De").Text, String.Format("1-{0}", CType(FGrade, DataGridView).CurrentCell.OwningColumn.HeaderText))
                ' The last period column takes the dialog's "Ate" date. Any other column takes the
                ' month's final day from DaysInMonth, so a 30-day month ends on day 30.
                dtInicio.Item2 = IIf(CType(FGrade, DataGridView).CurrentCell.ColumnIndex = Fim, Me.Controls("Dialog").Controls("Ate").Text, String.Format("{0}-{1}-{2}", Date.DaysInMonth(CDate(dtInicio.Item1).Year, CDate(dtInicio.Item1).Month), CDate(dtInicio.Item1).Month, CDate(dtInicio.Item1).Year))
                dtInicio.Item1 = CDate(dtInicio.Item1).ToString("dd/MM/yyyy")
                dtInicio.Item2 = CDate(dtInicio.Item2).ToString("dd/MM/yyyy")

            Case "D"
                dtInicio.Item1 = String.Format("{0}", CType(FGrade, DataGridView).CurrentCell.OwningColumn.HeaderText)
                Dim dataValue As Date
                ' Headers are yyyyMMdd. If parsing fails, dataValue keeps Date.MinValue and that
                ' value is what gets formatted.
                Date.TryParseExact(dtInicio.Item1, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, dataValue)
                dtInicio.Item1 = dataValue.ToString("dd/MM/yyyy", CultureInfo.CurrentCulture)

            Case "W"
                Dim c As Integer = CType(FGrade, DataGridView).CurrentCell.ColumnIndex
                ' The header column's tooltip holds "<start> <separator> <end>", so tokens 0 and 2
                ' are the bounds.
                Dim HPeriodo = CType(dgHeader, DataGridView).Columns(c).ToolTipText.Split(" ")
                dtInicio.Item1 = HPeriodo(0)
                dtInicio.Item2 = HPeriodo(2)

        End Select
        Return dtInicio
    End Function
    Private Function DetCel(sender As Galdenix.Button) As Boolean
        Dim ret As Boolean = True
        'Define inicio Periodo
        Dim Inicio As Integer = FGrade.Columns(clsPesquisa.fixedcol).Index + 1
        ' A cell left of the first period column returns False. All other early exits below return
        ' True.
        If FGrade.CurrentCell IsNot Nothing AndAlso Inicio > CType(FGrade, DataGridView).CurrentCell.ColumnIndex Then Return False
        Dim Fim As Integer = FGrade.Columns("Total").Index - 1

        Dim pc = CStr(nPesquisa.Last)

        Dim sPeriodo As String = ""
        If FGrade.CurrentCell Is Nothing Then
            Return ret
        ElseIf String.IsNullOrEmpty(FGrade.CurrentCell.FormattedValue) Then
            MessageBox.Show("Não há nenhum lançamento no período selecionado.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return ret
        ElseIf FGrade.CurrentRow.Cells("ContaContabil").FormattedValue.ToString.Length <> EPC.FConta.Length Then
            MessageBox.Show("Não é possivel detalhar contas totalizadoras.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return ret
        ElseIf FGrade.CurrentCell.OwningColumn.HeaderText.StartsWith("Total") Then
            Return ret
        End If

        Dim dtInicio As (String, String) = ("", "")
        dtInicio = DefineInicioFim()
        Select Case pc
            Case "M", "W"
                ' The dates are written into the SQL text as yyyyMMdd literals. The account and
                ' user values travel as parameters.
                sPeriodo = String.Format("BMV.Compensacao Between '{0:yyyyMMdd}' and '{1:yyyyMMdd}'", CDate(dtInicio.Item1), CDate(dtInicio.Item2))
            Case "D"
                sPeriodo = String.Format("BMV.Compensacao='{0:yyyyMMdd}'", CDate(dtInicio.Item1))
        End Select

        ' Removes every occurrence of the period letter, so "XYZM" becomes "XYZ_DET".
        Dim queryname As String = String.Format("{0}_DET", nPesquisa.Replace(pc, ""))
        Dim qL = DBSQL.Funcs.GetQuery(Me.Name, "GestaoFinanceira", queryname)
        ' An empty query text means no detail query is defined, and the method quietly returns
        ' True.
        If qL(0) = "" Then Return ret
        'Query p/ Detalhar
        Dim dtPesquisaCel As New DataTable
        Dim prmDet As New List(Of SqlClient.SqlParameter) From {New SqlClient.SqlParameter("@ContaContabilNr", FGrade.CurrentRow.Cells("ContaContabilNr").Value),
                                                          New SqlClient.SqlParameter("@UsuarioNr", CDec(Me.Controls("UsuarioNr").Text))
                                                         }
        ' The query must contain a [Periodo] placeholder for the date filter.
        qL(0) = qL(0).Replace("[Periodo]", sPeriodo)

        Using adapt = New SqlClient.SqlDataAdapter(qL(0), ETL.Global.SQLConnect)
            adapt.SelectCommand.Parameters.AddRange(prmDet.ToArray())
            adapt.Fill(dtPesquisaCel)
        End Using

        Dim x = New XElement(XElement.Parse(CType(Me.Controls("DetGridStyle"), Label).Tag))
        With New ETL.ETLBrowse
            .ShowInTaskbar = False
            .ShowBrowse(sender, x, dtPesquisaCel)
            .Dispose()
        End With
        Dim elem = New XElement(XElement.Parse(sender.Tag.ToString))
        ' The result comes from the Browse element's choice attribute on sender.Tag after the
        ' detail dialog closes.
        Return elem.Element("Browse").Attribute("choice").Value = "true"
    End Function

    Private Function ShowDTBrowse(sender As Control) As Boolean
        Dim dtBrowse As New DataTable
        ' The Browse element from sender.Tag tells GetTable which data to load. An empty result
        ' skips the dialog and returns False.
        Dim elem = New XElement(XElement.Parse(sender.Tag.ToString).Element("Browse"))
        GetTable(elem, dtBrowse)
        Dim ret As Boolean = dtBrowse.Rows.Count > 0
        If ret Then
            Dim xe = New XElement(XElement.Parse(CType(Me.Controls("GridStyle"), Label).Tag))
            Using brw As New ETL.ETLBrowse With {.ShowInTaskbar = False}
                brw.ShowBrowse(sender, xe, dtBrowse)
            End Using
            xe = New XElement(XElement.Parse(Me.Tag.ToString))
            ' Unlike DetCel, the choice is read from the form's own Tag.
            ret = xe.Attribute("choice").Value = "true"
        End If
        dtBrowse.Clear()
        dtBrowse.Dispose()
        Return ret
    End Function

    Private Function EscChart(sender As Control, dgr As DataGridViewRow) As Boolean
        Me.Cursor = Cursors.WaitCursor
        ' Each row carries its own chart definition name in the XMLChart cell. It is routed
        ' through the cmdChart button so that button's Tag controls panel visibility.
        IChart(Me.Controls("Result").Controls("Botoeira").Controls("cmdChart"), dgr.Cells("XMLChart").FormattedValue)
        Me.Cursor = Cursors.Default
        Return True
    End Function

    Private Function IChart(sender As Galdenix.Button, XMLChart As String) As Boolean
        ' The button Tag names the panel to show in "active". Each attribute name under "Deactive"
        ' is a control to hide.
        Dim elem = New XElement(XElement.Parse(CType(sender, Control).Tag))
        Dim pChart As Panel = CType(Me.Controls(elem.@active), Panel)
        pChart.Visible = True
        pChart.Controls("Header").Controls("HChart").Text = Me.HGrade.Text
        For Each xe As XAttribute In elem.Elements("Deactive").Attributes
            Me.Controls(xe.Name.ToString).Visible = False
        Next
        ' The visibility switch always runs. Rebuilding is skipped when the same definition is
        ' already loaded.
        If chartActive = XMLChart Then Return True

        Dim Charts As XElement = OForm.Controls.OpenXElement(XMLChart, ETL.Global.PathXML)
        If Charts Is Nothing Then Return False

        dsChart = New DataSet
        ' Four slots, indexes 0 to 3, hold the charts that have a Get element. A fifth such chart
        ' would index past the array.
        Dim dtChart(3) As DataTable
        Dim c As Integer = 0
        Dim agc As AGEControls = New AGEControls
        Dim xct As System.Type = agc.GetType
        For Each xc As XElement In Charts.Elements
            Dim nChart As Charting.Chart = New Charting.Chart
            ' Each XML child names an existing chart inside the panel's "Charts" container. That
            ' chart is cleared and reconfigured rather than replaced.
            nChart = pChart.Controls("Charts").Controls(xc.Attribute("Name").Value)
            nChart.Legends.Clear()
            nChart.Titles.Clear()
            nChart.Series.Clear()
            nChart.ChartAreas.Clear()
            OForm.Funcs.XEControlsProp(nChart, xc, True)
            If Not xc.Element("Get") Is Nothing Then
                dtChart(c) = New DataTable
                GetTableChart(xc.Element("Get"), dtChart(c))
                ' Each table is named after its chart so that SerieXY bindings can find it in
                ' dsChart by name.
                dtChart(c).TableName = nChart.Name
                dsChart.Tables.Add(dtChart(c))
                c += 1
            End If
            ' Sections are handled in this fixed order, so titles, legends and areas are set
            ' before series. Each one calls the AGEControls method named "Chart" plus the section
            ' name, for example ChartSeries.
            For Each XESetChart As String In {"Title", "Legend", "ChartAreas", "Series"}
                If Not xc.Element(XESetChart) Is Nothing Then
                    Dim XElChart As XElement = xc.Element(XESetChart)
                    Dim InvokeMeth As MethodInfo = xct.GetMethod(String.Format("Chart{0}", XESetChart))
                    InvokeMeth.Invoke(agc, {XElChart, nChart})
                End If
            Next
            nChart.Visible = True
        Next
        ' chartActive is recorded only after all charts are built, so a definition that fails to
        ' open will be retried.
        chartActive = XMLChart
        Return True
    End Function

    Private Function BindChartData(xe As XElement, ChartSerie As Charting.Series) As Boolean
        Try
            ' "X,Y" binds to dtPesquisa, and "X,Y,Table" binds to that dsChart table. A single
            ' name throws on XY(1), which is caught, reported and returns False.
            Dim XY() As String = xe.Attribute("SerieXY").Value.Split(",")
            If XY.Count = 2 Then
                ChartSerie.Points.DataBind(dtPesquisa.DefaultView, XY(0), XY(1), Nothing)
            Else
                ChartSerie.Points.DataBind(dsChart.Tables(XY(2)).DefaultView, XY(0), XY(1), Nothing)
            End If
            Return True
        Catch ex As Exception
            MessageBox.Show(ex.Message, ChartSerie.Name, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates one series per distinct value of the SerieTag column, using the key as both name and
    ''' legend text.
    ''' </summary>
    Private Function BindSeriesRowsData(xeSerie As XElement, ChartSerie As Charting.Chart) As Boolean
        Try
            Dim bindings = xeSerie.Element("Bindings")
            Dim XY() As String = bindings.Attribute("SerieXY").Value.Split(",")
            ' XY(2) must name a table already added to dsChart by IChart.
            Dim dtGroup = dsChart.Tables(XY(2)).AsEnumerable.GroupBy(Function(r) CStr(r(bindings.Attribute("SerieTag").Value)))

            Dim rgbColors = AGEControls.XEArrayColor(xeSerie.Element("Paleta"))
            Dim c As Integer = 0
            For Each nGroup In dtGroup
                Dim SerieGrp = New System.Windows.Forms.DataVisualization.Charting.Series(nGroup.Key)
                AGEControls.XESetSerie(xeSerie, SerieGrp)
                SerieGrp.LegendText = nGroup.Key
                ' Colors repeat through the palette, so five groups with three colors get colors
                ' 0, 1, 2, 0, 1.
                SerieGrp.Color = rgbColors(c Mod rgbColors.Length)
                For Each dr In nGroup
                    ' Rows with a null X value are left out of the series.
                    If Not dr.IsNull(XY(0)) Then SerieGrp.Points.AddXY(dr(XY(0)), dr(XY(1)))
                Next
                ChartSerie.Series.Add(SerieGrp)
                c += 1
            Next

            Return True
        Catch ex As Exception
            MessageBox.Show(ex.Message, ChartSerie.Name, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    Private Function ResultChartGroupList(xe As XElement) As List(Of (Object, List(Of (Object, Decimal))))
        Try
            Dim XY() As String = xe.Attribute("SerieXY").Value.Split(",")
            Dim cols As New List(Of (CS As String, CA As String)) From {(XY(0), XY(1))}
            Dim filter As New List(Of (CF As String, cEQ As Object))
            ' The default order is "Agrupa.ASC", and the filter list is always empty.
            Dim order As String = If(xe.Attribute("Order") Is Nothing, "Agrupa.ASC", xe.@Order)
            Dim lT As List(Of (Object, List(Of (Object, Decimal))))

            ' A missing Agrupa attribute or "Soma" sums the Y column per distinct X value. Any
            ' other value counts rows instead.
            If xe.Attribute("Agrupa") Is Nothing Then
                lT = AGE.AGETables.PopTables.SomaGrupoColunasDistintas(dtPesquisa, cols, filter, order)
            ElseIf xe.Attribute("Agrupa").Value = "Soma" Then
                lT = AGE.AGETables.PopTables.SomaGrupoColunasDistintas(dtPesquisa, cols, filter, order)
            Else 'Conta
                lT = AGE.AGETables.PopTables.ContaGrupoColunasDistintas(dtPesquisa, cols, filter, order)
            End If

            Return lT
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Any failure shows the message and returns Nothing, so callers must check for
            ' Nothing.
            Return Nothing
        End Try
    End Function

End Class
