' Runs a numbered search for the invoice screen and shows its rows in a data grid, FGrade, with a
' matching header grid, dgHeader, above it. GetPesquisa checks that a Movimento is set and writes
' the checked list choices into hidden fields. It then loads the search definition (SQL, parameter
' controls, JSON layout options) by number, runs the SQL with parameters taken from the listed
' controls, and binds the result. Finally it lays out both grids and turns on the allowed buttons.
' SumRowsCols fills the totals row of the header grid. The search state lives in shared fields:
' nPesquisa, clsPesquisa, dtPesquisa and AGEDeclares.dtTeclado.
Imports Newtonsoft.Json

Partial Public Class GestaoNF
    Inherits Form

#Region "Controle Global"
    ''' <summary>
    ''' Splits a comma-separated list of names and searches every nested child of the form (Find
    ''' with True), keeping the first match for each name in list order. Names with no match are
    ''' skipped. Names are not trimmed, so "A, B" looks for " B".
    ''' </summary>
    Private Function CreateListControl(Ctrs As String) As List(Of Control)
        Dim Controle() As String = Ctrs.Split(",")
        Dim lstControles As New List(Of Control)
        For Each ctrName In Controle
            Dim Buscanome As Control = Me.Controls.Find(ctrName, True).FirstOrDefault()
            If Buscanome IsNot Nothing Then
                lstControles.Add(Buscanome)
            End If
        Next
        Return lstControles
    End Function
#End Region


    ''' <summary>
    ''' Returns True only when the search ran and the grids were rebuilt. It returns False when
    ''' Movimento is empty, the definition is missing or blank, the SQL is not a pure SELECT, or the
    ''' query returns Nothing.
    ''' </summary>
    Private Function GetPesquisa(sender As Galdenix.Button) As Boolean
        Call SetUSer()
        If Controls("Header").Controls("ES").Text = "" Then
            MessageBox.Show("Necessário informar 'Movimento'", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.Controls("Header").Controls("ES").Focus()
            Return False
        End If

        With Me.Controls("Dialog")
            Dim ChkBox As CheckedListBox = DirectCast(.Controls("Operacao"), CheckedListBox)
            ' For each checked list, Item1 of the returned pair goes to the matching "Nr" control
            ' and Item2 goes to its second target.
            Dim CListV As (String, String) = Pedidos.ListCheckQueryLike(ChkBox, "{0:000}")
            .Controls("OperacaoNr").Text = CListV.Item1
            .Controls("HOperacao").Text = CListV.Item2

            ChkBox = DirectCast(.Controls("Uso"), CheckedListBox)
            CListV = Pedidos.ListCheckQueryLike(ChkBox, "{0:000}")
            .Controls("UsoNr").Text = CListV.Item1
            .Controls("HUso").Text = CListV.Item2

            ChkBox = DirectCast(.Controls("Status"), CheckedListBox)
            CListV = Pedidos.ListCheckQueryLike(ChkBox, "{0:000}")
            .Controls("StatusNr").Text = CListV.Item1
            .Controls("Status").Text = CListV.Item2
        End With

        Dim SQLcomando As String = ""
        Dim PrepareSQL As String = ""
        Dim ListarControl As List(Of Control)
        Dim FLines As Integer = 0

        ' The tools panel and every button start disabled, so any early return leaves them off.
        ' Only the success path turns them back on.
        nRowSelect = 0
        nPesquisa = NumberQuery(0)
        Me.Controls("Result").Controls("Tools").Enabled = False
        For Each btn As Galdenix.Button In Me.Controls("Result").Controls("Botoeira").Controls.OfType(Of Galdenix.Button)()
            btn.Enabled = False
        Next
        'Tratar a button 
        VisiblePanels(OForm.XETag.Attribute(sender, "notify"))
        'Pesquisa com tabelas temporarias 
        PrepareSQL = "GestaoNF" & nPesquisa
        'Recupera e atualiza o teclado auxiliar 
        AGEDeclares.dtTeclado = New DataTable
        ' The query model's :Consulta: and :Numero: placeholders are replaced to pick this
        ' screen's definition row. That row must supply the Query, Componentes and JSONParam
        ' columns.
        AGEDeclares.dtTeclado = DBSQL.Funcs.DTReturn(New List(Of SqlClient.SqlParameter), Replace(Replace(clsQuery.QueryModel, ":Consulta:", "GestaoNF"), ":Numero:", nPesquisa), Nothing)
        If AGEDeclares.dtTeclado.Rows.Count = 0 OrElse AGEDeclares.dtTeclado.Rows(0)("Query").ToString() = "" Then
            MsgBox("Consulta não disponível.", MsgBoxStyle.Information, "Consulta " & nPesquisa)
            Me.Controls("Result").Controls("Header").Visible = False
            Me.Controls("Result").Controls("Dados").Visible = False
            HGrade.Text = Me.Text
            If dtPesquisa IsNot Nothing Then dtPesquisa.Rows.Clear()
            dgHeader.Rows.Clear()
            ' When the user number is -1000, the method returns without writing the "not found"
            ' log entry.
            If AGEDeclares.EPC.UserNr = -1000 Then
                Return False
            End If
            Dim strDescriber As String = NumberQuery(1)
            Call DGCodes.AGESaveLog(Me.Name, "Consulta não localizada - " & nPesquisa, strDescriber)
            nPesquisa = ""
            Return False
        ElseIf DBSQL.Funcs.CheckNotSelect(AGEDeclares.dtTeclado.Rows(0)("Query").ToString()) Then
            MessageBox.Show("Pesquisa não permite Inserção, Edição e Exclusão.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            AGEDeclares.dtTeclado.Clear()
            Return False
        End If

        SQLcomando = AGEDeclares.dtTeclado.Rows(0)("Query").ToString
        ListarControl = New List(Of Control)
        ' Componentes names the controls whose values become SQL parameters further down.
        ListarControl = CreateListControl(AGEDeclares.dtTeclado.Rows(0)("Componentes").ToString)
        OForm.ext.ClassInit(Of AGEClass.AGEPesquisa)(clsPesquisa)
        ' With NullValueHandling.Ignore, null JSON values are skipped, so those properties keep
        ' their default values.
        clsPesquisa = JsonConvert.DeserializeObject(Of AGEClass.AGEPesquisa)(AGEDeclares.dtTeclado.Rows(0)("JSONParam").ToString, New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore})
        ' All three definition columns have been read by this point, so the shared table can be
        ' emptied.
        AGEDeclares.dtTeclado.Clear()

        TTForm.SetToolTip(HGrade, clsPesquisa.layout & "-" & nPesquisa)

        ' Replaces each [Name] token in the header with the text of the direct child control of
        ' that name in Header or Dialog. For example, "Notas [ES]" with ES = "S" becomes "Notas
        ' S".
        For Each d As String In New String() {"Header", "Dialog"}
            For Each b As Control In Me.Controls(d).Controls
                clsPesquisa.header = Replace(clsPesquisa.header, "[" & b.Name & "]", b.Text)
            Next
        Next

        HGrade.Text = clsPesquisa.header
        If clsPesquisa.colspan > 0 Then
            SQLcomando = MountPTCols(clsPesquisa.colspan, SQLcomando, FLines, clsPesquisa.comando)
            dgHeader.ColSpan = True
        Else
            dgHeader.ColSpan = False
        End If

        dsChart = New DataSet
        dtPesquisa = New DataTable
        Dim pParams As New List(Of SqlClient.SqlParameter)
        'Preenchendo com os parametros do Header
        DBSQL.Funcs.CtrlsParameters(ListarControl, pParams, False)

        dtPesquisa = DBSQL.Funcs.DTReturn(pParams, SQLcomando, Nothing)

        ' If the query returns Nothing, MomentoCarga runs and the tools and buttons stay disabled.
        If dtPesquisa Is Nothing Then
            Call MomentoCarga()
            Return False
        End If

        FGrade.Parent.Visible = True
        dgHeader.Parent.Visible = FGrade.Parent.Visible

        Me.Controls("Result").Controls("Tools").Enabled = True

        For Each col As DataColumn In dtPesquisa.Columns
            'DataTable sem ReadOnly
            col.ReadOnly = False
        Next

        ' DataSource is cleared first because a bound DataGridView rejects Rows.Clear. EnterLeave
        ' stays off while both grids are rebuilt and is switched back on at the end.
        FGrade.DataSource = Nothing
        FGrade.Rows.Clear()
        FGrade.Columns.Clear()
        FGrade.EnterLeave = False

        dgHeader.Rows.Clear()
        dgHeader.Columns.Clear()
        dgHeader.EnterLeave = False

        FGrade.DataSource = dtPesquisa
        Select Case clsPesquisa.callfunction
            Case "spancolumns"
                Call SpanColumns(FGrade, dgHeader)
            Case Else
                dgHeader.ScrollBars = ScrollBars.None
                Dim ColumnTotal As Integer = dtPesquisa.Columns.Count - 1
                Dim ColumnSize As Integer = FGrade.Columns(clsPesquisa.colresize).Width
                OGrid.Funcs.XERowColumns(FGrade, clsPesquisa.layout, 0, 0)

                ' Cloning in DisplayIndex order keeps the header columns in the same visual order
                ' as FGrade. Both grids are made read-only, and the header columns are not
                ' sortable.
                For Each dc As DataGridViewColumn In From X As DataGridViewColumn In FGrade.Columns.OfType(Of DataGridViewColumn)() Order By X.DisplayIndex
                    dgHeader.Columns.Add(dc.Clone())
                    dgHeader.Columns(dc.Name).SortMode = DataGridViewColumnSortMode.NotSortable
                    dgHeader.Columns(dc.Name).ReadOnly = True
                    FGrade.Columns(dc.Name).ReadOnly = True
                Next

                ' Adds rowtotal blank rows, and the totals go in the last one. For example,
                ' rowtotal 2 adds rows 0 and 1, and the totals go in row 1.
                For k As Integer = 1 To clsPesquisa.rowtotal
                    dgHeader.Rows.Add()
                Next
                If clsPesquisa.rowtotal > 0 Then
                    Call SumRowsCols(dgHeader, dtPesquisa, clsPesquisa.rowtotal - 1)
                End If
        End Select

        ' colresize and fixedcol are column names that must exist in both grids. Freezing the same
        ' column in each keeps them aligned during horizontal scrolling.
        WColResize = FGrade.Columns(clsPesquisa.colresize).Width
        dgHeader.Columns(clsPesquisa.fixedcol).Frozen = True
        FGrade.Columns(clsPesquisa.fixedcol).Frozen = True

        ' changecols is a flat list of name/width pairs, so it needs an even count. For example,
        ' {"Valor","20"} widens Valor by 20 pixels in both grids.
        If clsPesquisa.changecols IsNot Nothing AndAlso clsPesquisa.changecols.Count > 0 Then
            Dim colwidth As Integer = 0
            For scol As Integer = 0 To clsPesquisa.changecols.Count - 1 Step 2
                colwidth = CInt(clsPesquisa.changecols(scol + 1))
                With FGrade.Columns(clsPesquisa.changecols(scol))
                    .Width = .Width + colwidth
                End With
                With dgHeader.Columns(clsPesquisa.changecols(scol))
                    .Width = .Width + colwidth
                End With
            Next
        End If
        ' novisible is a comma list of column names hidden in both grids.
        If Not String.IsNullOrEmpty(clsPesquisa.novisible) Then
            Dim aCols() As String = clsPesquisa.novisible.Split(",")
            For c As Integer = 0 To aCols.Count - 1
                FGrade.Columns(aCols(c)).Visible = False
                dgHeader.Columns(aCols(c)).Visible = False
            Next
        End If

        Me.Controls("Dialog").Controls("PesquisaNr").Text = nPesquisa
        Dim PanelHeight As Integer = Convert.ToInt32(OForm.XETag.Attribute(HGrade, "defaultvalue"))

        'Autosize - com quantidade de menor linhas de acordo com a lista vista na grade
        Dim ShowHScroll As HScrollBar = FGrade.Controls.OfType(Of HScrollBar)().SingleOrDefault
        Dim LastRow As Integer = MeGrid.Grid.LastDisplayedRowOf(FGrade)
        ' With no horizontal scrollbar and a row on screen, the panel shrinks by the hidden part
        ' of the last row. For example, a 22-pixel row showing 10 pixels removes 12.
        If ShowHScroll.Visible = False And LastRow > -1 Then
            Dim FillCelHeigth As Integer = FGrade.GetRowDisplayRectangle(LastRow, True).Height
            PanelHeight = PanelHeight - (FGrade.Rows(LastRow).Height - FillCelHeigth)
        End If
        HGrade.Parent.Height = PanelHeight

        Call ResizeCol()

        ' Only the buttons named in botoeira are enabled, searched among the direct children of
        ' Botoeira.
        If clsPesquisa.botoeira <> "" Then
            For Each btnName As String In clsPesquisa.botoeira.Split(",")
                Dim FindControl As Control = Me.Controls("Result").Controls("Botoeira").Controls.Find(btnName, False).FirstOrDefault()
                If FindControl IsNot Nothing Then
                    FindControl.Enabled = True
                End If
            Next
        End If

        ' Any of these five buttons that is enabled is turned off again while the PVendaNr text is
        ' red.
        For Each TTn As String In New String() {"Recibo", "Cancelar", "CCe", "EMail", "Imprimir"}
            If Me.Controls("Result").Controls("Botoeira").Controls(TTn).Enabled Then
                Me.Controls("Result").Controls("Botoeira").Controls(TTn).Enabled = (Me.Controls("Header").Controls("PVendaNr").ForeColor <> Color.Red)
            End If
        Next

        SQLcomando = ""
        dgHeader.EnterLeave = True
        FGrade.EnterLeave = True
        ' Assigning to the function name sets the value returned at End Function.
        GetPesquisa = True

    End Function

#Region "AtualizarTotal()"
    ''' <summary>
    ''' Fills one row of obGrade according to each column's "notify" tag. "1" gives a sum, "2" a
    ''' count of non-null values, and "3" a count of distinct values.
    ''' </summary>
    Private Sub SumRowsCols(obGrade As DataGridView, dt As DataTable, Row As Integer)
        For Each CSum As DataGridViewColumn In OGrid.Funcs.SelectCols(obGrade, "notify", New String() {"1"})
            Dim nSum As Decimal = 0
            ' Compute returns DBNull when there are no rows or only nulls, so TryParse fails and
            ' the cell gets 0.
            Decimal.TryParse(dt.Compute("Sum([" & CSum.Name & "])", "").ToString(), nSum)
            obGrade.Rows(Row).Cells(CSum.Name).Value = nSum
        Next

        For Each CCount As DataGridViewColumn In OGrid.Funcs.SelectCols(obGrade, "notify", New String() {"2"})
            Dim nCount As Decimal = 0
            Decimal.TryParse(dt.Compute("Count([" & CCount.Name & "])", "").ToString(), nCount)
            obGrade.Rows(Row).Cells(CCount.Name).Value = nCount
        Next

        For Each CDistinc As DataGridViewColumn In OGrid.Funcs.SelectCols(obGrade, "notify", New String() {"3"})
            ' The sum and count use the dt argument, but the distinct count reads dtPesquisa. With
            ' no row filter, every row of dtPesquisa is counted. With a filter, ToTable(True,
            ' column) returns the distinct values of the filtered view only.
            If dtPesquisa.DefaultView.RowFilter = "" Then
                Dim query = From dr As DataRow In dtPesquisa Select dr(CDistinc.Name) Distinct
                obGrade.Rows(Row).Cells(CDistinc.Name).Value = query.Count
            Else
                Dim query = dtPesquisa.DefaultView.ToTable(True, CDistinc.Name).AsEnumerable().Distinct()
                obGrade.Rows(Row).Cells(CDistinc.Name).Value = query.Count
            End If
        Next
    End Sub
#End Region

End Class
