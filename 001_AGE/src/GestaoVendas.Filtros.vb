' Provides the grid tools of the sales screen: status filtering, pick lists for grouping,
' comparison operators and integration targets, row filtering and sorting of the results grid, and
' hand-off of the selected row to the order and stock reservation forms. Pick lists share one
' pattern: a small DataTable is shown through ETL.ETLBrowse styled by the GridStyle label's Tag
' XML, and success is read back from the sender's Tag afterwards. FilterTable and SortTable work
' on dtPesquisa.DefaultView, keep dgHeader scrolled and positioned in step with FGrade, and store
' the filtered row in the shared nRowSelect field. The comparison operator used by FilterTable
' comes from the Operador control, which EscCompare fills after a choice in the ShowCompare list.
Imports System.Reflection
Imports AGE.AGEClass
Imports OForm

Partial Public Class GestaoVendas
    Inherits System.Windows.Forms.Form

#Region "Cabeçalho"

    Private Function ShowAgrupar(ByVal sender As Control) As Boolean

        ' The sender's relation attribute picks which TextBox controls (by their notify attribute)
        ' become rows of the grouping list, each with its caption and anumber.
        Dim relation As String = XETag.Attribute(sender, "relation")
        Dim ctrMatriz As IEnumerable(Of Control) = XETag.ControlsEntry(Me.Controls.OfType(Of Control), New List(Of Control), {"TextBox"}, "notify", {relation}, "[")
        Dim dtAgrupa As New DataTable
        dtAgrupa.Columns.Add("Agrupa", GetType(String))
        dtAgrupa.Columns.Add("AgrupaNr", GetType(String))

        For Each ctr As Control In ctrMatriz
            dtAgrupa.Rows.Add(XETag.Caption(ctr), XETag.Attribute(ctr, "anumber"))
        Next

        Dim BrowseStyle = New XElement(XElement.Parse(CType(Me.Controls("GridStyle"), Label).Tag))
        Dim Browse = New ETL.ETLBrowse With {
            .ShowInTaskbar = False
        }
        Browse.ShowBrowse(sender, BrowseStyle, dtAgrupa)
        Browse.Dispose()

        dtAgrupa.Clear()
        dtAgrupa.Dispose()

        ' The Tag is parsed again after the browse closes, so the result is whatever Browse/choice
        ' holds at that moment; it is True only for the exact text "true".
        Dim CtrControl = New XElement(XElement.Parse(sender.Tag.ToString))

        Return CtrControl.Element("Browse").Attribute("choice").Value = "true"

    End Function

    Private Sub MountInStatus()

        ' Status values that are not listed, including empty text, leave the array empty, so
        ' InStatus ends up as an empty string.
        Dim nStatusNr() As Integer = {}
        Dim InStatus As String = ""

        With Controls("Dialog").Controls("Pesquisas")
            Select Case .Controls("pdStatusNr").Text

                Case ""
                    ' TODOS

                    ' ABERTOS
                Case "0"
                    nStatusNr = {-2}

                    ' PENDENTES
                Case "1"
                    nStatusNr = {-1, 0, 105, 1}

                    ' EXPEDIÇÃO
                Case "2", "3", "4"
                    nStatusNr = {100, 150}
                    ' CONCLUIDOS
                Case "5"
                    nStatusNr = {101, 151}

            End Select
        End With

        ' Each code is padded to three digits and joined with commas; for "1" the list -1,0,105,1
        ' gives "-001,000,105,001" after the trailing comma is trimmed.
        For Each iNr As Integer In nStatusNr
            InStatus &= $"{Format(iNr, "000")},"
        Next

        Controls("InStatus").Text = InStatus.Trim(",")

    End Sub

#End Region

