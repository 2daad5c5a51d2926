' Filters, sorts and exports the grid FGrade, whose rows come from dtPesquisa's DefaultView, so
' changing RowFilter or Sort on that view changes what the grid shows. It also fills the Operacao,
' Uso and Status check lists and opens the history and report browse dialogs. FilterTable stores
' the row index in nRowSelect when it applies a filter and returns to that row when the filter is
' cleared; clsPesquisa supplies the caption, the sort suffix, the column-resize and total-row
' settings. SetComps must succeed first, because the list fillers and GetTable query through
' ETL.Global.SQLConnect. GetTable and StringDataRowParameters turn a button's Tag XML into a
' parameterized query.
Partial Public Class GestaoNF
    Inherits Form

    ''' <summary>
    ''' Works as a toggle: with no filter it filters dtPesquisa on the current cell's column,
    ''' operator and value, and with a filter already set it removes it. Returns False only when no
    ''' filter can be built, leaving the view unchanged.
    ''' </summary>
    Private Function FilterTable(ByVal sender As Galdenix.Button) As Boolean
        VisiblePanels(OForm.XETag.Attribute(sender, "notify"))
        Dim dg As MeGrid.Grid = FGrade
        dg.EnterLeave = False
        Dim ftr As String = ""
        Dim nRowSF As Integer = 0
        ' -1 records that the grid had no current cell before the view was refiltered.
        Dim CurrentCell As Integer = -1
        Dim ldtf As Label = Me.Controls("Result").Controls("Tools").Controls("HGrade")
        If dg.CurrentCell IsNot Nothing Then
            CurrentCell = dg.CurrentCell.ColumnIndex
        End If
        If dtPesquisa.DefaultView.RowFilter = "" Then
            If dg.CurrentCell Is Nothing Then Return False
            ' Caption text such as header "Valor", operator "=" and cell "10,00" giving
            ' "Valor=10,00"; vbCr is removed from multi-line headers.
            Dim columnname As String = dg.Columns(dg.CurrentCell.ColumnIndex).HeaderText.Replace(vbCr, "") + Me.Controls("Operador").Text & dg.Rows(dg.CurrentCell.RowIndex).Cells(dg.CurrentCell.ColumnIndex).FormattedValue
            If dg.Rows(dg.CurrentCell.RowIndex).Cells(dg.CurrentCell.ColumnIndex).FormattedValue = "" Then
                Dim mType As Type = dg.Columns(dg.CurrentCell.ColumnIndex).ValueType
                If mType = GetType(String) Then
                    Select Case Me.Controls("Operador").Text
                        Case "=", "<>"
                            ' For column Nome, "=" gives "Nome='' or Nome Is Null" and "<>" gives
                            ' "Nome<>'' and Not Nome Is Null", so empty text and null are treated
                            ' alike.
                            ftr = dg.CurrentCell.OwningColumn.Name + Me.Controls("Operador").Text + "'" + "'" + If(Me.Controls("Operador").Text = "=", " or ", " and Not ") + dg.CurrentCell.OwningColumn.Name + " Is Null"
                            columnname = columnname + " - Vazio"
                        Case Else
                            ' Ordering operators make no sense against an empty string, so nothing
                            ' is filtered.
                            Return False
                    End Select
                Else
                    columnname = dg.Columns(dg.CurrentCell.ColumnIndex).HeaderText.Replace(vbCr, "") + Me.Controls("Operador").Text + "Vazio"
                    Select Case Me.Controls("Operador").Text
                        Case "<>"
                            ' A blank non-text cell can only be null: "<>" keeps the non-null
                            ' rows, and every other operator keeps the null rows.
                            ftr = "Not " + dg.CurrentCell.OwningColumn.Name + " Is Null"
                        Case Else
                            ftr = dg.CurrentCell.OwningColumn.Name + " Is Null"
                    End Select
                End If
            Else
                Select Case dg.Columns(dg.CurrentCell.ColumnIndex).ValueType
                    Case GetType(Decimal), GetType(Double), GetType(Integer)
                        ' Both sides are converted to System.Decimal so that Decimal, Double and
                        ' Integer columns compare as numbers. The cell's formatted text goes
                        ' through Aplicacao.DBNumber first.
                        ftr = "Convert(" + dg.CurrentCell.OwningColumn.Name + ",System.Decimal)" + Me.Controls("Operador").Text + "Convert(" + Aplicacao.DBNumber(dg.CurrentCell.FormattedValue) + ",System.Decimal)"
                    Case GetType(String)
                        Select Case Me.Controls("Operador").Text
                            Case "=", "<>"
                                ' Single quotes are doubled for the filter syntax, so O'Brien
                                ' becomes 'O''Brien'.
                                ftr = dg.CurrentCell.OwningColumn.Name + Me.Controls("Operador").Text + "'" + dg.CurrentCell.Value.ToString.Replace("'", "''") + "'"
                            Case Else
                                Return False
                        End Select
                    Case Else
                        ' Any other type, such as a date, is compared against the cell value's
                        ' text in quotes.
                        ftr = dg.CurrentCell.OwningColumn.Name + Me.Controls("Operador").Text + "'" + dg.CurrentCell.Value.ToString + "'"
                End Select
                ftr = ftr
            End If
            ldtf.Text = clsPesquisa.header + " - " + columnname
            ' Saved before filtering, because the filtered view renumbers the rows; clearing the
            ' filter later returns to this index.
            nRowSelect = FGrade.CurrentRow.Index
            dtPesquisa.DefaultView.RowFilter = ftr
        Else
            dtPesquisa.DefaultView.RowFilter = ""
            ldtf.Text = clsPesquisa.header
            ' Only the clearing path restores the saved row. After a filter is applied, nRowSF
            ' stays 0, so selection goes to the first filtered row.
            nRowSF = nRowSelect
        End If
        If FGrade.Rows.Count > 0 Then
            If Not String.IsNullOrEmpty(clsPesquisa.colresize) Then
                ResizeCol()
            End If
            If dg.CurrentCell IsNot Nothing Then
                ' With no earlier current cell, the first displayed cell is used; otherwise the
                ' same column is kept at row nRowSF.
                If CurrentCell = -1 Then
                    dg.CurrentCell = CType(Me.FGrade, MeGrid.Grid).FirstDisplayedCell
                Else
                    dg.CurrentCell = CType(Me.FGrade, MeGrid.Grid)(CurrentCell, nRowSF)
                End If
                dg.CurrentCell.Selected = True
            End If
            dg.Focus()
            dg.LeaveCell = True
        Else
            dg.Focus()
        End If
        dg = Nothing
        ' rowtotal is a 1-based setting, passed to SumRowsCols as a 0-based index. A filtered view
        ' is first copied with ToTable so that only the visible rows are summed.
        If clsPesquisa.rowtotal > 0 Then
            If dtPesquisa.DefaultView.RowFilter = "" Then
                SumRowsCols(dgHeader, dtPesquisa, clsPesquisa.rowtotal - 1)
            Else
                Dim dtView As DataView = dtPesquisa.DefaultView
                Dim nTable As DataTable = dtView.ToTable()
                SumRowsCols(dgHeader, nTable, clsPesquisa.rowtotal - 1)
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Sorts dtPesquisa by the current column, then by clsPesquisa.xorder, and returns caption
    ''' text. For column "Data", Direcao " desc" and xorder ",PedidoNr", the sort is "Data
    ''' desc,PedidoNr".
    ''' </summary>
    Private Function SortTable(ByVal Direcao As String) As String
        Dim Select_order As String = ""
        Dim dg As MeGrid.Grid = FGrade
        dg.EnterLeave = False
        Dim iRowL As Integer = dg.CurrentCell.RowIndex
        Dim iCellL As Integer = dg.CurrentCell.ColumnIndex
        dtPesquisa.DefaultView.Sort = dg.Columns(dg.CurrentCell.ColumnIndex).Name + Direcao + clsPesquisa.xorder.ToString()
        ' When xorder is just the current column with a leading comma, the comparison ignores case
        ' and only the header is returned, so the column is not named twice.
        If "," + dg.Columns(dg.CurrentCell.ColumnIndex).Name.ToLower() = clsPesquisa.xorder.ToString().ToLower() Then
            Select_order = dg.Columns(dg.CurrentCell.ColumnIndex).HeaderText.Replace(vbCr, "")
        Else
            Select_order = dg.Columns(dg.CurrentCell.ColumnIndex).HeaderText.Replace(vbCr, "") + clsPesquisa.xorder.ToString()
        End If
        ' Sorting moves the rows, so the cell is set again in the same column at the current row
        ' index.
        dg.CurrentCell = Me.FGrade(iCellL, dg.CurrentCell.RowIndex)
        dg.Focus()
        dg.LeaveCell = True
        dg = Nothing
        Return Select_order
    End Function
    ''' <summary>
    ''' Writes the stored XML of up to 100 selected rows to files in a folder the user picks. It
    ''' returns True on every path, including cancel and the message-only paths.
    ''' </summary>
    Private Function Exportaxml(ByVal sender As Galdenix.Button) As Boolean
        If Me.FGrade.SelectedRows.Count = 0 Then
            Call MessageBox.Show("Nenhum Comprovante selecionado.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        ElseIf Me.FGrade.SelectedRows.Count > 100 Then
            Call MessageBox.Show("Limite máximo de linhas a Exportar = 100.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            Cursor = System.Windows.Forms.Cursors.WaitCursor
            Dim workpath As String = "" : Dim dresult As DialogResult
            Using fdl = New FolderBrowserDialog
                fdl.RootFolder = Environment.SpecialFolder.MyComputer
                fdl.SelectedPath = AppDomain.CurrentDomain.BaseDirectory
                dresult = fdl.ShowDialog
                If dresult = DialogResult.OK Then
                    workpath = fdl.SelectedPath
                End If
            End Using
            ' Cancelling the folder dialog leaves workpath empty, so the method ends before any
            ' query and resets the cursor.
            If workpath = "" Then Cursor = System.Windows.Forms.Cursors.Default : Return True
            Dim Qry As String = "Select ComprovanteXML,Serie,PedidoNr From PedidoVXML"
            Dim Qwh As String = " Where Concat(Serie,'|',PedidoNr) In ("
            Dim vlrs01 As String = ""
            Dim pars As New List(Of SqlClient.SqlParameter)
            Dim Params As Integer = 0
            For Each dgrow As DataGridViewRow In Me.FGrade.SelectedRows
                ' Only rows marked both as NFe and as having XML in the database are queried; the
                ' others are skipped without a message.
                If dgrow.Cells("EhNFe").Value = 1 And dgrow.Cells("XMLInBD").Value = 1 Then
                    vlrs01 = vlrs01 + String.Format("@p{0},", Params)
                    ' The key is Serie and PedidoNr joined as text with "|" between them, to match
                    ' Concat(Serie,'|',PedidoNr) in the SQL. For example, Serie "1" and PedidoNr 234
                    ' give "1|234". Each key is its own parameter, @p0, @p1 and so on.
                    pars.Add(New SqlClient.SqlParameter(String.Format("@p{0}", Params), dgrow.Cells("Serie").Value.ToString + "|" + dgrow.Cells("PedidoNr").Value.ToString))
                    Params += 1
                End If
            Next
            If vlrs01 <> "" Then
                ' Closes the IN list. For example, "@p0,@p1," becomes "@p0,@p1)".
                vlrs01 = String.Format("{0})", vlrs01.TrimEnd(","c))
                Dim dtXML As New DataTable
                Using adx As New SqlClient.SqlDataAdapter(Qry + Qwh + vlrs01, ETL.Global.SQLConnect)
                    adx.SelectCommand.Parameters.AddRange(pars.ToArray)
                    adx.Fill(dtXML)
                End Using
                ' Rows.Find needs a primary key, so dtPesquisa is keyed on Serie and PedidoNr to
                ' map each fetched XML back to its grid row.
                Me.dtPesquisa.PrimaryKey = {Me.dtPesquisa.Columns("Serie"), Me.dtPesquisa.Columns("PedidoNr")}
                Dim dtOrg As DataRow
                ' The working directory is switched so the relative file names below are written
                ' into the chosen folder.
                FileIO.FileSystem.CurrentDirectory = workpath
                For Each drow As DataRow In dtXML.Rows
                    dtOrg = Me.dtPesquisa.Rows.Find({drow("Serie"), drow("PedidoNr")})
                    If dtOrg IsNot Nothing Then
                        ' Each file is named from the row's ComprovanteChave with "-nfe.xml" and
                        ' holds the decompressed XML. False overwrites any existing file of that
                        ' name.
                        FileIO.FileSystem.WriteAllText(dtOrg("ComprovanteChave").ToString + "-nfe.xml", AGECompress.StringCompressor.DecompressString(drow("ComprovanteXML").ToString), False)
                    End If
                Next
                Cursor = System.Windows.Forms.Cursors.Default
                ' The count shown is the number of XML rows fetched, including any that found no
                ' matching grid row and were not written.
                Call MessageBox.Show(String.Format("{0} Comprovante(s) exportado(s).", dtXML.Rows.Count), Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                Cursor = System.Windows.Forms.Cursors.Default
                Call MessageBox.Show("Nenhum Comprovante é NFe ou esta armezanado no Banco de Dados.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' A non-empty clsPesquisa.excelparam selects the parameterized export with the total-row
    ''' setting. Otherwise the whole grid is exported together with dgHeader.
    ''' </summary>
    Private Function ExportExcel(ByVal sender As Galdenix.Button) As Object
        If Me.clsPesquisa.excelparam IsNot Nothing AndAlso Me.clsPesquisa.excelparam <> "" Then
            Call AGEDocs.ExpExcel(Me.clsPesquisa.excelparam, Me.FGrade, Me.clsPesquisa.rowtotal.ToString, Me.HGrade.Text, Me.pathExcel, Nothing)
        Else
            Call AGEDocs.ExpExcelFull(Me.FGrade, Me.HGrade.Text, Me.pathExcel, 0, Me.dgHeader)
        End If
        Return True
    End Function
    Private Sub PopOperacao()
        Dim Qry As String = ""
        ' A movimentoNr of "0" means purchase operations checked against PedidoCompra; any other
        ' text means sales checked against PedidoVenda. Only operations used by at least one order
        ' are listed.
        If Me.Controls("Header").Controls("movimentoNr").Text = "0" Then
            Qry = "Select Operacao,OperacaoNr From Operacaocvp OP Where MovimentoNr=0 and OperacaoNr>-1 and comercial=1 " +
            "and EXISTS(select OperacaoNr from PedidoCompra PC where PC.OperacaoNr=OP.OperacaoNr) Order By Operacao desc"
        Else
            Qry = "Select Operacao,OperacaoNr From Operacaocvp OP Where MovimentoNr=1 and OperacaoNr>-1 and comercial=1 " +
            "and EXISTS(select OperacaoNr from PedidoVenda PV where PV.OperacaoNr=OP.OperacaoNr) Order By Operacao desc"
        End If
        Dim Operacao As New DataTable
        Using adp As New SqlClient.SqlDataAdapter(Qry, ETL.Global.SQLConnect)
            adp.Fill(Operacao)
        End Using
        ' Find searches nested containers as well, because the list need not be a direct child of
        ' the form.
        Dim xOperacao As CheckedListBox = Me.Controls.Find("Operacao", True).FirstOrDefault
        xOperacao.DataSource = Operacao
        xOperacao.DisplayMember = "Operacao"
        xOperacao.ValueMember = "OperacaoNr"
        xOperacao.CheckOnClick = True
        xOperacao.ClearSelected()
    End Sub
    Private Sub PopUso()
        Dim Qry As String = ""
        ' Follows the same movimentoNr rule as PopOperacao: usages appear only if some purchase or
        ' sales order refers to them.
        If Me.Controls("Header").Controls("movimentoNr").Text = "0" Then
            Qry = "Select Uso,UsoNr From CFOPUso US Where EXISTS(select usonr from PedidoCompra PC where PC.UsoNr=US.USONr) Order By Uso"
        Else
            Qry = "Select Uso,UsoNr From CFOPUso US Where EXISTS(select usonr from PedidoVenda PV where PV.UsoNr=US.USONr) Order By Uso"
        End If
        Dim Uso As New DataTable
        Using adp As New SqlClient.SqlDataAdapter(Qry, ETL.Global.SQLConnect)
            adp.Fill(Uso)
        End Using
        Dim xUso As CheckedListBox = Me.Controls.Find("Uso", True).FirstOrDefault
        xUso.DataSource = Uso
        xUso.DisplayMember = "Uso"
        xUso.ValueMember = "UsoNr"
        xUso.CheckOnClick = True
        xUso.ClearSelected()
    End Sub
    Private Sub PopStatus()
        Dim dt As New DataTable
        dt.Columns.Add("Status", GetType(String))
        dt.Columns.Add("StatusNr", GetType(Integer))
        ' Fixed status codes in display order. Each label is the AGENFe.Retorno name for that
        ' code, with underscores turned into spaces.
        Dim lstStatus As New List(Of Integer)({100, 150, 0, 1, 101, 151, 110, 105})
        For Each i In lstStatus
            dt.Rows.Add(System.Enum.Parse(GetType(AGENFe.Retorno), i).ToString.Replace("_", " "), i)
        Next
        Dim xStatus As CheckedListBox = Me.Controls.Find("Status", True).FirstOrDefault
        xStatus.DataSource = dt
        xStatus.DisplayMember = "Status"
        xStatus.ValueMember = "StatusNr"
        xStatus.CheckOnClick = True
        xStatus.ClearSelected()
    End Sub
    ''' <summary>
    ''' Returns False when there is no connection or GetParametros fails. The lists and the user
    ''' number are filled only after the parameters have loaded.
    ''' </summary>
    Private Function SetComps() As Boolean
        Dim ChkSet As Boolean = False
        If DBSQL.Funcs.CheckConnect Then
            Call AUTIOSQL.CurDecimal(1)
            If Not GetParametros() Then
                Return ChkSet
            End If
            ChkSet = True
            Call PopOperacao()
            Call PopUso()
            Call PopStatus()
            GetSemFinanceiro()
            Me.Controls("Dialog").Controls("UsuarioNr").Text = AGEDeclares.EPC.UserNr
        End If
        Return ChkSet
    End Function
    Private Function ConsultaSefaz(ByVal sender As Galdenix.Button) As Boolean
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Dim dra As Boolean = False
        Dim rowSelect As DataGridViewRow = FGrade.CurrentRow
        ' Select Case True runs the first case that is true, in order. With no connection nothing
        ' happens, non-NFe rows get a notice, and a key starts ConsultaChave. A receipt alone only
        ' shows the receipt number.
        Select Case True
            Case Not DBSQL.Funcs.CheckConnect
            Case rowSelect.Cells("EhNfe").Value = 0
                MsgBox("Opção disponível apenas para Nota Fiscal Eletrônica", MsgBoxStyle.Information, Text)
            Case Not rowSelect.Cells("ComprovanteChave").FormattedValue = ""
                dra = ConsultaChave(sender)
            Case Not rowSelect.Cells("ComprovanteRecibo").FormattedValue = ""
                Call MessageBox.Show($"Consulte a SEFAZ para obter a Chave de Acesso.{vbCr}Recibo {rowSelect.Cells("ComprovanteRecibo").FormattedValue}", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Case Else
                MsgBox("Sem argumento(s) para Consulta.", MsgBoxStyle.Information, Text)
        End Select
        rowSelect = Nothing
        FGrade.Focus()
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        ' True only when ConsultaChave ran and reported success.
        Return dra
    End Function
    Private Function ShowHistorico(ByVal sender As Galdenix.Button) As Boolean
        ' The current row's DataRow is the only source of query parameters for the "Browse" query.
        Dim dRowH As DataRow = CType(FGrade.CurrentRow.DataBoundItem, DataRowView).Row
        Dim dRows As New List(Of DataRow)({dRowH})
        Dim dtHistorico As New DataTable
        Call GetTable(sender, dtHistorico, dRows, "Browse")
        ' With no history rows, no dialog opens and False is returned.
        If dtHistorico.Rows.Count = 0 Then Return False
        Dim xi As New XElement(XElement.Parse(CType(Me.Controls("GridStyle"), Label).Tag))
        Using fget As ETL.ETLBrowse = New ETL.ETLBrowse
            fget.ShowInTaskbar = False
            fget.ShowBrowse(sender, xi, dtHistorico)
        End Using
        dtHistorico.Clear() : dtHistorico.Dispose()
        Dim xp As New XElement(XElement.Parse(Me.Tag.ToString))
        ' The result is read from the choice attribute in the form's Tag XML after the dialog
        ' closes.
        Return xp.Attribute("choice").Value = "true"
    End Function
    Private Function ShowReport(ByVal sender As Galdenix.Button) As Boolean
        Dim dtReport As New DataTable
        Dim strsql As String = "Select Descricao,Report,Params From Relatorio Where Form=@Form And Path=@Path Order By Descricao"
        Using adx As New SqlClient.SqlDataAdapter(strsql, ETL.Global.SQLConnect)
            adx.SelectCommand.Parameters.AddWithValue("@Form", If(Me.Name, ""))
            ' A null form name or nPesquisa is sent as an empty string, so the query still runs
            ' and simply matches no row.
            adx.SelectCommand.Parameters.AddWithValue("@Path", If(nPesquisa, ""))
            adx.Fill(dtReport)
        End Using
        ' With no report configured there is nothing to choose, which is not treated as a failure.
        If dtReport.Rows.Count = 0 Then Return True
        Dim xi As New XElement(XElement.Parse(CType(Me.Controls("GridStyle"), Label).Tag))
        Using fget As ETL.ETLBrowse = New ETL.ETLBrowse
            fget.ShowInTaskbar = False
            fget.ShowBrowse(sender, xi, dtReport)
        End Using
        dtReport.Clear() : dtReport.Dispose()
        Dim xp As New XElement(XElement.Parse(Me.Tag.ToString))
        Return xp.Attribute("choice").Value = "true"
    End Function
    Private Function EscReport(ByVal sender As Control, ByVal dgr As DataGridViewRow) As Boolean
        Cursor = System.Windows.Forms.Cursors.WaitCursor
        ' Packs the report name, its parameters and the grid caption into one tab-separated
        ' string.
        AGEDeclares.Mula.argReport = String.Format("{0}{1}{2}{3}{4}", dgr.Cells("Report").FormattedValue, vbTab,
            dgr.Cells("Params").FormattedValue, vbTab, Me.Controls("Result").Controls("Tools").Controls("HGrade").Text)
        ' "grid" makes the report take its values from the grid row first; the form's Tag comes
        ' back afterwards, as ShowReport reads the list's choice there.
        Dim FormTag = Me.Tag
        Me.Tag = "grid"
        My.Forms.FReport.MontarReport(Me.Controls, FGrade.CurrentRow, "", 1, "")
        Me.Tag = FormTag
        ' Disposing the default FReport instance makes the next My.Forms.FReport access create a
        ' new one.
        My.Forms.FReport.Dispose()
        Cursor = System.Windows.Forms.Cursors.Default
        Return True
    End Function
    ''' <summary>
    ''' Clears dt and refills it from the query that DBSQL.Funcs.GetQuery returns for this form and
    ''' the query and number attributes of the eGet element in sender's Tag. qGet(0) is the SQL and
    ''' qGet(1) the comma-separated parameter names.
    ''' </summary>
    Private Sub GetTable(ByVal sender As Control, ByVal dt As DataTable, ByVal Rows As List(Of DataRow), Optional ByVal eGet As String = "Get")
        dt.Rows.Clear()
        Dim xGet As XElement = XElement.Parse(sender.Tag).Element(eGet)
        Dim qGet() As String = DBSQL.Funcs.GetQuery(Me.Name, xGet.@query, xGet.@number)
        ' With no SQL the table stays empty, so callers see zero rows.
        If qGet(0) = "" Then Exit Sub
        Dim pars As List(Of SqlClient.SqlParameter) = StringDataRowParameters(qGet(1), Rows)
        ' The name list "Form" marks a query whose :Form: placeholder is replaced by this form's
        ' name in quotes.
        If qGet(1) = "Form" Then qGet(0) = qGet(0).Replace(":Form:", $"'{Me.Name}'")
        Using adp As New SqlClient.SqlDataAdapter(qGet(0), ETL.Global.SQLConnect)
            adp.SelectCommand.Parameters.AddRange(pars.ToArray)
            adp.Fill(dt)
        End Using
    End Sub
    ''' <summary>
    ''' Resolves each name in Qry in order: from a column of the given rows, then from a control of
    ''' that name, and otherwise as DBNull. For "Serie,PedidoNr,Data", where the row has Serie and
    ''' PedidoNr and a control is named Data, the first two come from the row and Data from the
    ''' control.
    ''' </summary>
    Private Function StringDataRowParameters(ByVal Qry As String, ByVal Rows As List(Of DataRow)) As List(Of SqlClient.SqlParameter)
        Dim Camp() As String = Qry.Split(","c)
        Dim pars As New List(Of SqlClient.SqlParameter)
        For Each row As DataRow In Rows
            For Each cam As String In Camp
                If row.Table.Columns.Contains(cam) Then
                    pars.Add(New SqlClient.SqlParameter($"@{cam}", row(cam)))
                    ' IsNot compares references, and cam is the very string taken from Camp, so
                    ' only that entry is dropped and later rows cannot add it twice. Reassigning
                    ' Camp does not disturb the loop, which keeps enumerating the array it started
                    ' with.
                    Camp = Camp.Where(Function(w) w IsNot cam).ToArray
                End If
            Next
        Next
        Dim CompCamp As New List(Of Control)
        For Each cao As String In Camp
            Dim Ctr As Control = Me.Controls.Find(cao, True).FirstOrDefault
            If Ctr IsNot Nothing Then
                CompCamp.Add(Ctr)
                Camp = Camp.Where(Function(w) w IsNot cao).ToArray
            End If
        Next
        ' The controls matched by name are passed to DBSQL.Funcs.CtrlsParameters together with
        ' pars.
        Call DBSQL.Funcs.CtrlsParameters(CompCamp, pars, False)
        For Each cao As String In Camp
            ' Names found in neither the rows nor the controls still get a parameter, set to
            ' DBNull.
            pars.Add(New SqlClient.SqlParameter($"@{cao}", DBNull.Value))
        Next
        Return pars
    End Function
    ''' <summary>
    ''' Returns the tuple (0, "", "") and does nothing else.
    ''' </summary>
    Private Function InsertEventos() As (Integer, String, String)
        Return (0, "", "")
    End Function
End Class
