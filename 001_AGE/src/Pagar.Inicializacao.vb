' Sets up and drives a payables entry form built from XML control and column definitions. SetComps
' loads the background image, lays out the form and its grids, and calls InitGrade. InitDefault
' then fills FGrade with 302 rows, the first being a frozen totals row that SumRowsCols writes
' into. The field nRowItens splits the grid: the RowEnter checks, SumRowsCols and the "I" totals
' all treat rows from that index on as inserted titles. The Pos functions take the edited TextBox
' and its XML element, return False for a refused value, and recompute derived fields such as
' DTPrimeira, VLReceber and the document rate.
Imports System.Drawing.Imaging

Imports System.Xml
Imports System.Xml.Linq

Imports System.Data.SqlClient
Imports Newtonsoft.Json

Partial Public Class Pagar
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Enables or disables the two row buttons for the entered row. Both stay False while the
    ''' "Cancelado" control holds a nonzero value. Each If/ElseIf chain uses empty branches as
    ''' guards, so the first matching guard ends the chain. Only a row at or past nRowItens, with a
    ''' Parcela, an AcordoNr other than "-1", no Recebidoem and a Vencimento on or before today
    ''' reaches the enabling line.
    ''' </summary>
    Private Sub FGrade_RowEnter(sender As Object, e As DataGridViewCellEventArgs) Handles FGrade.RowEnter
        Dim boEnableCmd As Boolean
        Dim boEnableBaixar As Boolean

        boEnableCmd = False
        boEnableBaixar = False

        If Val(Me.Controls("Cancelado").Text) = 0 Then
            With FGrade
                If True = (e.RowIndex < nRowItens) Then
                ElseIf True = (.Rows(e.RowIndex).Cells("Parcela").FormattedValue = "") Then 'Já foi Baixada
                ElseIf True = (.Rows(e.RowIndex).Cells("AcordoNr").FormattedValue = "-1") Then 'Já foi Baixada
                ElseIf True = (Not (.Rows(e.RowIndex).Cells("Recebidoem").FormattedValue = "")) Then 'Já foi Baixada
                ElseIf True = (CDate(FGrade.Rows(e.RowIndex).Cells("Vencimento").FormattedValue) <= CDate(Now.ToShortDateString)) Then
                    boEnableCmd = True
                End If ' 'True = e.RowIndex < nRowItens Then

                ' This second chain also needs a PagarNr and a whole-number Parcela. "3" passes,
                ' but "3.5" gives 3.5 - CInt(3.5) = 3.5 - 4 = -0.5, which is not zero, so
                ' cmdabatimento stays off. It also differs from the first chain in requiring
                ' Recebidoem to be empty in the enabling branch itself.
                If True = (Me.Controls("PagarNr").Text = "") Then
                ElseIf True = (e.RowIndex < nRowItens) Then
                ElseIf True = (FGrade.Rows(e.RowIndex).Cells("Parcela").FormattedValue = "") Then 'Já foi Baixada
                ElseIf True = (FGrade.Rows(e.RowIndex).Cells("AcordoNr").FormattedValue = "-1") Then 'Já foi Baixada
                ElseIf True = ((CDec(FGrade.Rows(e.RowIndex).Cells("Parcela").FormattedValue) - CInt(FGrade.Rows(e.RowIndex).Cells("Parcela").FormattedValue)) <> 0) Then
                ElseIf True = (FGrade.Rows(e.RowIndex).Cells("Recebidoem").FormattedValue = "") Then 'Já foi Baixada
                    boEnableBaixar = True
                End If ' True = e.RowIndex < nRowItens Then
            End With 'FGrade
        End If 'Val(Me.Controls("Cancelado").Text) = 0 Then

        cmdabatimento.Enabled = boEnableBaixar
        ' Beyond the row state, cmdBaixarS needs the drAcesso entry keyed by its own name to be 1,
        ' and dialogForms.Item1 to be IntPtr.Zero.
        cmdBaixarS.Enabled = boEnableCmd And (drAcesso(cmdBaixarS.Name) = 1) And (dialogForms.Item1 = IntPtr.Zero)
    End Sub
    ''' <summary>
    ''' Returns False when the connection check fails, when the form image comes back with zero
    ''' width, or when InitXmlCtrls fails. Otherwise it returns whatever boFunc holds after the
    ''' 'Abatimento' lookup, which receives boFunc as its last argument. The code reads that value
    ''' afterwards as the lookup's success flag.
    ''' </summary>
    Private Function SetComps() As Boolean
        Dim boFunc As Boolean = False

        If AUTIOSQL.CheckBDConect Then
            Dim size As Drawing.Size = New Drawing.Size
            Me.BackgroundImage = clsForm.FormImage(Me.Name & ".png", size)
            ' A zero-width size ends setup before any layout, with boFunc still False.
            If size.Width = 0 Then
                Exit Function
            End If

            'Posicione o form no centro da tela
            Me.Location = New Point(CInt((AGEDeclares.mdiRect.Width - size.Width) / 2), _
                                    CInt((AGEDeclares.mdiRect.Height - size.Height) / 2))

            ' The caption bar spans the top edge. For an 800-pixel-wide image and a 20-pixel close
            ' label, lbClose sits at x = 778 and the caption runs from x = 2 with a width of 776.
            Me.lbClose.Location = New Point(size.Width - Me.lbClose.Width - 2, 2)
            Me.lbCaption.Location = New Point(2, 2)
            Me.lbCaption.size = New Point(Me.lbClose.Left - 2, Me.lbClose.Height)

            Me.Size = size

            AUTIOSQL.SetDecimais()

            'carrega valores xml para comboboxes
            boFunc = clsCtrls.InitXmlCtrls(Me.Controls, Me.Name, New Drawing.Size(16, 16), 1)
            If boFunc = True Then
                ' define visual da grid
                Call Aplicacao.GradeStyle(FGrade, "Blue")
                ' The shared DGVBlue font is swapped for the form's font only while fgBrowse is
                ' styled. It is then restored, so FGrade and any grid styled later keep the shared
                ' font.
                Dim ofont As Font
                ofont = AGEClass.DGVBlue.Font
                AGEClass.DGVBlue.Font = Me.Font
                Call Aplicacao.GradeStyle(fgBrowse, "Blue")
                AGEClass.DGVBlue.Font = ofont
                ' The caption goes to the back and FGrade to the front, so the grid draws over the
                ' caption label where they overlap.
                Me.lbCaption.SendToBack()
                FGrade.BringToFront()
                boFunc = InitGrade()
                ' TTAbate keeps the 'Abatimento' title row for later use. A failed lookup only
                ' shows a message and does not stop the form.
                TTAbate = clsGetTable.DTReturn("Select * From Titulos Where Titulo='Abatimento'", Nothing, ETL.Global.SQLConnect, False, False, boFunc)
                If False = boFunc Then
                    MessageBox.Show("Título 'Abatimento' não definido.", Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                End If 'False

                ' UsuarioNr is set again in CancelInput, because clearing the inputs can blank it.
                Me.Controls("UsuarioNr").Text = AGEDeclares.EPC.UserNr

                TTipForm = New ToolTip With {
                    .AutoPopDelay = 5000,
                    .initialDelay = 1000,
                    .ReshowDelay = 500,
                    .ShowAlways = True,
                    .IsBalloon = True
                }
                TTipForm.SetToolTip(Me.cmdGravar, "Gravar Lançamento")
            End If 'boFunc = True
        Else
            MessageBox.Show("Conexão não estabelecida.", "Banco de Dados", MessageBoxButtons.OK, MessageBoxIcon.None)
        End If 'AUTIOSQL.CheckBDConect

        Return boFunc
    End Function
    Private Function InitGrade() As Boolean
        Dim bofunc As Boolean = True

        With FGrade
            Call .Rows.Clear()
            ' CellEnter locks or unlocks each cell through LiberaCelula. Only the totals row starts
            ' read-only (InitGradeRows): Mono keeps every cell of a read-only row read-only whatever the
            ' cell says, so no installment could be typed or picked.

            With New AGEGrid.DGV
                ' Columns, their header Tags and their visibility come from the "GRCPComercial"
                ' definition. The result of this call becomes InitGrade's return value.
                bofunc = .XmlDGV(FGrade, "GRCPComercial", 1, DataGridViewColumnSortMode.NotSortable, 0)
            End With

            ' Adds three pixels to the header height set by the XML layout.
            .ColumnHeadersHeight += 3

            ' Hooks the painter that draws the separator line under the totals row.
            AddHandler FGrade.RowPostPaint, AddressOf DG_RowPostPaint
        End With 'FGrade

        Return bofunc
    End Function
    ''' <summary>
    ''' RowEnter and CellEnter are detached while rows are cleared, added and selected. This keeps
    ''' the button and cell-lock logic from running on half-built rows; both handlers are reattached
    ''' at the end.
    ''' </summary>
    Private Sub InitGradeRows(ByVal nRows As Integer)
        With FGrade
            RemoveHandler FGrade.RowEnter, AddressOf FGrade_RowEnter
            RemoveHandler FGrade.CellEnter, AddressOf FGrade_CellEnter

            Call .Rows.Clear()
            Call .Rows.Add(nRows)

            ' Row 0 is the totals row filled by SumRowsCols. Freezing it keeps it visible while
            ' scrolling, and read-only stops typing into it. Freezing Parcela keeps the
            ' installment column fixed during horizontal scrolling.
            .Rows(0).Frozen = True
            .Rows(0).ReadOnly = True
            .Columns("Parcela").Frozen = True
            Call .ClearSelection()
            .Rows(0).Selected = True

            AddHandler FGrade.RowEnter, AddressOf FGrade_RowEnter
            AddHandler FGrade.CellEnter, AddressOf FGrade_CellEnter
        End With 'FGrade
    End Sub
    ''' <summary>
    ''' Draws a 2-pixel light-blue line along the bottom of row 0 to mark off the totals row. The
    ''' line stops short of the width of the grid's VScrollBar child.
    ''' </summary>
    Private Sub DG_RowPostPaint(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewRowPostPaintEventArgs)
        If e.RowIndex = 0 Then
            Dim ogrid As DataGridView = sender
            Dim vscrollbar As VScrollBar = ogrid.Controls.OfType(Of VScrollBar)().SingleOrDefault()
            ' line pen  
            Dim linePen As New Pen(Color.LightBlue, 2)
            ' The point where the line starts
            Dim p1 As New Point(0, e.RowBounds.Bottom - 1)
            ' The point where the line ends
            Dim p2 As New Point(ogrid.Width - vscrollbar.Width, e.RowBounds.Bottom - 1)
            ' Draw the line  
            e.Graphics.DrawLine(linePen, p1, p2)
            linePen.Dispose()
        End If
    End Sub
    ''' <summary>
    ''' Records the current text of every "CT" relation control as a "defaltvalue" attribute in its
    ''' Tag, which ResetContas later restores. RecPag's Tag element is first passed to
    ''' TextGetCodigo. Each Tag must hold XML with at least one element, or the parse fails.
    ''' </summary>
    Private Sub GetContasPadrao()
        ' Contas ACOs
        Dim aElem As String
        Dim xelem As XElement

        aElem = Me.Controls("RecPag").Tag
        xelem = XDocument.Parse(aElem).Elements.FirstOrDefault

        Call clsCtrls.TextGetCodigo(Me.Controls("RecPag"), xelem)

        For Each Ctl As Control In clsForm.SelectCtrls(Me.Controls, "relation", {"CT"})
            xelem = XDocument.Parse(Ctl.Tag).Elements.FirstOrDefault
            ' Tags are strings, so the edited element has to be serialized back for the change to
            ' persist.
            xelem.SetAttributeValue("defaltvalue", Ctl.Text)
            Ctl.Tag = xelem.ToString
        Next 'Ctl
    End Sub
    ''' <summary>
    ''' Expects the focused control to be a grid's text editing control, since the CType gives its
    ''' owning grid. The grid is raised and browsed as if F10 had been pressed.
    ''' </summary>
    Private Sub VisualFind_Click(sender As Object, e As EventArgs) Handles VisualFind.Click
        Dim dgv As DataGridView = CType(Me.ActiveControl, DataGridViewTextBoxEditingControl).EditingControlDataGridView

        dgv.BringToFront()
        Call clsDGV.CellBrowse(dgv, New KeyEventArgs(Keys.F10))

        Return
    End Sub

    ''' <summary>
    ''' Resets the form for a new entry. Any dirty cell edit is cancelled first, then the inputs are
    ''' cleared and the grid is rebuilt through InitDefault. dtTitulos is discarded, the row buttons
    ''' are disabled and the account fields are restored. Focus moves to ColaboradorNr unless
    ''' boFocus is False.
    ''' </summary>
    Private Sub CancelInput(Optional ByVal boFocus As Boolean = True)
        Controls("lbCancelado").Visible = False
        ModoInsert = 0

        With FGrade
            If .IsCurrentCellDirty Then            ' Cancela alteração na linha corrente
                Call .CancelEdit()
            End If 'IsCurrentCellDirty
        End With
        ' Selects controls from ColaboradorNr's position to the last control whose "notify" value
        ' matches "9"; only these are cleared.
        Dim oCtrls As IEnumerable(Of Control) = clsForm.SelectControls(Me.Controls, Me.Controls("ColaboradorNr").Name, Me.Controls.Count - 1, "notify", "9")
        Call clsCtrls.ClearCtrls(oCtrls)

        Call InitDefault()
        dtTitulos = Nothing

        cmdBaixarS.Enabled = False
        cmdabatimento.Enabled = False
        cmdTrocaPlano.Enabled = False
        ' The selection starts at index 1 and filters "notify" by "::" before being passed to
        ' MCControls.
        clsCtrls.MCControls(clsForm.SelectControls(Me.Controls, 1, Me.Controls.Count - 1, "notify", "::"))

        SetbrVisoes(cmdComercial)
        ResetContas()

        Me.Controls("UsuarioNr").Text = AGEDeclares.EPC.UserNr

        If True = boFocus Then
            Call Me.Controls("ColaboradorNr").Focus()
        End If
    End Sub
    ''' <summary>
    ''' Restores each "CT" account control from the defaltvalue saved by GetContasPadrao.
    ''' </summary>
    Private Sub ResetContas()
        For Each Ctl As Control In clsForm.SelectCtrls(Me.Controls, "relation", {"CT"})
            Dim xelem As XElement = XDocument.Parse(Ctl.Tag).Elements.FirstOrDefault
            Ctl.Text = xelem.@defaltvalue
        Next 'Ctl
    End Sub
    Private Sub InitDefault()
        'Titulos a Pagar
        Me.Controls("RECPAG").Text = "2"

        ' Rebuilds the grid with 302 rows, row 0 being the totals row.
        Call InitGradeRows(302)

        ' The "relation" attribute in cmdComercial's Tag decides which grid columns are visible.
        ' SetbrVisoes then marks cmdComercial as the active view.
        Dim xField As XElement = XElement.Parse(cmdComercial.Tag)
        Call DGVVFCols(xField)

        Call SetbrVisoes(cmdComercial)
        FGrade.Rows(0).Selected = True
    End Sub
    Private Sub fgBrowse_DoubleClick(sender As Object, e As EventArgs) Handles fgBrowse.DoubleClick
        Call clsCtrls.DGVNavKeyDown(sender, New KeyEventArgs(Keys.Return))
    End Sub
    Private Sub fgBrowse_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles fgBrowse.GotFocus
        Dim elem As XElement
        ' fgBrowse's Tag names the target control in its "datafield" attribute.
        elem = XElement.Parse(sender.tag)

        If TypeOf Me.Controls(elem.Attribute("datafield").Value) Is TextBox Then
            ' Removing before adding keeps exactly one TxtLost handler on the target TextBox,
            ' however often fgBrowse gains focus. Removing a handler that was never attached does
            ' nothing.
            RemoveHandler Me.Controls(elem.Attribute("datafield").Value).Leave, AddressOf clsCtrls.TxtLost
            AddHandler Me.Controls(elem.Attribute("datafield").Value).Leave, AddressOf clsCtrls.TxtLost
        End If 'TypeOf Me.Controls('  
    End Sub
    ''' <summary>
    ''' Places a 2-pixel-wide marker beside the given command, one pixel below its top, and keeps
    ''' the command's name in the marker's Tag.
    ''' </summary>
    Private Sub SetbrVisoes(cmd As Control)
        Me.brVisoes.Tag = cmd.Name
        Me.brVisoes.Size = New Point(2, cmd.Size.Height)
        Me.brVisoes.Location = New Point(2, cmd.Location.Y + 1)
        brVisoes.BringToFront()
    End Sub
    ''' <summary>
    ''' Hides every column, then shows only those whose "relation" matches the element's relation.
    ''' CellValidating is detached during the switch and reattached after it.
    ''' </summary>
    Private Sub DGVVFCols(elem As XElement)
        ' Limpa codificações e visualização
        RemoveHandler Me.FGrade.CellValidating, AddressOf clsDGV.CellValidating
        For Each col As DataGridViewColumn In Me.FGrade.Columns
            col.Visible = False
        Next 'col
        For Each col As DataGridViewColumn In clsDGV.SelectCols(FGrade, "relation", {elem.Attribute("relation").Value})
            col.Visible = True
        Next
        AddHandler Me.FGrade.CellValidating, AddressOf clsDGV.CellValidating
    End Sub
    ''' <summary>
    ''' Writes column totals into row 0. Columns whose notify contains "I" sum the inserted rows
    ''' from nRowItens on; the others sum rows 1 to nRowItens - 1. With nRowItens = 5, the plain
    ''' totals cover rows 1 to 4 and the "I" totals rows 5 onward. An empty cell's Value is Nothing,
    ''' which CDec turns into 0.
    ''' </summary>
    Private Sub SumRowsCols()
        ' Processa Somatórios das colunas da grade de titulos
        For Each oCol As DataGridViewColumn In clsDGV.SelectCols(FGrade, "notify", {"1"}) ' Colunas com valores totais 
            Dim xelem As XElement = XElement.Parse(oCol.HeaderCell.Tag) 'Busca Atributos
            Dim boIns As Boolean = xelem.Attribute("notify").Value.Contains("I") 'Totais de Titulos Inseridos
            Dim nTotalCol As Decimal = 0                'zerar contador de colunas Completas
            Select Case True
                Case True = boIns 'Totais de Titulos Inseridos
                    nTotalCol = Aggregate row As DataGridViewRow In Me.FGrade.Rows Where row.Index > nRowItens - 1 Into Sum(CDec(row.Cells(oCol.Index).Value)) 'Conta Titulos completos
                Case Else 'Totais de Titulos Gerados
                    nTotalCol = Aggregate row As DataGridViewRow In Me.FGrade.Rows Where row.Index > 0 AndAlso row.Index < nRowItens Into Sum(CDec(row.Cells(oCol.Index).Value))
            End Select 'True = boIns 'Totais de Titulos Inseridos
            Me.FGrade.Rows(0).Cells(oCol.Index).Value = nTotalCol
        Next 'oCol
        'Contador de linhas completas
        For Each oCol As DataGridViewColumn In clsDGV.SelectCols(FGrade, "notify", {"2"})
            Dim count As Integer = 0                'zerar contador de colunas Completas
            ' Counts rows from nRowItens on whose cell shows text in this column.
            count = (From row As DataGridViewRow In Me.FGrade.Rows.Cast(Of Object) Where row.index > nRowItens - 1 AndAlso row.Cells(oCol.Index).FormattedValue <> "").ToList.Count
            ' Columns with notify "2" get a count instead of a sum: the number of inserted rows
            ' showing text in that column.
            Me.FGrade.Rows(0).Cells(oCol.Index).Value = count

        Next 'oCol
    End Sub
    ''' <summary>
    ''' Blanks the Text of each control named in the array; every name must exist in Me.Controls.
    ''' </summary>
    Private Sub ArrayCtrlsClear(Ctrls() As String)
        For Each ctrl As String In Ctrls
            Me.Controls(ctrl).Text = ""
        Next 'ctrl
    End Sub
    Private Sub ResetRow(nRow As Integer)
        ' Reset clears a row in a grid selected ! Row must be grid indexed
        If Not (FGrade.Rows(nRow).Cells("Parcela").FormattedValue = "") Then
            ' Grid rows map to dtTitulos rows with an offset of two, so grid row 2 is restored
            ' from data row 0. A row with a Parcela gets its stored values back; the other branch
            ' clears FGrade.CurrentRow.
            Call Aplicacao.dtrowTodgrow(dtTitulos.Rows(nRow - 2), Me.FGrade.Rows(nRow))  ' Desfaz alterações devolve row original _
        Else                                            ' Linha Nova
            Call DGCodes.DGRowClear(FGrade.CurrentRow, 0, 0)          ' Limpa última linha da grade_
        End If
    End Sub

    Private Sub lbCaption_DoubleClick(sender As Object, e As EventArgs) Handles lbCaption.DoubleClick
        ' Re-centres the form inside mdiRect, the same way SetComps places it.
        Me.Location = New Point(CInt((AGEDeclares.mdiRect.Width - Me.Width) / 2), CInt((AGEDeclares.mdiRect.Height - Me.Height) / 2))
    End Sub
    Private Sub lbCaption_MouseDown(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseDown
        ' Stores the negated click point inside the caption. Adding it to the mouse position
        ' during a drag keeps that point under the cursor.
        Me.mouseOffset = New Point(-e.X, -e.Y)
        Me.isMouseDown = True

    End Sub
    Private Sub lbCaption_MouseMove(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseMove
        If Me.isMouseDown Then
            ' Get the new location and
            ' window to the desired location.
            Dim mousePos As Point = Control.MousePosition
            mousePos.Offset(mouseOffset.X, mouseOffset.Y)
            ' The form moves only between MouseDown and MouseUp on the caption, as isMouseDown
            ' tracks.
            Me.Location = mousePos
        End If

    End Sub
    Private Sub lbCaption_MouseUp(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseUp
        Me.isMouseDown = False

    End Sub

    Private Sub FGrade_Scroll(sender As Object, e As ScrollEventArgs) Handles FGrade.Scroll
        ' The finder button and the fgBrowse list are placed over a cell, so scrolling hides them.
        ' The open list is emptied and the cell edit is cancelled and then ended, which drops the
        ' typed text.
        VisualFind.Visible = False

        If True = Me.fgBrowse.Visible Then
            fgBrowse.DataSource = Nothing
            fgBrowse.Rows.Clear()
            fgBrowse.Visible = False

            FGrade.CancelEdit()
            FGrade.EndEdit()
        End If 'True = Me.fgBrowse.Visible

    End Sub
    Private Sub lbClose_Click(sender As Object, e As EventArgs) Handles lbClose.Click
        If TypeOf (Me.ActiveControl) Is TextBox Then
            ' Detaches the focused TextBox's Leave and Validating handlers and the grid's
            ' CellValidating before closing. This stops them from running on controls that are
            ' being torn down. A new delegate for the same method and target compares equal, so
            ' the removal works.
            RemoveHandler Me.ActiveControl.Leave, AddressOf clsCtrls.TxtLost
            RemoveHandler Me.ActiveControl.Validating, New System.ComponentModel.CancelEventHandler(AddressOf clsCtrls.TextValidating)
        End If ' TypeOf Me.ActiveControl Is TextBox

        RemoveHandler FGrade.CellValidating, AddressOf clsDGV.CellValidating

        Me.Close()
    End Sub
    Private Sub fgBrowse_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles fgBrowse.PreviewKeyDown
        Dim boTab As Boolean = False

        Select Case e.KeyData
            Case Keys.Tab
                boTab = True
            ' Tab and Shift are separate flag bits, so this sum is Shift+Tab.
            Case Keys.Tab + Keys.Shift
                boTab = True
        End Select 'e.KeyData

        If True = boTab Then
            Dim elem As XElement
            elem = XElement.Parse(fgBrowse.Tag)

            If TypeOf Me.Controls(elem.Attribute("datafield").Value) Is DataGridView Then
                With CType(Me.Controls(elem.Attribute("datafield").Value), DataGridView)
                    ' Puts the current cell value back into the editor of the grid named by
                    ' fgBrowse's "datafield". Mula.key is set to Escape for Shift+Tab, while plain
                    ' Tab focuses the editor and sets it to -27.
                    .editingcontrol.text = .currentcell.value
                    AGEDeclares.Mula.key = Keys.Escape
                    If e.KeyData = Keys.Tab Then
                        .editingcontrol.focus()
                        AGEDeclares.Mula.key = -27
                    End If ' e.KeyData = Keys.Tab 
                End With
            End If 'TypeOf Me.Controls(
        End If 'True = boTab
    End Sub

    Private Sub XBrowse()
        ' Re-runs the XML control load with the same arguments SetComps uses.
        Call clsCtrls.InitXmlCtrls(Me.Controls, Me.Name, New Drawing.Size(16, 16), 1)
    End Sub

    Private Function PosVLEntrada(sender As TextBox, elem As XElement) As Boolean
        Dim boPos As Boolean = True
        Dim nValorDoc As Double = 0
        Dim nValorEntrada As Double = 0

        Double.TryParse(Me.Controls("ComprovanteVl").Text.ToString, nValorDoc)
        Double.TryParse(Me.Controls("VLEntrada").Text.ToString, nValorEntrada)

        ' Accepts only a positive document value that the down payment does not exceed. Text that
        ' cannot be parsed counts as 0, so a document value of 100 with 120 entered, or a blank
        ' document value, returns False. CalcTaxaDoc runs in both cases.
        boPos = (Not nValorEntrada > nValorDoc) And (nValorDoc > 0)

        Call CalcTaxaDoc()

        Return boPos
    End Function
    Private Function PosTributoRet(sender As TextBox, elem As XElement) As Boolean
        Dim boPos As Boolean = True

        Dim nValTribDoc As Double
        Double.TryParse(Me.Controls("TributoRetido").Text.ToString, nValTribDoc)
        Dim nValorDoc As Double
        Double.TryParse(Me.Controls("ComprovanteVl").Text.ToString, nValorDoc)
        Dim nValorTaxa As Double
        Double.TryParse(Me.Controls("VLTaxa").Text.ToString, nValorTaxa)

        ' VLReceber = document + rate - withheld tax, so 1000 + 20 - 15 gives 1005. It is
        ' formatted with SDec.Total decimals and without parentheses for negatives. Unparsable
        ' fields count as 0, and the function always returns True.
        Me.Controls("VLReceber").Text = FormatNumber(nValorDoc + nValorTaxa - nValTribDoc, AGEDeclares.SDec.Total, TriState.UseDefault, TriState.False, TriState.UseDefault)


        Return boPos
    End Function
    ''' <summary>
    ''' Switches ComprovanteNr's "vbtype" between "double", when EFiscal is "1", and "string"
    ''' otherwise. The Tag must already carry that attribute. Writing the element back is what makes
    ''' the change stick, since the parsed element is a separate object.
    ''' </summary>
    Private Function PosComprovante(sender As TextBox) As Boolean
        Dim boPos As Boolean = True

        Dim elem As XElement = XElement.Parse(Me.Controls("ComprovanteNr").Tag)

        'O formato da Documento é definido pelo tipo de doc fiscal
        If Me.Controls("EFiscal").Text = "1" Then
            elem.Attribute("vbtype").Value = "double"
        Else 'Me.Controls("EFiscal").Text = "1"
            elem.Attribute("vbtype").Value = "string"
        End If 'Me.Controls("EFiscal").Text = "1" 

        Me.Controls("ComprovanteNr").Tag = elem.ToString

        Return boPos

    End Function
    Private Function PosComprovanteDT(sender As TextBox, elem As XElement) As Boolean
        Dim boPos As Boolean = True

        Select Case True
            ' Both sides are compared at day precision, so today is accepted and any later date is
            ' refused. An accepted date recomputes DTPrimeira.
            Case True = (CDate(sender.Text) > CDate(Now.ToShortDateString))
                boPos = False
            Case Else
                Call CalcDTPrimeira()
        End Select ' True = (CDate(sender.Text) > CDate(Now.ToShortDateString))

        Return boPos

    End Function
    Private Function PosxComprovanteDT(sender As TextBox, elem As XElement) As Boolean
        Dim boPos As Boolean = True
        ' Clearing the date also clears the first payment date that was derived from it.
        Me.Controls("DTPrimeira").Text = ""
        Return boPos

    End Function
    ''' <summary>
    ''' Derives the first payment date only when both ComprovanteDT and Plano are filled, and
    ''' otherwise blanks it. The order is: document date shifted by Skip, adjusted by UnidadePP and
    ''' ParcelaP, then moved to a weekday or past excluded days. After that come the weekend rule
    ''' and holiday skipping.
    ''' </summary>
    Private Sub CalcDTPrimeira()
        If Not (Me.Controls("ComprovanteDT").Text = "") And Not (Me.Controls("Plano").Text = "") Then
            Dim fin As New Financeira.Parcelas
            ' Define a data de partida do pagto baseado na Compra + antecedencia comercial
            Dim aData As Date = fin.ForaTempo(CDate(Me.Controls("comprovanteDT").Text), Me.Controls("Skip").Text)
            ' Ajusta dia de pagamento
            aData = fin.DiaPrimeira(aData, Me.Controls("UnidadePP").Text, CInt(Me.Controls("ParcelaP").Text))

            ' Selecionar dia de Pagamento da Semana
            Select Case True
                Case Not (Me.Controls("DiaSemana").Text = "")
                    ' DatePart numbers weekdays from Sunday = 1 under the default first day, so
                    ' DiaSemana is matched against that numbering. DiasRes applies only when
                    ' DiaSemana is blank.
                    Do While Not (DatePart(DateInterval.Weekday, aData) = CInt(Me.Controls("DiaSemana").Text))
                        aData = DateAdd(DateInterval.Day, 1, aData)
                    Loop  'DiaSemana
                Case Not (Me.Controls("DiasRes").Text = "")
                    Dim compareValue As String = "," & Me.Controls("DiasRes").Text & ","
                    ' The commas around both sides match whole numbers only. With DiasRes "5,10",
                    ' day 5 moves to 6, while day 15 is not caught by the "5".
                    While compareValue.IndexOf("," & aData.Day & ",") > -1
                        aData = DateAdd(DateInterval.Day, 1, aData)
                    End While 'DiasRes
                Case Else 'Default
            End Select ' Not (Me.Controls("DiaSemana").Text = "")

            ' A nonzero value from the FDS control applies FinalSemana to the date.
            Dim nFTFDS As Integer = OForm.XETag.Text(Me.Controls("FDS"))
            Dim bJust As Boolean
            If Not (nFTFDS = 0) Then
                aData = fin.FinalSemana(aData, nFTFDS)
            End If

            'Filtra Feriado
            Dim tb_Feriados As DataTable = New DataTable

            ' Processa na List apenas um Feriado copletamente indesejado
            Dim Sqlcmd As String
            ' The date is formatted as yyyyMMdd for the query. Only the returned holidays of this
            ' calendar, on or after the current date, are checked.
            Sqlcmd = String.Format("Select Top 7 Dia from FeriadoItem Where CalendarioNr={0} And Dia>='{1:yyyyMMdd}'",
                                   CDec(Me.Controls("CalendarioNr").Text),
                                   aData)


            Using SQLdta As New SqlDataAdapter(Sqlcmd, ETL.Global.SQLConnect)
                SQLdta.Fill(tb_Feriados)
            End Using 'SQLdta

            ' Rows.Find needs a primary key, so Dia becomes the key.
            tb_Feriados.PrimaryKey = New DataColumn() {tb_Feriados.Columns("Dia")} 'Defina o PK de acordo com suas necessidades

            bJust = False
            Dim myRow As DataRow
            Do
                'Procure por um Dia
                With tb_Feriados
                    myRow = .Rows.Find(aData)

                End With ' tb_Feriados.Rows

                If myRow Is Nothing Then
                    Exit Do
                End If 'myRow Is Nothing

                ' Each holiday found pushes the date one day forward, and bJust records that a
                ' move happened.
                aData = DateAdd(DateInterval.Day, 1, aData)
                bJust = True

            Loop ' Until myRow Is Nothing

            ' A holiday step can land on a weekend, so the weekend rule is applied again, but only
            ' when a step actually moved the date.
            If Not (nFTFDS = 0) And True = bJust Then
                aData = fin.FinalSemana(aData, nFTFDS)
            End If

            ' The Date is turned into text in the current culture's format.
            Me.Controls("DTPrimeira").Text = aData
        Else
            Me.Controls("DTPrimeira").Text = ""
        End If 'Not (Me.Controls("ComprovanteDT").Text = "") And Not (Me.Controls("Plano").Text = "") Then

    End Sub
    Private Function PosPlano(sender As TextBox, elem As XElement) As Boolean
        Dim boPos As Boolean = True
        ' Rate first, then the first payment date, since the plan feeds both.
        Call CalcTaxaDoc()

        Call CalcDTPrimeira()

        Return boPos

    End Function
    Private Function PosXPlano(sender As TextBox, elem As XElement) As Boolean
        Dim boPos As Boolean = True
        ' Without a plan there is no first date, and the rate is recalculated without it.
        Me.Controls("DTPrimeira").Text = ""

        ' Recomeça Taxa de recebimento
        Call CalcTaxaDoc()


        Return boPos

    End Function

    Private Function PosComprovanteVL(sender As TextBox, elem As XElement) As Boolean
        Dim boPos As Boolean = True

        ' A new document value voids the down payment that PosVLEntrada checked against the old
        ' one, so it is cleared before the rate is recalculated.
        Me.Controls("VLEntrada").Text = ""

        Call CalcTaxaDoc()

        Return boPos

    End Function
End Class
