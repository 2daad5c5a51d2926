Imports System.ComponentModel
Imports AUTIOSQL
Imports AGE.AGEDeclares
Imports ETL
Imports AGEClass
Imports AGE.QSQL
Imports AGE.AGEGrid
Imports AGE.AGETables
Imports FragsComps
Imports System.Data.SqlClient
Imports System.Math
Imports AGE.AGEForms
Imports AGE.AGEProviders

''' <summary>
''' Window for assigning lots to the items of a sales order: entering a series and order number
''' loads the order's items into fgItens and every lot into dtLotes, entering an item row shows that
''' item's lots in FGrade, and cmdIns or the Delete key write single lot rows to the PedidoLote
''' table while keeping dtLotes and FGrade in step.
''' </summary>
Public Class PVLote
    Private isMouseDown As Boolean = False
    Private mouseOffset As Point
    Private nRowItens As Integer = 0
    Private nRowChange As Integer
    Private ColQtde As Integer
    Dim dtItens As New DataTable
    Dim dtLotes As New DataTable
    Dim drAcesso As DataRow
    Dim xmlgrade As XElement
    Dim bind As BindingSource
    Private clsForm As New AGEForm
    Private clsCtrls As New FormControls
    Private clsKeyb As New AGEForms.KeyBoard
    Private clsAcesso As Acessocls
    Private clsRotina As New QSQL.UserApl
    Private clsDGV As New DGV
    Private clsGetTable As New GetTables
    Private clsValue As New AGEValue

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim prms As CreateParams = MyBase.CreateParams
            ' ORing keeps the extended styles the base class already set, and composited painting
            ' lets child controls be drawn together, which reduces flicker when the form is
            ' dragged or repainted.
            prms.ExStyle = prms.ExStyle Or 33554432 ' WS_EX_COMPOSITED 
            Return prms
        End Get
    End Property
    '========================================================================================================
    ' Tratamento de Teclas
    '========================================================================================================
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Dim FocusControl As Control
        ' Only unmodified F1 to F9 fall in this range, because Shift, Ctrl or Alt add high bits
        ' that push keyData above F9; those keys go to TeclasAcao and are always consumed.
        Select Case Not (keyData < Keys.F1 OrElse keyData > Keys.F9)
            Case True
                Call TeclasAcao(keyData)
                Return True
        End Select
        ' Backspace and Delete skip the text box keyboard handling below and keep their normal
        ' editing behaviour.
        Select Case keyData = Keys.Back
            Case True
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
        Select Case keyData = Keys.Delete
            Case True
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select

        ' The control is looked up from the window handle of the message, so the keys below are
        ' only remapped when the focused control is a TextBox.
        FocusControl = Control.FromHandle(msg.HWnd)
        Select Case FocusControl.GetType()
            Case GetType(TextBox)
                With DirectCast(FocusControl, TextBox)
                    Select Case keyData
                        Case Keys.Return, Keys.Tab
                            ' In a single-line box, Return and Tab both move focus to the next
                            ' control in tab order, so Enter acts like Tab; a multiline box falls
                            ' through to the last return and keeps the newline.
                            If .Multiline = False Then
                                Mula.key = Keys.Enter
                                FocusControl.Parent.SelectNextControl(FocusControl, True, True, False, True)
                                Return True
                            End If
                        Case Keys.Down
                            ' Down opens the browse list only when Keyb.Num.Brw is set; otherwise
                            ' the arrow gets its normal handling.
                            If Keyb.Num.Brw Then
                                clsCtrls.ClickXBrowse(DirectCast(FocusControl, TextBox), New EventArgs)
                                Return True
                            End If
                            Return MyBase.ProcessCmdKey(msg, keyData)
                        Case Else
                            Dim A = clsKeyb.KeybTxtBox(DirectCast(FocusControl, TextBox), New KeyEventArgs(keyData))
                            ' KeybTxtBox decides per key: True sends the key on to normal
                            ' processing, False marks it as handled so the text box never sees it.
                            Return If(A, MyBase.ProcessCmdKey(msg, keyData), True)

                    End Select
                End With
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
    '========================================================================================================
    ' TECLAS DE ACAO 
    '========================================================================================================
    Private Sub TeclasAcao(ByVal Tecla As Keys)
        ' DEFINIR A FUNCAO CADA TECLA...
        Select Case Tecla
            Case Keys.F1
                ' Opens the help search with the form caption as the search term, spaces turned
                ' into '+', so a caption of "Lote Pedido" is sent as "Lote+Pedido".
                System.Diagnostics.Process.Start("https://helpdesk.example/support/search/solutions?sortBy=relevance&term=" & Replace(Me.Text, " ", "+"))
            Case Keys.F3
                CancelInput()
            Case Keys.F4
            Case Else
        End Select

    End Sub
    Private Sub PVLote_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        SetWindowText(tbForms.Rows(0)(0), Me.Handle)
        If clsAcesso Is Nothing Then
            ' Access rights are fetched only while clsAcesso is still Nothing, so later
            ' activations reuse the same rights.
            drAcesso = clsRotina.GetAcesso(APLcls.APLNr, Me.Name, EPC.UserNr, clsAcesso)
        End If
        MenuBotoes(0, 0, MNOnOff.On, 0, 0, 0)

        SetCurDecimal(1)
        ' The insert button depends on the user's Gravar right; PosPedidoNr later sets it again
        ' from the order's shipped and reserved state.
        cmdIns.Enabled = (clsAcesso.Gravar)
    End Sub
    '========================================================================================================
    ' mostrar DDE
    '========================================================================================================
    Private Sub PVLote_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        If System.Diagnostics.Debugger.IsAttached Then
            Programador.DDE.Text = Me.Name & "," & Me.Name & ","
        End If
    End Sub
    '========================================================================================================
    ' fechamento da TRANSACAO
    '========================================================================================================
    Private Sub PVLote_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Drops the queries cached under this form's name, so the next opening reads them again.
        clsGetTable.DelFormQuery(Me.Name)
        Me.BackgroundImage = Nothing

        drAcesso = Nothing

        clsRotina = Nothing
        clsDGV = Nothing
        clsAcesso = Nothing
        clsForm = Nothing
        clsKeyb = Nothing
        clsCtrls = Nothing

        ' Removes the form from the application's list of open windows by its handle, which Load
        ' put into tbForms.
        Aplicacao.ExitForm(Me.Handle.ToInt32)

        Me.Dispose()
    End Sub
    '========================================================================================================
    ' carrega componentes na inicializacao do form
    '========================================================================================================
    Private Sub PVLote_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim XEParent As XElement

        ' The handle is registered before SetComps, so Activated can read tbForms.Rows(0) even on
        ' the first activation.
        tbForms.Rows.Add(Me.Handle)
        ' If the layout cannot be built (no database connection, no background image, or the XML
        ' controls fail), the form closes before any defaults are set.
        If Not Me.SetComps Then
            Me.Close()
            Return
        End If
        Call InitDefault()
        ' Each element under BorderPVLote becomes a label placed over the form, with its
        ' properties taken from the element's attributes.
        XEParent = OForm.Controls.OpenXElement("BorderPVLote", PathXML)
        ' CRIA AS BORDAS

        For Each el As XElement In XEParent.Elements
            Dim lb = New Label()
            lb.Name = el.@Name
            lb.Tag = "<row relation='' notify='' mcve='VE' nullvalue='1' insert=''/>"
            With lb
                .Parent = Me
                .BringToFront()
                ' SETA PROPRIEDADES DOS CONTROLES
                OForm.Funcs.XEControlsProp(lb, el, True)
            End With
        Next
    End Sub
    Private Sub fgItens_RowEnter(sender As Object, e As DataGridViewCellEventArgs) Handles fgItens.RowEnter
        ' RowEnter can fire with a negative index while the grid rebinds, and there is no row to
        ' read then.
        If e.RowIndex <= -1 Then
            Return
        End If

        With fgItens.Rows(e.RowIndex)
            ' Copies the entered item into the header controls; cmdIns and the delete handler read
            ' Item from there to find lots in dtLotes.
            Me.Controls("ProdutoNr").Text = .Cells("ProdutoNr").FormattedValue
            Me.Controls("Item").Text = .Cells("Item").FormattedValue

            FGrade.ClearSelection()
            Dim nRow As Integer = 0
            ClearDGV(FGrade, nRow, 0, 0, -1, -1)
            ' The filter is built from the displayed value without quotes, so item 3 gives
            ' "Item=3"; every matching lot is copied into consecutive FGrade rows from row 0.
            For Each dr In dtLotes.[Select]("Item=" & .Cells("Item").FormattedValue)
                dtrowTodgrow(dr, FGrade.Rows(nRow))
                nRow = nRow + 1
            Next

        End With
    End Sub
    Private Function SetComps() As Boolean
        ' Starts as False, so each early exit reports failure to Load.
        SetComps = False
        If CheckBDConect() Then
            Dim frmSize As New Size
            Me.BackgroundImage = clsForm.FormImage(Me.Name & ".png", frmSize)
            ' A zero width means no background image was found for the form, and the form cannot
            ' be laid out without it.
            If frmSize.Width = 0 Then
                Exit Function
            End If
            ' Centres the form in mdiRect: a 1000 by 700 area with a 600 by 400 image puts the
            ' form at (200, 150).
            Me.Location = New Point((mdiRect.Width - frmSize.Width) / 2, (mdiRect.Height - frmSize.Height) / 2)

            ' The close label sits 2 pixels from the top right corner, and the caption fills the
            ' width to its left, so the caption bar can drag the form.
            Me.lbClose.Location = New Point(frmSize.Width - Me.lbClose.Width - 2, 2)
            Me.lbCaption.Location = New Point(2, 2)
            Me.lbCaption.Size = New Point(Me.lbClose.Left - 2, Me.lbClose.Height)

            Me.Size = frmSize
            Call SetDecimais()

            SetComps = clsCtrls.InitXmlCtrls(Me.Controls, Me.Name, New Size(16, 16), 10)
            If SetComps Then
                ' INICIALIZADA A GRADE
                GradeStyle(Me.FGrade, "Blue")

                ' The shared DGVBlue font is swapped only while fgItens is styled, so the items
                ' grid uses the form's font while FGrade, styled before, and later grids keep the
                ' original.
                Dim gridFont As Font = DGVBlue.Font

                DGVBlue.Font = Me.Font
                GradeStyle(Me.fgItens, "Blue")

                DGVBlue.Font = gridFont

                ' FONTE DIFERENTE ITENS

                Me.lbCaption.SendToBack()
                Me.FGrade.BringToFront()

                'Somente Leitura No Grid Lote
                xmlgrade = OpenXElement("grpvlote")
                SetComps = InitGrade()

                Dim xe As XElement = XElement.Parse(Me.Controls("Serie").Tag)
                ' The default series comes from the Contadores row for sales orders and is written
                ' into the Serie tag, where PreSerie reads it.
                xe.@defaultvalue = EXECSQL("Select Serie From Contadores Where PVendaNr=0 And Doc='PedidoVenda'", Nothing, "")
                Me.Controls("Serie").Tag = xe.ToString
                PreSerie(Me.Controls("Serie"), XElement.Parse(Me.Controls("Serie").Tag))
            End If

        Else
            MessageBox.Show("Conexão não estabelecida.", "Banco de Dados")
        End If
    End Function

    Private Function PosPedidoNr(sender As TextBox, elem As XElement) As Boolean
        ' Starts as True; each early exit returns Not True, that is False, when no query is stored
        ' for the grid.
        PosPedidoNr = True
        ' Recebendo os dados do Texto do XML da Grade.
        Dim xe As XElement = XElement.Parse(FGrade.Tag)
        ' The FGrade tag names the stored query for lots; its placeholders are filled from the
        ' form's controls in the line that builds sQuery.
        Dim query As String() = clsGetTable.GetFormQuery(Me.Name, xe.@<get>, xe.@getcodigo)
        If query(0) = "" Then
            Return Not PosPedidoNr
        End If
        dtLotes.Rows.Clear()
        dtItens.Rows.Clear()

        ' Clears the lot entry controls so values from the previous order are not saved under the
        ' new one.
        Dim GControls = clsForm.SelectCtrls(Me.Controls, "notify", New String() {"G"})
        For Each Ctrls In GControls
            Ctrls.Text = ""
        Next

        Dim sQuery As String = clsValue.ReplaceCtrlString(Me.Controls, query(0), query(1), 1, ":")
        dtLotes = clsGetTable.DTReturn(sQuery, Nothing, ETL.Global.SQLConnect, False, False, PosPedidoNr)
        ' Item plus nLote is the key that cmdIns_Click and FGrade_KeyDown use with Rows.Find, so
        ' each item holds each lot number once.
        dtLotes.PrimaryKey = New DataColumn() {dtLotes.Columns("Item"), dtLotes.Columns("nLote")}

        xe = XElement.Parse(Me.Controls("FGItens").Tag)
        Dim queryItens As String() = clsGetTable.GetFormQuery(Me.Name, xe.@<get>, xe.@getcodigo)
        If queryItens(0) = "" Then
            Return Not PosPedidoNr
        End If
        Dim svar As String = clsValue.ReplaceCtrlString(Me.Controls, queryItens(0), queryItens(1), 1, ":")
        dtItens = clsGetTable.DTReturn(svar, Nothing, ETL.Global.SQLConnect, False, False, PosPedidoNr)

        With fgItens
            ' Columns are cleared before rebinding so the new DataTable's columns are formatted
            ' fresh from xmlgrade.
            .Columns.Clear()
            .DataSource = dtItens
            clsDGV.FMTDataSource(fgItens, xmlgrade, 1, DataGridViewColumnSortMode.NotSortable, 0)

            Dim scroll = .Controls.OfType(Of VScrollBar)().SingleOrDefault()
            ' CInt(True) is -1, so Abs gives 1 when the vertical scroll bar is visible and 0
            ' otherwise; with a 17-pixel bar shown, Produto loses 17 pixels so no horizontal
            ' scroll bar appears.
            Dim scrollWidth = scroll.Width * Abs(CInt(scroll.Visible))
            With .Columns("Produto")
                .Width -= scrollWidth
            End With
            ' Moves to the Codigo cell of the first item row, selecting the first item of the
            ' loaded order.
            .CurrentCell = fgItens(.Columns("Codigo").Index, 0)
        End With
        ' Lots can only be added while the order is neither shipped nor reserved: 0 plus 0 enables
        ' the button, 1 plus 0 disables it.
        cmdIns.Enabled = CInt(Controls("Embarcado").Text) + CInt(Controls("Reservado").Text) <= 0
        ' The text is converted to Boolean, so "0" hides the reserved label and "1" shows it.
        Controls("lbReservado").Visible = Controls("Reservado").Text
    End Function
    Private Function InitGrade() As Boolean
        InitGrade = True
        With FGrade
            .Rows.Clear()
            ' Rows added to FGrade are read-only; lot values are typed into the form's controls
            ' and copied into the grid only after they are saved.
            .RowTemplate.ReadOnly = True

            Dim oDGV As New DGV
            InitGrade = oDGV.XmlDGV(fgItens, "GRPVLote", 1, DataGridViewColumnSortMode.NotSortable, 0)
        End With
        If InitGrade Then
            ' ASSOCIA OS CONTROLES A GRADE E OS OBJETOS DA GRADE
            clsDGV.CtrlsDGV(FGrade, clsForm.SelectCtrls(Controls, "notify", {"G"}), DataGridViewColumnSortMode.NotSortable, 1)
        End If
    End Function
    '========================================================================================================
    ' Cancelar digitacao
    '========================================================================================================
    Private Sub CancelInput()
        ' An open cell edit is dropped first so it is not committed during the reset.
        If FGrade.IsCurrentCellDirty Then
            FGrade.CancelEdit()
        End If
        'INICIAR DADOS
        Dim cX = clsForm.SelectControls(Me.Controls, Me.Controls("PedidoNr").Name, Me.Controls.Count - 1, "notify", "9")
        clsCtrls.ClearCtrls(cX)
        dtItens.Rows.Clear()
        Call InitDefault()
        Me.Controls("PedidoNr").Focus()
    End Sub

    Private Sub InitGradeRows(nRows As Integer)
        With FGrade
            .Rows.Clear()
            ' Fills the grid with blank rows, which cmdIns_Click reuses before it appends new
            ' ones.
            .Rows.Add(nRows)
            .ClearSelection()
        End With
    End Sub
    Private Sub InitDefault()
        ' Resets FGrade to 15 blank rows and runs the cell-leave logic for the row in nRowItens,
        ' which starts at 0.
        InitGradeRows(15)
        nRowChange = nRowItens
        GradeCellLeave(FGrade, New DataGridViewCellEventArgs(FGrade.CurrentCell.ColumnIndex, nRowChange))
    End Sub
    Private Function PreSerie(sender As TextBox, Elem As XElement) As Boolean
        PreSerie = True
        ' A series the user already typed is kept; only an empty Serie takes the default from the
        ' tag.
        Controls("Serie").Text = IIf(Controls("Serie").Text = "", Elem.@defaultvalue, Controls("Serie").Text)
    End Function

    Private Sub lbCaption_DoubleClick(sender As Object, e As EventArgs) Handles lbCaption.DoubleClick
        ' Double-clicking the caption centres the form again, using the same formula as SetComps.
        Me.Location = New Point((mdiRect.Width - Me.Width) / 2, (mdiRect.Height - Me.Height) / 2)
    End Sub
    '========================================================================================================
    ' Move o Form
    '========================================================================================================
    Private Sub lbCaption_MouseDown(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseDown
        ' Stores the negative click point, so adding it to the cursor's screen position keeps the
        ' clicked spot under the cursor: a click at (30, 10) with the cursor at (500, 300) puts
        ' the form at (470, 290).
        mouseOffset = New Point(-e.X, -e.Y)
        isMouseDown = True
    End Sub
    Private Sub lbCaption_MouseMove(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseMove
        If isMouseDown Then
            Dim mousePos As Point = Control.MousePosition
            mousePos.Offset(mouseOffset.X, mouseOffset.Y)
            Me.Location = mousePos
        End If
    End Sub

    Private Sub lbCaption_MouseUp(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseUp
        isMouseDown = False
    End Sub
    '========================================================================================================
    ' Fechar o Form
    '========================================================================================================
    Private Sub lbClose_Click(sender As Object, e As EventArgs) Handles lbClose.Click
        ' Closing detaches the validation handlers first, so the focused text box or the grid does
        ' not validate, and perhaps block, while the form is closing.
        Select Case Me.ActiveControl.GetType
            Case GetType(TextBox)
                RemoveHandler Me.ActiveControl.Leave, AddressOf clsCtrls.TxtLost
                RemoveHandler Me.ActiveControl.Validating, AddressOf clsCtrls.TextValidating
            Case Else
                RemoveHandler FGrade.CellValidating, AddressOf clsDGV.CellValidating
        End Select
        Me.Close()
    End Sub
    ''' <summary>
    ''' Entry point for other forms: the command name is matched in lower case, and Argx carries the
    ''' values for the command.
    ''' </summary>
    Sub BackDoor(Arg As String, Argx() As String, Optional dr As DataRow = Nothing)
        Select Case Arg.ToLower
            Case "getpedidonr"
                ' Focus moves to the grid before the fields are filled, then TextGetCodigo runs
                ' the PedidoNr lookup with the new series and number.
                Controls("fgrade").Focus()
                Controls("Serie").Text = Argx(0)
                Controls("PedidoNr").Text = Argx(1)
                Call clsCtrls.TextGetCodigo(Controls("PedidoNr"), System.Xml.Linq.XElement.Parse(Controls("PedidoNr").Tag))
            Case "cancelinput"
                CancelInput()

        End Select
    End Sub
    '========================================================================================================
    ' XBrowse
    '========================================================================================================
    Private Sub XBrowse()
        ' Rebuilds the XML-defined controls with 1 as the last argument, where SetComps uses 10.
        clsCtrls.InitXmlCtrls(Me.Controls, Me.Name, New Size(16, 16), 1)
    End Sub

    Private Function Posqtde(sender As TextBox, elem As XElement) As Boolean
        Select Case True
            ' Rejects a blank quantity or one equal to zero; any other number is accepted,
            ' negatives included.
            Case sender.Text = ""
                Posqtde = False
            Case CDec(sender.Text) = 0
                Posqtde = False
            Case Else
                Posqtde = True
        End Select

    End Function

    Private Sub cmdIns_Click(sender As Object, e As EventArgs) Handles cmdIns.Click
        Select Case True
            ' Checks run in this order and stop at the first failure, each putting focus back on
            ' the field to fix.
            Case Controls("Serie").Text = ""
                MessageBox.Show("Necessário informar Série", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Controls("Serie").Focus()
            Case Controls("PedidoNr").Text = ""
                MessageBox.Show("Necessário informar Pedido", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Controls("PedidoNr").Focus()
            ' The text is converted to a number for the comparison, so "1" matches and marks the
            ' order as already shipped.
            Case Controls("Embarcado").Text = 1
                MessageBox.Show("Pedido já embarcado.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Controls("PedidoNr").Focus()
            Case Controls("Reservado").Text = 1
                MessageBox.Show("Pedido com Reserva de Estoque.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Controls("PedidoNr").Focus()
            Case Else
                Dim dX = clsForm.SelectCtrls(Me.Controls, "notify", {"G"})
                ' TextNullValue gives the first empty required lot field, or Nothing when all are
                ' filled; focus goes to that field otherwise.
                Dim gVazio = clsCtrls.TextNullValue(dX)
                If gVazio Is Nothing Then
                    With fgItens
                        ' Item is taken from the selected item row, because dtLotes.Rows.Find
                        ' below uses it as half of the key.
                        Me.Controls("Item").Text = .CurrentRow.Cells("Item").FormattedValue
                        ' Adds the quantities of every other lot in FGrade, leaving out the row
                        ' with the same nLote so that editing a lot replaces its old quantity
                        ' instead of adding to it.
                        Dim somatqde = (From row As DataGridViewRow In FGrade.Rows
                                          Where Not row.Cells("Qtde").FormattedValue = "" AndAlso
                                          Not row.Cells("nLote").FormattedValue = Me.Controls("nLote").Text
                                          Select CDec(row.Cells("Qtde").EditedFormattedValue)).Sum()
                        somatqde += CDec(Me.Controls("Qtde").Text)
                        ' With an item quantity of 10 and lots A=4 and B=3, entering A=6 gives
                        ' 3+6=9 and is accepted, while a new lot C=4 gives 7+4=11 and is rejected.
                        If somatqde <= CDec(.CurrentRow.Cells("Qtde").FormattedValue) Then
                            ' Totaliza Caso algum nLote já esteja completo
                            Dim r = (From rw As DataGridViewRow In FGrade.Rows
                                     Where rw.Cells("nLote").FormattedValue = Me.Controls("nLote").Text Select rw).FirstOrDefault
                            ' The target row is the one already showing this lot, otherwise the
                            ' first blank row, otherwise a new row added at the end.
                            If r Is Nothing Then
                                r = (From rw As DataGridViewRow In FGrade.Rows
                                      Where rw.Cells("nLote").FormattedValue = "" Select rw).FirstOrDefault
                                ' Se Não Tiver uma Linha Disponível Adicona 1 Para incluir os valores
                                If r Is Nothing Then
                                    FGrade.Rows.Add()
                                    r = FGrade.Rows(FGrade.Rows.Count - 1)
                                End If
                            End If
                            'Gravando os Dados do Controle Lote no Grid e no Datatable
                            Dim dRow = dtLotes.Rows.Find(New Object() {Me.Controls("Item").Text, Me.Controls("nLote").Text})
                            ' A lot not yet in dtLotes is inserted, using the controls whose
                            ' insert key has value PL for the column list and values.
                            If dRow Is Nothing Then
                                Dim ctrls = clsForm.SelectCtrls(Me.Controls, "insert", {"PL"})
                                Dim sValues() As String = clsForm.ControlsInsert(ctrls, 0)
                                Dim sql = "Insert Into PedidoLote (" & sValues(0) & ") Values (" & sValues(1) & ")"
                                ' A count above zero means the row was written; only then are the
                                ' grid row and dtLotes changed, so they never show a lot the table
                                ' does not hold.
                                Dim nrltsql = moInsertSql(sql, Nothing, Nothing)

                                If nrltsql > 0 Then
                                    'Gravando Controle para a Grade
                                    Call clsForm.OfCtrlsDGR(dX, r)
                                    'Gravando Controle para a DataTable
                                    dRow = dtLotes.NewRow
                                    Call clsForm.OfCtrlsDR(dX, dRow)
                                    dtLotes.Rows.Add(dRow)
                                Else
                                    ' Shows the message left in Mula.var, or the default text when
                                    ' it is empty.
                                    MessageBox.Show(IIf(Mula.var = "", "Não foi possível adicionar o Lote.", Mula.var), Me.Text)
                                End If
                            Else
                                ' An existing lot is updated instead: controls with insert value
                                ' PL- build the WHERE clause, and those with PL+ build the SET
                                ' list.
                                Dim ctrlswhere = clsForm.SelectCtrls(Me.Controls, "insert", {"PL-"})
                                Dim ctrlsupdate = clsForm.SelectCtrls(Me.Controls, "insert", {"PL+"})
                                Dim sWhere = clsForm.ControlsWhere(ctrlswhere, 0)
                                Dim sUpdate = clsForm.ControlsUpdate(ctrlsupdate, 0)
                                Dim sql = "UPDate PedidoLote Set " & sUpdate & " Where " & sWhere
                                Dim nrltsql = moInsertSql(sql, Nothing, Nothing)

                                If nrltsql > 0 Then
                                    'Gravando Controle para a Grade
                                    Call clsForm.OfCtrlsDGR(dX, r)
                                    'Gravando Controle para a DataTable
                                    Call clsForm.OfCtrlsDR(dX, dRow)
                                Else
                                    MessageBox.Show(IIf(Mula.var = "", "Não foi possível Editar o Lote.", Mula.var), Me.Text)
                                End If
                            End If

                            ' Clearing the lot fields also blanks Item, so it is filled again from
                            ' the selected item row before the next lot is typed.
                            clsCtrls.ClearCtrls(dX)

                            Me.Controls("Item").Text = .CurrentRow.Cells("Item").FormattedValue
                            Me.Controls("nLote").Focus()
                        Else
                            MessageBox.Show("Somatória de Lotes > Qtde do Item.", Me.Text)
                            Me.Controls("Qtde").Text = ""
                            Me.Controls("Qtde").Focus()
                        End If
                    End With
                Else
                    gVazio.Focus()
                End If
        End Select
    End Sub
    Private Sub FGrade_KeyDown(sender As Object, e As KeyEventArgs) Handles FGrade.KeyDown
        Dim k As Keys = e.KeyData
        Select Case k
            ' True converts to -1 (all bits set), so this expression equals Keys.Delete only when
            ' the user has the Excluir right and the order is neither shipped nor reserved;
            ' otherwise it is zero and Delete does nothing.
            Case Keys.Delete And CBool(clsAcesso.Excluir) And Val(Controls("Embarcado").Text) + Val(Controls("Reservado").Text) <= 0
                If MessageBox.Show("Confirma exclusão do Lote?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    ' Loads the selected grid row into the lot controls so the key and WHERE
                    ' clause come from that row; a blank row has no nLote and nothing is deleted.
                    clsCtrls.DGRowControls(Controls, FGrade.CurrentRow)
                    If Controls("nLote").Text = "" Then
                        Exit Sub
                    End If
                    Dim dRow = dtLotes.Rows.Find(New Object() {Me.Controls("Item").Text, Me.Controls("nLote").Text})
                    If dRow IsNot Nothing Then
                        ' Item is set from the selected item row before the WHERE clause is built
                        ' from the controls with insert value PL-.
                        Me.Controls("Item").Text = fgItens.CurrentRow.Cells("Item").FormattedValue
                        Dim ctrlswhere = clsForm.SelectCtrls(Me.Controls, "insert", {"PL-"})
                        Dim sWhere = clsForm.ControlsWhere(ctrlswhere, 0)
                        Dim sql = "Delete PedidoLote Where " & sWhere
                        Dim nrltsql = moInsertSql(sql, Nothing, Nothing)

                        If nrltsql > 0 Then
                            dtLotes.Rows.Remove(dRow)
                            ' The removed grid row is replaced by a blank one, so the grid keeps
                            ' the same number of rows.
                            FGrade.Rows.Remove(FGrade.CurrentRow)
                            FGrade.Rows.Add()
                        Else
                            MessageBox.Show(IIf(Mula.var = "", "Não foi possível Excluír o Lote.", Mula.var), Me.Text)
                        End If
                    End If

                    ' The controls are cleared even when the delete fails, and Item is restored
                    ' from the selected item row so the next entry goes to the same item.
                    Dim dX = clsForm.SelectCtrls(Me.Controls, "notify", {"G"})
                    clsCtrls.ClearCtrls(dX)
                    Me.Controls("Item").Text = fgItens.CurrentRow.Cells("Item").FormattedValue
                    Me.Controls("nLote").Focus()
                End If
        End Select
    End Sub

End Class
