' An inventory-count form that checks the user's access when it loads and then takes header fields
' and a grid of products, each with a counted quantity per lot. For every row it works out the
' difference against physical stock, along with cost and weight, and it raises per-row alerts. On
' save it writes a movement header, bulk-copies the item rows and upserts the matching stock rows,
' all inside one SQL transaction. Load runs FormAcessos, then XESeletor, then SetComps, and
' SetComps builds the shared state: FGrade, dtItens, SerieEstoque and widthLastCol. Most other
' members take the edited control or grid row, return a Boolean, and use CalcLinha, VDCurrentRow
' and FindCodigo to keep rows consistent. CancelInput resets the form, and UPDateForm, reached
' through F5, validates and then calls InsertForm.
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports System.Data.SqlClient
Imports System.Text
Imports ETL
Imports AGEClass
Imports System.ComponentModel
Imports MeGrid
Imports OForm
Imports OGrid

Partial Public Class Inventario

    ''' <summary>
    ''' Width of the Produto column, captured in InitGrade after the grid layout is loaded;
    ''' ResetLastCol uses it as the base width.
    ''' </summary>
    Private widthLastCol As Integer
    Private SerieEstoque As String = ""
    ''' <summary>
    ''' Runs on every activation, so the MDI's DDE text and menu buttons follow whichever form is
    ''' active; the first MenuBotoes argument carries this form's write permission.
    ''' </summary>
    Private Sub Inventario_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        AGEMDI.DDE.Text = Me.Handle
        CurDecimal(SetMov)
        MenuBotoes(clsAcesso.Gravar, 1, 1, 0, 0, 0)
    End Sub
    ''' <summary>
    ''' Removes the form's query registration, drops the background image and access object, and
    ''' blanks the menu buttons before disposing and leaving through ExitForm.
    ''' </summary>
    Private Sub Inventario_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        OForm.Funcs.DelFormquery(Me.Name.ToString)
        Me.BackgroundImage = Nothing
        clsAcesso = Nothing
        MenuBotoes(0, 0, 0, 0, 0, 0)
        Dispose()
        OForm.Funcs.ExitForm()
    End Sub
    Private drAcesso As DataRow
    Private clsAcesso As New Acessocls
    Private clsFator As New Comercial.Estoque
    ''' <summary>
    ''' Loads this user's permission row for the form into clsAcesso. The result is True when a row
    ''' came back and read, write and delete add up to more than zero; for example, Ler=0, Gravar=1,
    ''' Excluir=0 gives 1 and passes.
    ''' </summary>
    Private Function FormAcessos() As Boolean
        Dim qUser As New QSQL.UserApl
        drAcesso = qUser.GetAcesso(APLcls.APLNr, Me.Name, EPC.UserNr, clsAcesso)
        Return Not drAcesso Is Nothing And (clsAcesso.Ler + clsAcesso.Gravar + clsAcesso.Excluir > 0)
    End Function
    ''' <summary>
    ''' Three gates run in order: permissions, XESeletor, then SetComps. The first one that fails
    ''' closes the form and skips the rest.
    ''' </summary>
    Private Sub Inventario_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.Close()
            Exit Sub
        End If

        If Not OForm.Funcs.XESeletor(Me.Controls, Me.Name.ToString) Then
            Me.Close()
            Exit Sub
        End If
        If Not SetComps() Then
            Me.Close()
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Opens the browse dialog using the XML held in the GridStyle label's Tag. The outcome is read
    ''' back afterwards from the "choice" attribute of this form's own Tag, and only the text "true"
    ''' counts as a selection.
    ''' </summary>
    Private Function ShowBrowse(sender As Control) As Boolean
        Dim xeFind As XElement = New XElement(XElement.Parse(CStr(Me.Controls("GridStyle").Tag)))
        Using eTLB As New ETLBrowse With {.ShowInTaskbar = False}
            eTLB.ShowBrowse(sender, xeFind, Nothing)
        End Using
        Dim xeChoice As XElement = New XElement(XElement.Parse(Me.Tag.ToString))
        Return xeChoice.Attribute("choice").Value = "true"
    End Function
    ''' <summary>
    ''' Grid-cell version of ShowBrowse: it uses the same GridStyle XML and reads the same "choice"
    ''' attribute from this form's Tag once the grid browse returns.
    ''' </summary>
    Private Function ShowCellBrowse(sender As DataGridViewTextBoxEditingControl) As Boolean
        Dim xetran As XElement = New XElement(XElement.Parse(CStr(CType(Me.Controls("GridStyle"), Label).Tag)))
        OGrid.Funcs.ShowBrowse(sender, xetran, Nothing)
        Dim xeChoice As XElement = XElement.Parse(Me.Tag.ToString)
        Return xeChoice.Attribute("choice").Value = "true"
    End Function
    ''' <summary>
    ''' Puts the current user number into the user, creator and last-editor fields, then stamps both
    ''' audit times.
    ''' </summary>
    Private Sub SetUSer()
        For Each strCtrl As String In {"UsuarioNr", "UserCad", "UserAlt"}
            Me.Controls(strCtrl).Text = keyUserNr
        Next
        SetDataAudit()
    End Sub
    ''' <summary>
    ''' Both audit fields get the current time down to milliseconds. UPDateForm calls this again
    ''' right before inserting, so the saved times are the time of the save.
    ''' </summary>
    Private Sub SetDataAudit()
        Me.Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Me.Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub
    ''' <summary>
    ''' CInt(True) is -1 in VB, so a visible scrollbar shrinks Produto by the scrollbar's width. For
    ''' example, with a base of 300 and a 17-pixel bar the width is 283 when the bar is shown and
    ''' 300 when it is hidden.
    ''' </summary>
    Private Sub ResetLastCol()
        Dim vsb As VScrollBar = FGrade.Controls.OfType(Of VScrollBar).SingleOrDefault
        FGrade.Columns("Produto").Width = widthLastCol + vsb.Width * CInt(vsb.Visible)
    End Sub
    ''' <summary>
    ''' Handler for leaving the product cell. An empty code clears the product name; otherwise the
    ''' current row is recalculated and re-checked, and a blank row is appended when the edit was on
    ''' the last row, so the grid keeps a trailing empty row.
    ''' </summary>
    Private Sub PosProduto(hwnd As IntPtr, e As DataGridViewCellEventArgs)
        Dim FGrade As Grid = Control.FromHandle(hwnd)
        If FGrade.Rows(e.RowIndex).Cells("Codigo").FormattedValue = "" Then
            FGrade.Rows(e.RowIndex).Cells("Produto").Value = ""
        Else
            CalcLinha(Me.FGrade.CurrentRow.Index)
            VDCurrentRow(Me.FGrade.CurrentRow)
            If FGrade.Rows.Count - 1 = e.RowIndex Then
                FGrade.Rows.Add(1)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Leaving the sales-order number resets the form without moving focus.
    ''' </summary>
    Private Function LeavePVendaNr(sender As TextBox) As Boolean
        CancelInput(False)
        Return True
    End Function
    ''' <summary>
    ''' After a sales-order lookup, the form is reset first so old values don't mix with new ones.
    ''' Every control named like a column of the result gets the first row's value, and the relation
    ''' buttons chosen by SelectCtrls are enabled.
    ''' </summary>
    Private Function PosPVendaNr(sender As TextBox, dt As DataTable) As Boolean
        CancelInput(False)
        Dim aControls As List(Of Control) = (From T As DataColumn In dt.Columns Where Not IsNothing(Me.Controls(T.ColumnName))
                                          Select Me.Controls(T.ColumnName)).ToList
        OForm.Funcs.DROfControls(aControls, dt.Rows(0))
        For Each btn As Control In OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "relation", False, {".lo.", ".rl.", ".cp.", ".ins."})
            btn.Enabled = True
        Next
        Me.Controls("LocalNr").Focus()
        Return True
    End Function
    ''' <summary>
    ''' Same as PosPVendaNr, but the values come from a browse-grid row, and each cell is copied
    ''' into the form control that has its column's name.
    ''' </summary>
    Private Function PosPVenda(sender As TextBox, dgr As DataGridViewRow) As Boolean
        CancelInput(False)
        For Each c As DataGridViewCell In dgr.Cells
            Me.Controls(c.OwningColumn.Name).Text = c.FormattedValue
        Next
        For Each btn As Control In OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "relation", False, {".lo.", ".rl.", ".cp.", ".ins."})
            btn.Enabled = True
        Next
        Return True
    End Function
    ''' <summary>
    ''' Clears the fields linked to the document box when it is left.
    ''' </summary>
    Private Function LeaveComprovante(sender As TextBox) As Boolean
        OForm.Funcs.ClearRelation(sender)
        Return True
    End Function

    ''' <summary>
    ''' Escape on the document box clears the relation linked to ComprovanteSerie.
    ''' </summary>
    Private Function EscComprovante(sender As TextBox) As Boolean
        OForm.Funcs.ClearRelation(Me.Controls("ComprovanteSerie"))
        Return True
    End Function

    ''' <summary>
    ''' After a lot lookup, it returns False when the same code and lot already sit on another row.
    ''' Otherwise it copies every result column into the same-named cell, then recalculates and
    ''' re-alerts the row.
    ''' </summary>
    Private Function PosLote(sender As Control, dt As DataTable) As Boolean
        Dim dgr As DataGridViewRow = FGrade.CurrentRow
        Dim Found As Boolean = FindCodigo(dgr.Cells("Codigo").FormattedValue, dt.Rows(0)("nLote"), dgr.Index)
        If Found Then
            Return Not Found
        End If
        For Each col As DataColumn In dt.Columns
            dgr.Cells(col.ColumnName).Value = dt.Rows(0)(col.ColumnName)
        Next
        CalcLinha(dgr.Index)
        VDCurrentRow(FGrade.CurrentRow)
        Return Not Found
    End Function
    ''' <summary>
    ''' Copies the current cell's value into the active editing control, so this needs the grid to
    ''' be in edit mode.
    ''' </summary>
    Private Function PosxLote(CurCell As DataGridViewCell, Elem As XElement) As Boolean
        With FGrade
            .EditingControl.Text = CStr(CurCell.Value)
        End With
        Return True
    End Function
    ''' <summary>
    ''' Entering an empty series box fills it with the "defvalue" that SetComps set to SerieEstoque.
    ''' The text is selected so that typing replaces it.
    ''' </summary>
    Private Sub PreSerie(sender As TextBox)
        If sender.Text = "" Then
            sender.Text = XETag.Attribute(sender, "defvalue")
            sender.Select(0, sender.TextLength)
        End If
    End Sub
    ''' <summary>
    ''' A hit on the document-number lookup means the document is already posted. The user is told
    ''' its operation and occurrence, and False rejects the entry.
    ''' </summary>
    Private Function PosComprovanteNr(sender As TextBox, dt As DataTable) As Boolean
        MessageBox.Show("Documento já lançado com Operação " & dt.Rows(0)("Operacao").ToString &
                        " - Ocorrência nº " & dt.Rows(0)("OcorrenciaNr").ToString & vbCr & vbCr &
                        "Para saber detalhes sobre o lançamento, utilize a Gestão de Estoque!",
            "Validação", MessageBoxButtons.OK, MessageBoxIcon.None)
        Return False
    End Function
    ''' <summary>
    ''' Both sides are dates with no time part, because Now goes through ToShortDateString. Today is
    ''' accepted and tomorrow is rejected.
    ''' </summary>
    Private Function PosDia(sender As TextBox) As Boolean
        If CDate(sender.Text) > CDate(Now.ToShortDateString) Then
            MessageBox.Show("Data de Lançamento não deve ser maior que Hoje.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Appends a blank row when the last row is entered and re-fits Produto, since a new row can
    ''' make the vertical scrollbar appear.
    ''' </summary>
    Private Sub DG_NewRow(hwnd As System.IntPtr, e As System.Windows.Forms.DataGridViewCellEventArgs)
        Dim FGrade As Grid = Control.FromHandle(hwnd)
        If FGrade.Rows.Count - 1 = e.RowIndex Then
            FGrade.Rows.Add(1)
            ResetLastCol()
        End If
    End Sub
    ''' <summary>
    ''' True only for a row that has no product yet.
    ''' </summary>
    Private Function ReleaseDel(sender As DataGridViewRow) As Boolean
        Return sender.Cells("ProdutoNr").FormattedValue = ""
    End Function
    ''' <summary>
    ''' True once the row has a product. It also scrolls the grid back to the far left, bringing the
    ''' first columns back into view.
    ''' </summary>
    Private Function ReleaseCodigo(sender As DataGridViewRow) As Boolean
        Dim Released As Boolean = Not sender.Cells("ProdutoNr").FormattedValue = ""
        FGrade.HorizontalScrollingOffset = 0
        Return Released
    End Function
    ''' <summary>
    ''' True once the row has a product.
    ''' </summary>
    Private Function ReleaseProduto(sender As DataGridViewRow) As Boolean
        Return Not sender.Cells("ProdutoNr").FormattedValue = ""
    End Function
    ''' <summary>
    ''' The result is True for a row without a product. The Contagem column's "focusfound" attribute
    ''' is pointed at dFab only when the row has a lot whose LoteNovo is not "0"; otherwise it is
    ''' pointed at Referencia.
    ''' </summary>
    Private Function ReleaseContagem(sender As DataGridViewRow) As Boolean
        Dim Released As Boolean = sender.Cells("ProdutoNr").FormattedValue = ""
        If sender.Cells("nLote").FormattedValue = "" Then
            XECol.SetAttribute(FGrade.Columns("Contagem"), "focusfound", "Referencia")
        ElseIf sender.Cells("LoteNovo").FormattedValue = "0" Then
            XECol.SetAttribute(FGrade.Columns("Contagem"), "focusfound", "Referencia")
        Else
            XECol.SetAttribute(FGrade.Columns("Contagem"), "focusfound", "dFab")
        End If
        Return Released
    End Function
    ''' <summary>
    ''' True when the row has no lot. For a row with a lot, it is True unless LoteNovo converts to
    ''' True; CBool("0") is False and CBool("1") is True.
    ''' </summary>
    Private Function ReleasedFabdVal(sender As DataGridViewRow) As Boolean
        Dim Released As Boolean = sender.Cells("nLote").FormattedValue = ""
        If Not Released Then
            Released = Not CBool(sender.Cells("LoteNovo").FormattedValue)
        End If
        Return Released
    End Function
    ''' <summary>
    ''' Same rule as ReleasedFabdVal, but keyed on the product instead of the lot, so a row with a
    ''' product is True only when its lot is not new.
    ''' </summary>
    Private Function ReleaseCusto(sender As DataGridViewRow) As Boolean
        Dim Released As Boolean = sender.Cells("ProdutoNr").FormattedValue = ""
        If Not Released Then
            Released = Not CBool(sender.Cells("LoteNovo").FormattedValue)
        End If
        Return Released
    End Function
    ''' <summary>
    ''' The tooltip holds one message per CR-separated line. Lines that start with the prefix are
    ''' removed, and the Alerta check then reflects whether any message is left. For example,
    ''' removing "Controle" from "Lançamento…\rControle…" keeps "Lançamento…" and leaves Alerta set
    ''' to True.
    ''' </summary>
    Private Sub RemoveAlerta(cell As DataGridViewCell, startItem As String)
        Dim arrMsg As List(Of String) = cell.ToolTipText.Split(vbCr).ToList
        For iMsg As Integer = arrMsg.Count - 1 To 0 Step -1
            If arrMsg.Item(iMsg).StartsWith(startItem) Then
                arrMsg.RemoveAt(iMsg)
            End If
        Next
        cell.ToolTipText = String.Join(vbCr, arrMsg).Trim(vbCr)
        cell.Value = cell.ToolTipText <> ""
    End Sub
    ''' <summary>
    ''' Does nothing if a line with the same prefix already exists, so repeated validation never
    ''' duplicates a message. A message added to an empty tooltip starts with a CR, and Trim removes
    ''' it, so "" plus "Msg" gives "Msg".
    ''' </summary>
    Private Sub AlertAddToolTip(cell As DataGridViewCell, startItem As String, toolMsg As String)
        Dim arrMsg As List(Of String) = cell.ToolTipText.Split(vbCr).ToList
        For iMsg As Integer = arrMsg.Count - 1 To 0 Step -1
            If arrMsg.Item(iMsg).StartsWith(startItem) Then
                Exit Sub
            End If
        Next
        cell.ToolTipText &= String.Format("{0}{1}", vbCr, toolMsg)
        cell.ToolTipText = cell.ToolTipText.Trim(vbCr)
    End Sub

    ''' <summary>
    ''' Two independent checks, each owning its tooltip prefix. Because RemoveAlerta recomputes the
    ''' check from the remaining text, clearing one problem leaves Alerta on while the other is
    ''' still present.
    ''' </summary>
    Private Sub VDCurrentRow(dgr As DataGridViewRow)
        With dgr
            ' A launch date earlier than the row's last-inventory date raises the "Lançamento"
            ' alert. Rows with no last-inventory date never carry it.
            If Not .Cells("UInventario").FormattedValue = "" Then
                If CDate(Controls("Dia").Text) < CDate(.Cells("UInventario").FormattedValue) Then
                    .Cells("Alerta").Value = True
                    AlertAddToolTip(.Cells("Alerta"), "Lançamento", String.Format("Lançamento deve ser maior que data de último Inventário({0})", .Cells("UInventario").FormattedValue))
                Else
                    RemoveAlerta(.Cells("Alerta"), "Lançamento")
                End If
            Else
                RemoveAlerta(.Cells("Alerta"), "Lançamento")
            End If
            ' A product under expiry control ("1") must have a lot; until it does, the "Controle"
            ' alert stays.
            If .Cells("ControlaValidade").FormattedValue = "1" And .Cells("nLote").FormattedValue = "" Then
                .Cells("Alerta").Value = True
                AlertAddToolTip(.Cells("Alerta"), "Controle", "Controle de Validade, necessário informar Lote")
            Else
                RemoveAlerta(.Cells("Alerta"), "Controle")
            End If
        End With
    End Sub
    ''' <summary>
    ''' Same flow as PosLote, but after filling the row it returns True.
    ''' </summary>
    Private Function PosCodigo(sender As Control, dt As DataTable) As Boolean
        Dim dgr As DataGridViewRow = FGrade.CurrentRow
        Dim found As Boolean = FindCodigo(dgr.Cells("Codigo").FormattedValue, dt.Rows(0)("nLote"), dgr.Index)
        If found Then
            Return Not found
        End If
        For Each col As DataColumn In dt.Columns
            dgr.Cells(col.ColumnName).Value = dt.Rows(0)(col.ColumnName)
        Next
        CalcLinha(dgr.Index)
        VDCurrentRow(FGrade.CurrentRow)
        Return True
    End Function

    ''' <summary>
    ''' Used when a lot is picked from a browse row. The duplicate test uses the picked lot against
    ''' the current row's code, and on no duplicate every picked cell is copied by column name into
    ''' the current row.
    ''' </summary>
    Private Function EscLote(sender As Control, dgr As DataGridViewRow) As Boolean
        Dim dgrx As DataGridViewRow = FGrade.CurrentRow
        Dim Found As Boolean = FindCodigo(dgrx.Cells("Codigo").FormattedValue, dgr.Cells("nLote").FormattedValue, dgrx.Index)
        If Found Then
            Return Not Found
        End If
        For Each cell As DataGridViewCell In dgr.Cells
            dgrx.Cells(cell.OwningColumn.Name).Value = cell.Value
        Next
        CalcLinha(dgrx.Index)
        VDCurrentRow(FGrade.CurrentRow)
        dgrx = Nothing
        Return True
    End Function

    ''' <summary>
    ''' For a code entered with no lot, it first checks for another row with that code and an empty
    ''' lot, and if one exists it cancels the edit. Otherwise the hidden "Free" box receives the
    ''' code and temporarily takes the Codigo header's Tag, so ReadTable runs Codigo's lookup; its
    ''' own Tag is put back afterwards.
    ''' </summary>
    Private Function PosLoteVazio(dgr As DataGridViewRow) As Boolean
        Dim Found As Boolean = FindCodigo(FGrade.CurrentRow.Cells("Codigo").FormattedValue, "", FGrade.CurrentRow.Index)
        If Found Then
            FGrade.CancelEdit()
            Return Found
        End If
        Me.Controls("Free").Text = FGrade.CurrentRow.Cells("Codigo").FormattedValue
        Dim strOld As String = Me.Controls("Free").Tag.ToString
        Me.Controls("Free").Tag = FGrade.Columns("Codigo").HeaderCell.Tag
        Found = OGrid.Funcs.ReadTable(Me.Controls("Free"), FGrade)
        Me.Controls("Free").Tag = strOld
        strOld = ""
        Return Not Found
    End Function
    ''' <summary>
    ''' TryParse leaves temp at 0 for empty or non-numeric text, so "abc", "0" and negative counts
    ''' are all refused before any recalculation.
    ''' </summary>
    Private Function PosContagem(sender As Control, dgr As DataGridViewRow) As Boolean
        Dim temp As New Decimal
        Decimal.TryParse(sender.Text, temp)
        If temp <= 0 Then
            Return False
        End If
        CalcLinha(dgr.Index)
        VDCurrentRow(FGrade.CurrentRow)
        Return True
    End Function
    ''' <summary>
    ''' An empty manufacture date is allowed and a future one is refused. A date later than the
    ''' row's expiry date is accepted and clears dVal instead, so the pair never stays reversed.
    ''' </summary>
    Private Function PosdFab(sender As Control, dgr As DataGridViewRow) As Boolean
        If sender.Text = "" Then
            Return True
        End If
        If CDate(sender.Text) > CDate(Now.ToShortDateString) Then
            Return False
        End If
        If dgr.Cells("dVal").EditedFormattedValue = "" Then
            Return True
        End If
        If CDate(sender.Text) > CDate(dgr.Cells("dVal").EditedFormattedValue) Then
            dgr.Cells("dVal").Value = ""
        End If
        Return True
    End Function
    ''' <summary>
    ''' An empty expiry date is allowed, and so is one set before dFab is known. Otherwise the
    ''' expiry date may not fall before the manufacture date.
    ''' </summary>
    Private Function PosdVal(sender As Control, dgr As DataGridViewRow) As Boolean
        If sender.Text = "" Then
            Return True
        End If
        If dgr.Cells("dFab").EditedFormattedValue = "" Then
            Return True
        End If
        If CDate(sender.Text) < CDate(dgr.Cells("dFab").EditedFormattedValue) Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Counts the rows, the current one included, whose edited code and lot both match. A count
    ''' above 1 therefore means another row already holds that pair.
    ''' </summary>
    Private Function FindCodigo(pCodigo As String, pLote As String, pRow As Integer) As Boolean
        Dim Occurs As Integer = (From r As DataGridViewRow In FGrade.Rows
                                     Where r.Cells("Codigo").EditedFormattedValue = pCodigo And
                                     r.Cells("nLote").EditedFormattedValue = pLote).Count
        Return Occurs > 1
    End Function
    ''' <summary>
    ''' Refuses a code that another row already has with an empty lot; otherwise the result of the
    ''' table lookup decides.
    ''' </summary>
    Private Function GetCodigo(sender As Control, dgr As DataGridViewRow) As Boolean
        Dim ret As Boolean = FindCodigo(dgr.Cells("Codigo").FormattedValue, "", FGrade.CurrentRow.Index)

        If ret Then
            Return False
        End If
        Return OGrid.Funcs.ReadTable(sender, FGrade)
    End Function
    ''' <summary>
    ''' Runs when the delete check box changes, and acts only when it becomes checked. The
    ''' confirmation defaults to No, and answering No unticks the box again.
    ''' </summary>
    Private Sub RemoveRow(sender As DataGridViewCheckBoxCell, dgr As DataGridViewRow)
        If Not sender.Value Then
            Exit Sub
        End If
        If MessageBox.Show("Confirma a exclusão Do Produto?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.No Then
            sender.Value = False
            FGrade.RefreshEdit()
            Exit Sub
        End If
        ' After the row is removed, the same column is reselected on whichever row became current,
        ' so keyboard entry continues in place.
        FGrade.Rows.Remove(dgr)
        ResetLastCol()
        With FGrade
            Dim nCol As Integer = .CurrentCell.ColumnIndex
            .LeaveCell = True
            .CurrentCell = FGrade(nCol, .CurrentRow.Index)
            .CurrentCell.Selected = True
            .Focus()
        End With
    End Sub
    ''' <summary>
    ''' Derives a row's movement values from its count, physical stock and consumption factor. For
    ''' example, with Contagem 12, EstoqueFisico 8, factor 4 and cost 2.50, ContagemMov is 3, Qtde
    ''' is 4, QtdeMov is 1 and CustoTotal is 2.50. A count of 8 against stock of 12 gives Qtde -4
    ''' and the same positive cost, because of Math.Abs.
    ''' </summary>
    Private Sub CalcLinha(nRow As Integer)
        Dim dgr As DataGridViewRow = FGrade.Rows(nRow)
        Dim decEst As Decimal = 0
        Dim decVUnt As Decimal = 0
        Dim decCont As Decimal = 0
        Dim decConP As Decimal = 0
        Dim decFato As Decimal = 0
        Dim decMCnt As Decimal = 0

        Decimal.TryParse(dgr.Cells("Contagem").EditedFormattedValue, decCont)
        Decimal.TryParse(dgr.Cells("EstoqueFisico").EditedFormattedValue, decEst)
        Decimal.TryParse(dgr.Cells("PrecoCusto").EditedFormattedValue, decVUnt)
        Decimal.TryParse(dgr.Cells("ConteudoU").EditedFormattedValue, decConP)
        Decimal.TryParse(dgr.Cells("FatorConsumo").EditedFormattedValue, decFato)

        ' An empty, non-numeric or zero FatorConsumo leaves decFato at 0, which is treated as a
        ' factor of 1 because Decimal division by zero throws DivideByZeroException.
        If decFato = 0 Then decFato = 1
        decMCnt = decCont / decFato
        dgr.Cells("ContagemMov").Value = decMCnt

        Dim decQtde = decCont - decEst
        dgr.Cells("Qtde").Value = decQtde

        Dim decQtdM As Decimal = decQtde / decFato
        dgr.Cells("QtdeMov").Value = decQtdM

        ' Cost is first rounded to the unit-price decimals and then formatted to the total
        ' decimals. Weight uses the absolute value, so shortages and surpluses both add positive
        ' weight.
        Dim decCust As Decimal = FormatNumber(Math.Abs(decQtdM * decVUnt), curDec.Unitario)
        dgr.Cells("CustoTotal").Value = FormatNumber(decCust, curDec.Total)
        dgr.Cells("TTPesoBruto").Value = FormatNumber(Math.Abs(CDec(dgr.Cells("PesoBruto").FormattedValue) * decQtdM), curDec.Peso)
        dgr = Nothing
    End Sub
    ''' <summary>
    ''' Rebuilds dtItens from grid rows 0 through lastRow, clearing it first so a retried save does
    ''' not add rows twice. Each row is stamped with the header's location, today as its last
    ''' inventory date and a 1-based item number. Every column marked ".it." is then copied into the
    ''' dtItens column named by its insert alias.
    ''' </summary>
    Private Sub PopdtItens(lastRow As Integer)
        Dim lstColNr As List(Of Integer) = (From col As DataGridViewColumn In FGrade.Columns
                   Where XECol.Attribute(col, "insert").Contains(".it.")
                   Select col.Index).ToList
        dtItens.Rows.Clear()
        For iDG As Integer = 0 To lastRow
            FGrade.Rows(iDG).Cells("LocalNr").Value = CDec(Me.Controls("LocalNr").Text)
            FGrade.Rows(iDG).Cells("UInventario").Value = Now.ToShortDateString
            FGrade.Rows(iDG).Cells("Item").Value = iDG + 1
            Dim drN As DataRow = dtItens.NewRow
            For Each colNr As Integer In lstColNr
                Dim strAlias As String = XECol.AliasIns(FGrade.Columns(colNr))
                drN(strAlias) = XECol.DBCellValue(FGrade.Rows(iDG).Cells(FGrade.Columns(colNr).Name))
            Next
            dtItens.Rows.Add(drN)
        Next
    End Sub
    ''' <summary>
    ''' lastRow is the index of the first row without a product. The grid keeps a trailing blank
    ''' row, so lastRow - 1 is the last filled row: with rows 0 to 2 filled and row 3 blank, VDGrade
    ''' and InsertForm receive 2.
    ''' </summary>
    Private Function UPDateForm(Optional boCancel As Boolean = True) As Boolean
        Dim lastRow As Integer = (From r As DataGridViewRow In FGrade.Rows Where r.Cells("ProdutoNr").FormattedValue = "" Select r.Index).FirstOrDefault
        ' An uncommitted cell edit would be left out of the saved values, so saving is refused
        ' until the edit is finished.
        If FGrade.IsCurrentCellDirty Then
            MsgBox("Termine a edição da célula atual e solicite gravação.", MsgBoxStyle.Information, "Movimentação de Estoque")
            FGrade.EditingControl.Focus()
            Return False
        End If
        ' At least one item is needed, unless an occurrence number is already on screen.
        If Me.Controls("OcorrenciaNr").Text = "" And CBool(FGrade.Rows(0).Cells("ProdutoNr").FormattedValue = "") Then
            MsgBox("Necessário informar pelo menos um Item na Grade de Produtos.", MsgBoxStyle.Information, "Movimentação de Estoque")
            Return False
        End If
        If Not VDGrade(lastRow - 1) Then
            FGrade.Focus()
            If FGrade.EditingControl Is Nothing Then
                FGrade.BeginEdit(True)
            Else
                FGrade.EditingControl.Focus()
            End If
            Return False
        End If
        Me.Cursor = Cursors.WaitCursor
        SetDataAudit()
        Dim Inserted As (boInsert As Boolean, cError As String, logInsert As String) = (False, "", "")
        Inserted = InsertForm(lastRow - 1)
        Me.Cursor = Cursors.Default
        If Not Inserted.cError = "" Then
            MessageBox.Show(Inserted.cError, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        End If
        If Not Inserted.logInsert = "" Then
            DGCodes.AGESaveLog(String.Format("{0} - UPDateForm", Me.Name), Inserted.cError, Inserted.logInsert)
        End If
        ' The form is reset only after a successful save and only when boCancel is True, so a
        ' failure leaves the user's entries in place.
        If boCancel Then
            If Inserted.boInsert Then
                CancelInput()
            End If
        End If
        Return Inserted.boInsert
    End Function
    ''' <summary>
    ''' Saves the whole inventory in one transaction: take the next occurrence number, insert the
    ''' MVEstoque header, bulk-copy the items, then upsert one Estoque row per grid row. Any failure
    ''' rolls everything back, and the returned tuple carries the success flag, the user message and
    ''' the log text.
    ''' </summary>
    Private Function InsertForm(lastrow As Integer) As (boInsert As Boolean, cError As String, logInsert As String)
        Dim inserted As (Ocorrencia As Integer, cError As String, logInsert As String) = (0, "", "")
        Dim arrParameters As New List(Of SqlParameter)
        ' Builds the counter query for the "Estoque" document in SerieEstoque and adds its
        ' parameters to arrParameters; @OcorrenciaNr is the variable the header batch later
        ' selects.
        Dim qryContador As String = DBSQL.Funcs.BulkQueryContadores("@OcorrenciaNr", {"@Empresa", "@DocSerie", "@Doc", "@Contar"},
                                    New Object(3) {0, SerieEstoque, "Estoque", 1}, arrParameters)
        Dim arrTypes As Type() = {GetType(TextBox), GetType(Label), GetType(Galdenix.Check)}
        ' Form fields that take part in inserts: text boxes, labels and check boxes whose Tag XML
        ' has a non-empty "insert" attribute. Those marked ".et-" are the stock-table key fields.
        Dim aControls As IEnumerable(Of Control) = Me.Controls.Cast(Of Control).Where(Function(c As Control)
                                                                                            Dim xeTag As XElement = XElement.Parse(CStr(c.Tag))
                                                                                            Return arrTypes.Contains(c.GetType) AndAlso Not String.IsNullOrEmpty(xeTag?.Attribute("insert")?.Value)
                                                                                        End Function)
        Dim keyCtrls As IEnumerable(Of Control) = From c As Control In aControls Where XElement.Parse(CStr(c.Tag)).Attribute("insert").Value.Contains(".et-")
        ' Grid columns marked ".et." are the stock values to write, and columns marked ".et-" are
        ' the stock-row key.
        Dim valueCols As List(Of Integer) = (From col As DataGridViewColumn In FGrade.Columns
                   Where XECol.Attribute(col, "insert").Contains(".et.")
                   Select col.Index).ToList
        Dim keyCols As List(Of Integer) = (From col As DataGridViewColumn In FGrade.Columns
                   Where XECol.Attribute(col, "insert").Contains(".et-")
                   Select col.Index).ToList

        ' Upsert batch: it updates the Estoque row with Ano=0 that matches every key field and key
        ' column, and inserts one when no row was updated. EstoqueFisico is set to the counted
        ' quantity times @Mov rather than added to, and a new row starts with zero reserved and
        ' zero in transfer.
        Dim sbd As New StringBuilder
        With sbd
            .Append("Update Estoque Set EstoqueFisico=@ContagemMov*@Mov,")
            .Append(String.Join(",", From i As Integer In valueCols Select (String.Format("{0}=@{1}", XECol.AliasIns(FGrade.Columns(i)), FGrade.Columns(i).Name))))
            .Append(String.Format(" Where Ano=0 And {0} And ", String.Join(" And ", From c As Control In keyCtrls Select String.Format("{0}=@{1}", XETag.AliasIns(c), c.Name))))
            .AppendLine(String.Format("{0}", String.Join(" And ", From i As Integer In keyCols Select (String.Format("{0}=@{1}", XECol.AliasIns(FGrade.Columns(i)), FGrade.Columns(i).Name)))))
            .AppendLine("If @@ROWCOUNT=0 Begin")
            .Append(" Insert Into Estoque(Ano,EstoqueFisico,EstoqueReservado,EstoqueTransf,")
            .Append(String.Join(",", From c As Control In keyCtrls Select String.Format("{0}", XETag.AliasIns(c))))
            .Append(String.Format(",{0}", String.Join(",", From i As Integer In keyCols Select (String.Format("{0}", XECol.AliasIns(FGrade.Columns(i)))))))
            .Append(String.Format(",{0})", String.Join(",", From i As Integer In valueCols Select (String.Format("{0}", XECol.AliasIns(FGrade.Columns(i)))))))
            .Append(" Values(0,@ContagemMov*@Mov,0,0,")
            .Append(String.Join(",", From c As Control In keyCtrls Select String.Format("@{0}", c.Name)))
            .Append(String.Format(",{0}", String.Join(",", From i As Integer In keyCols Select (String.Format("@{0}", FGrade.Columns(i).Name)))))
            .AppendLine(String.Format(",{0})", String.Join(",", From i As Integer In valueCols Select (String.Format("@{0}", FGrade.Columns(i).Name)))))
            .Append("End")
        End With
        ' The header insert uses the controls marked ".mv.", ".mv-" or ".u-", with their
        ' parameters added to the same list as the counter's.
        Dim arrayHandles As List(Of IntPtr) = OForm.Controls.HandlesListControls(aControls, "insert", {".mv.", ".mv-", ".u-"})
        DBSQL.Funcs.HandlesParameters(arrayHandles, arrParameters)

        Dim Qry As String = QryInsert("MVEstoque", arrayHandles)
        ' The header is inserted only when the counter step affected rows. The batch then selects
        ' the new number; otherwise it selects a text message. ExecuteScalar therefore returns
        ' either a number or the reason for failing.
        Dim Sql As New StringBuilder
        With Sql
            .AppendLine(String.Format("{0}", qryContador))
            .AppendLine("If @@ROWCOUNT>0 Begin")
            .AppendLine(String.Format("{0}", Qry))
            .AppendLine(String.Format("Select @OcorrenciaNr As Contador{0}End", vbCr))
            .AppendLine("Else Begin Select concat('Não foi possível contar',@Doc) as Contador end")
        End With

        PopdtItens(lastrow)
        Try
            ' Everything below shares SqlTrans, so the header, the items and the stock updates are
            ' committed together or not at all.
            Using SqlTrans As SqlTransaction = SQLConnect.BeginTransaction
                Try
                    Using sqlcmd As New SqlCommand With {
                        .CommandText = Sql.ToString,
                        .Connection = SQLConnect,
                        .Transaction = SqlTrans
                        }
                        sqlcmd.Parameters.AddRange(arrParameters.ToArray)
                        Dim result As Object = sqlcmd.ExecuteScalar
                        ' Clearing releases the parameter objects: a SqlParameter can belong to
                        ' only one command's collection at a time, and the list is rebuilt and
                        ' reused below.
                        sqlcmd.Parameters.Clear()
                        ' A non-numeric result is the counter's failure text, and it is thrown as
                        ' a DataException so the catch below rolls back and shows it.
                        If IsNumeric(result) Then
                            inserted.Ocorrencia = Convert.ToInt32(CDec(result))
                            Me.Controls("OcorrenciaNr").Text = CStr(inserted.Ocorrencia)
                            ' Each item row gets the new occurrence number in the column named by
                            ' the OcorrenciaNr field's insert alias. The bulk copy maps columns by
                            ' identical name and writes to the MVEstoqueItem table that dtItens is
                            ' named after.
                            Dim nameCampo As String = XETag.AliasIns(Me.Controls("OcorrenciaNr"))
                            For Each dr As DataRow In dtItens.Rows
                                dr(nameCampo) = inserted.Ocorrencia
                            Next
                            Using sqlCopy As New SqlBulkCopy(SQLConnect, SqlBulkCopyOptions.Default, SqlTrans) With {
                                    .DestinationTableName = dtItens.TableName}
                                For Each column As DataColumn In dtItens.Columns
                                    sqlCopy.ColumnMappings.Add(column.ColumnName, column.ColumnName)
                                Next
                                sqlCopy.WriteToServer(dtItens)
                            End Using
                            ' The parameter list is rebuilt for the stock upsert: key-field values
                            ' and @Mov once, then each row's value and key columns plus
                            ' @ContagemMov.
                            arrParameters.Clear()
                            DBSQL.Funcs.HandlesParameters((From X In keyCtrls Select X.Handle), arrParameters)
                            arrParameters.Add(New System.Data.SqlClient.SqlParameter("@Mov", CInt(Me.Controls("Mov").Text)))
                            Using ct As New SqlCommand With {.CommandText = sbd.ToString, .Connection = SQLConnect, .Transaction = SqlTrans}
                                For iCnt As Integer = 0 To lastrow
                                    OGrid.Funcs.ColsParameters(FGrade.Rows(iCnt), valueCols.Concat(keyCols).ToList, arrParameters)
                                    ct.Parameters.AddRange(arrParameters.ToArray)
                                    ct.Parameters.AddWithValue("@ContagemMov", FGrade.Rows(iCnt).Cells("ContagemMov").Value)
                                    ' Zero affected rows means neither the update nor the insert
                                    ' took effect for that product, so the whole save is aborted
                                    ' with its code in the message.
                                    Dim Contador As Integer = ct.ExecuteNonQuery
                                    ct.Parameters.Clear()
                                    If Contador = 0 Then
                                        Throw New AGEClass.DataException(String.Format("Não foi possível atualizar Estoque de {0}", FGrade.Rows(iCnt).Cells("Codigo").FormattedValue))
                                    End If
                                Next
                            End Using
                        Else
                            Throw New AGEClass.DataException(result.ToString)
                        End If
                    End Using
                    SqlTrans.Commit()
                Catch ex As AGEClass.DataException
                    SqlTrans.Rollback()
                    inserted.Ocorrencia = 0
                    inserted.cError = ex.Message
                    Me.Controls("OcorrenciaNr").Text = ""
                Catch ex As Exception
                    SqlTrans.Rollback()
                    inserted.Ocorrencia = 0
                    inserted.cError = "Não foi possível gravar Inventário"
                    inserted.logInsert = String.Format("{0}-InsertForm{1}{2}", Me.Name, vbCr, ex.Message)
                    Me.Controls("OcorrenciaNr").Text = ""
                End Try
            End Using
        Catch ex As Exception
            inserted.Ocorrencia = 0
            inserted.cError = "Ocorreu um problema de Conexão com o Servidor, favor verificar."
            inserted.logInsert = String.Format("{0}-InsertForm{1}{2}", Me.Name, vbCr, ex.Message)
        End Try

        Return (inserted.Ocorrencia <> 0, inserted.cError, inserted.logInsert)
    End Function

    ''' <summary>
    ''' Maps the Mov field to a flag: "-1" gives 1 and anything else gives 0. SetComps writes "1",
    ''' which gives 0.
    ''' </summary>
    Private Function SetMov() As Integer
        Select Case Me.Controls("Mov").Text
            Case "-1"
                Return 1
            Case Else
                Return 0
        End Select
    End Function
    ''' <summary>
    ''' Opens the grid for item entry after the mandatory header fields are filled. The "Get"
    ''' element of the lot column's lookup is marked callnfound="true" when SetMov gives 0 and has
    ''' the mark removed otherwise.
    ''' </summary>
    Private Function ShowItens(sender As Galdenix.Button) As Boolean
        If ExistNullValue() Then
            Return False
        End If
        With FGrade.Columns("nLote")
            Dim xeFind As XElement = New XElement(XElement.Parse(CStr(.HeaderCell.Tag)))
            Dim Mov As Integer = SetMov()
            If Mov = 0 Then
                xeFind.Element("Get").SetAttributeValue("callnfound", "true")
            Else
                If Not xeFind.Element("Get").Attribute("callnfound") Is Nothing Then
                    xeFind.Element("Get").Attribute("callnfound").Remove()
                End If
            End If
            .HeaderCell.Tag = xeFind.ToString
            ' Header text boxes and the cmdItens button with a tab index before the grid are
            ' disabled, which locks the header while items are entered. The grid then starts with
            ' a row and the cursor on its Codigo cell.
            Dim fCtrl = (From c As Control In Me.Controls Where c.TabIndex < FGrade.TabIndex)
            For Each cCtrl In fCtrl
                If TypeOf cCtrl Is TextBox Then
                    cCtrl.Enabled = False
                ElseIf TypeOf cCtrl Is Galdenix.Button And cCtrl.Name = "cmdItens" Then
                    cCtrl.Enabled = False
                End If
            Next
            FGrade.EnterLeave = False
            FGrade.Rows.Add()
            FGrade.Enabled = True
            FGrade.CurrentCell = FGrade(FGrade.Columns("Codigo").Index, 0)
        End With
        Return True
    End Function
    ''' <summary>
    ''' Looks for the first empty text box among those ControlsEntry selects by their "nullvalue"
    ''' setting. It names that box by its caption and focuses it, and returns True when one is
    ''' missing.
    ''' </summary>
    Private Function ExistNullValue() As Boolean
        Dim ret As Boolean = False
        Dim NullCtrl As Control = (From c As Control In XETag.ControlsEntry(Me.Controls.OfType(Of TextBox), New List(Of Control), {"TextBox"}, "nullvalue", {"0"}, "[")
                                             Where c.Text = ""
                                             ).FirstOrDefault
        ret = Not NullCtrl Is Nothing
        If ret Then
            MessageBox.Show("Necessário informar.", XETag.Caption(CType(NullCtrl, Control)), MessageBoxButtons.OK, MessageBoxIcon.None)
            SetFocusFound(NullCtrl)
        End If
        Return ret
    End Function
    ''' <summary>
    ''' Stops at the first problem found in rows 0 through lastRow. A row with an alert shows its
    ''' tooltip messages. A new lot (LoteNovo "1" with a lot number) needs both manufacture and
    ''' expiry dates, and the cursor is moved to dFab.
    ''' </summary>
    Private Function VDGrade(lastRow As Integer) As Boolean
        Dim Ok As Boolean = True
        With FGrade
            For iR As Integer = 0 To lastRow
                If .Rows(iR).Cells("Alerta").Value Then
                    MessageBox.Show(String.Format("Produto {0} Lote {1}, {2}", .Rows(iR).Cells("Codigo").FormattedValue, .Rows(iR).Cells("nLote").FormattedValue, .Rows(iR).Cells("Alerta").ToolTipText), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Ok = False
                    Exit For
                Else
                    If .Rows(iR).Cells("LoteNovo").FormattedValue = "1" And Not .Rows(iR).Cells("nLote").FormattedValue = "" Then
                        Ok = {"dVal", "dFab"}.All(Function(x) Not .Rows(iR).Cells(x).FormattedValue = "")
                        If Not Ok Then
                            MessageBox.Show("Necessário informar Fabricação/Validade", String.Format("Produto {0} Lote {1}", .Rows(iR).Cells("Codigo").FormattedValue, .Rows(iR).Cells("nLote").FormattedValue), MessageBoxButtons.OK, MessageBoxIcon.Information)
                            .CurrentCell = FGrade(.Columns("dFab").Index, iR)
                            Exit For
                        End If
                    End If
                End If
            Next
        End With
        Return Ok
    End Function
    ''' <summary>
    ''' If a cell is being edited, the edit is discarded and the cursor moved to the first displayed
    ''' cell, with EnterLeave switched off for the move and switched back on afterwards.
    ''' </summary>
    Private Sub ResetCell(obGrid As Grid)
        If Not obGrid.CurrentCell Is Nothing Then
            If obGrid.CurrentCell.IsInEditMode Then
                obGrid.EnterLeave = False
                obGrid.CancelEdit()
                obGrid.EndEdit()
                obGrid.CurrentCell = obGrid.FirstDisplayedCell
                obGrid.EnterLeave = True
            End If
        End If
    End Sub
    Private lbCaption As Galdenix.Label
    Private lineFocus As Label
    Private FGrade As Grid
    ''' <summary>
    ''' Replaced in SetComps by a table built from the grid's ".it." columns. Its name must stay
    ''' MVEstoqueItem, because the bulk copy uses it as the target table.
    ''' </summary>
    Private dtItens As New DataTable("MVEstoqueItem")
    ''' <summary>
    ''' Prepares the form in order: user and audit fields, grid layout, cell validation, and the
    ''' item table built from the columns marked ".it.". It then loads the stock series and the
    ''' inventory operation. A missing series or operation returns False, which makes Load close the
    ''' form.
    ''' </summary>
    Private Function SetComps() As Boolean
        SetUSer()
        lbCaption = CType(Me.Controls("Caption"), Galdenix.Label)
        lineFocus = CType(Me.Controls("LineFocus"), Label)

        ' The grid is searched for through nested containers, since it may not sit directly on the
        ' form.
        FGrade = CType(Me.Controls.Find("dgDados", True).FirstOrDefault, Grid)
        InitGrade()
        AddHandler FGrade.CellValidating, AddressOf OGrid.Funcs.CellValidating
        Dim dgCols As IEnumerable(Of DataGridViewColumn) = OGrid.Funcs.SelectCols(FGrade, "insert", {".it."})
        dtItens = OGrid.Funcs.ColsCreateTable(dgCols, True)
        dtItens.TableName = "MVEstoqueItem"

        Dim qryPn As New QSQL.Personal
        Dim drSerie As DataRow = qryPn.NSeries("Estoque")
        qryPn = Nothing
        If drSerie Is Nothing Then
            MessageBox.Show("Não encontrado Série Estoque", "Menu Tabela/Contadores", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return False
        Else
            SerieEstoque = CStr(drSerie("Estoque"))
            XETag.SetAttribute(Me.Controls("ComprovanteSerie"), "defvalue", SerieEstoque)
        End If

        ' Takes the first operation named 'Inventário' with MovimentoNr -1. Its number and
        ' document go into hidden fields, and Mov is fixed to "1".
        Dim Qry As String = "Select Top 1 OperacaoNr,Mov,DocsNr from operacaocvp where Operacao='Inventário' and MovimentoNr=-1"
        Dim dt As New DataTable
        Using Da = New SqlDataAdapter(Qry, SQLConnect)
            Da.Fill(dt)
        End Using
        If dt.Rows.Count = 0 Then
            MessageBox.Show("Nenhum Documento atrelado a operação 'Inventário'", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            Return False
        End If
        Me.Controls("OperacaoNr").Text = CStr(dt.Rows(0)("OperacaoNr"))
        Me.Controls("Mov").Text = CStr(1)
        Me.Controls("DocsNr").Text = CStr(dt.Rows(0)("DocsNr"))
        Return True
    End Function
    ''' <summary>
    ''' Lays out the columns from the "GRInventario" definition with EnterLeave off, and freezes
    ''' Codigo so it stays visible when scrolling sideways. Produto's width is recorded only after
    ''' the layout is applied.
    ''' </summary>
    Private Sub InitGrade()
        With FGrade
            .EnterLeave = False
            OGrid.Funcs.XERowColumns(FGrade, "GRInventario", 1, 0)
            .Columns("Codigo").Frozen = True
            .EnterLeave = True
            widthLastCol = .Columns("Produto").Width
        End With
    End Sub
    ''' <summary>
    ''' If a text box is focused, its Leave and validation handlers are removed so that a reset does
    ''' not validate it, and the box is returned for RestoreTextValidating. A grid editor instead
    ''' has its edit discarded, and Nothing is returned.
    ''' </summary>
    Private Function CheckExitForm() As Control
        If Me.ActiveControl Is Nothing Then
            Return Nothing
        End If
        Select Case Me.ActiveControl.GetType
            Case GetType(TextBox)
                RemoveHandler Me.ActiveControl.Leave, AddressOf OForm.Funcs.TextLeave
                RemoveHandler Me.ActiveControl.Validating, AddressOf OForm.Funcs.TextValidating
                RemoveHandler Me.ActiveControl.Validated, AddressOf OForm.Funcs.TextValidated
                Return Me.ActiveControl
            Case GetType(DataGridViewTextBoxEditingControl)
                ResetCell(FGrade)
        End Select

        Return Nothing
    End Function
    ''' <summary>
    ''' ORs an extra extended window style bit into the form's creation parameters, so it takes
    ''' effect when the window handle is created.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or &H2000000
            Return cp
        End Get
    End Property
    ''' <summary>
    ''' F1 through F11 go to TeclasAcao; F12 falls outside the range. Because modifiers are part of
    ''' keyData, a combination such as Shift+F5 is a much larger value and falls through. Alt+F4
    ''' goes through MeClose, so focus handlers are detached before closing.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, keyData As Keys) As Boolean
        Select Case True
            Case keyData >= Keys.F1 And keyData < Keys.F12
                TeclasAcao(keyData)
                Return True
        End Select
        Select Case True
            Case keyData = Keys.Back
                Return MyBase.ProcessCmdKey(msg, keyData)
            Case keyData = (Keys.Alt Or Keys.F4)
                MeClose(CType(Me.Controls("MeClose"), Galdenix.Button))
                Return True
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' F1 opens the support search with the form title, spaces turned into '+'. F3 resets the form.
    ''' F5 saves only with write permission 1. F11 acts only under a debugger, and F2 and F4 do
    ''' nothing.
    ''' </summary>
    Private Sub TeclasAcao(Tecla As Keys)

        Dim myUrl As String = "https://support.example/support/search/solutions?sortBy=relevance&term="
        Select Case Tecla
            Case Keys.F1 : Process.Start(myUrl & Replace(Me.Text, " ", "+"))
            Case Keys.F3 : CancelInput()
            Case Keys.F5
                If clsAcesso.Gravar = 1 Then
                    UPDateForm()
                End If
            Case Keys.F11
                If System.Diagnostics.Debugger.IsAttached Then
                    Dim pr As New Programador
                    pr.Controls("DDE").Text = Me.Name & "," & Me.Name & ","
                End If
            Case Keys.F2
            Case Keys.F4
        End Select
    End Sub

    ''' <summary>
    ''' The focused box is detached first, so clearing the form and the grid does not fire its
    ''' validation, and its handlers are re-attached afterwards. Callers that set focus themselves
    ''' pass False.
    ''' </summary>
    Private Sub CancelInput(Optional boFocus As Boolean = True)
        Dim activeCtrl As Control = CheckExitForm()
        OForm.ext.LoadMoment(Me, True)
        FGrade.EnterLeave = False
        FGrade.Rows.Clear()
        If Not activeCtrl Is Nothing Then
            RestoreTextValidating(activeCtrl)
        End If
        If boFocus Then
            Me.Controls("PVendaNr").Focus()
        End If
    End Sub
    ''' <summary>
    ''' Re-attaches the three handlers that CheckExitForm removed from a text box.
    ''' </summary>
    Private Sub RestoreTextValidating(sender As TextBox)
        AddHandler CType(sender, TextBox).Leave, AddressOf OForm.Funcs.TextLeave
        AddHandler CType(sender, TextBox).Validating, AddressOf OForm.Funcs.TextValidating
        AddHandler CType(sender, TextBox).Validated, AddressOf OForm.Funcs.TextValidated
    End Sub
    ''' <summary>
    ''' Errors while detaching focus handlers are ignored, so the form still closes.
    ''' </summary>
    Private Function MeClose(sender As Galdenix.Button) As Boolean
        Try
            CheckExitForm()
        Catch ex As Exception
        End Try
        Me.Close()
        Return True
    End Function
End Class