#Region "GridCompare"

    Private Sub FGrade_DataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs)

        With FGrade
            .SuspendLayout()

            .ResumeLayout()
        End With

    End Sub

    Private Function EscCompare(sender As Control, dgr As DataGridViewRow) As Boolean

        sender.Text = dgr.Cells(sender.Name).FormattedValue
        CType(sender, Galdenix.Button).TipLabel = dgr.Cells("Descricao").FormattedValue

        ' This relies on CompareQuery having a property named like the displayed description with
        ' spaces removed, e.g. a CompareSymbol property A_B is listed as "A B" and looked up here
        ' as AB.
        Dim sPropriedade As String = dgr.Cells("Descricao").FormattedValue.ToString.Replace(" ", "")
        Dim Query As New CompareQuery
        Controls("Operador").Text = Query.GetType.GetProperty(sPropriedade).GetValue(Query, Nothing)

        Return True

    End Function

    Private Function ShowCompare(sender As Galdenix.Button) As Boolean

        Dim Operatore = New CompareSymbol
        Dim dtCompara = New DataTable
        Dim nReg As Integer = 0

        dtCompara.Columns.Add("Compara", GetType(String))
        dtCompara.Columns.Add("Descricao", GetType(String))

        ' Only read-write properties of CompareSymbol become options; each one's value goes to
        ' Compara, and its name, with underscores turned into spaces, goes to Descricao.
        For Each prop As PropertyInfo In Operatore.GetType.GetProperties.Where(Function(pi) pi.CanRead AndAlso pi.CanWrite)
            Dim value As Object = prop.GetValue(Operatore, Nothing)
            dtCompara.Rows.Add()
            dtCompara.Rows(nReg)("Compara") = value
            dtCompara.Rows(nReg)("Descricao") = prop.Name.Replace("_", " ")
            nReg += 1
        Next

        Dim BrowseStyle = New XElement(XElement.Parse(CType(Controls("GridStyle"), Label).Tag))
        Dim Browse = New ETL.ETLBrowse With {
            .ShowInTaskbar = False
        }
        Browse.ShowBrowse(sender, BrowseStyle, dtCompara)
        Browse.Dispose()

        dtCompara.Clear()
        dtCompara.Dispose()

        Dim CtrControl = New XElement(XElement.Parse(sender.Tag.ToString))

        Return CtrControl.Element("Browse").Attribute("choice").Value = "true"

    End Function

    Private Function DefineFilter(columnName As String, operador As String, cellValue As Object) As (String, String)

        Dim sFiltro As String = ""
        Dim sTexto As String = ""
        Dim bNumeric As Boolean

        ' A null cell gives a filter only for "=" and "<>". Any other operator returns an empty
        ' filter, which FilterTable treats as showing all rows.
        If IsDBNull(cellValue) Then
            If operador = "=" Then
                sFiltro = $"{columnName} IS NULL"
                sTexto = $"{operador} 'Vazio'"
            ElseIf operador = "<>" Then
                sFiltro = $"{columnName} IS NOT NULL"
                sTexto = $"{operador} 'Vazio'"
            End If

        Else
            bNumeric = Funcs.IsNumeric(cellValue)
            If bNumeric Then
                ' Numbers are written unquoted through Aplicacao.DBNumber. Other values are quoted
                ' with single quotes doubled, so a'b becomes 'a''b' and stays one literal in the
                ' RowFilter expression.
                sFiltro = $"{columnName} {operador} {Aplicacao.DBNumber(cellValue)}"
            Else
                sFiltro = $"{columnName} {operador} '{Replace(CStr(cellValue), "'", "''")}'"
            End If
            sTexto = $"{operador} {cellValue}"

        End If

        ' The returned caption text shows booleans as Sim/Não; the filter expression itself keeps
        ' the raw value.
        Return (sFiltro, sTexto.Replace("True", "Sim").Replace("False", "Não"))

    End Function

    ''' <summary>
    ''' Works as a toggle: with a filter active it clears it and returns to the row saved in
    ''' nRowSelect; otherwise it filters on the current cell's column, value and Operador.
    ''' </summary>
    Private Function FilterTable(sender As Galdenix.Button) As Boolean

        Dim ColumnIndex As Integer = If(FGrade.CurrentCell Is Nothing, 0, FGrade.CurrentCell.ColumnIndex)
        Dim FRowCurrent As Integer = 0
        FGrade.EnterLeave = False

        If dtPesquisa.DefaultView.RowFilter <> "" Then
            dtPesquisa.DefaultView.RowFilter = ""
            HGrade.Text = clsPesquisa.header
            FRowCurrent = nRowSelect

        ElseIf Not FGrade.CurrentCell Is Nothing Then

            Dim FilterCmd As (String, String) = DefineFilter(FGrade.CurrentCell.OwningColumn.Name, Controls("Operador").Text, FGrade.CurrentCell.Value)

            nRowSelect = FGrade.CurrentRow.Index
            If FilterCmd.Item1 <> "" Then
                HGrade.Text = $"{clsPesquisa.header} - {FGrade.CurrentCell.OwningColumn.HeaderText} {FilterCmd.Item2}"
            Else
                HGrade.Text = clsPesquisa.header
                ' With no filter expression nothing is hidden, so the cursor stays on the same row
                ' instead of jumping to the first one.
                FRowCurrent = nRowSelect
            End If

            ' When a real filter is set, FRowCurrent stays 0, so the cursor goes to the first row
            ' of the filtered view.
            dtPesquisa.DefaultView.RowFilter = FilterCmd.Item1

        Else
            Return True

        End If

        If FGrade.Rows.Count > 0 Then
            If Not String.IsNullOrEmpty(clsPesquisa.colresize) Then ResizeCol()
            ' The column index was taken before filtering, so the cursor keeps its column.
            ' dgHeader is then aligned to the same scroll offset and column so the header grid
            ' stays lined up.
            FGrade.CurrentCell = FGrade(ColumnIndex, FRowCurrent)

            dgHeader.EnterLeave = False
            dgHeader.HorizontalScrollingOffset = FGrade.HorizontalScrollingOffset
            dgHeader.CurrentCell = dgHeader(FGrade.CurrentCell.OwningColumn.Name, 0)
            FGrade.LeaveCell = True

        End If

        If clsPesquisa.rowtotal > 0 Then
            If dtPesquisa.DefaultView.RowFilter = "" Then
                OGrid.Funcs.SumRowsCols(dgHeader, dtPesquisa, clsPesquisa.rowtotal - 1)
            Else
                ' When filtered, totals are computed from a copy of the visible rows only, so
                ' dgHeader sums match what the grid shows.
                OGrid.Funcs.SumRowsCols(dgHeader, dtPesquisa.DefaultView.ToTable, clsPesquisa.rowtotal - 1)
            End If
        End If

        Return True

    End Function

    Private Function OrderTable(sender As Galdenix.Button) As Boolean

        Dim Direcao As String = XETag.Attribute(sender, "defaultvalue")
        Dim CtrFriend As String = XETag.Attribute(sender, "friend")

        Dim sHeader As String = SortTable(Direcao)

        TTForm.SetToolTip(sender, sHeader)
        ' The sender gets the sort caption as its tooltip and the paired button in the friend
        ' attribute is cleared, so only the active direction shows a tooltip.
        TTForm.SetToolTip(sender.Parent.Controls(CtrFriend), "")

        Return True

    End Function

    Private Function SortTable(Direcao As String) As String

        Dim sCaption As String = ""

        With FGrade
            .EnterLeave = False
            ' This needs FGrade.CurrentCell to be set; the row and column are restored after
            ' sorting.
            Dim RowIndex As Integer = .CurrentCell.RowIndex
            Dim ColumnIndex As Integer = .CurrentCell.ColumnIndex
            ' xorder is appended as a secondary key. For example, column Data, a direction of "
            ' DESC" and xorder ",PedidoNr" give "Data DESC,PedidoNr".
            dtPesquisa.DefaultView.Sort = .Columns(ColumnIndex).Name & Direcao & clsPesquisa.xorder.ToString

            ' If the sorted column is the same as the secondary key, xorder is left out of the
            ' caption so the column name does not appear twice.
            If "," & .Columns(ColumnIndex).Name.ToLower = clsPesquisa.xorder.ToString.ToLower Then
                sCaption = .Columns(ColumnIndex).HeaderText.Replace(vbCr, "")
            Else
                sCaption = .Columns(ColumnIndex).HeaderText.Replace(vbCr, "") & clsPesquisa.xorder.ToString
            End If

            .CurrentCell = FGrade(ColumnIndex, RowIndex)
            dgHeader.EnterLeave = False
            dgHeader.HorizontalScrollingOffset = .HorizontalScrollingOffset
            dgHeader.CurrentCell = dgHeader(.CurrentCell.OwningColumn.Name, 0)
            .Focus()
            .LeaveCell = True

        End With

        Return sCaption

    End Function

    Private Function GetOrigem(sender As Galdenix.Button) As Boolean

        If FGrade.CurrentRow Is Nothing Then Return True

        ' The order form is found by name among the open forms; if none is open a new one is
        ' shown, owned by this form's owner.
        Dim FormPai As Form = Application.OpenForms().Cast(Of Form).Where(Function(x) x.Name = My.Forms.PedidoVenda.Name).FirstOrDefault
        If FormPai Is Nothing Then
            FormPai = New PedidoVenda
            FormPai.Show(Owner)

            ' The count is checked again after Show, and this returns early if no order form
            ' stayed open.
            Dim nFormQty = Application.OpenForms().Cast(Of Form).Where(Function(x) x.Name = My.Forms.PedidoVenda.Name).Count
            If nFormQty = 0 Then
                Return True
            End If

        End If
        FormPai.Select()

        With FGrade.CurrentRow
            ' previne dupla chamada
            FormsMetodo("CancelInput", FormPai, {False})
            ' The keys are set only after CancelInput, then GetPedido is called with this form's
            ' handle to load the order, and focus comes back here.
            FormPai.Controls("Serie").Text = .Cells("Serie").FormattedValue
            FormPai.Controls("PedidoNr").Text = .Cells("PedidoNr").Value
            FormsMetodo("GetPedido", FormPai, {Handle})
        End With

        MyBase.Select()

        Return True

    End Function

    Private Function ShowIntegrar(sender As Control) As Boolean

        Dim dtOpcao = New DataTable
        dtOpcao.Columns.Add(New DataColumn("Opcao"))
        dtOpcao.Rows.Add("Pedido de Compra")
        dtOpcao.Rows.Add("Pedido de Venda")

        Dim BrowseStyle = New XElement(XElement.Parse(CType(Controls("GridStyle"), Label).Tag))
        Using Browse = New ETL.ETLBrowse With {
            .ShowInTaskbar = False
        }
            Browse.ShowBrowse(sender, BrowseStyle, dtOpcao)
        End Using

        Dim CtrControl = New XElement(XElement.Parse(sender.Tag.ToString))

        Return CtrControl.Element("Browse").Attribute("choice").Value = "true"

    End Function

    Private Function EscIntegrar(sender As Control, dgr As DataGridViewRow) As Boolean

        Cursor = System.Windows.Forms.Cursors.WaitCursor

        ' The option text must match the literals added in ShowIntegrar; any other text does
        ' nothing.
        Dim PedidoTipo = dgr.Cells(0).FormattedValue
        Select Case PedidoTipo

            Case "Pedido de Compra"
                Call PopPedidoCompra()

            Case "Pedido de Venda"
                Call PopPedidoVenda()

            Case Else

        End Select

        Cursor = System.Windows.Forms.Cursors.Default

        Return True

    End Function

    Private Function PopPedidoCompra() As Boolean

        Dim PedCompra As PedidoCompra = Application.OpenForms().Cast(Of Form).Where(Function(x) x.Name = My.Forms.PedidoCompra.Name).FirstOrDefault
        Dim bOK = False
        If PedCompra Is Nothing = True Then
            MessageBox.Show("Necessário abrir formulário Pedido de Compra e preencher os dados do cabeçalho",
                           Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        ElseIf Pedidos.GetEventoPronto(PedCompra.Controls.OfType(Of Control), "insert", "ev.", False) = False Then
            Exit Function

        Else
            Dim Visu As String = ""
            ' Products are passed by the Codigo and Qtde columns; a price column is passed only
            ' when the grid has PrecoVendido, otherwise an empty name.
            If FGrade.Columns.Contains("PrecoVendido") Then Visu = "PrecoVendido"
            PedCompra.InvokePopulateProdutos(FGrade, "Codigo", "Qtde", Visu)
            bOK = True

        End If

        Return bOK

    End Function

    Private Function PopPedidoVenda() As Boolean

        Dim PedVenda As PedidoVenda = Application.OpenForms().Cast(Of Form).Where(Function(x) x.Name = My.Forms.PedidoVenda.Name).FirstOrDefault
        Dim bOK = False
        If PedVenda Is Nothing = True Then
            MessageBox.Show("Necessário abrir formulário Pedido de Venda e preencher os dados do cabeçalho",
                           Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        ElseIf Pedidos.GetEventoPronto(PedVenda.Controls.OfType(Of Control), "insert", "ev.", False) = False Then
            Exit Function

        Else
            Dim Visu As String = ""
            If FGrade.Columns.Contains("PrecoVendido") Then Visu = "PrecoVendido"
            PedVenda.InvokePopulateProdutos(FGrade, "Codigo", "Qtde", Visu)
            bOK = True
        End If

        Return bOK
    End Function

    Private Function TemLimiteCredito(dgr As DataGridViewRow) As Boolean

        Dim bOK As Boolean = True

        ' Credit is checked only when the order generates an invoice, the customer has credit
        ' control, and the order is not released by rules; otherwise the result is True.
        If dgr.Cells("GeraFatura").Value = 1 And dgr.Cells("ControlaCredito").Value = 1 And Not CBool(dgr.Cells("LiberadoRegras").FormattedValue) Then
            Dim sLimit As Decimal = dgr.Cells("LimiteCredito").Value
            Dim sLimitUsado As Decimal = Financeira.Credito.GetCliCredUtilizado(dgr.Cells("ColaboradorNr").Value)
            ' Available credit is the limit minus what is already used. For example, a limit of
            ' 1000 with 700 used leaves 300, and an order of 350 gives -50, so the warning shows
            ' and the result is False.
            Dim sLimitTotal As Decimal = sLimit - sLimitUsado

            If (sLimitTotal - dgr.Cells("vFinanceiro").Value) < 0 Then

                MessageBox.Show("Pedido com valor maior do que limite de crédito disponível.",
                       Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                bOK = False
            End If
        End If

        Return bOK

    End Function

    Private Function ShowControlForm(sender As Control) As IntPtr

        Dim CtrControl = New XElement(XElement.Parse(sender.Tag.ToString))
        ' The Show element is a comma list, e.g. "A,B,C": A is made visible, B and C are hidden,
        ' and A's window handle is returned.
        Dim CtrShow = CtrControl.Element("Show").Value.Split(",")
        Dim CtrControlHide As Control = Controls(CtrShow(0))
        CtrControlHide.Visible = True
        For i = 1 To CtrShow.Count - 1
            Controls(CtrShow(i)).Visible = False
        Next

        Return CtrControlHide.Handle

    End Function

#End Region

#Region "InReserva"

    Public Sub InvokePopReservado(value As Boolean)
        ' This writes to the DataRow behind the current grid row, so the change goes into
        ' dtPesquisa and not only the cell.
        Dim dataRow As DataRow = FGrade.CurrentRow.DataBoundItem.Row
        dataRow("Reservado") = value
    End Sub

    Public Sub InvokeSetControlsReserva()
        Call SetControlsReserva()
    End Sub

    Private Sub SetControlsReserva()

        Dim drg = FGrade.CurrentRow
        ' Fields from the current row are copied into the Dialog container of the default
        ' ReservaEstoque instance. Setting FPai to Nothing only drops the local reference.
        Dim FPai = My.Forms.ReservaEstoque.Controls("Dialog")
        FPai.Controls("PVendaNr").Text = drg.Cells("PVendaNr").FormattedValue
        FPai.Controls("Serie").Text = drg.Cells("Serie").FormattedValue
        FPai.Controls("PedidoNr").Text = drg.Cells("PedidoNr").FormattedValue
        FPai.Controls("ColaboradorNr").Text = drg.Cells("ColaboradorNr").FormattedValue
        FPai.Controls("Colaborador").Text = drg.Cells("NomeCurto").FormattedValue
        FPai.Controls("NATOP").Text = drg.Cells("NATOP").FormattedValue
        FPai.Controls("MovimentoNr").Text = drg.Cells("MovimentoNr").FormattedValue
        CType(FPai.Controls("Reservado"), Galdenix.Check).Checked = drg.Cells("Reservado").Value
        FPai = Nothing

    End Sub

#End Region


End Class
