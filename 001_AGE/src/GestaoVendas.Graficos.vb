' Drives the chart and browse features of a sales management form from XML held in control Tag
' properties and in chart definition files. IChart switches panels, then for each chart in a
' definition fills an optional data table into the shared dsChart and hands the Title, Legend,
' ChartAreas and Series elements to AGEControls methods found by reflection. The Bind helpers plot
' points either from the search table dtPesquisa or from dsChart tables looked up by name.
' chartActive records the loaded definition so repeated opens skip the rebuild, and ChartClose
' drops dsChart. Query helpers fill tables with SQL parameters taken from form controls, row
' values or NULL, and the remaining handlers adjust order values, preset seller and operator
' fields and hand an order to the PedidoVenda form.
Imports System.Data.SqlClient
Imports System.Windows.Forms.DataVisualization.Charting

Partial Public Class GestaoVendas : Inherits System.Windows.Forms.Form

#Region "Handles"

    ''' <summary>
    ''' Runs the query named by the Browse element of the sender's Tag XML and, only when it returns
    ''' rows, shows them in an ETLBrowse window styled by the XML in the GridStyle label's Tag.
    ''' Returns True only when rows were found and the Browse element's choice attribute reads
    ''' "true" afterwards; an empty result returns False without opening the window.
    ''' </summary>
    Private Function ShowDTBrowse(ByVal sender As System.Windows.Forms.Control) As Boolean

        Dim dtx As New DataTable
        Dim xeBrow As New XElement(XElement.Parse(sender.Tag.ToString).Element("Browse"))
        GetTable(xeBrow, dtx)
        Dim Result = dtx.Rows.Count > 0

        If Result = True Then

            Dim xeGrid As New XElement(XElement.Parse(CType(Me.Controls("GridStyle"), System.Windows.Forms.Label).Tag))
            Dim btb As New ETL.ETLBrowse With {.ShowInTaskbar = False}
            btb.ShowBrowse(sender, xeGrid, dtx)
            btb.Dispose()

            ' The Tag is parsed again instead of reusing xeBrow, so the choice attribute is read
            ' as the Tag stands after ShowBrowse returns.
            Dim xe As XElement = New XElement(XElement.Parse(sender.Tag.ToString))
            Result = xe.Element("Browse").Attribute("choice").Value = "true"

        End If

        dtx.Clear()
        dtx.Dispose()

        Return Result

    End Function

