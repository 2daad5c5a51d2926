' Loads a numbered "Romaneio" search into the order grid FGrade and a mirrored header grid
' dgHeader, and opens a selected order in the PedidoVenda form through reflection. GetPesquisa
' reads the query definition, rejects non-SELECT text and turns its JSON into clsPesquisa. It runs
' the query directly or through a method named in that JSON, binds dtPedidos, clones the columns
' into dgHeader, fills total rows and sizes both panels. HeaderCellPaint reads clsPesquisa.colspan
' and fixedcol, so it is attached only at the end of a successful load. EDTPedido calls
' PedidoVenda's non-public methods through FormsMetodo, and Response moves the current cell to the
' first row whose Serie and PedidoNr match the current row.
Imports System.Reflection
Imports Newtonsoft.Json

Partial Public Class Romaneios
  Inherits Form
#Region "Inicialização dos procedimentos do Frame"

#End Region
#Region "Controles do Procedimento"
#Region "Grade de Controles"
#Region "Manipulação Objetos DataGridView"
  ''' <summary>
  ''' Select Case True runs only the first case whose condition holds. The first two cases have
  ''' empty bodies, so they block editing without a message: a status whose three-digit form (5
  ''' becomes "005") is in AGENFe.CreateInStatus(), or a filled PVendaNr in the header while
  ''' MovimentoNr is not 1.
  ''' </summary>
  Private Sub EDTPedido(curcel As DataGridViewCell)
    Dim curow As DataGridViewRow = FGrade.CurrentRow
    ' Maps the grid row to its DataTable row through DataBoundItem, so the index stays right after
    ' the grid is sorted. GetPesquisa binds dtPedidos as the DataSource, so this index is valid in
    ' dtPedidos.
    Dim RowX As Integer = CType(FGrade.DataSource, DataTable).Rows.IndexOf(CType(curow.DataBoundItem, DataRowView).Row)
    Select Case True
      Case AGENFe.CreateInStatus().Contains(String.Format("{0:000}", dtPedidos.Rows(RowX)("ComprovanteStatus")))
      Case Controls("Header").Controls("PVendaNr").Text <> "" And Not dtPedidos.Rows(RowX)("MovimentoNr") = 1
      Case Not QSQL.UserApl.FormAcessos("PedidoVenda")
        MessageBox.Show("Acesso não autorizado", "Pedido de Venda", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
      Case Else
        ' Reuses an open PedidoVenda (matched by Name) instead of showing it again with this
        ' form's Owner.
        Dim appOpen As Integer = Application.OpenForms.Cast(Of Form).Count(Function(x) x.Name = PedidoVenda.Name)
        If appOpen > 0 Then
          PedidoVenda.Select()
        Else
          PedidoVenda.Show(Owner)
        End If
        ' Order matters: CancelInput runs first, then Serie and PedidoNr are written, and only
        ' then GetPedido runs, receiving this form's Handle.
        FormsMetodo("CancelInput", PedidoVenda, {False})
        PedidoVenda.Controls("Serie").Text = CStr(curow.Cells("Serie").FormattedValue)
        PedidoVenda.Controls("PedidoNr").Text = CStr(curow.Cells("PedidoNr").EditedFormattedValue)
        FormsMetodo("GetPedido", PedidoVenda, {Handle})
    End Select
  End Sub
  ''' <summary>
  ''' Finds a non-public instance method by name, ignoring case. If none matches, nothing runs and
  ''' True is still returned. Errors raised inside the target come wrapped in an outer exception, so
  ''' the inner message is shown and False is returned.
  ''' </summary>
  Private Function FormsMetodo(Metodo As String, F As Form, obj() As Object) As Boolean
    Dim Rt As Boolean = True
    Try
      Dim X As MethodInfo = F.GetType.GetMethod(Metodo, BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.InvokeMethod Or BindingFlags.IgnoreCase)
      If X IsNot Nothing Then X.Invoke(F, obj)
    Catch ex As Exception
      Rt = False
      MessageBox.Show(If(ex.InnerException, ex).Message, Metodo, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Try
    Return Rt
  End Function
  Private Sub Response(Hwnd As IntPtr)
    Dim serie As String = CStr(FGrade.CurrentRow.Cells("Serie").FormattedValue)
    Dim pedido As String = CStr(FGrade.CurrentRow.Cells("PedidoNr").FormattedValue)
    ' The LINQ And evaluates both comparisons. With duplicate Serie/PedidoNr pairs, the earliest
    ' row in grid order wins.
    Dim Rows = From r As DataGridViewRow In FGrade.Rows Where r.Cells("Serie").FormattedValue.ToString = serie And r.Cells("PedidoNr").FormattedValue.ToString = pedido
    Dim row As DataGridViewRow = Rows.FirstOrDefault()
    If row IsNot Nothing Then
      FGrade.CurrentCell = FGrade(row.Cells("Serie").ColumnIndex, row.Index)
    End If
  End Sub
#End Region
#End Region
  ''' <summary>
  ''' Finds the "name=value" entry whose name matches Acao, ignoring case, and rejoins the remaining
  ''' pieces with "=" so values containing "=" survive. Example: "Filtro=a=b" with Acao "FILTRO"
  ''' splits into {Filtro,a,b}, builds "a=b=" and trims it to "a=b". If nothing matches, an empty
  ''' string is returned.
  ''' </summary>
  Private Function getAcoes(Acoes() As String, Acao As String) As String
    Dim pars() As String
    Dim Rt As String = ""
    For cnt As Integer = 0 To Acoes.Count - 1
      pars = Acoes(cnt).Split("="c)
      If pars(0).ToLower = Acao.ToLower Then
        For par As Integer = 1 To pars.Count - 1
          Rt += pars(par) + "="
        Next
        Return Rt.Substring(0, Rt.Length - 1)
      End If
    Next
    Return Rt
  End Function
  ''' <summary>
  ''' Turns a comma-separated list of control names into controls found anywhere in the form's tree,
  ''' keeping the list order. The first match per name is used, names that are not found are
  ''' skipped, and an empty string gives an empty list.
  ''' </summary>
  Private Function CreateListControl(Ctrs As String) As List(Of Control)
    If Ctrs = "" Then Return New List(Of Control)
    Dim Members() As String = Ctrs.Split(","c)
    Dim LC As List(Of Control) = New List(Of Control)
    For Each Member As String In Members
      Dim C As Control = Controls.Find(Member, True).FirstOrDefault()
      If C IsNot Nothing Then LC.Add(C)
    Next
    Return LC
  End Function
  ''' <summary>
  ''' Draws one header spanning clsPesquisa.colspan columns, for columns right of the frozen
  ''' fixedcol. A column named with trailing underscores ("Valor_") takes its text and back color
  ''' from its base column ("Valor").
  ''' </summary>
  Private Sub HeaderCellPaint(sender As Object, e As DataGridViewCellPaintingEventArgs)
    If clsPesquisa.colspan < 2 Then Return
    If e.ColumnIndex > dgHeader.Columns(clsPesquisa.fixedcol).Index Then
      Dim Col As String = dgHeader.Columns(e.ColumnIndex).Name.TrimEnd("_"c)
      Dim col1 As Integer = dgHeader.Columns(Col).Index
      Try
        ' A column whose clipped width differs from its full width is only partly visible, so the
        ' grid scrolls back by that width. A hidden base column instead scrolls in the last
        ' arrow-key direction.
        Dim oWidth As Integer = dgHeader.GetColumnDisplayRectangle(e.ColumnIndex, True).Width
        If dgHeader.GetColumnDisplayRectangle(e.ColumnIndex, False).Width <> oWidth Then
          dgHeader.HorizontalScrollingOffset -= oWidth
        ElseIf dgHeader.Columns(Col).Displayed = False Then
          If keyDirection = Keys.Right Then
            dgHeader.HorizontalScrollingOffset += oWidth
          ElseIf keyDirection = Keys.Left Then
            dgHeader.HorizontalScrollingOffset -= oWidth
          End If
        End If
        Dim rect1 As Rectangle = dgHeader.GetCellDisplayRectangle(col1, -1, True)
        Dim rect2 As Integer = dgHeader.GetCellDisplayRectangle(e.ColumnIndex, -1, True).Width
        rect1.X += 0
        rect1.Y += 1
        rect1.Height -= 2
        ' The span width is the current column's width times colspan minus one. Example: width 80
        ' and colspan 3 give 239. The grid-colored rectangle is one pixel wider, so it shows as a
        ' right border behind the back-colored fill.
        rect1.Width = rect2 * clsPesquisa.colspan - 1
        Dim borda As Rectangle = New Rectangle(rect1.X, rect1.Top, rect1.Width + 1, rect1.Height)
        Using brGrid As New SolidBrush(dgHeader.GridColor), brBack As New SolidBrush(dgHeader.Columns(col1).HeaderCell.Style.BackColor)
            e.Graphics.FillRectangle(brGrid, borda)
            e.Graphics.FillRectangle(brBack, rect1)
        End Using
        rect1.Y += 1
        Dim formato As TextFormatFlags = TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak
        TextRenderer.DrawText(e.Graphics, dgHeader.Columns(col1).HeaderText, dgHeader.ColumnHeadersDefaultCellStyle.Font, rect1, dgHeader.ColumnHeadersDefaultCellStyle.ForeColor, formato)
      Catch ex As Exception
      End Try
    End If
  End Sub
  ''' <summary>
  ''' Returns True only when the grids were rebuilt from the new query. Every failure branch shows a
  ''' message and returns False.
  ''' </summary>
  Private Function GetPesquisa(nPesquisa As Double) As Boolean
    Dim rt As Boolean
    Dim qStr As String = ""
    Dim Frame As Panel
    Frame = Controls("Dialog")
    MCRomaneio()
    ColsEdit = Enumerable.Empty(Of DataGridViewColumn)()
    Frame.Controls("PesquisaNr").Text = nPesquisa
    Frame.Controls("InStatus").Text = AGENFe.RomaneioStatus()
    WColResize = 0
    dtTeclado = New DataTable
    ' The query model's :Consulta: and :Numero: placeholders become "Romaneio" and the search
    ' number. The returned row supplies Query, Componentes and JSONParam.
    dtTeclado = DBSQL.Funcs.DTReturn(New List(Of SqlClient.SqlParameter), Replace(Replace(clsQuery.QueryModel, ":Consulta:", "Romaneio"), ":Numero:", nPesquisa), Nothing)
    If dtTeclado.Rows.Count = 0 OrElse dtTeclado.Rows(0)("Query").ToString = "" Then
      MsgBox("Consulta não disponível.", MsgBoxStyle.Information, "Consulta " & nPesquisa)
      rt = False
    ElseIf DBSQL.Funcs.CheckNotSelect(dtTeclado.Rows(0)("Query").ToString) Then
      MessageBox.Show("Pesquisa não permite Inserção, Edição e Exclusão.", Text, MessageBoxButtons.OK, MessageBoxIcon.None)
      dtTeclado.Clear()
      rt = False
    Else
      HGrade.Text = ""
      ToolTips.SetToolTip(HGrade, "")
      qStr = dtTeclado.Rows(0)("Query").ToString
      ' Two control sets: ctrs (from Componentes) become SQL parameters, while pctrs holds only
      ' Wherex, whose value replaces [name] tokens in the query text on the direct path.
      Dim ctrs As New List(Of Control), pctrs As New List(Of Control) From {Frame.Controls("Wherex")}
      ctrs = CreateListControl(dtTeclado.Rows(0)("Componentes").ToString)
      ' NullValueHandling.Ignore leaves class defaults in place for null JSON values.
      clsPesquisa = JsonConvert.DeserializeObject(Of AGEClass.AGERomaneio)(dtTeclado.Rows(0)("JSONParam").ToString,
      New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore})
      OForm.ext.ClassInit(clsPesquisa)
      dtTeclado.Clear() : Cursor.Current = Cursors.WaitCursor
      If EPC.UserNr = -1000 Then ToolTips.SetToolTip(HGrade, clsPesquisa.layout & "-" & nPesquisa)
      Dim axControls As IEnumerable(Of Control) = Controls("Header").Controls.OfType(Of Control).Concat(Controls("Dialog").Controls.OfType(Of Control))
      With clsPesquisa
        ' Replaces [name] tokens in the header caption with values of controls in the Header and
        ' Dialog panels.
        AGEControls.ReplaceQueryPartWithControlValue(.header, "\[([^]]+)\]", axControls)
      End With
      HGrade.Text = clsPesquisa.header
      dtPedidos = New DataTable : dtProdutos.Rows.Clear()
      Dim Params As New List(Of SqlClient.SqlParameter)
      DBSQL.Funcs.CtrlsParameters(ctrs, Params, False)
      DBSQL.Funcs.ClipDeclare(Params)
      ' When callfunction is set, the named method receives the query text and parameters instead
      ' of the direct query. dtPedidos then holds whatever that method assigns, otherwise the
      ' empty table created above.
      If clsPesquisa.callfunction <> "" Then
        Try
          Me.GetType().InvokeMember(clsPesquisa.callfunction, BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.InvokeMethod Or BindingFlags.IgnoreCase, Nothing, Me, {qStr, Params})
        Catch ex As Exception
          MessageBox.Show(ex.Message, "Chamadas de Funções", MessageBoxButtons.OK, MessageBoxIcon.None)
          ' The jump skips all grid setup and leaves the previous grids and panels as they were.
          rt = False : GoTo NextLine
        End Try
      Else
        AGEControls.ReplaceQueryPartWithControlValue(qStr, "\[([^]]+)\]", pctrs)
        dtPedidos = DBSQL.Funcs.DTReturn(Params, qStr, Nothing)
      End If
      If dtPedidos Is Nothing Then
        MessageBox.Show(String.Format("Consulta falhou{0}Favor contatar Suporte Técnico", ControlChars.Cr), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        DGCodes.AGESaveLog(String.Format("{0}-GetPesquisa", Name.ToString), "Query falhou", qStr)
        Controls("Result").Controls("ResPedidos").Visible = False
        Controls("Result").Controls("ResProdutos").Visible = False
        HGrade.Text = OForm.XETag.Caption(HGrade)
        rt = False
      Else
        Controls("Result").Controls("ResPedidos").Visible = True
        Controls("Result").Controls("ResProdutos").Visible = False
        ' Both grids are emptied and HeaderCellPaint is detached while columns are rebuilt. The
        ' handler is reattached at the end of a successful load.
        FGrade.DataSource = Nothing : FGrade.Rows.Clear() : FGrade.Columns.Clear() : FGrade.EnterLeave = False
        dgHeader.Rows.Clear() : dgHeader.Columns.Clear() : dgHeader.EnterLeave = False
        RemoveHandler dgHeader.CellPainting, AddressOf HeaderCellPaint
        FGrade.DataSource = dtPedidos
        OGrid.Funcs.XERowColumns(FGrade, clsPesquisa.layout, 0, 0)
        ' Clones are added in DisplayIndex order so dgHeader's columns line up with FGrade's
        ' visual order.
        For Each Col As DataGridViewColumn In FGrade.Columns.OfType(Of DataGridViewColumn).OrderBy(Function(X) X.DisplayIndex)
          dgHeader.Columns.Add(CType(Col.Clone, DataGridViewColumn))
          dgHeader.Columns(Col.Name).SortMode = DataGridViewColumnSortMode.NotSortable : dgHeader.Columns(Col.Name).ReadOnly = True : FGrade.Columns(Col.Name).ReadOnly = True
        Next
        ' Adds clsPesquisa.rowtotal empty rows that hold the totals.
        For cnt As Integer = 1 To clsPesquisa.rowtotal : dgHeader.Rows.Add() : Next
        ' These comma-separated methods replace the default totals. The first exception stops the
        ' rest with a message.
        If clsPesquisa.callpopafter <> "" Then
          Dim pops() As String = clsPesquisa.callpopafter.Split(","c)
          Try
            For Each pop As String In pops
              Me.GetType().InvokeMember(pop, BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.InvokeMethod Or BindingFlags.IgnoreCase, Nothing, Me, {})
            Next
          Catch ex As Exception
            MessageBox.Show(If(ex.InnerException, ex).Message, "Chamadas de Funções", MessageBoxButtons.OK, MessageBoxIcon.None)
          End Try
        ElseIf clsPesquisa.rowtotal > 0 Then
          ' Default totals go into the last total row, index rowtotal - 1.
          OGrid.Funcs.SumRowsCols(dgHeader, dtPedidos, clsPesquisa.rowtotal - 1)
        End If
        Dim HasRows As Boolean = dtPedidos.Rows.Count > 0 : ClearEditCols(HasRows)
        If clsPesquisa.changecols IsNot Nothing AndAlso clsPesquisa.changecols.Count > 0 Then
          Dim cgwidth As Integer = 0
          ' changecols is read as name/width-delta pairs. Example: {"Valor", 20} widens Valor by
          ' 20 pixels in both grids.
          For cgcols As Integer = 0 To clsPesquisa.changecols.Count - 1 Step 2
            cgwidth = clsPesquisa.changecols(cgcols + 1)
            FGrade.Columns(clsPesquisa.changecols(cgcols)).Width += cgwidth
            dgHeader.Columns(clsPesquisa.changecols(cgcols)).Width += cgwidth
          Next
        End If
        ' Freezing fixedcol in both grids keeps the same leading columns fixed while scrolling
        ' horizontally.
        dgHeader.Columns(clsPesquisa.fixedcol).Frozen = True
        FGrade.Columns(clsPesquisa.fixedcol).Frozen = True
        Dim hDGrid = Convert.ToInt32(OForm.XETag.Attribute(HGrade, "defaultvalue"))
        ' The default height is applied first, so the displayed states below are measured at that
        ' height.
        HGrade.Parent.Height = hDGrid
        AjustedgHeader()
        Dim colLast = FGrade.Columns.GetLastColumn(DataGridViewElementStates.Visible, DataGridViewElementStates.None)
        Dim colLastDisplayed = FGrade.Columns.GetLastColumn(DataGridViewElementStates.Displayed, DataGridViewElementStates.None)
        ' When the last visible column is on screen, the panel is shortened by the hidden part of
        ' the last displayed row. Example: a 22-pixel row showing 15 pixels gives 22 - (15 + 1) =
        ' 6 pixels removed.
        If colLastDisplayed IsNot Nothing Then
          If colLast.Index = colLastDisplayed.Index Then
            Dim rowLastDisplayed As Integer = FGrade.Rows.GetLastRow(DataGridViewElementStates.Displayed)
            If rowLastDisplayed > -1 Then
              Dim rowPartHeight As Integer = FGrade.GetRowDisplayRectangle(rowLastDisplayed, True).Height + 1
              Dim rowPartVisible As Integer = FGrade.Rows(rowLastDisplayed).Height - rowPartHeight
              hDGrid -= rowPartVisible
            End If
          End If
        End If
        HGrade.Parent.Height = hDGrid
        dgHeader.EnterLeave = True : FGrade.EnterLeave = True : AddHandler dgHeader.CellPainting, AddressOf HeaderCellPaint
        DG_LostFocus(dgHeader, EventArgs.Empty)
        ColsEdit = OGrid.Funcs.SelectCols(FGrade, "notify", {".ed."})
        gbFrete = 0
        Cursor.Current = Cursors.Default
        rt = True
      End If
    End If
NextLine:
    Return rt
  End Function
  ''' <summary>
  ''' The panel height is the header height plus every row's height.
  ''' </summary>
  Private Sub AjustedgHeader()
    Dim hDGrid = dgHeader.ColumnHeadersHeight
    For Each rw As DataGridViewRow In dgHeader.Rows : hDGrid += rw.Height : Next
    dgHeader.Parent.Height = hDGrid + 0
    If clsPesquisa.colresize <> "" Then
      ' The original width is captured only once per load (GetPesquisa resets WColResize to 0), so
      ' repeated calls do not shrink the column further.
      If WColResize = 0 Then WColResize = FGrade.Columns(clsPesquisa.colresize).Width
      ResizeCol()
    End If
  End Sub
  ''' <summary>
  ''' Sizes the product header panel and keeps FGProduto's and HDGProduto's Produto columns equally
  ''' wide.
  ''' </summary>
  Private Sub AjusteHDGProduto()
    Dim hDGrid = HDGProduto.ColumnHeadersHeight
    For Each rw As DataGridViewRow In HDGProduto.Rows : hDGrid += rw.Height : Next
    HDGProduto.Parent.Height = hDGrid + 1
    If WColProduto = 0 Then WColProduto = FGProduto.Columns("Produto").Width
    Dim sb As VScrollBar = FGProduto.Controls.OfType(Of VScrollBar)().SingleOrDefault()
    ' Convert.ToInt32(True) is 1, so sw is the scrollbar width when it is visible and 0 otherwise.
    ' Example: a width of 300 with a 17-pixel scrollbar becomes 283.
    Dim sw As Integer = sb.Width * Convert.ToInt32(sb.Visible)
    FGProduto.Columns("Produto").Width = WColProduto - sw
    Dim LD As Panel = HDGProduto.Parent.Controls.OfType(Of Panel)().FirstOrDefault()
    With HDGProduto
      .Columns("Produto").Width = FGProduto.Columns("Produto").Width
      If sw <> 0 Then LD.Width = Math.Abs(sw) - 1
      ' The LD panel covers the scrollbar area above the vertical scrollbar, and LineRight shows
      ' only when LD is hidden.
      LD.Visible = sb.Visible : .Parent.Controls("LineRight").Visible = Not LD.Visible
    End With
  End Sub
  ''' <summary>
  ''' Shrinks clsPesquisa.colresize by the visible scrollbar's width from its captured width
  ''' WColResize, matches dgHeader's column, and toggles BorderHeader against LineRight.
  ''' </summary>
  Private Sub ResizeCol()
    Dim sb As VScrollBar = FGrade.Controls.OfType(Of VScrollBar)().SingleOrDefault()
    Dim sw As Integer = sb.Width * Convert.ToInt32(sb.Visible)
    FGrade.Columns(clsPesquisa.colresize).Width = WColResize - sw
    Dim LD As Control = dgHeader.Parent.Controls.Find("BorderHeader", True).FirstOrDefault()
    With dgHeader
      .Columns(clsPesquisa.colresize).Width = FGrade.Columns(clsPesquisa.colresize).Width
      If sw <> 0 Then LD.Width = Math.Abs(sw)
      LD.Visible = sb.Visible : LD.Parent.Controls("LineRight").Visible = Not LD.Visible
    End With
  End Sub
  ''' <summary>
  ''' Requires FGProduto to be in edit mode with a TextBox editor. The undo buffer is cleared before
  ''' the text is replaced by the cell value passed through Aplicacao.ClearString with unFormat
  ''' (empty for a Nothing value), and then the whole text is selected.
  ''' </summary>
  Private Sub ResetCol(unFormat As String)
    With FGProduto
      CType(.EditingControl, TextBox).ClearUndo()
      If .CurrentCell.Value IsNot Nothing Then
        CType(.EditingControl, TextBox).Text = Aplicacao.ClearString(.CurrentCell.Value.ToString, unFormat)
      Else : CType(.EditingControl, TextBox).Text = ""
      End If
      CType(.EditingControl, TextBox).SelectionLength = CType(.EditingControl, TextBox).TextLength
    End With
  End Sub
  ''' <summary>
  ''' When attached, this handler replaces the grid's default data-error dialog. Cancel False lets
  ''' the operation that raised the error continue.
  ''' </summary>
  Private Sub FGProduto_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
    e.Cancel = False
  End Sub
#End Region
End Class
