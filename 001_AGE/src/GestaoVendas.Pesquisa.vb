Imports AGEClass
Imports AGEDeclares
Imports DBSQL
Imports ETL
Imports OForm
Imports OGrid

Partial Public Class GestaoVendas
    Inherits Form

    '
    '
    '
    Private Function GetPesquisa(ByVal sender As Galdenix.Button) As Boolean
        ' Stops before any control or field is touched, so a failed connection leaves the previous
        ' search on screen.
        If Not CheckConnect() Then
            Return False
        End If
        Me.Controls("Header").Controls("Caption").Focus()
        '
        Dim Visao = XETag.Attribute(sender, "visao")
        Dim pnDialog As Panel = Me.Controls("Dialog")
        MountInStatus()
        AgrupaCheckListInString()
        Me.Controls("Graficos").Visible = False
        Me.Controls("Result").Visible = False
        nRowSelect = 0
        ' The query name is built in stages, e.g. Visao "V" and number "12" give "V_12", then
        ' "5_V_12_3_C2" with AgrupaNr "5", order status "3" and contract status "2", then
        ' "5_V_12_3_C2M" for monthly grouping.
        nPesquisa = NumberQuery(0)
        '
        Dim nTitulo = $"GestaoVendas - {Visao}_{nPesquisa}"
        nPesquisa = $"{Visao}_{nPesquisa}"
        With Me.Controls("Dialog").Controls("Pesquisas")
            'status pedido
            .Controls("SufixoPesquisa").Text = ""
            If .Controls("pdStatusNr").Text <> "" Then
                .Controls("SufixoPesquisa").Text = $"_{.Controls("pdStatusNr").Text}"
            End If
            ''status contrato
            If Me.Controls("Dialog").Controls("Contratos").Controls("ctStatusNr").Text <> "" Then
                ' The contract status is appended after the order status with a "_C" marker, so
                ' either one can appear alone.
                .Controls("SufixoPesquisa").Text = $"{ .Controls("SufixoPesquisa").Text}_C{Me.Controls("Dialog").Controls("Contratos").Controls("ctStatusNr").Text}"
            End If
            ''
            Select Case True
                ' Only the group number is a prefix; the status suffix always goes at the end.
                Case (.Controls("AgrupaNr").Text <> "") And (.Controls("SufixoPesquisa").Text <> "")
                    nPesquisa = $"{ .Controls("AgrupaNr").Text}_{ nPesquisa}{ .Controls("SufixoPesquisa").Text}"
                Case .Controls("AgrupaNr").Text <> ""
                    nPesquisa = $"{ .Controls("AgrupaNr").Text}_{ nPesquisa}"
                Case Else
                    nPesquisa = $"{ nPesquisa}{ .Controls("SufixoPesquisa").Text}"
            End Select
            'nTempo
            Select Case True
                ' The first checked period wins and sets nTempo (1 day, 2 week, 3 month, 4 year),
                ' which MountPTCols uses to choose the pivot columns; if none is checked, nTempo
                ' keeps its previous value and no letter is added.
                Case DirectCast(.Controls("agDia"), Galdenix.Check).Checked
                    nPesquisa = $"{nPesquisa}D"
                    nTempo = 1
                Case DirectCast(.Controls("agSemana"), Galdenix.Check).Checked
                    nPesquisa = $"{nPesquisa}W"
                    nTempo = 2
                Case DirectCast(.Controls("agMes"), Galdenix.Check).Checked
                    nPesquisa = $"{nPesquisa}M"
                    nTempo = 3
                Case DirectCast(.Controls("agAno"), Galdenix.Check).Checked
                    nPesquisa = $"{nPesquisa}A"
                    nTempo = 4
            End Select
            '
        End With
        WColResize = 0
        Dim dtQuery As New DataTable
        ' The placeholders :Consulta: and :Numero: are replaced case-sensitively with the form
        ' name and the built query name, so the stored query is looked up per form and per
        ' variant.
        Using daQuery As New SqlClient.SqlDataAdapter(Replace(Replace(clsQuery.QueryModel & ",@FQQuery WhereModelo", ":Consulta:", Me.Name, 1, -1, CompareMethod.Binary), ":Numero:", nPesquisa, 1, -1, CompareMethod.Binary), SQLConnect)
            daQuery.Fill(dtQuery)
        End Using
        ' A missing row and a row with an empty Query are both treated as unavailable; for user
        ' -1000 the query name is copied to the clipboard.
        If dtQuery.Rows.Count = 0 OrElse dtQuery.Rows(0)("Query").ToString = "" Then
            MsgBox($"Consulta {nPesquisa} não disponível.", vbInformation, "Gestão de Vendas")
            If EPC.UserNr = -1000 Then
                Clipboard.Clear()
                Clipboard.SetText(nPesquisa)
            End If
            Return False
        End If
        '
        If CheckNotSelect(dtQuery.Rows(0)("Query").ToString) Then
            ' Stored queries that CheckNotSelect flags are refused before anything runs.
            MessageBox.Show("Pesquisa não permite Inserção, Edição e Exclusão.", Me.Text,
                              buttons:=MessageBoxButtons.OK, icon:=MessageBoxIcon.None)
            dtQuery.Clear()
            Return False
        End If
        '
        Dim sqlQuery As String = DoisPontosToParameters(dtQuery.Rows(0)("Query").ToString)
        ' Kept in a field; it is cleared again at the end when charts are unavailable.
        WhereModelo = dtQuery.Rows(0)("WhereModelo").ToString
        '
        Dim ctrlParams = CType(CreateListControl(dtQuery.Rows(0)("Componentes").ToString), List(Of Control))
        Dim WhereParams = New List(Of Control) From {
            pnDialog.Controls("WhereX")
        }
        '
        clsPesquisa = Newtonsoft.Json.JsonConvert.DeserializeObject(Of AGEPesquisa)(dtQuery.Rows(0)("JSONParam").ToString, New Newtonsoft.Json.JsonSerializerSettings With {
                                                                                 .NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
                                                                                 })
        ' Null JSON values are ignored when deserializing, so ClassInit works on an object whose
        ' missing settings keep their defaults.
        OForm.ext.ClassInit(clsPesquisa)
        dtQuery.Clear()
        If EPC.UserNr = -1000 Then
            TTForm.SetToolTip(HGrade, clsPesquisa.layout & "-" & nPesquisa)
        End If
        '
        Dim filteredArrays = XETag.ControlsEntry(
            Me.Controls.OfType(Of Control), New List(Of Control), New String() {"TextBox", "Label"},
            "nullvalue", New String() {"0", "1"}, "["
        )
        '
        ReplaceQueryPartWithControlValue(
                clsPesquisa.header,
                "\[([^]]+)\]",
                filteredArrays
            )
        '
        Me.HGrade.Text = clsPesquisa.header
        '
        ListParsPesquisa.Clear()
        ' The parameter list is rebuilt from scratch for each search.
        CtrlsParameters(ctrlParams, ListParsPesquisa, False)
        ' The paint handler is detached first and attached again only for multi-column spans, so
        ' repeated searches never stack handlers.
        RemoveHandler dgHeader.CellPainting, AddressOf HeaderCellPaint
        ' Enter and leave handling stays off while both grids are rebuilt and is turned on again
        ' once they are filled.
        FGrade.EnterLeave = False
        dgHeader.EnterLeave = False
        ' The data source is cleared first because a bound DataGridView does not allow its rows to
        ' be cleared.
        FGrade.DataSource = Nothing
        FGrade.Rows.Clear()
        FGrade.Columns.Clear()
        '
        dgHeader.Rows.Clear()
        dgHeader.Columns.Clear()
        dgHeader.ColSpan = False
        ' Fresh containers are created so no data from the previous search survives.
        dsChart = New DataSet()
        dtPesquisa = New DataTable
        ' Bracketed names such as [X] in the SQL are replaced from WhereX, which is the only
        ' control passed.
        ReplaceQueryPartWithControlValue(
                sqlQuery,
                "\[([^]]+)\]",
                WhereParams
            )
        ' The configured method is found by name, ignoring case, among non-public instance methods
        ' and is called with the SQL and the parameters; it must fill dtPesquisa itself (as
        ' SingleColSpan does) or set it to Nothing on failure.
        If Not clsPesquisa.callfunction = "" Then
            Try
                Me.GetType.InvokeMember(
                    clsPesquisa.callfunction,
                    System.Reflection.BindingFlags.InvokeMethod Or
                    System.Reflection.BindingFlags.Instance Or
                    System.Reflection.BindingFlags.NonPublic Or
                    System.Reflection.BindingFlags.IgnoreCase,
                    Nothing, Me, {sqlQuery, ListParsPesquisa})
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Chamadas de Funções",
                                buttons:=MessageBoxButtons.OK, icon:=MessageBoxIcon.None)
                ResetPanels(sender)
                Return False
            End Try
        Else
            dtPesquisa = DTReturn(ListParsPesquisa, sqlQuery, Nothing)
        End If

        '
        If dtPesquisa Is Nothing Then
            ' A Nothing table means the query failed; the SQL is logged so it can be traced.
            ResetPanels(sender)
            MessageBox.Show($"Consulta falhou{Chr(13)}Favor contatar Suporte Técnico", Me.Text,
                            buttons:=MessageBoxButtons.OK, icon:=MessageBoxIcon.Error)
            AGESaveLog($"{Me.Name.ToString}-GetPesquisa", "Query falhou", sqlQuery)
            Return False
        End If
        '
        Dim pnFor As Panel = ShowPanelForm(sender)
        ' Every button is hidden here; ActiveBotoeira shows the proper ones again only when rows
        ' exist.
        For Each ctrl In pnFor.Controls("Botoeira").Controls.OfType(Of Galdenix.Button)()
            ctrl.Visible = False
        Next
        For Each col As DataColumn In dtPesquisa.Columns
            ' Data columns are made writable while the grid columns are set read-only below, so
            ' the grid still blocks editing.
            col.ReadOnly = False
        Next
        FGrade.DataSource = dtPesquisa
        XERowColumns(FGrade, clsPesquisa.layout, 0, 0)
        ' The header grid gets clones in display order, so its columns line up with FGrade and
        ' cannot be sorted apart from it.
        For Each dGV As DataGridViewColumn In FGrade.Columns.OfType(Of DataGridViewColumn)().OrderBy(Function(X) X.DisplayIndex)
            dgHeader.Columns.Add(dGV.Clone)
            dgHeader.Columns(dGV.Name).SortMode = DataGridViewColumnSortMode.NotSortable
            dgHeader.Columns(dGV.Name).ReadOnly = True
            FGrade.Columns(dGV.Name).ReadOnly = True
        Next
        ' One header row per total row; the totals are written to the last one (index rowtotal -
        ' 1).
        For i = 1 To clsPesquisa.rowtotal Step 1
            dgHeader.Rows.Add()
        Next
        '
        If Not clsPesquisa.callpopafter = "" Then
            ' Comma-separated method names are called in order with no arguments; an exception
            ' stops the rest, and when any are set the default header totals are not computed.
            Dim aCols() As String = clsPesquisa.callpopafter.Split(",")
            Try
                For Each col In aCols
                    Me.GetType.InvokeMember(
                col,
                System.Reflection.BindingFlags.InvokeMethod Or
                System.Reflection.BindingFlags.Instance Or
                System.Reflection.BindingFlags.NonPublic Or
                System.Reflection.BindingFlags.IgnoreCase,
                Nothing, Me,
                 {})
                Next
            Catch ex As Exception
                MessageBox.Show(If(ex.InnerException, ex).Message, "Chamadas de Funções",
                                buttons:=MessageBoxButtons.OK, icon:=MessageBoxIcon.None)
            End Try
        Else
            If clsPesquisa.rowtotal > 0 Then
                SumRowsCols(dgHeader, dtPesquisa, clsPesquisa.rowtotal - 1)
            End If
        End If
        '
        dgHeader.EnterLeave = True
        FGrade.EnterLeave = True
        'Ajuste Largura Cols
        If clsPesquisa.changecols IsNot Nothing AndAlso
            clsPesquisa.changecols.Count > 0 Then

            Dim nW As Integer = 0
            ' The list holds pairs of column name and width change, e.g. ("Cliente", 40) widens
            ' Cliente by 40 in both grids.
            For rW = 0 To clsPesquisa.changecols.Count - 1 Step 2
                nW = clsPesquisa.changecols(rW + 1)
                FGrade.Columns.Item(clsPesquisa.changecols(rW)).Width += nW
                dgHeader.Columns.Item(clsPesquisa.changecols(rW)).Width += nW
            Next
        End If
        '
        If Not String.IsNullOrEmpty(clsPesquisa.novisible) Then
            ' Each name listed is hidden in both grids, so the header stays aligned with the data.
            Dim cVisible() As String = clsPesquisa.novisible.Split(",")
            For cVx = 0 To cVisible.Count - 1
                FGrade.Columns(cVisible(cVx)).Visible = False
                dgHeader.Columns(cVisible(cVx)).Visible = False
            Next
            cVisible = Nothing
        End If
        Me.Controls("ChartGroup").Text = clsPesquisa.chart
        ' The same column is frozen in both grids so they scroll horizontally together.
        dgHeader.Columns.Item(clsPesquisa.fixedcol).Frozen = True
        FGrade.Columns.Item(clsPesquisa.fixedcol).Frozen = True
        Dim TemRegistro As Boolean = dtPesquisa.Rows.Count > 0
        ' Tools are enabled only when the search returned rows.
        pnFor.Controls("Tools").Enabled = TemRegistro
        '
        If clsPesquisa.colspan > 1 Then
            AddHandler dgHeader.CellPainting, AddressOf HeaderCellPaint
        End If
        If TemRegistro Then
            ' With rows, focus goes to the first visible cell of row 0, and the button stores the
            ' grid handle as its focus target.
            FGrade.CurrentCell = FGrade(FGrade.FirstDisplayedCell.ColumnIndex, 0)
            DG_LostFocus(dgHeader, System.EventArgs.Empty)
            sender.GoFocus = FGrade.Handle.ToString
            ActiveBotoeira(pnFor.Controls("Botoeira"))
        Else
            ' With no rows, the header grid takes the current cell and the focus instead.
            dgHeader.CurrentCell = dgHeader(dgHeader.FirstDisplayedCell.ColumnIndex, 0)
            dgHeader.LeaveCell = True
            sender.GoFocus = dgHeader.Handle.ToString
        End If
        ' Without charts, the saved parameters and WHERE model are not needed later and are
        ' cleared.
        If Not pnFor.Controls("botoeira").Controls("cmdChart").Enabled Then
            ListParsPesquisa.Clear()
            WhereModelo = ""
        End If

        ' Stored so LiberaRegras and Response can run the same search again.
        curVisao = sender
        chartActive = ""
        AjustedgHeader()
        Return True

    End Function
    '
    Private Sub FGrade_Scroll(sender As Object, e As ScrollEventArgs)
        ' Only horizontal scrolling is tracked; the direction comes from comparing with the last
        ' value, and an unchanged value keeps the previous direction.
        If e.ScrollOrientation = ScrollOrientation.HorizontalScroll Then
            If e.NewValue > lastScrollValue Then
                keyDirection = Keys.Right
            ElseIf e.NewValue < lastScrollValue Then
                keyDirection = Keys.Left
            End If
            lastScrollValue = e.NewValue
        End If
    End Sub
    '
    Private Sub DG_LostFocus(sender As Object, e As System.EventArgs)
        ' Clears the selection in a grid, and GetPesquisa also calls it directly on the header
        ' grid.
        CType(sender, MeGrid.Grid).ClearSelection()
    End Sub
    '
    Private Sub DG_KeyDown(sender As Object, e As KeyEventArgs)
        ' The full key data, modifiers included, is stored, so it can hold values other than plain
        ' Left or Right.
        keyDirection = e.KeyData
    End Sub
    '
End Class