#Region "Charts"

    ''' <summary>
    ''' Opens the chart definition named in the row's XMLChart cell, using the cmdChart button's Tag
    ''' for panel switching. IChart's result is not passed on: this always returns True.
    ''' </summary>
    Private Function EscChart(ByVal sender As System.Windows.Forms.Control, ByVal dgr As System.Windows.Forms.DataGridViewRow) As Boolean

        Cursor = Cursors.WaitCursor

        IChart(Controls("Result").Controls("Botoeira").Controls("cmdChart"), dgr.Cells("XMLChart").FormattedValue)

        Cursor = Cursors.Default

        Return True

    End Function

    ''' <summary>
    ''' Shows the panel named by the button Tag's active attribute, hides the controls named by its
    ''' Deactive attributes, then builds every chart listed in the definition file. Panel switching
    ''' always happens; the rebuild is skipped when the same definition is already loaded. Returns
    ''' False only when the file cannot be opened.
    ''' </summary>
    Private Function IChart(ByVal sender As Galdenix.Button, ByVal XMLChart As String) As Boolean

        Dim xe As XElement = New XElement(XElement.Parse(sender.Tag))
        Dim pnd As System.Windows.Forms.Panel = Controls(xe.@active)

        pnd.Visible = True 'Panel Chart
        pnd.Controls("Header").Controls("HChart").Text = HGrade.Text

        'Inativa os outros e ativa este
        For Each xa As XAttribute In xe.Elements("Deactive").Attributes
            Controls(xa.Name.ToString).Visible = False
        Next

        ' chartActive is set only at the end of a full build, so opening the same definition twice
        ' in a row reuses the charts and dsChart already built, while a failed open leaves the
        ' previous value in place.
        If chartActive = XMLChart Then
            Return True
        End If

        Dim xeXMLChart As XElement = OForm.Controls.OpenXElement(XMLChart, ETL.Global.PathXML)
        If xeXMLChart Is Nothing Then
            Return False 'Erro Abertura
        End If

        ' dsChart is replaced on every rebuild, so no table from a previous definition is kept;
        ' the binding helpers below look tables up in it by name.
        dsChart = New DataSet
        ' This holds one table per chart definition, and i advances only for chart definitions
        ' that have a Get element.
        Dim dt(xeXMLChart.Elements.Count - 1) As DataTable
        Dim i As Integer = 0

        'Monta Charts
        Dim cc As New AGEControls
        Dim chartClass As System.Type = cc.GetType

        For Each xc As XElement In xeXMLChart.Elements
            'Controles Genéricos
            Dim chart As New System.Windows.Forms.DataVisualization.Charting.Chart
            ' Each definition element must name a chart that already exists inside the panel's
            ' Charts container; the instance created on the line above is replaced by it. Legends,
            ' titles, series and areas are cleared so nothing from a previous definition survives.
            chart = pnd.Controls("Charts").Controls(xc.Attribute("Name").Value)

            chart.Legends.Clear()
            chart.Titles.Clear()
            chart.Series.Clear()
            chart.ChartAreas.Clear()

            OForm.Funcs.XEControlsProp(chart, xc, True)

            'Elementos Específicos
            If xc.Element("Get") IsNot Nothing Then

                ' The table is named after the chart and added to dsChart before the element
                ' methods run, so when the Series element is handled the chart's own data is
                ' already reachable by the chart's name.
                dt(i) = New DataTable
                GetTableChart(xc.Element("Get"), dt(i))
                dt(i).TableName = chart.Name
                dsChart.Tables.Add(dt(i))
                i += 1
            End If

            'Elementos Específicos and Genericos
            For Each el As String In {"Title", "Legend", "ChartAreas", "Series"}
                If xc.Element(el) IsNot Nothing Then

                    Dim Xee As XElement = xc.Element(el)

                    ' The method is found by name on AGEControls and invoked with (element,
                    ' chart): the ChartAreas element calls ChartChartAreas and Series calls
                    ' ChartSeries. The fixed array order means titles, legends and areas are set
                    ' up before series are added.
                    Dim mtd As System.Reflection.MethodInfo = chartClass.GetMethod(String.Format("Chart{0}", el))
                    mtd.Invoke(cc, New Object() {Xee, chart})

                End If
            Next

            chart.Visible = True

        Next

        chartActive = XMLChart

        Return True

    End Function

