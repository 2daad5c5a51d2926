' Code-behind for a purchase order form: it handles the transport and delivery fields, loads an
' order by number, places the form on screen, copies products chosen in another form's grid into
' the items grid, and tears the form down on close. Several steps keep state in each control's Tag
' as XML and write results back there for the calling framework to read. Item changes go into
' dtItens, and then the totals row just above nRowItens and the order value are recomputed.
' Closing first detaches validation from the active control so that leaving it does not block the
' close.
Imports AGE.Names
Imports FragButton
Imports MeClient
Imports MeGrid
Imports System.Linq.Expressions
Imports System.Net.Http
Imports System.Windows
Imports System.Xml.Linq
Imports ACBrLib.Core.CTe
Imports AGE.componentes
Imports AGE.Metodos

Partial Public Class PedidoCompra
    Inherits Form

    ''' <summary>
    ''' Callers pass the window handle and an open SQL transaction, and the handler reports back
    ''' through the ByRef tuple.
    ''' </summary>
    Public Delegate Sub UpdateHandler(Hwnd As IntPtr, Trans As SqlClient.SqlTransaction, ByRef res As (ausentes As Integer, maxrow As String, msg As String))


    ''' <summary>
    ''' Returns True on every path, so the caller never blocks. A red product code or an error on
    ''' Operacao stops the freight apportioning, and the Tag keeps its old focus target.
    ''' </summary>
    Private Function EscTransporte(sender As TextBox, dgr As DataGridViewRow) As Boolean
        Dim xe As New XElement(XElement.Parse(sender.Tag))
        OGrid.Funcs.DGRowControls(dgr, Controls)
        ClearRelationTransporte()
        Dim celula As DataGridViewCell = DGCodes.DGFindColColor(FGrade, FGrade.Columns("Codigo").Index, Color.Red)
        If celula IsNot Nothing Then
            Return True
        ElseIf Noticia.GetError(Controls("Operacao")) <> "" Then
            Return True
        Else
            If RatearFrete(1) Then
                If dtItens.Rows.Count > 0 Then
                    RecalItens()
                    OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
                End If
                ' Storing the Frete handle in focusfound after a successful apportion sends focus
                ' to the freight field. The empty value in the other branch stops it.
                xe.Element("Browse").SetAttributeValue("focusfound", Controls("Frete").Handle)
            Else
                xe.Element("Browse").SetAttributeValue("focusfound", "")
            End If
            ' The changed XML is written back so the caller can read the new focusfound attribute.
            sender.Tag = xe.ToString
            CalcValorPedido()
            Return True
        End If
    End Function

    Private Sub ClearRelation(sender As TextBox)
        Dim xe As New XElement(XElement.Parse(sender.Tag.ToString))
        ' Only siblings under the same parent whose relation attribute equals this control's
        ' relation value are cleared, and their error marks are removed.
        Dim ctrls As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(sender.Parent.Controls.OfType(Of Control)(), "relation", False, New String() {xe.Attribute("relation").Value})
        OForm.Controls.ClearControls(ctrls)
        For Each ctr As Control In ctrls
            Noticia.SetError(ctr, "")
        Next
    End Sub

    Private Sub ClearRelationTransporte()
        Dim ctrls As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Controls.OfType(Of Control)(), "notify", False, New String() {"en"})
        ' Every control tagged notify="en" is enabled unless Transporte holds "9". In that case
        ' the controls are also emptied, so no stale values remain while they are disabled.
        Dim habilita As Boolean = Controls("Transporte").Text <> "9"
        If Not habilita Then OForm.Controls.ClearControls(ctrls)
        For Each ctr As Control In ctrls
            ctr.Enabled = habilita
        Next
    End Sub

    Private Function EntregaClose(sender As Galdenix.Button) As Boolean
        ' Hides the grandparent container of the button.
        sender.Parent.Parent.Visible = False
        Dim campos As String() = OForm.XETag.Attribute(sender, "bindfocus").Split(","c)
        ' The bindfocus list is read in order, and the first named control that is currently
        ' visible gets focus.
        Dim campo As String = campos.Where(Function(C) Controls.Find(C, True).FirstOrDefault().Visible).FirstOrDefault()
        Dim ctrFoco As Control = Controls.Find(campo, True).FirstOrDefault()
        ' GoFocus takes the handle as a decimal string.
        sender.GoFocus = CStr(CInt(ctrFoco.Handle))
        Controls("lineFocus").Visible = False
        Return True
    End Function

