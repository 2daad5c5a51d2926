' Runs a saved search for this form and shows it in a result grid (FGrade) paired with a header
' grid (dgHeader). GetPesquisa loads a definition row holding the query, its parameter controls
' and JSON layout settings, then rebinds both grids and applies widths, hidden and frozen columns,
' button access and panel height. It leaves dtPesquisa, clsPesquisa, nPesquisa, ListParsPesquisa
' and curVisao set for the form's other code. CalcPM and CalcTI fill dialog labels from queries
' named in each label's XML Tag.
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports AGEClass
Imports DBSQL.Funcs
Imports System.Xml.Schema

Partial Public Class GestaoFinanceira
    Inherits Form

    ''' <summary>
    ''' Returns False when there is no connection, no definition, a refused query or a Nothing
    ''' result, and True once both grids are rebuilt.
    ''' </summary>
    Private Function GetPesquisa(sender As Galdenix.Button) As Boolean
        If Not CheckConnect() Then Return False

        Dim query As String

        Dim TipoVisao As String
        Dim nTtipvisao As Integer

        Me.Controls("Result").Controls("Tools").Enabled = False
        TipoVisao = OForm.XETag.Attribute(sender, "visao")

        Dim GeraveisControles As IEnumerable(Of Control)
        Dim Geraveis As List(Of Control)
        Dim tamanhoColunas As Integer

        nTtipvisao = 0

        Me.Controls("Graficos").Visible = False
        Me.Controls("Result").Visible = True

        ' The search key is the view, an underscore, the number and an optional period letter. For
        ' example, view "R", number 5 and Semana checked give "R_5W" with nTtipvisao 2. Select
        ' Case True takes the first checked box in the order Dia, Semana, Mes. With none checked
        ' there is no suffix and the type stays 0.
        nPesquisa = NumberQuery(0)

        nPesquisa = String.Format("{0}_{1}", TipoVisao, nPesquisa)

        With Me.Controls("Dialog")
            Select Case True
                Case CType(.Controls("Dia"), Galdenix.Check).Checked
                    nPesquisa += "D"
                    nTtipvisao = 1
                Case CType(.Controls("Semana"), Galdenix.Check).Checked
                    nPesquisa += "W"
                    nTtipvisao = 2
                Case CType(.Controls("Mes"), Galdenix.Check).Checked
                    nPesquisa += "M"
                    nTtipvisao = 3
            End Select
        End With

        InitEstru(TipoVisao)

        WColResize = 0

        dtTeclado = New DataTable
        ' The :Consulta: and :Numero: placeholders in the model query take the form name and
        ' search key. Row 0 of the result supplies the Query, Componentes and JSONParam columns.
        dtTeclado = DTReturn(New List(Of SqlParameter), Replace(Replace(clsQuery.QueryModel, ":Consulta:", Me.Name), ":Numero:", nPesquisa), Nothing)
        If dtTeclado.Rows.Count = 0 OrElse dtTeclado.Rows(0).Item("Query").ToString = "" Then
            MsgBox("Consulta não disponível.", MsgBoxStyle.Information, "Consulta " & nPesquisa)
            Return False
        End If

        ' Queries that CheckNotSelect flags are refused, and the definition table is cleared.
        If CheckNotSelect(dtTeclado.Rows(0).Item("Query").ToString) Then
            MessageBox.Show("Pesquisa não permite Inserção, Edição e Exclusão.", Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            dtTeclado.Clear()
            Return False
        End If

        query = dtTeclado.Rows(0).Item("Query").ToString
        query = DoisPontosToParameters(query)

        Geraveis = New List(Of Control)
        ' Componentes lists the controls whose values become SQL parameters.
        Geraveis = CreateListControl(dtTeclado.Rows(0).Item("Componentes").ToString)

        ' With null values ignored, JSON nulls do not overwrite the initial values of AGEPCobranca
        ' properties.
        clsPesquisa = JsonConvert.DeserializeObject(Of AGEPCobranca)(dtTeclado.Rows(0).Item("JSONParam").ToString, New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore})
        OForm.ext.ClassInit(Of Object)(clsPesquisa)
        dtTeclado.Clear()

        ' Only user number -1000 gets a tooltip showing the layout and search key.
        If EPC.UserNr = -1000 Then
            TTForm.SetToolTip(HGrade, clsPesquisa.layout & "-" & nPesquisa)
        End If

        GeraveisControles = Me.Controls("Header").Controls.OfType(Of Control).Concat(Me.Controls("Dialog").Controls.OfType(Of Control))
        ' Bracketed tokens in the header text are matched against the Header and Dialog controls
        ' before the text becomes the grid title.
        ReplaceQueryPartWithControlValue(clsPesquisa.header, "\[([^]]+)\]", GeraveisControles)
        Me.HGrade.Text = clsPesquisa.header
        ListParsPesquisa.Clear()
        Call CtrlsParameters(Geraveis, ListParsPesquisa, False)

        ' A positive colspan makes MountPTCols rewrite the query using the period type (0 none, 1
        ' day, 2 week, 3 month). It also marks the header grid for spanning.
        If clsPesquisa.colspan > 0 Then
            query = MountPTCols(clsPesquisa.colspan, query, nTtipvisao, clsPesquisa.comando)
            dgHeader.ColSpan = True
        Else
            dgHeader.ColSpan = False
        End If


        dsChart = New DataSet
        dtPesquisa = New DataTable
        Dim q As New List(Of SqlParameter)

        ' A second, separate parameter list is built for execution, so the executed command shares
        ' no SqlParameter objects with ListParsPesquisa.
        Call CtrlsParameters(Geraveis, q, False)

        dtPesquisa = DTReturn(q, query, Nothing)

        ' Leaving here keeps Tools disabled as set at the start.
        If dtPesquisa Is Nothing Then Return False

        Me.Controls("Result").Controls("Tools").Enabled = False
        For Each bt As Galdenix.Button In Me.Controls("Result").Controls("Botoeira").Controls.OfType(Of Galdenix.Button)
            bt.Enabled = False
        Next

        VisiblePanels(OForm.XETag.Attribute(sender, "notify"))

        FGrade.Parent.Visible = True
        dgHeader.Parent.Visible = FGrade.Parent.Visible

        Me.Controls("Result").Controls("Tools").Enabled = True
        'ME: Importante para redimensionar as colunas
        For Each column As DataColumn In dtPesquisa.Columns
            column.ReadOnly = False
            column.AllowDBNull = True
        Next

        ' Both grids are unbound and emptied, and HeaderCellPaint is detached so it does not run
        ' while columns are rebuilt. It is reattached near the end.
        FGrade.DataSource = Nothing
        FGrade.Rows.Clear()
        FGrade.Columns.Clear()
        FGrade.EnterLeave = False
        dgHeader.Rows.Clear()
        dgHeader.Columns.Clear()
        dgHeader.EnterLeave = False
        RemoveHandler dgHeader.CellPainting, AddressOf HeaderCellPaint

        FGrade.DataSource = dtPesquisa
        curVisao = sender
        ' Both branches call SpanColumns.
        Select Case clsPesquisa.callfunction
            Case "spancolumns"
                SpanColumns(FGrade, dgHeader)
            Case Else
                SpanColumns(FGrade, dgHeader)
        End Select

        If clsPesquisa.changecols IsNot Nothing AndAlso clsPesquisa.changecols.Count > 0 Then
            Dim nMais As Integer = 0
            ' changecols is a flat list of name and extra-width pairs. For example, "Valor", "20"
            ' widens Valor by 20 in both grids.
            For nCol As Object = 0 To clsPesquisa.changecols.Count - 1 Step +2
                nMais = CInt(clsPesquisa.changecols(nCol + 1))
                FGrade.Columns.Item(clsPesquisa.changecols(nCol)).Width += nMais
                dgHeader.Columns.Item(clsPesquisa.changecols(nCol)).Width += nMais
            Next
        End If

        ' novisible holds comma-separated column names to hide in both grids.
        If Not String.IsNullOrEmpty(clsPesquisa.novisible) Then
            Dim col As String() = clsPesquisa.novisible.Split(",")
            For ncol As Integer = 0 To col.Count - 1
                FGrade.Columns.Item(col(ncol)).Visible = False
                dgHeader.Columns.Item(col(ncol)).Visible = False
            Next
        End If
        Me.Controls("ChartGroup").Text = clsPesquisa.chart

        ' The fixedcol column stays in place in both grids while the user scrolls horizontally.
        dgHeader.Columns.Item(clsPesquisa.fixedcol).Frozen = True
        FGrade.Columns.Item(clsPesquisa.fixedcol).Frozen = True

        '--Atribui o numero de pesquisa ao campo oculto para registrar o texto do assunto de E-mail
        Me.Controls("PesquisaNr").Text = nPesquisa
        ' The default panel height comes from HGrade's defaultvalue tag attribute. It may be
        ' reduced below before being applied again.
        tamanhoColunas = Convert.ToInt32(OForm.XETag.Attribute(HGrade, "defaultvalue"))

        HGrade.Parent.Height = tamanhoColunas

        If dtPesquisa.Rows.Count > 0 Then
            ' Leading commas are trimmed and each named button is looked up, with unknown names
            ' skipped. A button is enabled from the drAcesso column of the same name, or simply
            ' enabled if no such column exists.
            If Not (clsPesquisa.botoeira = "") Then
                clsPesquisa.botoeira = clsPesquisa.botoeira.TrimStart(",")
                For Each col As String In clsPesquisa.botoeira.Split(",")
                    Dim ctrl As Control = Me.Controls("Result").Controls("Botoeira").Controls.Find(col, False).FirstOrDefault
                    If ctrl Is Nothing Then Continue For
                    If drAcesso.Table.Columns.Contains(ctrl.Name) Then
                        ctrl.Enabled = Convert.ToBoolean(drAcesso.Item(ctrl.Name))
                    Else
                        ctrl.Enabled = True
                    End If
                Next
            End If

            ' The chart control is enabled only when the settings name a chart.
            Control.FromHandle(hwChart).Enabled = Not (clsPesquisa.chart = "")
            sender.GoFocus = CInt(FGrade.Handle)

            FGrade.Rows(0).Selected = True
        Else
            ' With no rows, focus goes to the header grid instead.
            sender.GoFocus = CInt(dgHeader.Handle)

        End If
        chartActive = ""
        AjustedgHeader()
        '--Verifica o tamanho da coluna antes de re-ajustar o tamanho das letras
        Dim lastVisibleColumn As DataGridViewColumn
        Dim lastDisplayColumn As DataGridViewColumn

        ' Mono's Columns.GetLastColumn gives nothing: the visible columns come from MeGrid.
        lastVisibleColumn = MeGrid.Grid.VisibleColumnsOf(FGrade).Last
        lastDisplayColumn = MeGrid.Grid.VisibleColumnsOf(FGrade).LastOrDefault(Function(c) c.Displayed)
        ' When the last visible column is on screen, the height is cut by the part of the last
        ' displayed row that is clipped. For example, with a row of 22 and a visible rectangle of
        ' 15, tamanhoLinhas is 16, so 200 becomes 194.
        If lastDisplayColumn IsNot Nothing AndAlso lastVisibleColumn.Index = lastDisplayColumn.Index Then
            Dim lastRowVisible As Integer
            lastRowVisible = FGrade.Rows.GetLastRow(DataGridViewElementStates.Displayed)
            If lastRowVisible > -1 Then
                Dim ManObj As Rectangle
                Dim tamanhoLinhas As Integer
                ManObj = FGrade.GetRowDisplayRectangle(lastRowVisible, True)
                tamanhoLinhas = ManObj.Height + 1
                tamanhoColunas -= (FGrade.Rows(lastRowVisible).Height - tamanhoLinhas)
            End If
        End If

        HGrade.Parent.Height = tamanhoColunas
        Dim contr As Panel = CType(Me.Controls("Result").Controls("PDados"), Panel)

        ' Each label in PDados is passed to BorderGrid with FGrade, and TopdgHeader is paired with
        ' dgHeader.
        For Each lbl As Label In contr.Controls.OfType(Of Label)
            BorderGrid(FGrade, lbl)
        Next

        Dim labGrid As Label = CType(Me.Controls("Result").Controls("PHeader").Controls("TopdgHeader"), Label)
        BorderGrid(dgHeader, labGrid)

        dgHeader.EnterLeave = True
        FGrade.EnterLeave = True
        curVisao = sender

        ' Tools is re-enabled only when the search returned rows.
        Me.Controls("Result").Controls("Tools").Enabled = (dtPesquisa.Rows.Count > 0)

        query = ""

        AddHandler dgHeader.CellPainting, AddressOf HeaderCellPaint
        ' The header grid is put into its unfocused state directly, without waiting for a focus
        ' event.
        DG_LostFocus(dgHeader, System.EventArgs.Empty)

        Return True
    End Function


    ''' <summary>
    ''' The Get element in lPMR's Tag gives the query and number for GetQuery. The first returned
    ''' string is run as SQL. Each row read overwrites lPMR with column 0 and lPMP with column 1, so
    ''' the last row wins, and no rows leave the labels unchanged.
    ''' </summary>
    Private Sub CalcPM()
        '01/09/2023 - Exibe no formulario filha o Prazo Médio - Por causa da solicitação de crédito
        Dim contr = CType(Me.Controls("Dialog"), Panel)
        '-- Encontra o endereço
        Dim elem As XElement = XElement.Parse(contr.Controls("lPMR").Tag).Element("Get")

        Dim retorno As String() = GetQuery(Me.Name, elem.@query, elem.@number)

        ' An empty query string exits before the tooltips are set.
        If retorno(0) = "" Then Exit Sub
        Dim dtResult As DataTable
        dtResult = New DataTable

        Using sqlComm As New SqlCommand(retorno(0), ETL.Global.SQLConnect)
            Using myReader As SqlDataReader = sqlComm.ExecuteReader()

                While myReader.Read()
                    contr.Controls("lPMR").Text = myReader.Item(0)
                    contr.Controls("lPMP").Text = myReader.Item(1)

                End While

            End Using

        End Using

        ' The tooltips show the month window held in nPrazoPM.
        TTForm.SetToolTip(contr.Controls("lPMR"), "Prazo Médio de Recebimento - Documentos Emitidos nos Últimos " & nPrazoPM & " meses")
        TTForm.SetToolTip(contr.Controls("lPMP"), "Prazo Médio de Pagamento - Documentos Emitidos nos Últimos " & nPrazoPM & " meses")


        Exit Sub

    End Sub

    ''' <summary>
    ''' Follows the CalcPM pattern with lTI's Tag, writing column 0 followed by "%". The last row
    ''' read wins.
    ''' </summary>
    Private Sub CalcTI()
        '06/08/2024 - Exibe no formulario filha a Taxa de Inadimplencia - Por causa da solicitação de crédito
        Dim contr = CType(Me.Controls("Dialog"), Panel)
        '-- Encontra o endereço
        Dim elem As XElement = XElement.Parse(contr.Controls("lTI").Tag).Element("Get")

        Dim retorno As String() = GetQuery(Me.Name, elem.@query, elem.@number)

        ' An empty query string skips the reading step and the tooltip.
        If retorno(0) = "" Then Exit Sub
        Dim dtResult As DataTable
        dtResult = New DataTable

        Using sqlComm As New SqlCommand(retorno(0), ETL.Global.SQLConnect)
            Using myReader As SqlDataReader = sqlComm.ExecuteReader()

                While myReader.Read()
                    contr.Controls("lTI").Text = myReader.Item(0) & "%"

                End While

            End Using

        End Using
        'Taxa de inadimplência (TI) = (Total dos pagamentos pendentes entre 1 a 30 dias / Total que deveria ter ser recebido nesse período) x 100
        TTForm.SetToolTip(contr.Controls("lTI"), String.Format("Taxa de inadimplência (TI) = (Total dos pagamentos pendentes entre {0} a {1} dias / Total que deveria ter ser recebido nesse período) x 100", nDIniTI, nDMaxTI))


        Exit Sub

    End Sub

End Class