#Region "ChartSerieRowsBind"

    ''' <summary>
    ''' Bind de Series únicos ex: [Testando].[Cliente] <br/> Que estão no DataSource
    ''' </summary>
    Private Function BindChartData(xe As XElement, ChartSerie As System.Windows.Forms.DataVisualization.Charting.Series) As Boolean

        Try
            'SerieXY="000000,Nome,DSG Modelos"
            Dim cbXY() As String = xe.Attribute("SerieXY").Value.Split(",")
            ' SerieXY gives the X column, the Y column and optionally a table: "Mes,Total" binds
            ' dtPesquisa, while "Mes,Total,Vendas" binds the dsChart table Vendas. Any count other
            ' than two takes the table branch and reads the third part.
            If cbXY.Count = 2 Then
                ChartSerie.Points.DataBind(dtPesquisa.DefaultView, cbXY(0), cbXY(1), Nothing)
            Else
                ChartSerie.Points.DataBind(dsChart.Tables(cbXY(2)).DefaultView, cbXY(0), cbXY(1), Nothing)
            End If
            Return True
        Catch ex As Exception
            ' Errors are shown with the series name as caption and reported as False rather than
            ' thrown.
            MessageBox.Show(ex.Message, ChartSerie.Name, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Creates one series per distinct X value in the dsChart table named third in the Bindings
    ''' element's SerieXY, and adds each to the chart passed in, which is a Chart despite the
    ''' parameter name.
    ''' </summary>
    Private Function BindSeriesRowsData(ByVal xeSerie As XElement, ByVal ChartSerie As System.Windows.Forms.DataVisualization.Charting.Chart) As Boolean

        Try

            'Bind Serie Rows
            Dim xeBindsSeries As XElement = xeSerie.Element("Bindings")
            Dim cBind() As String = xeBindsSeries.Attribute("SerieXY").Value.Split(",")

            'Classificar e Agrupar
            Dim KeyGroup = dsChart.Tables(cBind(2)).AsEnumerable.Where(Function(drw) Not drw.IsNull(cBind(0))).GroupBy(Function(drw) drw.Field(Of String)(cBind(0)))

            Dim Paleta = AGEControls.XEArrayColor(xeSerie.Element("Paleta"))
            Dim iColor As Integer = 0

            ' Rows are grouped by the X column read as String, so that column must hold text; each
            ' key becomes a series name and legend text, and every point in a series shares that X
            ' value. Colours cycle through the palette: with three colours the fourth series gets
            ' the first colour again.
            For Each itemKey In KeyGroup

                Dim serieC As New Series(itemKey.Key)

                AGEControls.XESetSerie(xeSerie, serieC)

                serieC.LegendText = itemKey.Key
                serieC.Color = Paleta(iColor Mod Paleta.Length)

                For Each dr As DataRow In itemKey
                    ' Rows with a null X value are left out before grouping and add no point.
                    If dr.IsNull(cBind(0)) = False Then serieC.Points.AddXY(dr(cBind(0)), dr(cBind(1)))
                Next

                ' Series names must be unique in the chart; a key already present as a series name
                ' ends in the error box.
                ChartSerie.Series.Add(serieC)

                iColor += 1

            Next

            Return True

        Catch ex As Exception
            MessageBox.Show(ex.Message, ChartSerie.Name, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

    End Function

#End Region

#Region "ChartSerieOutterGroupBind"

    ''' <summary>
    ''' Resultado de consulta do DataTable (OXProdutos) agrupando pelo campo ChaveLogica, ChaveVenda
    ''' Atributos de xe <br/> 
    ''' <b>SerieXY:</b> ChaveLogica,Total,Grupo1 <br/>
    ''' <b>Agrupa:</b> Atributo define qual campo do tipo numérico será agrupado (opcional) <br/>
    ''' <b>Order:</b> Atributo define a ordenação do resultado (opcional) Default Asc 
    ''' </summary>
    Private Function ResultChartGroupList(xe As XElement) As List(Of (ChaveLogica As Object, Values As List(Of (Opn As Object, Valor As Decimal))))

        Try

            'SerieXY="ChaveLogica,Total,Grupo1"
            Dim cbXY() As String = xe.Attribute("SerieXY").Value.Split(",")
            Dim ListListValue As List(Of (ChaveLogica As Object, Values As List(Of (Opn As Object, Valor As Decimal))))

            'Campo(s) Cabeçalho
            Dim KeysCols As New List(Of (Nome As String, [Alias] As String))
            ' Only one key pair is passed, the first SerieXY part as name and the second as alias;
            ' the detail list stays empty and any third part is not read here.
            KeysCols.Add((cbXY(0), cbXY(1)))

            'Campo(s) Detalhe
            Dim ListCols As New List(Of ([Alias] As String, Valor As Object))

            ' Without an Order attribute the result is sorted by "Agrupa.ASC".
            Dim Order = If(xe.Attribute("Order") Is Nothing, "Agrupa.ASC", xe.@Order)

            ' A missing Agrupa or the value "Soma" selects the summing query; any other value
            ' selects the counting one.
            If xe.Attribute("Agrupa") Is Nothing Then
                ListListValue = AGETables.PopTables.SomaGrupoColunasDistintas(dtPesquisa, KeysCols, ListCols, Order)
            Else
                If xe.Attribute("Agrupa").Value = "Soma" Then
                    ListListValue = AGETables.PopTables.SomaGrupoColunasDistintas(dtPesquisa, KeysCols, ListCols, Order)
                Else
                    ListListValue = AGETables.PopTables.ContaGrupoColunasDistintas(dtPesquisa, KeysCols, ListCols, Order)
                End If
            End If

            Return ListListValue

        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' On error the message is shown and Nothing is returned instead of a list.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Vínculo de Valores a partir de resultado de consulta do DataTable (OXProdutos) agrupando pelo campo ChaveLogica, ChaveVenda
    ''' </summary>
    Private Function BindChartGroupList(ByVal xe As XElement, ByVal ChartSerie As System.Windows.Forms.DataVisualization.Charting.Series) As Boolean

        Try

            ' Points are taken flat across all key groups in list order, with Opn as X and Valor
            ' as Y; the group key itself does not become a point.
            Dim ListListValue = ResultChartGroupList(xe)

            If xe.Attribute("TopRows") IsNot Nothing Then

                ' i is the number of points added plus one, so the loop stops after exactly
                ' TopRows points: with TopRows = 3 the third point makes i = 4 and returns. Zero
                ' or a negative value still adds the first point before stopping.
                Dim TopRows As Integer = xe.@TopRows, i As Integer = 1

                For Each kv In ListListValue
                    For Each opv In kv.Item2
                        ChartSerie.Points.AddXY(opv.Opn, opv.Valor)
                        i += 1
                        If i > TopRows Then
                            Return True
                        End If

                    Next
                Next

            Else


                'Percorrer rows do resultado

                For Each kv In ListListValue
                    For Each opv In kv.Item2
                        ChartSerie.Points.AddXY(opv.Opn, opv.Valor)
                    Next
                Next

            End If

            Return True

        Catch ex As Exception
            MessageBox.Show(ex.Message, ChartSerie.Name, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Adds one series per value entry of the grouped result, each named by its Opn, holding the
    ''' single point (Opn, Valor) and styled from the serie element.
    ''' </summary>
    Private Function BindSeriesRowsGroupList(ByVal xeSerie As XElement, ByVal ChartSerie As System.Windows.Forms.DataVisualization.Charting.Chart) As Boolean

        Try

            Dim xeBindsSeries As XElement = xeSerie.Element("Bindings")
            Dim ListListValue As List(Of (ChaveLogica As Object, Values As List(Of (Opn As Object, Valor As Decimal))))
            ListListValue = ResultChartGroupList(xeBindsSeries)
            Dim i As Integer = 0

            For Each kv In ListListValue
                'Para cada linha agregada(serie) adiciona os pontos
                For Each opv In kv.Item2
                    ChartSerie.Series.Add(opv.Opn)
                    ' Series(i) addresses the series just added only while the chart had no series
                    ' before this call; IChart clears the chart's series before its elements are
                    ' applied.
                    AGEControls.XESetSerie(xeSerie, ChartSerie.Series(i))
                    ChartSerie.Series(i).Points.AddXY(opv.Opn, opv.Valor)
                    i += 1
                Next
            Next

            Return True

        Catch ex As Exception
            MessageBox.Show(ex.Message, ChartSerie.Name, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

    End Function

#End Region

#Region "ChartSerieDataBaseBind"

    ''' <summary>
    ''' Recolha de Dados Extra conforme Get do XChart.xml
    ''' </summary>
    Private Sub GetTableChart(ByVal e As XElement, ByVal dt As DataTable)

        ' Rows are cleared first, so an empty query text from GetQuery leaves an empty table whose
        ' columns are kept.
        dt.Rows.Clear()

        Dim Qry() As String = DBSQL.Funcs.GetQuery(Me.Name, e.@query, e.@number)
        If Qry(0) = "" Then Exit Sub

        ' The :Wherex: placeholder in the SQL text is replaced by the current WhereModelo text
        ' before the adapter is built.
        Qry(0) = Qry(0).Replace(":Wherex:", WhereModelo)

        '-- Set DataAdapter
        Using da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(Qry(0), ETL.Global.SQLConnect)
            da.SelectCommand.Parameters.AddRange(ListParsPesquisa.ToArray)
            Try
                da.Fill(dt)
            Finally
                ' The search parameters are shared objects reused for every chart; clearing them
                ' in Finally detaches them from this command even when Fill fails, since a
                ' SqlParameter can belong to only one parameter collection.
                da.SelectCommand.Parameters.Clear()
            End Try
        End Using

    End Sub

    ''' <summary>
    ''' Bind de linha de Serie a partir de uma Tabela
    ''' </summary>
    Private Function BindChartTable(ByVal BindChart() As String, ByVal ChartSerie As System.Windows.Forms.DataVisualization.Charting.Series) As Boolean

        Try

            Dim cs() As String = BindChart(0).Split(",")
            Dim VarU As Integer = cs.Count - 1
            ' The last comma-separated part names the dsChart table and the first two the X and Y
            ' columns: "Mes,Total,Vendas" reads table Vendas, while "Mes,Total" looks for a table
            ' named Total.
            ChartSerie.Points.DataBind(dsChart.Tables(cs(VarU)).DefaultView, cs(0), cs(1), Nothing)
            Return True
        Catch ex As Exception
            MessageBox.Show(ex.Message, ChartSerie.Name, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

#End Region

#End Region

    ''' <summary>
    ''' Copia linhas para DataTable.
    ''' </summary>
    ''' <param name="rows">Número de linhas</param>
    Private Function CopyRowsTable(rows) As DataTable

        Dim dtCopy As New DataTable
        ' Clone copies the schema only; rows are then imported one by one, keeping their values
        ' and row state.
        dtCopy = dtPesquisa.Clone

        If CInt(rows) >= dtPesquisa.Rows.Count Then
            rows = dtPesquisa.Rows.Count
        End If

        ' rows is a count, capped at the table's size: rows = 5 on a 10-row table copies 5. On an
        ' empty table rows becomes 0 and an empty clone is returned.
        For i As Integer = 0 To rows - 1
            dtCopy.ImportRow(dtPesquisa.Rows(i))
        Next

        Return dtCopy

    End Function

    Private Sub GetTable(ByVal e As XElement, ByVal dt As DataTable)

        dt.Rows.Clear()

        Dim Qry() As String = DBSQL.Funcs.GetQuery(Me.Name, e.@query, e.@number)

        If Qry(0) = "" Then Exit Sub

        ' Unlike GetTableChart, parameters are built fresh from the names in the second query
        ' part, with no data rows, so every name not matched to a control is sent as NULL.
        Dim list = StringDataRowParameters(Qry(1), New List(Of DataRow))

        '-- Set DataAdapter 
        Using da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(Qry(0), ETL.Global.SQLConnect)
            da.SelectCommand.Parameters.AddRange(list.ToArray)
            da.Fill(dt)
            da.SelectCommand.Parameters.Clear()
        End Using

    End Sub
    ''' <summary>
    ''' Monte lista de parâmetros para uso no Select com Comandos com Parâmetros para 
    ''' Fill de DataTable por DataAdapter 
    ''' Serve para filtrar jeitoso o resultado da Query exemplo Status=1, Mudar posição dos Where Select
    ''' </summary>
    Private Function StringDataRowParameters(ByVal Qry As String, ByVal Rows As List(Of DataRow)) As List(Of SqlParameter)

        ' Resolves each comma-separated name in Qry in order of preference: a control with that
        ' name anywhere on the form, else a column of the first given row that has it, else
        ' DBNull. For example "Status,Cliente" with a Status control and no rows gives the
        ' control's parameter plus @Cliente = NULL.
        Dim ctrls As New List(Of Control)

        Dim cols = Qry.Split(",")

        For Each Col In cols
            Dim c = Controls.Find(Col, True).FirstOrDefault
            If c IsNot Nothing Then
                ctrls.Add(c)
                ' Matched names, including repeats of the same name, are filtered out of cols; the
                ' loop keeps walking the array it started with, so the reassignment does not
                ' disturb it.
                cols = (From i In cols Where i <> Col).ToArray
            End If
        Next

        Dim Result = New List(Of SqlClient.SqlParameter)

        DBSQL.Funcs.CtrlsParameters(ctrls, Result, False)

        For Each dr In Rows
            For Each clm In cols
                If dr.Table.Columns.Contains(clm) Then
                    Result.Add(New SqlParameter("@" & clm, dr(clm)))
                    ' Removing the name means the first row holding that column supplies its value
                    ' and later rows are ignored for it.
                    cols = (From i In cols Where i <> clm).ToArray
                End If
            Next
        Next

        For Each col In cols
            Result.Add(New SqlParameter("@" & col, DBNull.Value))
        Next

        Return Result

    End Function

#End Region


    ''' <summary>
    ''' Adjusts ValorPedido in dtPesquisa in place: ComprovanteStatus 1 zeroes it, otherwise
    ''' MovimentoNr 2 negates it; Select Case True takes only the first matching case, so a row with
    ''' both is zeroed. The loop starts at index 2, leaving the first two rows unchanged and tables
    ''' under three rows untouched. Always returns True.
    ''' </summary>
    Private Function VDStatus(ByVal sender As TextBox, ByVal elem As XElement) As Boolean

        Dim Result As Boolean = True

        For ix = 2 To dtPesquisa.Rows.Count - 1

            Select Case True
                Case dtPesquisa.Rows(ix)("ComprovanteStatus") = 1

                    dtPesquisa.Rows(ix)("ValorPedido") = 0

                Case dtPesquisa.Rows(ix)("MovimentoNr") = 2
                    ''Item Cancelado
                    dtPesquisa.Rows(ix)("ValorPedido") = -dtPesquisa.Rows(ix)("ValorPedido")

            End Select

        Next

        Return Result

    End Function
    Private Sub VDVendedor()

        ' When a seller is logged in, the order dialog's seller number and name are filled with
        ' that seller and disabled.
        If loginVendedor > 0 Then
            Dim ctrl As Control = Controls("Dialog").Controls("Pedidos")
            ctrl.Controls("VendedorNr").Enabled = False
            ctrl.Controls("Vendedor").Enabled = False
            ctrl.Controls("VendedorNr").Text = loginVendedor
            ctrl.Controls("Vendedor").Text = loginNomeCurto
            ctrl = Nothing
        End If

    End Sub
    Private Sub VDOperadores()

        ' A Validade value without an operator gets opDValidade "Igual" and opValidade "=".
        If Controls("Validade").Text <> "" _
            And Controls("opDValidade").Text = "" Then

            Controls("opDValidade").Text = "Igual"
            Controls("opValidade").Text = "="

        End If
    End Sub

    ''' <summary>
    ''' CallPedido Click
    ''' </summary>
    Private Sub cmdCallPedido_Click(sender As Object, e As EventArgs)

        ' Select Case True runs only the first true case: the order form must have a window handle
        ' and an empty PedidoNr before any field is checked.
        Select Case True

            Case Not PedidoVenda.IsHandleCreated

                MessageBox.Show("Para Montagem deste Pedido é necessário que Pedido de Vendas" & vbCr &
                                "esteja aberto e com o cabeçalho preenchido.",
                                "Gestão x Pedido Venda", MessageBoxButtons.OK, MessageBoxIcon.None)
                Exit Sub

            Case PedidoVenda.Controls("PedidoNr").Text <> "" 'Tem Pedido Aberto 

                MessageBox.Show("Para Montagem deste Pedido é necessário que" & vbCr &
                                "Pedido Nº não esteja preenchido.",
                                "Gestão x Pedido Venda", MessageBoxButtons.OK, MessageBoxIcon.None)

                Exit Sub

            Case Else

                Dim cbe As PedidoVenda = PedidoVenda
                Dim Abort As Boolean = False

                ' The first empty field among Operacao, Uso, PVendaNr and ColaboradorNr shows one
                ' message and stops the check.
                For Each Ctrl In {"Operacao", "Uso", "PVendaNr", "ColaboradorNr"}

                    If cbe.Controls(Ctrl).Text = "" Then
                        MessageBox.Show("Dados requeridos -: " & vbCr &
                                        "Operação, Uso, Empresa e Colaborador.",
                                        "Gestão x Pedido Venda", MessageBoxButtons.OK, MessageBoxIcon.None)
                        Abort = True : Exit For
                    End If

                Next

                If Not Abort Then

                    Dim It As Integer = 2
                    For Each Rw As DataRow In dtPesquisa.Rows
                        It += 1
                    Next

                    ' Order assembly is handed to the PedidoVenda form through BackDoor with the
                    ' "montarpedido" command.
                    PedidoVenda.BackDoor("montarpedido", {""}, Nothing)

                End If

                cbe = Nothing
        End Select

    End Sub

#Region "Close"

    ''' <summary>
    ''' Shows the control named by the Tag's active attribute and hides each control named by its
    ''' Deactive attributes.
    ''' </summary>
    Private Function PanelClose(ByVal sender As Galdenix.Button) As Boolean

        Dim xe As XElement = New XElement(XElement.Parse(sender.Tag))
        Controls(xe.@active).Visible = True
        'Inativa os outros e ativa este
        For Each xa As XAttribute In xe.Elements("Deactive").Attributes
            Controls(xa.Name.ToString).Visible = False
        Next

        Return True

    End Function

    Private Function ChartClose(ByVal sender As Galdenix.Button) As Boolean

        Dim xe As XElement = New XElement(XElement.Parse(sender.Tag))
        Controls(xe.@active).Visible = True
        'Inativa os outros e ativa este
        For Each xa As XAttribute In xe.Elements("Deactive").Attributes
            Controls(xa.Name.ToString).Visible = False
        Next

        ' chartActive is left unchanged, so reopening the same definition through IChart returns
        ' before rebuilding and dsChart stays empty until another definition is loaded.
        dsChart.Tables.Clear()
        dsChart = New DataSet

        Return True

    End Function

#End Region

End Class