#Region "Funçoes do Formulário"

    Private Sub GetPedido(Hwnd As IntPtr)
        ' Clears and sets dialogForms so that later dialogs are owned by Hwnd and answer through
        ' "Response".
        dialogForms.hnd = IntPtr.Zero
        dialogForms.ownerHnd = CStr(CInt(Hwnd))
        dialogForms.method = "Response"

        ' If no order is found for the typed number, the number is cleared.
        If Not OForm.Funcs.ReadTable(Controls("PedidoNr")) Then
            Controls("PedidoNr").Text = ""
        End If

        PositionForm(Hwnd)
    End Sub


    Private Sub PositionForm(Hwnd As IntPtr)
        Dim MainForm As Form = Control.FromHandle(Hwnd)
        Dim NumberOfScreens As Integer = Screen.AllScreens.Length
        ' With more than one monitor, the form is centred on the second screen. Otherwise it goes
        ' to the top-right of the primary working area and the main form goes to the bottom-left.
        ' For example, with a 1920x1040 area, an 800-wide form goes to (1120,0) and a 600-high
        ' main form goes to (0,440).
        If NumberOfScreens > 1 Then
            Dim secondaryScreen As Screen = Screen.AllScreens(1)
            Me.Location = secondaryScreen.Bounds.Location + New Drawing.Point((secondaryScreen.Bounds.Size.Width - Me.Width) / 2, (secondaryScreen.Bounds.Size.Height - Me.Height) / 2)
        Else
            Dim screenWidth As Integer = Screen.PrimaryScreen.WorkingArea.Size.Width
            Me.Location = New Drawing.Point(screenWidth - Me.Width, 0)
            Dim screenHeight As Integer = Screen.PrimaryScreen.WorkingArea.Size.Height
            MainForm.Location = New Drawing.Point(0, screenHeight - MainForm.Height)

        End If
    End Sub

    Public Sub InvokePopulateProdutos(gradeOrigem As DataGridView, ocodigo As String, oqtde As String, oprecoVendido As String)
        Cursor = Cursors.WaitCursor
        PopulateProdutos(gradeOrigem, ocodigo, oqtde, oprecoVendido)
        Cursor = Cursors.Default
    End Sub


    ''' <summary>
    ''' The loose TextBox carries the Codigo column header's Tag, so GetCodigo runs the same lookup
    ''' as a code typed into the grid.
    ''' </summary>
    Private Sub PopulateProdutos(gradeOrigem As DataGridView, ocodigo As String, oqtde As String, oprecoVendido As String)
        Dim Codigo As New TextBox With {.Name = "Codigo", .Tag = FGrade.Columns("Codigo").HeaderCell.Tag}
        Dim cti = gradeOrigem.SelectedRows.Count
        Dim ctr = FGrade.Rows.Count
        Dim ctSF As Integer = 0
        ' Finds the first grid row at or after nRowItens whose code is empty.
        Dim dr = FGrade.Rows.Cast(Of DataGridViewRow).Where(Function(row As DataGridViewRow) row.Index >= nRowItens And row.Cells("Codigo").FormattedValue = "").Select(Function(row) row.Index).FirstOrDefault
        Select Case True
            ' No free row: start at the first appended row and append one row per selected product.
            Case dr = 0
                dr = ctr
                FGrade.Rows.Add(cti)
            ' If there are too few rows from dr to the end, cti rows are appended. For example,
            ' with ctr=10, dr=8 and cti=3, 2 < 4, so 3 rows are added.
            Case ctr - dr < (cti + 1)
                FGrade.Rows.Add(cti)
            Case Else
        End Select
        Dim selectedRowIndices = gradeOrigem.SelectedRows.Cast(Of DataGridViewRow).Select(Function(ro) ro.Index).ToList
        ' Sorting puts the products in the source grid's row order rather than in the order they
        ' were selected.
        selectedRowIndices.Sort()
        For Each rowIndex In selectedRowIndices
            Dim orow As DataGridViewRow = gradeOrigem.Rows(rowIndex)
            Dim drow As DataGridViewRow = FGrade.Rows(dr)
            Codigo.Text = orow.Cells(ocodigo).Value
            If GetCodigo(Codigo, drow) Then
                ' The grid row minus nRowItens gives the matching dtItens row.
                Dim i = dr - nRowItens
                dtItens.Rows(i).Item("Qtde") = orow.Cells(oqtde).Value
                ' The packages typed in the grid follow the units taken (Qtde = QtdeEmb x EmbFator).
                dtItens.Rows(i).Item("QtdeEmb") = dtItens.Rows(i).Item("Qtde") / dtItens.Rows(i).Item("EmbFator")
                If oprecoVendido <> "" Then dtItens.Rows(i).Item("PrecoVendido") = orow.Cells(oprecoVendido).Value
                CalcLinha(dtItens.Rows(i), FGrade.Rows(dr), 0)
                dr += 1
            Else
                ' A rejected product is marked in the source grid and dr does not advance, so the
                ' next product reuses the same row.
                orow.Cells(ocodigo).Style.ForeColor = Color.Red
                orow.Cells(ocodigo).ToolTipText = "Produto não disponível para Compra"
                ctSF += 1
            End If
        Next
        If dtItens.Rows.Count > 0 Then
            ' Totals are written into the row just above the first item row.
            OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
            CalcValorPedido()
        End If
        If ctSF > 0 Then
            Dim smsg = String.Format("{0} produto(s) não inserido(s) na grade itens.{1}" & vbCrLf &
                "Verifique na grade do formulário {2}, os comentários na coluna {3}", ctSF, ControlChars.Cr, gradeOrigem.FindForm().Text, gradeOrigem.Columns(ocodigo).HeaderText)
            MessageBox.Show(smsg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

    End Sub


    ''' <summary>
    ''' Any error while detaching the active control's handlers is ignored, so the form always
    ''' closes. Returns True.
    ''' </summary>
    Private Function MeClose(sender As Galdenix.Button) As Boolean
        Try
            CheckExitForm()
        Catch ex As Exception
        End Try
        Close()
        Return True
    End Function

    Private Sub PedidoCompra_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Releases the form's query, images, tables and helper objects, clears the clipboard and
        ' resets the menu buttons before disposing and leaving.
        OForm.Funcs.DelFormquery(Me.Name.ToString)
        Me.BackgroundImage = Nothing
        For Each p In Controls.OfType(Of Panel)()
            p.BackgroundImage = Nothing
        Next
        My.Computer.Clipboard.Clear()
        TTipForm = Nothing
        dtPedido.Dispose()
        dtItens.Dispose()
        dtEventos.Dispose()
        dtAdqui.Dispose()
        dtRemet.Dispose()
        clsLoteMinimo = Nothing
        clsAcesso = Nothing
        clsPerson = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        Me.Dispose()
        OForm.Funcs.ExitForm()

    End Sub


#End Region

    Private Sub ResetCell(obGrid As Grid)
        If obGrid.CurrentCell IsNot Nothing AndAlso obGrid.CurrentCell.IsInEditMode Then
            obGrid.EnterLeave = False
            ' Cancelling discards the value being typed. Moving the current cell to the first
            ' displayed cell takes the grid out of the edited cell.
            obGrid.CancelEdit()
            obGrid.EndEdit()
            obGrid.CurrentCell = obGrid.FirstDisplayedCell
        End If
    End Sub

    Private Function CheckExitForm() As Control
        If Me.ActiveControl Is Nothing Then Return Nothing
        ' The match is on the exact runtime type, so controls derived from TextBox fall to Case
        ' Else. Only a plain TextBox is returned, and only after its validation handlers are
        ' detached.
        Select Case Me.ActiveControl.GetType
            Case GetType(TextBox)
                RemoveHandler Me.ActiveControl.Validating, AddressOf OForm.Funcs.TextValidating
                RemoveHandler Me.ActiveControl.Validated, AddressOf OForm.Funcs.TextValidated
                Return Me.ActiveControl
            Case GetType(DataGridViewTextBoxEditingControl)
                Dim ogr As Grid = CType(CType(Me.ActiveControl, DataGridViewTextBoxEditingControl).EditingControlDataGridView, Grid)
                ResetCell(ogr)
            Case Else
        End Select
        Return Nothing
    End Function


End Class
