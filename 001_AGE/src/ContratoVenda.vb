' Windows Forms screen for creating, editing, starting, ending and deleting sales contracts,
' stored as a ContratoVenda header row plus numbered ContratoVItem item rows in SQL Server. Load
' builds the form, its controls and its three grids from XML definitions. Per-field Pre and Pos
' functions then check entries and enable, clear or refill related controls, while ProcessCmdKey
' routes Enter, Tab, arrow and function keys. Item data lives in dtItens, whose row i is shown on
' grid row i+2, and every quantity or price change recalculates that row and the totals row. F5
' saves through InsertForm or EditForm inside one transaction, with Mula.var carrying error text
' between the helpers, and FIniciar and FEncerrar write the start and end dates.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.Linq
Imports ACBrLib
Imports AGE.AGEDeclares
Imports AGE.AGEDeclares.Mula
Imports LandeDor.BOF
Imports LandeDor.DBFunctions
Imports LandeDor.DBSql
Imports LandeDor.Funcs
Imports ETL
Imports Keyb
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ToolBar
Imports AGE.AGEDeclares.OForm
Imports AGEClass
Imports AGE.AGEGrid
Imports AGE.AGETables
Imports AGE.AGEForms
Imports AGE.AGEFileIO
Imports AGEClass.Cobranca
Imports AGE.QSQL
Imports AGEForms.My.Resources
Imports AGE.My

Public Class ContratoVenda

    ''' <summary>
    ''' Drag state for moving the form by its caption label: set on MouseDown, read on MouseMove and
    ''' cleared on MouseUp.
    ''' </summary>
    Private isMouseDown As Boolean = False
    ''' <summary>
    ''' Negated click position inside lbCaption, added to the cursor's screen position while
    ''' dragging.
    ''' </summary>
    Private mouseOffset As Point
    ''' <summary>
    ''' Grid row 0 holds column totals and row 1 is a zero-height frozen separator, so item k of
    ''' dtItens sits on grid row k + 2; every dtItens lookup here subtracts 2 from a grid row index.
    ''' </summary>
    Private nRowItens As Integer = 2 'Primeira Linha de Itens
    ''' <summary>
    ''' Grid row last entered (set in CellEnter); ActiveCell and ButtonGrade use it to put focus
    ''' back on that row.
    ''' </summary>
    Private nRowChange As Integer
    Private ColQtde As Integer
    Private ColorTip As Color = Color.Red
    Private ColorText As Color = BoxText.ColorFore
    ''' <summary>
    ''' Two-slot caches used by cmdApoio, indexed by the element's defaultvalue attribute (0 or 1):
    ''' the panel image and its XML layout are loaded once per slot and reused.
    ''' </summary>
    Private imgApoio(1) As Image
    Private xeleApoio(1) As XElement

    Private drAcesso As DataRow
    ''' <summary>
    ''' Working copy of the contract items; InsertForm and EditForm read it to build item rows, and
    ''' the grid shows it from row nRowItens down.
    ''' </summary>
    Private dtItens As DataTable
    Private dtContrato As DataTable
    ''' <summary>
    ''' Schema holders: InsertForm and EditForm fetch each table once, then use only NewRow and
    ''' Rows.Clear, so the DataRow they fill has the database column layout.
    ''' </summary>
    Private dtContratoIO As DataTable
    Private dtItemIO As DataTable
    ''' <summary>
    ''' Browse lists for Operacao, Uso, dIndPres and dTransporte, filled on the first BRWList call
    ''' for each field and reused until the form closes.
    ''' </summary>
    Dim clsOperacao As New List(Of Operacaocls)
    Dim clsUso As New List(Of Usocls)
    Dim clsIndPres As New List(Of IndPrescls)
    Dim clsTransporte As New List(Of Transportecls)
    Dim clsReport As New List(Of Reportcls)
    Dim clsTables As New PopTables

    Private clsImage As New ControlFile
    Private clsForm As New AGEForms.AGEForm
    Private clsCtrls As New AGEForms.FormControls
    Private clsKeyb As New AGEForms.KeyBoard
    Private clsCellType As New Keyb.DGCellType
    Private clsAcesso As Acessocls
    Private clsRotina As New QSQL.UserApl
    Private clsDGV As New AGE.AGEGrid.DGV
    Private clsGetTable As New AGE.AGETables.GetTables
    Private clsValue As New AGEForms.AGEValue

    Dim TTipForm As ToolTip

    ''' <summary>
    ''' Adding WS_EX_COMPOSITED makes Windows paint the form and all its children double-buffered,
    ''' reducing flicker when the many overlaid controls and grids redraw.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or &H2000000  ' Turn on WS_EX_COMPOSITED
            Return cp
        End Get
    End Property

    ''' <summary>
    ''' Central keyboard router: it runs before the focused control sees the key, so returning True
    ''' here consumes the key, while returning MyBase.ProcessCmdKey lets normal handling continue.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean

        ' F1 to F9 all go to TeclasAcao and are consumed; only F1, F3, F5 and F7 do something
        ' there, so F2, F4, F6, F8 and F9 are swallowed with no action.
        If keyData >= Keys.F1 And keyData < Keys.F10 Then
            TeclasAcao(keyData)
            Return True
        End If

        'Isto impede o BackSpace no DataGridView
        If keyData = Keys.Back Then
            Return MyBase.ProcessCmdKey(msg, keyData)
        End If
        ' Delete also goes to default processing, so it reaches FGrade_KeyDown, where pressing it
        ' on an item row removes that item.
        If keyData = Keys.Delete Then
            Return MyBase.ProcessCmdKey(msg, keyData)
        End If

        ' The focused control is looked up from the message's window handle; which branch runs
        ' depends on whether it is a plain TextBox, a grid cell editor or the grid itself.
        Dim ctrl As Control = Control.FromHandle(msg.HWnd)
        Dim curType As Type = ctrl.[GetType]()
        Dim bTBFilhos As Boolean = (curType = GetType(TextBox))
        If bTBFilhos Then
            Dim tbctrl As TextBox = DirectCast(ctrl, TextBox)
            Select Case keyData
                Case Keys.Tab, Keys.Enter
                    ' Only single-line boxes treat Tab and Enter as "next field"; a multiline box
                    ' keeps Enter for new lines. Mula.key records Enter for whatever handles the
                    ' move.
                    If tbctrl.Multiline = 0 Then
                        Mula.key = Keys.Enter
                        ctrl.Parent.SelectNextControl(tbctrl, True, True, False, True)
                        Return True
                    End If
                Case Keys.Down
                    ' Down arrow opens a lookup: through ClickBrowse when Num.Brw is set, else
                    ' through BRWList when the box's tag gives a brwleft position above 0. Val of
                    ' a missing attribute yields 0, so boxes without one keep the normal Down
                    ' behaviour.
                    If Num.Brw Then
                        clsCtrls.ClickBrowse(tbctrl, New System.EventArgs)
                        Return True
                    Else
                        If Val(XElement.Parse(tbctrl.Tag).AttributeValue("brwleft")) > 0 Then
                            BRWList(tbctrl, XElement.Parse(tbctrl.Tag))
                            Return True
                        Else
                            Return MyBase.ProcessCmdKey(msg, keyData)
                        End If
                    End If

                Case Else
                    ' KeybTxtBox decides whether the key may reach the box: True lets it through
                    ' to default processing, False consumes it.
                    Dim bKeys As Boolean = clsKeyb.KeybTxtBox(tbctrl, New System.Windows.Forms.KeyEventArgs(keyData))
                    Return If(bKeys, MyBase.ProcessCmdKey(msg, keyData), True)
            End Select
        Else
            bTBFilhos = (curType = GetType(DataGridViewTextBoxEditingControl))
            If bTBFilhos Then
                Select Case keyData
                    Case Keys.Tab, Keys.Enter
                        Mula.key = Keys.Enter
                        Dim curGrid As DataGridView = DirectCast(ctrl, DataGridViewTextBoxEditingControl).EditingControlDataGridView
                        ' In a grid cell editor Tab and Enter are always consumed; CellTabEnter
                        ' moves to the next cell and its result is left in Mula.Sucesso.
                        Mula.Sucesso = clsDGV.CellTabEnter(curGrid.CurrentCell, New System.Windows.Forms.KeyEventArgs(keyData))
                        Return True

                    Case Keys.F10 And Num.Brw
                        Dim curGrid As DataGridView = DirectCast(ctrl, DataGridViewTextBoxEditingControl).EditingControlDataGridView
                        clsDGV.CellBrowse(curGrid, New System.Windows.Forms.KeyEventArgs(keyData))
                        Return True
                    Case Keys.Escape
                        ' Escape drops the cell's edit; the grid keeps the focus (MeGrid.Grid.KeepFocusOf,
                        ' given to FGrade on load).
                        Dim curGrid As DataGridView = DirectCast(ctrl, DataGridViewTextBoxEditingControl).EditingControlDataGridView
                        curGrid.CancelEdit()
                        Return True
                    Case Else
                        ' The result of KeybTxtBox is read the other way round from the TextBox
                        ' branch: Mula.Sucesso is True when the key was rejected, and then it is
                        ' consumed.
                        Mula.Sucesso = Not clsKeyb.KeybTxtBox(DirectCast(ctrl, TextBox), New System.Windows.Forms.KeyEventArgs(keyData))
                        Return If(Mula.Sucesso, True, MyBase.ProcessCmdKey(msg, keyData))
                End Select
            Else
                bTBFilhos = (curType = GetType(DataGridView))
                If bTBFilhos Then
                    If keyData = Keys.Enter Then
                        ' With the grid itself focused, Enter on a checkbox cell of a grid whose
                        ' tag has notifybw="1" is passed to ExitCell together with that column's
                        ' header tag, and the key is consumed.
                        Dim elem As XElement = XElement.Parse(ctrl.Tag)
                        If elem.AttributeValue("notifybw") = "1" Then
                            If TypeOf (DirectCast(ctrl, DataGridView).CurrentCell) Is DataGridViewCheckBoxCell Then
                                Dim colName As String = DirectCast(ctrl, DataGridView).CurrentCell.OwningColumn.Name
                                Dim eleCol As XElement = XElement.Parse(DirectCast(ctrl, DataGridView).Columns(colName).HeaderCell.Tag)
                                clsDGV.ExitCell(eleCol, DirectCast(ctrl, DataGridView).CurrentCell, False)
                                Return True
                            End If
                        End If
                    Else
                        ' Mula.key = -27 is set by fgBrowse_PreviewKeyDown when Tab leaves the
                        ' browse list back to a grid editor; the first non-Enter key the grid then
                        ' receives is dropped and the marker is reset to 0.
                        If Mula.key = -27 Then
                            Mula.key = 0
                            Return True
                        End If
                    End If
                End If
            End If
        End If

        Return MyBase.ProcessCmdKey(msg, keyData)

    End Function

#Region "Ações Gerais Teclas"

    ''' <summary>
    ''' Function-key actions: F1 opens a web help search with the form's title (spaces turned into
    ''' +), F3 clears the input, and F7 and F5 delete or save only when the access row allows it.
    ''' </summary>
    Private Sub TeclasAcao(ByVal Tecla As Keys)

        Select Case Tecla
            Case Keys.F1
                Process.Start("https://support.example/support/search/solutions?sortBy=relevance&term=" & Replace(Me.Text, " ", "+"))

            Case Keys.F3
                CancelInput()

            Case Keys.F7
                ' Excluir and Gravar are compared with 1, so any other value leaves F7 and F5
                ' doing nothing.
                If clsAcesso.Excluir = 1 Then
                    DeleteForm()
                End If

            Case Keys.F5
                If clsAcesso.Gravar = 1 Then
                    UPDateForm()
                End If

        End Select

    End Sub
#End Region

#Region "Eventos Form"

    ''' <summary>
    ''' On every activation the form writes its own handle, as text, into the window whose handle
    ''' was stored in the first row of tbForms, then refreshes the toolbar.
    ''' </summary>
    Private Sub ContratoVenda_Activated(sender As Object, e As EventArgs) Handles Me.Activated

        Dim forms As IntPtr
        forms = tbForms.Rows(0).Item(0)
        Dim sformName As String = Me.Handle
        SetWindowText(forms, sformName)

        ' Access rights are fetched once, on the first activation, with a local UserApl instance
        ' rather than the field of the same name.
        If clsAcesso Is Nothing Then
            Dim clsRotina As New QSQL.UserApl
            clsRotina.GetAcesso(APLcls.APLNr, Me.Name, EPC.UserNr, clsAcesso)
        End If

        ' The last flag is 1 only when both Gravar and Excluir are 1: the comparison gives VB
        ' True, CInt(True) is -1, and Math.Abs turns it into 1; otherwise CInt(False) gives 0.
        MenuBotoes(clsAcesso.Gravar, 1, 1, clsAcesso.Excluir, 0, Math.Abs(CInt(clsAcesso.Gravar + clsAcesso.Excluir = 2)))
        SetCurDecimal(1)

    End Sub

    Private Sub ContratoVenda_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        If Debugger.IsAttached Then
            Programador.DDE.Text = Me.Name + "," + Me.Name + ","
        End If
    End Sub

    ''' <summary>
    ''' Tears down in a fixed order: drops this form's cached queries and data, releases every
    ''' helper object, tells Aplicacao the handle is gone, and finally disposes the form.
    ''' </summary>
    Private Sub ContratoVenda_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed

        clsGetTable.DelFormQuery(Me.Name)
        TTipForm = Nothing
        fgBrowse.DataSource = Nothing
        Me.BackgroundImage = Nothing

        drAcesso = Nothing
        clsRotina = Nothing
        clsDGV = Nothing

        dtItens = Nothing
        dtItemIO = Nothing
        dtContrato = Nothing
        dtContratoIO = Nothing

        clsOperacao = Nothing
        clsUso = Nothing
        clsIndPres = Nothing
        clsTransporte = Nothing
        clsReport = Nothing
        clsTables = Nothing

        clsAcesso = Nothing
        clsImage = Nothing
        clsForm = Nothing
        clsKeyb = Nothing
        clsCtrls = Nothing

        ' The handle is passed as a 32-bit integer, the same handle the Load event added to
        ' tbForms.
        Aplicacao.ExitForm(Me.Handle.ToInt32)

        MyBase.Dispose()

    End Sub

    ''' <summary>
    ''' Load order matters: the handle is registered first, SetComps must succeed (otherwise the
    ''' form closes at once), GetParametros then puts the default Serie into its tag, and
    ''' InitDefault runs last, once the grids exist.
    ''' </summary>
    Private Sub ContratoVenda_Load(sender As Object, e As EventArgs) Handles Me.Load

        tbForms.Rows.Add(Me.Handle)

        If Not SetComps() Then
            Me.Close()
            Exit Sub
        End If

        GetParametros()

        Me.FGrade.BringToFront()
        MeGrid.Grid.KeepFocusOf(FGrade)
        Me.VisualFind.BringToFront()
        Me.lbCaption.SendToBack()

        ' Each element of the BorderBlue XML becomes a label with that name; the tag gives it
        ' empty relation and notify, mcve 'VE' and nullvalue '1', and XEControlsProp applies the
        ' rest of the element's properties.
        With OForm.Controls.OpenXElement("BorderBlue", PathXML)
            For Each elem As XElement In .Elements
                Dim clsLb As New Label
                With clsLb
                    .Name = elem.AttributeValue("Name")
                    .Tag = "<row relation='' notify='' mcve='VE' nullvalue='1' insert=''/>"
                    .Parent = Me
                    .BringToFront()
                    OForm.Funcs.XEControlsProp(clsLb, elem, True)

                End With
            Next

            ' eClose and EMunicipio are looked up by name, so both must exist among the form's
            ' controls by this point, either from InitXmlCtrls in SetComps or from the BorderBlue
            ' loop.
            AddHandler Me.Controls("eClose").Click, AddressOf ClosePanel
            AddHandler Me.Controls("EMunicipio").TextChanged, AddressOf ContratoVenda_TextChanged


        End With

        InitDefault()

    End Sub

    ''' <summary>
    ''' Hides the panel the clicked control belongs to: its tag's relation names a group, and every
    ''' control whose notify matches that group is hidden before focus goes back to the item grid.
    ''' </summary>
    Private Sub ClosePanel(sender As Object, e As EventArgs)
        Dim curControl As Control = sender
        Dim smCtrlPai As String = OForm.XETag.Attribute(curControl, "relation")
        Dim ctrlsClose As IEnumerable(Of Control) = clsForm.SelectCtrls(Me.Controls, "notify", {smCtrlPai})
        clsCtrls.VisibleControls(ctrlsClose, False)
        Me.FGrade.Focus()
    End Sub
#End Region

#Region "Manipulacao Grade"
    ''' <summary>
    ''' Despite the name, True means the cell must be read-only; CellEnter assigns the result
    ''' directly to ReadOnly. The four early exits return the initial True.
    ''' </summary>
    Private Function LiberaCelula(ByVal nRow As Integer, ByVal nCol As Integer) As Boolean

        Dim bLibera As Boolean = True
        Dim eleCol As XElement = XElement.Parse(FGrade.Columns(nCol).HeaderCell.Tag)

        LiberaCelula = bLibera

        'Os tres primeiros Verdadeiros quando a operação não é inclusão
        ' Locked cases: the totals and separator rows, columns tagged lock="1", a closed contract
        ' (Termino filled), and a header missing PVendaNr, ColaboradorNr, Operacao or Uso.
        If nRow < nRowItens Then
            Exit Function
        End If
        If eleCol.AttributeValue("lock") = "1" Then
            Exit Function
        End If
        If Me.Controls("Termino").Text <> "" Then
            Exit Function
        End If
        If Me.Controls("PVendaNr").Text = "" Or Me.Controls("ColaboradorNr").Text = "" Or Me.Controls("Operacao").Text = "" Or Me.Controls("Uso").Text = "" Then
            Exit Function
        End If

        With FGrade
            bLibera = False
            ' Items must be entered one after another: a row stays locked while the row above has
            ' no ProdutoNr. This keeps dtItens contiguous, so GetCodigo can append a new item at
            ' index row − 2.
            If nRow > nRowItens AndAlso .Rows(nRow - 1).Cells("ProdutoNr").FormattedValue = "" Then
                bLibera = True
            ' Once Codigo holds a value the Produto cell is locked; the product's other columns,
            ' by contrast, are locked while Codigo is still empty.
            ElseIf .Columns(nCol).Name.ToLower = "produto" And Not (.Rows(nRow).Cells("codigo").EditedFormattedValue = "") Then
                bLibera = True
            ElseIf Not ("codigo,produto,").Contains(.Columns(nCol).Name.ToLower) And .Rows(nRow).Cells("codigo").EditedFormattedValue = "" Then
                bLibera = True
            End If
        End With

        LiberaCelula = bLibera

    End Function
    ''' <summary>
    ''' Hides the LineFocus marker and puts the current cell on column sCol of the row in
    ''' nRowChange.
    ''' </summary>
    Private Sub ActiveCell(ByVal sCol As String)

        Me.LineFocus.Visible = False
        clsCtrls.DGVActiveCell(Me.FGrade, nRowChange, sCol)

    End Sub
    ''' <summary>
    ''' Places the VisualFind button inside the right edge of the cell: for a cell at X 100 with
    ''' width 80 in a grid at X 10, and a 16-pixel button, X = 100 + 10 + 80 − 16 − 1 = 173.
    ''' </summary>
    Private Sub TFVisualFind(ByVal R As Rectangle, ByVal P As Point, ByVal TF As Boolean, ByVal BKColor As System.Drawing.Color)

        With Me.VisualFind
            .BackColor = BKColor
            .Height = R.Height - 1
            .Location = New Point(R.X + P.X + R.Width - .Width - 1, R.Y + P.Y)
            ' The button only shows on an editable cell and only when Num.Brw is set.
            .Visible = Not TF And Num.Brw
            .BringToFront()
        End With

    End Sub

    ''' <summary>
    ''' Every cell entry re-decides whether the cell is locked, moves the browse button onto it and
    ''' hands the column's tag to ElemColTag.
    ''' </summary>
    Private Sub FGrade_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles FGrade.CellEnter

        Dim curGrade As DataGridView = FGrade

        clsDGV.CellEnter(sender, e)
        nRowChange = e.RowIndex
        ' Rows 0 and 1 (totals and separator) are always read-only; item rows get the LiberaCelula
        ' verdict.
        curGrade.CurrentCell.ReadOnly = IIf(e.RowIndex < 2, True, LiberaCelula(e.RowIndex, e.ColumnIndex))
        TFVisualFind(curGrade.GetCellDisplayRectangle(e.ColumnIndex, e.RowIndex, False), curGrade.Location, curGrade.CurrentCell.ReadOnly, curGrade.CurrentRow.DefaultCellStyle.BackColor)
        ElemColTag(curGrade.Columns(e.ColumnIndex))

    End Sub

    Private Sub FGrade_CellLeave(sender As Object, e As DataGridViewCellEventArgs) Handles FGrade.CellLeave

        clsDGV.CellLeave(sender, e)
        Me.VisualFind.Visible = False

    End Sub

    ''' <summary>
    ''' Clicking re-runs the CellEnter logic, so clicking the cell that is already current still
    ''' re-checks the lock and places the browse button.
    ''' </summary>
    Private Sub FGrade_CellMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles FGrade.CellMouseClick

        FGrade_CellEnter(sender, New DataGridViewCellEventArgs(e.ColumnIndex, e.RowIndex))

    End Sub

    Private Sub FGrade_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles FGrade.DataError

        e.Cancel = False
    End Sub

    ''' <summary>
    ''' Delete removes the current item only for a user with Excluir = 1, on an item row, while the
    ''' contract has no Termino date.
    ''' </summary>
    Private Sub FGrade_KeyDown(sender As Object, e As KeyEventArgs) Handles FGrade.KeyDown

        With FGrade
            Select Case e.KeyData
                Case Keys.Delete
                    If clsAcesso.Excluir = 1 Then
                        If FGrade.CurrentRow.Index >= nRowItens And Me.Controls("Termino").Text = "" Then
                            Dim eleGroup As XElement = XElement.Parse(FGrade.Tag)
                            Dim mcBuffer() As String
                            ' The item-check query comes from the form's stored queries, chosen by
                            ' the get and getcodigo attributes of the grid's tag; mcBuffer(0) is
                            ' the SQL and mcBuffer(1) the list of placeholders, and an empty SQL
                            ' skips the delete altogether.
                            mcBuffer = clsGetTable.GetFormQuery(Name, eleGroup.AttributeValue("get"), eleGroup.AttributeValue("getcodigo"))
                            If mcBuffer(0) <> "" Then
                                Dim smQuery As String
                                ' Placeholders between colons are filled first from the form's
                                ' controls, then from the current row's cells.
                                smQuery = clsValue.ReplaceCtrlString(Me.Controls, mcBuffer(0), mcBuffer(1), 1, ":")
                                smQuery = clsDGV.ReplaceCellsString(FGrade.CurrentRow, smQuery, mcBuffer(1), 1, ":")

                                Mula.var = ""
                                Using tran As SqlTransaction = SQLConnect.BeginTransaction
                                    ' The planned/invoiced check runs only once the contract has
                                    ' started; a contract with no Inicio date can lose any item.
                                    Dim lExistPlanFat As Integer = 0
                                    'Existe Planejado e/ou Faturado e ...

                                    If Me.Controls("Inicio").Text <> "" Then
                                        lExistPlanFat = EXECSQL(smQuery, tran, "0")
                                    End If

                                    ' When the check finds planned or invoiced quantity, the
                                    ' transaction is neither committed nor rolled back; disposing
                                    ' it at the end of Using rolls back whatever it holds.
                                    If lExistPlanFat = 0 Then

                                        ' Items are matched by Serie, ContratoNr and ProdutoNr,
                                        ' not by item number; EditForm renumbers the remaining
                                        ' items on the next save.
                                        smQuery = "Delete From ContratoVItem Where " &
                                                  "Serie='" & Me.Controls("Serie").Text.Replace("'", "''") & "' " &
                                                  "And ContratoNr=" & DBNumber(Me.Controls("ContratoNr").Text) &
                                                  " And ProdutoNr=" & DBNumber(FGrade.CurrentRow.Cells("ProdutoNr").FormattedValue)

                                        moInsertSql(smQuery, tran, Nothing)

                                        If Mula.var = "" Then
                                            tran.Commit()
                                            ' Grid row → dtItens row: grid row 5 is dtItens row 3.
                                            ' Both rows are removed together, so the rows below
                                            ' shift up in step and the +2 mapping still holds.
                                            Dim iRow As Integer = FGrade.CurrentRow.Index - 2
                                            dtItens.Rows.Remove(dtItens.Rows(iRow))
                                            FGrade.Rows.Remove(FGrade.CurrentRow)
                                            SumRowsCols(FGrade, dtItens)
                                        Else
                                            tran.Rollback()
                                        End If
                                    Else
                                        Mula.var = "Já existe quantidade planejada e/ou faturada deste Produto." & vbCr & vbCr & "Não será possível efetuar exclusão!"
                                    End If
                                End Using
                                ' Mula.var holds either the database error from moInsertSql or the
                                ' planned/invoiced warning; either way it is shown once and
                                ' cleared.
                                If Mula.var <> "" Then
                                    MessageBox.Show(Mula.var, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                                    Mula.var = ""
                                End If
                                FGrade.Focus()
                            End If
                        End If
                    End If
            End Select
        End With

    End Sub

    ''' <summary>
    ''' Quantity check for an item cell: the value must first pass LoteMin against the product's
    ''' minimum lot and lot multiple, read from the matching dtItens row.
    ''' </summary>
    Private Function PosQtde(ByVal curCell As DataGridViewCell, ByVal elem As XElement) As Boolean

        Dim decQtde As Decimal = curCell.EditedFormattedValue
        Dim iRow As Integer = curCell.RowIndex
        Dim iCol As Integer = curCell.ColumnIndex

        PosQtde = New Comercial.LoteMinimo().LoteMin(decQtde, dtItens.Rows(iRow - 2).Item("LoteMinimo"), dtItens.Rows(iRow - 2).Item("LoteMultiplo"))

        If PosQtde Then
            Dim sCol As String = FGrade.Columns(iCol).Name
            ' Before the contract starts, Saldo (balance) equals the whole quantity; once it has
            ' started, the quantity cannot fall below QtdePF and Saldo is what remains.
            If Me.Controls("Inicio").Text = "" Then
                dtItens.Rows(iRow - 2).Item(sCol) = decQtde
                dtItens.Rows(iRow - 2).Item("Saldo") = decQtde
            Else
                ' Example: with QtdePF 40, entering 100 gives Saldo 60, while entering 30 shows
                ' the minimum 40 (rounded to SDec.Qtde places) and rejects the value.
                Dim dQtdePF As Decimal = dtItens.Rows(iRow - 2).Item("QtdePF")
                If decQtde < dQtdePF Then
                    MessageBox.Show("Quantidade não pode ser inferior a " & Decimal.Round(dQtdePF, SDec.Qtde, MidpointRounding.AwayFromZero) & " (quantidade já planejada e/ou faturada)", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                    PosQtde = False
                Else
                    dtItens.Rows(iRow - 2).Item(sCol) = decQtde
                    dtItens.Rows(iRow - 2).Item("Saldo") = decQtde - dQtdePF
                End If
            End If
            ' RecalLinha runs only when the quantity was accepted, refreshing the row's weights,
            ' its value and the totals row.
            RecalLinha(iRow)
        End If

    End Function

    'Pos-Validação PrecoVenda
    Private Function PosPrecoVenda(ByVal curCell As DataGridViewCell, ByVal elem As XElement) As Boolean

        PosPrecoVenda = True

        Dim iRow As Integer = curCell.RowIndex
        Dim decPrecoVenda As Decimal = curCell.EditedFormattedValue

        ' Zero or negative prices are rejected; an accepted price is stored in dtItens and the
        ' line is recalculated.
        PosPrecoVenda = decPrecoVenda > 0
        If PosPrecoVenda Then

            dtItens.Rows(iRow - 2).Item("PrecoVenda") = decPrecoVenda
            RecalLinha(iRow)

        End If

    End Function

    ''' <summary>
    ''' Recalculates grid row nRow from dtItens row nRow − 2, then rebuilds the totals in grid row
    ''' 0.
    ''' </summary>
    Private Sub RecalLinha(ByVal nRow As Integer, Optional ByVal ZeraSaldo As Integer = 0)

        Dim curGrade As DataGridView = FGrade

        ' AcceptChanges runs before the recalculation, so the fields written next are not left as
        ' pending row changes.
        dtItens.Rows(nRow - 2).AcceptChanges()

        CalcLinha(dtItens.Rows(nRow - 2), nRow)

        SumRowsCols(FGrade, dtItens)

    End Sub
    ''' <summary>
    ''' Derives the line totals from the row's unit values and Qtde, then copies the whole DataRow
    ''' onto the grid row.
    ''' </summary>
    Private Sub CalcLinha(ByVal dri As DataRow, ByVal nRow As Integer)

        With FGrade
            ' Example: PesoLiquido 1.25 × Qtde 3 = 3.75, rounded to SDec.Peso places with midpoint
            ' values rounded away from zero.
            dri("GPesoLiquido") = Decimal.Round(dri("PesoLiquido") * dri("Qtde"), SDec.Peso, MidpointRounding.AwayFromZero)
            dri("GPesoBruto") = Decimal.Round(dri("PesoBruto") * dri("Qtde"), SDec.Peso, MidpointRounding.AwayFromZero)
            ' Example: PrecoVenda 3.335 × Qtde 1 with SDec.Total at 2 gives 3.34, because midpoint
            ' rounding is away from zero.
            dri("vMercadoria") = Decimal.Round(dri("PrecoVenda") * dri("Qtde"), SDec.Total, MidpointRounding.AwayFromZero)
            dtrowTodgrow(dri, .Rows(nRow))
        End With

    End Sub

    ''' <summary>
    ''' The cast needs a cell in edit mode: the button acts like F10 on the grid that owns the
    ''' active editing control.
    ''' </summary>
    Private Sub VisualFind_Click(sender As Object, e As EventArgs) Handles VisualFind.Click

        Dim FG As DataGridView = DirectCast(Me.ActiveControl, DataGridViewTextBoxEditingControl).EditingControlDataGridView
        clsDGV.CellBrowse(FG, New KeyEventArgs(Keys.F10))

    End Sub

#End Region

#Region "Manipulação Tela"
#End Region

    Private Sub fgBrowse_DoubleClick(sender As Object, e As EventArgs) Handles fgBrowse.DoubleClick

        ' A double-click in the browse list is handled as Enter, which DGVNavKeyDown treats as
        ' choosing the highlighted row.
        clsCtrls.DGVNavKeyDown(sender, New KeyEventArgs(Keys.Enter))

    End Sub

    Private Sub fgBrowse_GotFocus(sender As Object, e As EventArgs) Handles fgBrowse.GotFocus

        ' The browse grid's tag names, in datafield, the box that opened it; removing TxtLost
        ' before adding it keeps exactly one Leave handler attached, however often the list gets
        ' focus.
        Dim eleState As XElement = XElement.Parse(sender.tag)
        If TypeOf (Me.Controls(eleState.AttributeValue("datafield"))) Is TextBox Then
            RemoveHandler Me.Controls(eleState.AttributeValue("datafield")).Leave, AddressOf clsCtrls.TxtLost
            AddHandler Me.Controls(eleState.AttributeValue("datafield")).Leave, AddressOf clsCtrls.TxtLost
        End If

    End Sub

#Region "Para associar Botões da Grade"
    ''' <summary>
    ''' Shows one view of the item area: it enables and shows the controls whose notify matches the
    ''' button's relation, moves the marker bar next to the button, and focuses the column named by
    ''' focusfound on row nRowChange.
    ''' </summary>
    Private Sub ButtonGrade(sender As Object, e As EventArgs)

        Dim cmd As Control = CType(sender, Control)
        Dim elem As XElement = XElement.Parse(cmd.Tag)
        Dim ctrls As IEnumerable(Of Control) = clsForm.SelectCtrls(Me.Controls, "notify", {elem.AttributeValue("relation")})

        clsCtrls.EnabledControls(ctrls, True)
        clsCtrls.VisibleControls(ctrls, True)
        SetbrVisoes(cmd)
        ActiveCell(elem.AttributeValue("focusfound"))

    End Sub

    ''' <summary>
    ''' The marker is a 2-pixel-wide bar at X 2, as tall as the button and one pixel below its top;
    ''' its Tag keeps the name of the selected button.
    ''' </summary>
    Private Sub SetbrVisoes(ByVal cmd As Control)

        brVisoes.Tag = cmd.Name
        brVisoes.Size = New Point(2, cmd.Size.Height)
        brVisoes.Location = New Point(2, cmd.Location.Y + 1)
        brVisoes.BringToFront()

    End Sub

#End Region

    ''' <summary>
    ''' Shows only the grid columns whose relation matches the element. CellValidating is detached
    ''' while visibility changes, since hiding columns can move the current cell and would otherwise
    ''' trigger validation.
    ''' </summary>
    Private Sub DGVVFCols(ByVal elem As XElement)

        Dim AllCols As IEnumerable(Of DataGridViewColumn)

        RemoveHandler FGrade.CellValidating, AddressOf clsDGV.CellValidating
        AllCols = clsDGV.SelectCols(FGrade, "relation", {elem.AttributeValue("relation")})
        For Each cl As DataGridViewColumn In FGrade.Columns
            cl.Visible = False
        Next
        For Each cl As DataGridViewColumn In AllCols
            cl.Visible = True
        Next
        AddHandler FGrade.CellValidating, AddressOf clsDGV.CellValidating

    End Sub

    ''' <summary>
    ''' Fills totals row 0 from the DataTable rather than from grid cells. Columns tagged notify="1"
    ''' get a sum and those tagged notify="2" a count of non-empty values.
    ''' </summary>
    Private Sub SumRowsCols(ByVal obGrade As DataGridView, ByVal dt As DataTable)

        Dim AllCols = clsDGV.SelectCols(obGrade, "notify", {"1"})
        For Each cl As DataGridViewColumn In AllCols
            Dim decTot As Decimal = 0
            ' Example: Qtde values 5, 3 and 2 put 10 in row 0. On an empty table Compute returns
            ' DBNull, its text is empty, TryParse fails and 0 is shown.
            Decimal.TryParse(dt.Compute("Sum([" & cl.Name & "])", "").ToString, decTot)
            obGrade.Rows(0).Cells(cl.Index).Value = decTot
        Next

        AllCols = clsDGV.SelectCols(obGrade, "notify", {"2"})
        For Each cl As DataGridViewColumn In AllCols
            Dim decTot As Decimal = 0
            ' The filter turns each value into text and counts only rows where it is not the empty
            ' string.
            Dim sFilter As String = "Not Convert(" & cl.Name & ",System.String)=''"
            Decimal.TryParse(dt.Compute("Count([" & cl.Name & "])", sFilter).ToString, decTot)
            obGrade.Rows(0).Cells(cl.Index).Value = decTot
        Next

    End Sub
    ''' <summary>
    ''' Opens one of the four fixed lookup lists. A TextBox caller takes its browse settings from
    ''' the tag of the control named by xmlbrowse; any other caller names, in getcodigo, the box
    ''' that receives the choice.
    ''' </summary>
    Private Sub BRWList(ByVal sender As Control, ByVal Ele As XElement)

        Dim TB As Control
        Dim elechk As XElement

        If TypeOf sender Is TextBox Then

            Ele = XElement.Parse(Me.Controls(Ele.AttributeValue("xmlbrowse")).Tag)
            TB = sender

        Else
            TB = Me.Controls(Ele.AttributeValue("getcodigo"))
        End If

        elechk = XElement.Parse(TB.Tag)
        ' The browse settings (list source, key column and screen position) are copied onto the
        ' target box's own tag element before it becomes an XmlNode for DIMDTtoList.
        elechk.SetAttributeValue("xmlbrowse", Ele.AttributeValue("xmlbrowse"))
        elechk.SetAttributeValue("browse", Ele.AttributeValue("browse"))
        elechk.SetAttributeValue("brwcodigo", Ele.AttributeValue("brwcodigo"))
        elechk.SetAttributeValue("brwleft", Ele.AttributeValue("brwleft"))
        elechk.SetAttributeValue("brwtop", Ele.AttributeValue("brwtop"))
        Dim obCtrl As XmlNode = (New XmlDocument()).ReadNode(elechk.CreateReader)
        Try
            Select Case TB.Name.ToLower
                Case "operacao"
                    ' Each list is loaded from the database on first use and reused afterwards;
                    ' boxes with other names bind no new data source before BrowseList runs.
                    If clsOperacao Is Nothing OrElse clsOperacao.Count = 0 Then
                        clsOperacao = DIMDTtoList(Of AGEClass.Operacaocls)(obCtrl)
                    End If
                    fgBrowse.DataSource = clsOperacao
                Case "uso"
                    If clsUso Is Nothing OrElse clsUso.Count = 0 Then
                        clsUso = DIMDTtoList(Of AGEClass.Usocls)(obCtrl)
                    End If
                    fgBrowse.DataSource = clsUso
                Case "dindpres"
                    If clsIndPres Is Nothing OrElse clsIndPres.Count = 0 Then
                        clsIndPres = DIMDTtoList(Of AGEClass.IndPrescls)(obCtrl)
                    End If
                    fgBrowse.DataSource = clsIndPres
                Case "dtransporte"
                    If clsTransporte Is Nothing OrElse clsTransporte.Count = 0 Then
                        clsTransporte = DIMDTtoList(Of AGEClass.Transportecls)(obCtrl)
                    End If
                    fgBrowse.DataSource = clsTransporte
            End Select

            clsCtrls.BrowseList(TB, elechk, fgBrowse)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Loads the PVEnderecos.png image into the dkEntrega label and sizes the label to the image;
    ''' only when that works are the recipient fields shown and the tag element rewritten.
    ''' </summary>
    Private Sub IRecebedor(ByVal sender As Object, ByVal elem As XElement)

        Dim clsImgCtrl As New ControlFile

        If clsImgCtrl.LabelImage(Me.Controls("dkEntrega"), "PVEnderecos.png") Then
            Dim cmd As Label = Me.Controls("dkEntrega")
            cmd.Width = cmd.Image.Width
            cmd.Height = cmd.Image.Height
            ERecebedor(sender, elem)
            ' The element gets callfunction = ERecebedor and is stored as cmdRecebedor's tag.
            elem.SetAttributeValue("callfunction", "ERecebedor")

            cmdRecebedor.Tag = elem.ToString
        End If
    End Sub

    ''' <summary>
    ''' Shows every control whose notify matches the element's relation and puts the cursor in
    ''' Recebedor.
    ''' </summary>
    Private Sub ERecebedor(ByVal sender As Object, ByVal elem As XElement)
        clsCtrls.VisibleControls(clsForm.SelectCtrls(Me.Controls, "notify", {elem.AttributeValue("relation")}), True)
        Me.Controls("Recebedor").Focus()
    End Sub

    ''' <summary>
    ''' Tab and Shift+Tab leave the browse list without choosing. When the list was opened from a
    ''' grid, the cell editor gets back the cell's stored value, so whatever was typed is dropped.
    ''' </summary>
    Private Sub fgBrowse_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles fgBrowse.PreviewKeyDown

        Dim bSTab As Boolean = False

        Select Case e.KeyData
            Case Keys.Tab
                bSTab = True
            Case Keys.Shift + Keys.Tab
                bSTab = True
        End Select

        If bSTab Then

            Dim eleBRW As XElement = XElement.Parse(fgBrowse.Tag)
            Dim TB As Object = Me.Controls(eleBRW.AttributeValue("datafield"))
            If TypeOf (TB) Is DataGridView Then
                Dim GRD As DataGridView = TB
                GRD.EditingControl.Text = GRD.CurrentCell.Value
                Mula.key = Keys.Escape
                ' Only plain Tab sends focus back to the editor and leaves the -27 marker, which
                ' makes ProcessCmdKey drop the next key the grid itself receives.
                If e.KeyData = Keys.Tab Then
                    GRD.EditingControl.Focus()
                    Mula.key = -27
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' True when more than one grid row shows sValue in column sCol. Example: Codigo "A1" on rows 2
    ''' and 5 counts 2 and is reported as a duplicate; a single match counts 1 and passes.
    ''' </summary>
    Private Function FindCols(ByVal sCol As String, ByVal sValue As String) As Boolean
        FindCols = True
        Dim qRows = FGrade.Rows.Cast(Of Object).Select(Function(r) DirectCast(r, DataGridViewRow)).Where(Function(r) r.Cells(sCol).EditedFormattedValue = sValue)
        Dim iRows As Integer = qRows.Count
        FindCols = iRows > 1
    End Function
    ''' <summary>
    ''' Handles a choice from the browse list: the chosen code is rejected when it already shows on
    ''' more than one grid row, else it is looked up as if typed into Codigo, using the Codigo
    ''' column's header tag.
    ''' </summary>
    Private Function EscCodigo(ByVal CurCell As DataGridViewCell, ByVal Elem As XElement) As Boolean
        'Escolheu no BRW registro que já existe.
        'A View estará exibindo o primeira registro (se houver)
        EscCodigo = False
        Dim elemIT As XElement = XElement.Parse(FGrade.Columns("Codigo").HeaderCell.Tag)
        If FindCols("Codigo", fgBrowse.CurrentRow.Cells("Codigo").EditedFormattedValue) Then
            Exit Function
        End If
        EscCodigo = GetCodigo(fgBrowse.CurrentRow.Cells("Codigo"), elemIT)

    End Function
    ''' <summary>
    ''' Looks up a product by the code in CurCell and writes the result into dtItens and the current
    ''' grid row. It returns False when there is no query, when the code is a duplicate, or when the
    ''' lookup finds nothing.
    ''' </summary>
    Private Function GetCodigo(ByVal CurCell As DataGridViewCell, ByVal elem As XElement) As Boolean

        GetCodigo = False

        Dim mcBuffer() As String

        mcBuffer = clsGetTable.GetFormQuery(Me.Name, elem.AttributeValue("get"), elem.AttributeValue("getcodigo"))
        If mcBuffer(0) = "" Then
            Exit Function
        End If

        If FindCols(CurCell.OwningColumn.Name, CurCell.EditedFormattedValue) Then
            Exit Function
        End If

        Dim smQuery As String
        smQuery = clsValue.ReplaceCtrlString(Me.Controls, mcBuffer(0), mcBuffer(1), 1, ":")

        ' The code is substituted as a number through DBNumber, or as quoted text with single
        ' quotes doubled, depending on the column's datatype attribute.
        Select Case elem.AttributeValue("datatype").ToLower
            Case "decimal", "double", "number", "integer"
                Dim sNumero As String = DBNumber(CurCell.EditedFormattedValue)
                ' A MatchEvaluator returns the value literally, so a "$" in the value is not read
                ' as a regex substitution; the match ignores case, so ":codigo:" also matches
                ' column Codigo.
                smQuery = Regex.Replace(smQuery, ":" & CurCell.OwningColumn.Name & ":", Function(m) sNumero, RegexOptions.IgnoreCase)
            Case Else
                Dim sTexto As String = "'" & CStr(CurCell.EditedFormattedValue).Replace("'", "''") & "'"
                smQuery = Regex.Replace(smQuery, ":" & CurCell.OwningColumn.Name & ":", Function(m) sTexto, RegexOptions.IgnoreCase)
        End Select

        ' Placeholders still left are then filled from the current row's other cells.
        smQuery = clsDGV.ReplaceCellsString(FGrade.CurrentRow, smQuery, mcBuffer(1), 1, ":")
        Dim iBuffer As Integer = 0
        Dim nRow As Integer = FGrade.CurrentRow.Index
        Dim iRow As Integer = nRow - 2
        Dim dt As DataTable = RetDataTable(smQuery, Nothing, Nothing, 0, False, False)

        GetCodigo = (dt IsNot Nothing AndAlso dt.Rows.Count > 0)

        If GetCodigo Then

            ' First item ever: the lookup result becomes dtItens, so the item table takes its
            ' columns from this query.
            If dtItens Is Nothing Then
                dtItens = dt.Copy
            ElseIf dtItens.Rows.Count <= iRow Then
                Dim newRow As DataRow = dtItens.NewRow
                iRow = dtItens.Rows.Count - 1
                dtrowTodtrow(dt.Rows(0), newRow, True)
                dtItens.Rows.Add(newRow)
            Else
                ' Typing a new code on an existing item overwrites that dtItens row in place with
                ' the new product's data.
                dtrowTodtrow(dt.Rows(0), dtItens.Rows(iRow), True)
            End If

            RecalLinha(nRow)
            FGrade.CurrentRow.Cells("Codigo").ToolTipText = ""
            ' The warning tooltip and colour are cleared, and the colour is reset from the totals
            ' row's Codigo cell.
            FGrade.CurrentRow.Cells("Codigo").Style.ForeColor = FGrade.Rows(0).Cells("Codigo").Style.ForeColor
            GetCodigo = True

            dt.Clear()
            dt = Nothing

        End If

    End Function

    'Inicio Fases
    'Contadores

    Private Function PreSerie(ByVal sender As TextBox, ByVal Elem As XElement) As Boolean

        ' defaultvalue on Serie's tag is written by GetParametros from the Contadores table; a
        ' Serie already typed is never overwritten.
        PreSerie = True

        'Se existe série padrão para ele, buscar apenas um. Senão, pedir Série.
        'Quando Série estiver preenchido, buscar apenas para esta série.
        Me.Controls("Serie").Text = IIf(Me.Controls("Serie").text = "", Elem.AttributeValue("defaultvalue"), Me.Controls("Serie").Text)

    End Function
    Private Function PosEmitidoEm(ByVal sender As TextBox, ByVal elem As XElement) As Boolean

        PosEmitidoEm = True

        ' Both sides are whole dates, so an issue date of today is allowed and tomorrow is
        ' rejected.
        If CDate(sender.Text) > CDate(Now.ToShortDateString) Then
            MessageBox.Show("Data de emissão não deve ser maior do que Hoje.", Me.Text,
                 MessageBoxButtons.OK, MessageBoxIcon.Information)
            PosEmitidoEm = False
        Else
            ' A valid issue date clears TerminoP, so the expected end date has to be entered again
            ' and rechecked by PosTerminoP against the new date.
            Me.Controls("TerminoP").Text = ""
        End If

    End Function

    Private Function PosTerminoP(ByVal sender As TextBox, ByVal elem As XElement) As Boolean

        PosTerminoP = True

        ' The expected end may equal the issue date; only an earlier date is rejected.
        If CDate(sender.Text) < CDate(Me.Controls("EmitidoEm").Text) Then
            MessageBox.Show("Previsão de término deve ser maior que data de emissão.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            PosTerminoP = False
        End If

    End Function

    Private Sub cmdProdutos_Click(sender As Object, e As EventArgs) Handles cmdProdutos.Click
        ButtonGrade(cmdProdutos, e)
    End Sub

    ''' <summary>
    ''' Switches to the orders view: the orders grid is reloaded, marked by the side bar, brought to
    ''' the front and focused, and the item grid is hidden.
    ''' </summary>
    Private Sub cmdPedidos_Click(sender As Object, e As EventArgs) Handles cmdPedidos.Click

        GetPedidos()
        SetbrVisoes(sender)

        grPedidos.BringToFront()
        grPedidos.Visible = True
        grPedidos.Enabled = True
        grPedidos.Rows(0).Selected = True
        grPedidos.CurrentCell = grPedidos.FirstDisplayedCell
        grPedidos.Focus()
        FGrade.Visible = False

    End Sub
    ''' <summary>
    ''' Deletes the whole contract, items first and then the header, keyed by Serie and ContratoNr;
    ''' the two deletes run without a shared transaction. Returns the header delete count, and a
    ''' count above 0 clears the form.
    ''' </summary>
    Private Function DeleteForm() As Integer
        DeleteForm = 0
        ' Only contracts that have not started can be deleted; a started one shows its start date
        ' instead. Without delete rights and with no start date, nothing happens and 0 is
        ' returned.
        If clsAcesso.Excluir = 1 And Me.Controls("Inicio").Text = "" Then

            If MessageBox.Show("Deseja realmente excluir o Contrato?",
                 "Exclusão Contrato", MessageBoxButtons.YesNo) = DialogResult.Yes Then

                Dim smSQL As String = " Where Serie='" & Me.Controls("Serie").Text.Replace("'", "''") & "'" &
                                      " And ContratoNr=" & DBNumber(Me.Controls("ContratoNr").Text)

                moInsertSql("Delete From ContratoVItem" & smSQL, Nothing, Nothing)
                DeleteForm = moInsertSql("Delete From ContratoVenda" & smSQL, Nothing, Nothing)

                If DeleteForm > 0 Then
                    CancelInput()
                End If

            End If

        ElseIf Me.Controls("Inicio").Text <> "" Then

            MessageBox.Show(String.Format("Contrato iniciado em {0}", Me.Controls("Inicio").Text), "Exclusão Bloqueada", MessageBoxButtons.OK, MessageBoxIcon.Information)

        End If
    End Function
    ''' <summary>
    ''' F5 save: the first failing check stops the save; an empty ContratoNr means a new contract
    ''' (insert), otherwise the loaded one is updated.
    ''' </summary>
    Private Function UPDateForm() As Integer

        UPDateForm = 0

        ' Focusing cmdProdutos first takes focus off the input box or grid cell in use, so their
        ' leave and validation handlers run before the checks below.
        cmdProdutos.Focus()

        Select Case True
            'Verifica alguma coluna tem dado inválido
            Case Not clsCtrls.VDActiveCtrl(ActiveControl)
                Exit Function

            Case Not VDUPDate()
                Exit Function

            Case Me.Controls("ContratoNr").Text = ""       'Operação = Inclusão 

                UPDateForm = InsertForm()
                If UPDateForm > 0 Then
                    MessageBox.Show("Contrato gravado com o Nº.: " & Me.Controls("ContratoNr").Text, Text,
                                     MessageBoxButtons.OK)
                End If
            Case Else                                      'Operação = Edição

                UPDateForm = EditForm()

        End Select

        If Mula.var <> "" Then
            MessageBox.Show(Mula.var, Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            Mula.var = ""
        End If

        ' A failed save (0 or less) returns the user to the Produtos view on the Codigo column; a
        ' successful one clears the form for the next contract.
        If UPDateForm <= 0 Then
            cmdProdutos_Click(cmdProdutos, New EventArgs)
            FGrade.Focus()
            ActiveCell("Codigo")
        Else
            CancelInput()
        End If

    End Function

    ''' <summary>
    ''' Pre-save checks, in this order: database connection, contract not ended, at least one item,
    ''' no cell still being edited, then the default Serie and the required fields.
    ''' </summary>
    Private Function VDUPDate() As Boolean
        VDUPDate = True 'Return True if is valid none
        'Not Null Value Validate
        With FGrade
            'Senão verificou na Atualização, faz uma vez aqui.
            Select Case True
                Case Not CheckBDConect()
                    VDUPDate = False
                ' An ended contract (Termino filled) cannot be saved; this case shows no message.
                Case Me.Controls("termino").Text <> ""
                    VDUPDate = False
                ' The first item row is checked, since items are contiguous from nRowItens; an
                ' empty one means the contract has no items.
                Case .Rows(nRowItens).Cells("ProdutoNr").FormattedValue = ""
                    MessageBox.Show("Nenhum Item informado.", Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                    nRowChange = nRowItens
                    FGrade.CurrentCell = Nothing
                    cmdProdutos_Click(cmdProdutos, New EventArgs)
                    VDUPDate = False
                Case .IsCurrentCellDirty
                    MessageBox.Show("Termine a edição da célula atual e solicite gravação.", Text,
                                     MessageBoxButtons.OK, MessageBoxIcon.None)
                    FGrade.EditingControl.Focus()
                    VDUPDate = False
                Case Else
                    'Checa Campos Inválidos de Contrato e seus Itens
                    PreSerie(Me.Controls("Serie"), XElement.Parse(Me.Controls("Serie").Tag))
                    VDUPDate = VDNullValue(0)
            End Select
        End With
        'Fim Senão verificou na Atualização, faz uma vez aqui.


    End Function

    ''' <summary>
    ''' Finds a required box left empty among controls tagged nullvalue="0". When that box is hidden
    ''' or disabled, focus goes to the control named in its focusfound attribute instead.
    ''' </summary>
    Private Function VDNullValue(ByVal nAcao As Integer) As Boolean

        Dim clsCtrl As Control
        VDNullValue = True
        With clsForm

            clsCtrl = clsCtrls.TextNullValue(.SelectTexts(Me.Controls, "nullvalue", New String() {"0"}))

            If clsCtrl IsNot Nothing Then

                If Not (clsCtrl.Visible And clsCtrl.Enabled) Then
                    Dim elem As XElement = XElement.Parse(clsCtrl.Tag)
                    Me.Controls(elem.AttributeValue("focusfound")).Focus()
                Else
                    clsCtrl.Focus()
                End If

                VDNullValue = False
            End If

        End With

    End Function

    ''' <summary>
    ''' Updates an existing contract in one transaction: reloads the header row, overlays the screen
    ''' values, updates it, then updates or inserts each item under a fresh item number and deletes
    ''' the leftover higher numbers.
    ''' </summary>
    Private Function EditForm() As Integer
        'Se a operação for Editar, o buffer de input contem somente campos válidos para edição.
        'Verifica validitade no BD do documento. Verifica se pode ser editado.
        'Seleciona Docto apra edição.
        EditForm = 0

        Using trans As SqlTransaction = SQLConnect.BeginTransaction

            ' The header is read through the same transaction, so the update and the item writes
            ' below see one consistent state.
            dtContratoIO = RetDataTable("Select * From ContratoVenda Where " &
                        "Serie='" & Me.Controls("Serie").Text.Replace("'", "''") & "'" &
                            " And ContratoNr=" & DBNumber(Me.Controls("ContratoNr").Text), trans, Nothing, 0, True, False)

            Select Case True

                Case dtContratoIO Is Nothing
                    Mula.var = IIf(Mula.var <> "", Mula.var, "Contrato não encontrado.")
                Case Else

                    ' The database row is the base; PopBufferIO then overlays the stored contract
                    ' values and the screen fields before the audit fields are set.
                    Dim drContrato As DataRow = dtContratoIO.Rows(0)

                    'Status Atual
                    Dim bufferAlterado As String = PopBufferIO(drContrato)
                    ' UserAlt and Atualizado record who changed the contract and on which day
                    ' (date only, dd/MM/yyyy).
                    drContrato.Item("UserAlt") = EPC.UserNr
                    drContrato.Item("Atualizado") = Now.ToString("dd/MM/yyyy")
                    Dim sSQL As String = TableToSqlEdit(drContrato, "ContratoVenda", {"Serie", "ContratoNr"})

                    If dtItemIO Is Nothing Then
                        dtItemIO = RetDataTable("Select * From ContratoVItem Where " &
                                          "Serie='0' And ContratoNr=0 And Item=0", trans, Nothing, 1, True, False)

                        If dtItemIO Is Nothing Then
                            Exit Select
                        End If

                    End If

                    ' drItem is created once and reused for every item, each pass overwriting the
                    ' columns shared with dtItens plus the three key columns.
                    Dim drItem As DataRow = dtItemIO.NewRow
                    dtItemIO.Rows.Clear()

                    EditForm = moInsertSql(sSQL, trans, Nothing)

                    If EditForm > 0 Then

                        Dim nItem As Integer = 1
                        Dim nRow As Integer = nRowItens
                        Mula.var = ""

                        ' Items are renumbered 1, 2, 3 … in grid order whatever their stored
                        ' numbers were, so deleting an item in the grid shifts the numbers of the
                        ' ones after it.
                        For Each drI As DataRow In dtItens.Rows
                            For Each dc As DataColumn In dtItens.Columns
                                If drItem.Table.Columns(dc.ColumnName) IsNot Nothing Then
                                    drItem.Item(dc.ColumnName) = drI(dc.Ordinal)
                                End If
                            Next
                            drItem.Item("Serie") = Me.Controls("Serie").Text
                            drItem.Item("ContratoNr") = Me.Controls("ContratoNr").Text
                            drItem.Item("Item") = nItem


                            sSQL = TableToSqlEdit(drItem, "ContratoVItem", {"Serie", "ContratoNr", "Item"})
                            ' Update first; when no row matched and no error was raised, the item
                            ' is new and is inserted. When the insert fails with an error, the
                            ' message is replaced by one naming the product.
                            If moInsertSql(sSQL, trans, Nothing) = 0 And Mula.var = "" Then
                                sSQL = TableToSqlInsert(drItem, "ContratoVItem")
                                If moInsertSql(sSQL, trans, Nothing) = 0 And Mula.var <> "" Then
                                    Mula.var = "Não foi possível Inserir Produto.: " & drI.Item("Produto").ToString
                                    Exit For
                                Else
                                    If Mula.var <> "" Then Exit For
                                End If
                            Else
                                If Mula.var <> "" Then Exit For
                            End If

                            nItem += 1
                            nRow += 1
                        Next

                        ' After the loop nItem is one past the last written item; stored items
                        ' from nItem up are deleted. Example: 5 stored, 3 now → items 1–3 are
                        ' rewritten and 4 and 5 removed.
                        If Mula.var = "" Then
                            sSQL = "Delete From ContratoVItem Where " &
                                   "Serie='" & Me.Controls("Serie").Text.Replace("'", "''") & "' " &
                                   "And ContratoNr=" & DBNumber(Me.Controls("ContratoNr").Text) &
                                   " And Item>=" & nItem
                            moInsertSql(sSQL, trans, Nothing)

                            If Mula.var = "" Then
                                trans.Commit()
                            Else
                                trans.Rollback()
                            End If
                        Else
                            trans.Rollback()
                        End If

                    Else
                        trans.Rollback()
                        Mula.var = IIf(Mula.var <> "", Mula.var, "Não foi possível Editar o Pedido")
                    End If

                    ' Any text left in Mula.var turns the result into 0, even when the header
                    ' update counted rows.
                    EditForm = IIf(Mula.var = "", EditForm, 0)

            End Select

        End Using

        ' Errors are shown here once and Mula.var is cleared, so UPDateForm finds it empty
        ' afterwards.
        If Mula.var <> "" Then
            MessageBox.Show(Mula.var, Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            EditForm = 0
        End If
        Mula.var = ""

    End Function

    ''' <summary>
    ''' Creates a new contract in one transaction: takes the next number from Contadores, inserts
    ''' the header with audit fields, then inserts the items with Qtde above 0; any failure rolls
    ''' back everything and clears ContratoNr.
    ''' </summary>
    Private Function InsertForm() As Integer

        InsertForm = 0

        ' Both tables are fetched once and kept; only their schema is used, through NewRow and
        ' Rows.Clear.
        If dtContratoIO Is Nothing Then
            dtContratoIO = RetDataTable("Select * From ContratoVenda Where Serie='0' And ContratoNr=0", Nothing, Nothing, 1, True, False)
            If dtContratoIO Is Nothing Then
                Exit Function
            End If
        End If
        Dim drContrato As DataRow = dtContratoIO.NewRow
        dtContratoIO.Rows.Clear()

        If dtItemIO Is Nothing Then
            dtItemIO = RetDataTable("Select * From ContratoVItem Where Serie='0' And ContratoNr=0 And Item=0", Nothing, Nothing, 1, True, False)
            If dtItemIO Is Nothing Then
                Exit Function
            End If
        End If
        Dim drItem As DataRow = dtItemIO.NewRow
        dtItemIO.Rows.Clear()

        Using trans As SqlTransaction = SQLConnect.BeginTransaction
            Dim tSerie As String = ""

            ' Contadores returns either the next contract number or error text; anything not
            ' numeric is shown as the error and the transaction is rolled back.
            tSerie = Contadores(0, "ContratoVenda", 0, 1, trans)
            If IsNumeric(tSerie) = False Then
                trans.Rollback()
                MessageBox.Show(tSerie, "Contadores", MessageBoxButtons.OK)
            Else
                ' The new number goes into the ContratoNr box, where the item rows below and the
                ' success message in UPDateForm read it.
                Me.Controls("ContratoNr").Text = tSerie
                Mula.var = ""
                Mula.var = PopBufferIO(drContrato)
                If Mula.var = "" Then

                    drContrato.Item("UserCad") = EPC.UserNr
                    drContrato.Item("Cadastrado") = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
                    Dim sSQL As String = TableToSqlInsert(drContrato, "ContratoVenda")
                    If moInsertSql(sSQL, trans, Nothing) > 0 Then
                        Dim nItem As Integer = 1
                        Mula.var = ""
                        For Each drI As DataRow In dtItens.Rows
                            ' Items with quantity 0 or less are not saved and do not use up a
                            ' number. Example: quantities 5, 0, 2 are stored as items 1 and 2.
                            If drI.Item("Qtde") > 0 Then
                                For Each dc As DataColumn In dtItens.Columns
                                    If drItem.Table.Columns(dc.ColumnName) IsNot Nothing Then
                                        drItem.Item(dc.ColumnName) = drI(dc.Ordinal)
                                    End If
                                Next
                                drItem.Item("Serie") = Me.Controls("Serie").Text
                                drItem.Item("ContratoNr") = Me.Controls("ContratoNr").Text
                                drItem.Item("Item") = nItem

                                sSQL = TableToSqlInsert(drItem, "ContratoVItem")
                                If moInsertSql(sSQL, trans, Nothing) = 0 Or Mula.var <> "" Then
                                    If Mula.var = "" Then
                                        Mula.var = "Não foi possível Inserir Produto.: " & drI.Item("Produto").ToString
                                    End If
                                    Exit For
                                Else
                                    nItem += 1
                                End If
                            End If
                        Next

                        If Mula.var = "" Then
                            trans.Commit()
                            InsertForm = 1
                        Else
                            trans.Rollback()
                            ' ContratoNr is emptied on every failure path so the next F5 again
                            ' takes the insert branch instead of editing a contract that was never
                            ' written.
                            Me.Controls("ContratoNr").Text = ""
                            MessageBox.Show(Mula.var, Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                        End If
                    Else
                        trans.Rollback()
                        Me.Controls("ContratoNr").Text = ""
                        MessageBox.Show(IIf(Mula.var <> "", Mula.var, "Não foi possível Inserir o Contrato"), Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                    End If

                Else
                    trans.Rollback()
                    Me.Controls("ContratoNr").Text = ""
                    MessageBox.Show(Mula.var, Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                End If
            End If

        End Using
        Mula.var = ""

    End Function

    ''' <summary>
    ''' Fills drRow for saving and returns error text, empty on success: stored contract values
    ''' first, then controls tagged insert="C", then totals-row columns tagged "C.". The text gets a
    ''' suffix saying which of the last two failed.
    ''' </summary>
    Private Function PopBufferIO(ByVal drRow As DataRow) As String

        PopBufferIO = ""

        If dtContrato IsNot Nothing AndAlso dtContrato.Rows.Count > 0 Then
            dtrowTodtrow(dtContrato.Rows(0), drRow, False)
        End If

        ' Grid columns are copied only when the controls succeeded; a control error gets
        ' "Componentes" appended, a grid error "Colunas Grade".
        PopBufferIO = clsForm.OfCtrlsDR(clsForm.SelectCtrls(Me.Controls, "insert", {"C"}), drRow)

        If PopBufferIO = "" Then
            PopBufferIO = clsDGV.CellsDataRow(FGrade.Rows(0), clsDGV.SelectCols(FGrade, "insert", {"C."}), drRow)
            If PopBufferIO <> "" Then
                PopBufferIO &= vbCr & "Colunas Grade"
            End If

        Else
            PopBufferIO &= vbCr & "Componentes"
        End If

    End Function

    'Expressions
    Private Function PosxContratoNr(ByVal sender As TextBox, ByVal elem As XElement) As Boolean

        ' Resets the item grid to its 302 blank rows, shows the Produtos view and disables the
        ' report button.
        PosxContratoNr = True
        InitGradeRows(302)
        ButtonGrade(cmdProdutos, New EventArgs)
        Me.Controls("cmdReport").Enabled = False

    End Function

    ''' <summary>
    ''' After a contract is loaded: it is open when it has a number but no start date, and only then
    ''' are its editable fields and the Iniciar button enabled.
    ''' </summary>
    Private Function PosContratoNr(ByVal sender As TextBox, ByVal elem As XElement) As Boolean

        PosContratoNr = True
        Me.FGrade.Focus()

        Dim iAberto As Boolean = (Me.Controls("Inicio").Text = "" And Me.Controls("ContratoNr").Text <> "")

        ' Without an end date the controls tagged notify "L." are toggled, otherwise those tagged
        ' "B.", in both cases from the second control to the last.
        If Me.Controls("Termino").Text = "" Then
            clsCtrls.EnabledControls(clsForm.SelectControls(Me.Controls, 1, Me.Controls.Count - 1, "notify", "L."), iAberto)
        Else
            clsCtrls.EnabledControls(clsForm.SelectControls(Me.Controls, 1, Me.Controls.Count - 1, "notify", "B."), iAberto)
        End If

        Me.Controls("dkEntrega").Enabled = True
        Me.Controls("eClose").Enabled = True

        GetItens()

        ButtonGrade(cmdProdutos, New EventArgs)

        ' The Pedidos button is enabled only when QuantosPedidos finds at least one order;
        ' Encerrar only for a started contract that has no end date yet.
        cmdPedidos.Enabled = (QuantosPedidos() > 0)
        cmdIniciar.Enabled = iAberto
        cmdEncerrar.Enabled = (Not iAberto And Me.Controls("Termino").Text = "")

        Me.Controls("cmdReport").Enabled = True

    End Function

    Private Function PosColaborador(ByVal sender As TextBox, ByVal elem As XElement) As Boolean
        ' When the chosen seller's SuspensoE flag is set, a message names the seller, the row is
        ' shown in the form's controls, and then every control with relation VE is cleared.
        PosColaborador = True

        'Se Vendedor suspenso
        If dtTeclado.Rows(0).Item("SuspensoE") Then
            MessageBox.Show(String.Format("Vendedor {0}, supenso.", dtTeclado.Rows(0).Item("Vendedor")), Text,
                     MessageBoxButtons.OK, MessageBoxIcon.Information)
            clsForm.DRCtrls(Me.Controls, dtTeclado.Rows(0))
            clsCtrls.ClearCtrls(clsForm.SelectCtrls(Me.Controls, "relation", {"VE"}))
        End If

        ' With the ProdTabela box unchecked, controls with relation TP are enabled; checking it
        ' disables them.
        Dim TP As Boolean = Not DirectCast(Me.Controls("ProdTabela"), CheckBox).Checked
        clsCtrls.EnabledControls(clsForm.SelectCtrls(Me.Controls, "relation", {"TP"}), TP)

    End Function

    Private Function PosXColaborador(ByVal sender As TextBox, ByVal elem As XElement) As Boolean
        PosXColaborador = True

        Dim TP As Boolean = Not DirectCast(Me.Controls("ProdTabela"), CheckBox).Checked
        clsCtrls.EnabledControls(clsForm.SelectCtrls(Me.Controls, "relation", {"TP"}), TP)
        ' Clears every control whose notify is CO.
        clsCtrls.ClearCtrls(clsForm.SelectCtrls(Me.Controls, "notify", {"CO"}))

    End Function

    Private Sub ArrayCtrlsClear(ByVal Ctrls() As String)

        For Each cControl As String In Ctrls
            Me.Controls(cControl).Text = ""
        Next

    End Sub

    ''' <summary>
    ''' When the lookup table dtTeclado has no ECodlog column, the delivery street fields are
    ''' cleared and focus is sent to ELogradouro through focusfound.
    ''' </summary>
    Private Function PosCep(ByVal sender As TextBox, ByVal elem As XElement) As Boolean
        PosCep = True
        If dtTeclado.Columns("ECodlog") Is Nothing Then
            elem.SetAttributeValue("focusfound", "ELogradouro")
            ArrayCtrlsClear({"ELogradouro", "EEndereco", "ENumero", "EComplemento", "ECodLog"})
        End If

    End Function

    ''' <summary>
    ''' Same as PosCep for the recipient (R-prefixed) address fields.
    ''' </summary>
    Private Function PosRCep(ByVal sender As TextBox, ByVal elem As XElement) As Boolean
        PosRCep = True
        If dtTeclado.Columns("RCodlog") Is Nothing Then
            elem.SetAttributeValue("focusfound", "RLogradouro")
            ArrayCtrlsClear({"RLogradouro", "REndereco", "RNumero", "RComplemento", "RCodLog"})
        End If

    End Function

    Private Function PosrxCep(ByVal sender As TextBox, ByVal elem As XElement) As Boolean

        PosrxCep = True

        ' With an empty recipient CEP, focusnfound is pointed at RPais.
        If Me.Controls("RCEP").Text = "" Then
            elem.SetAttributeValue("focusnfound", "RPais")
        End If

    End Function

    ''' <summary>
    ''' Delivery-address counterpart of PosrxCep: an empty ECEP points focusnfound at EPais.
    ''' </summary>
    Private Function PosxCep(ByVal sender As TextBox, ByVal elem As XElement) As Boolean

        PosxCep = True

        If Me.Controls("ECEP").Text = "" Then
            elem.SetAttributeValue("focusnfound", "EPais")
        End If

    End Function

    ''' <summary>
    ''' Address fields cascade: changing Pais clears UF through CodLog, UF clears Municipio onward,
    ''' Municipio clears Logradouro onward, and Logradouro clears Endereco onward, each limited to
    ''' controls with notify 9; the CEP is cleared every time.
    ''' </summary>
    Private Function PosPais(ByVal sender As TextBox, ByVal elem As XElement) As Boolean

        PosPais = True
        clsCtrls.ClearCtrls(clsForm.SelectControls(Me.Controls, "EUF", "ECodLog", "notify", "9"))
        Me.Controls("ECEP").Text = ""

    End Function

    Private Function PosrPais(ByVal sender As TextBox, ByVal elem As XElement) As Boolean

        PosrPais = True
        clsCtrls.ClearCtrls(clsForm.SelectControls(Me.Controls, "RUF", "RCodLog", "notify", "9"))
        Me.Controls("RCEP").Text = ""

    End Function

    ''' <summary>
    ''' Delivery UF change: clears EMunicipio through ECodLog and the delivery CEP.
    ''' </summary>
    Private Function PosUF(ByVal sender As TextBox, ByVal elem As XElement) As Boolean

        PosUF = True
        clsCtrls.ClearCtrls(clsForm.SelectControls(Me.Controls, "EMunicipio", "ECodLog", "notify", "9"))
        Me.Controls("ECEP").Text = ""

    End Function

    Private Function PosrUF(ByVal sender As TextBox, ByVal elem As XElement) As Boolean

        PosrUF = True
        clsCtrls.ClearCtrls(clsForm.SelectControls(Me.Controls, "RMunicipio", "RCodLog", "notify", "9"))
        Me.Controls("RCEP").Text = ""

    End Function

    ''' <summary>
    ''' Delivery Municipio change: clears ELogradouro through ECodLog and the delivery CEP.
    ''' </summary>
    Private Function PosMunicipio(ByVal sender As TextBox, ByVal elem As XElement) As Boolean

        PosMunicipio = True
        clsCtrls.ClearCtrls(clsForm.SelectControls(Me.Controls, "ELogradouro", "ECodLog", "notify", "9"))
        Me.Controls("ECEP").Text = ""

    End Function

    Private Function PosrMunicipio(ByVal sender As TextBox, ByVal elem As XElement) As Boolean

        PosrMunicipio = True
        clsCtrls.ClearCtrls(clsForm.SelectControls(Me.Controls, "RLogradouro", "RCodLog", "notify", "9"))
        Me.Controls("RCEP").Text = ""

    End Function

    ''' <summary>
    ''' Delivery Logradouro change: clears EEndereco through ECodLog and the delivery CEP.
    ''' </summary>
    Private Function PosLogradouro(ByVal sender As TextBox, ByVal elem As XElement) As Boolean

        PosLogradouro = True
        clsCtrls.ClearCtrls(clsForm.SelectControls(Me.Controls, "EEndereco", "ECodLog", "notify", "9"))
        Me.Controls("ECEP").Text = ""

    End Function

    Private Function PosrLogradouro(ByVal sender As TextBox, ByVal elem As XElement) As Boolean

        PosrLogradouro = True
        clsCtrls.ClearCtrls(clsForm.SelectControls(Me.Controls, "REndereco", "RCodLog", "notify", "9"))
        Me.Controls("RCEP").Text = ""

    End Function

#Region "Manipula Grade"

    ''' <summary>
    ''' Loads the contract's items into dtItens and onto the grid from row nRowItens, then rebuilds
    ''' totals. Returns False when there is no query or no item.
    ''' </summary>
    Private Function GetItens() As Boolean

        GetItens = False

        Dim eleGroup As XElement = XElement.Parse(cmdProdutos.Tag)
        Dim mcBuffer() As String

        mcBuffer = clsGetTable.GetFormQuery(Name, eleGroup.AttributeValue("get"), eleGroup.AttributeValue("getcodigo"))
        If mcBuffer(0) = "" Then
            Exit Function
        End If

        ' CellValidating is detached while cells are filled, so writing the loaded values does not
        ' run cell validation.
        RemoveHandler FGrade.CellValidating, AddressOf clsDGV.CellValidating
        ' The grid always has 302 rows: the totals row, the separator and room for 300 items.
        InitGradeRows(302)

        Dim smQuery As String
        smQuery = clsValue.ReplaceCtrlString(Me.Controls, mcBuffer(0), mcBuffer(1), 1, ":")

        dtItens = RetDataTable(smQuery, Nothing, Nothing, 1, True, True)
        If dtItens Is Nothing OrElse dtItens.Rows.Count = 0 Then
            Exit Function
        End If

        Dim nRow As Integer = nRowItens
        For Each dri As DataRow In dtItens.Rows
            dtrowTodgrow(dri, FGrade.Rows(nRow))
            nRow += 1
        Next

        SumRowsCols(FGrade, dtItens)
        AddHandler FGrade.CellValidating, AddressOf clsDGV.CellValidating

        GetItens = True

    End Function

    ''' <summary>
    ''' Loads the orders for the contract into grPedidos, using the same layout as the item grid:
    ''' totals in row 0, a hidden separator in row 1, orders from row 2.
    ''' </summary>
    Private Function GetPedidos() As Boolean

        GetPedidos = False

        Dim eleGroup As XElement = XElement.Parse(cmdPedidos.Tag)
        Dim mcBuffer() As String

        mcBuffer = clsGetTable.GetFormQuery(Name, eleGroup.AttributeValue("get"), eleGroup.AttributeValue("getcodigo"))
        If mcBuffer(0) = "" Then
            Exit Function
        End If

        Dim smQuery As String
        smQuery = clsValue.ReplaceCtrlString(Me.Controls, mcBuffer(0), mcBuffer(1), 1, ":")

        Dim dtPedidos As DataTable = RetDataTable(smQuery, Nothing, Nothing, 1, True, True)
        If dtPedidos Is Nothing OrElse dtPedidos.Rows.Count = 0 Then
            Exit Function
        End If

        Dim nRow As Integer = nRowItens
        With grPedidos
            .Rows.Clear()
            ' The row count is the number of orders plus 2, for the totals and separator rows.
            .Rows.Add(dtPedidos.Rows.Count + 2)
            .Rows(1).Height = 0
            .Rows(1).DefaultCellStyle.BackColor = Color.LightBlue
            .Rows(1).Frozen = True
            .Columns("PedidoNr").Frozen = True
            .ClearSelection()
            For Each dri As DataRow In dtPedidos.Rows
                dtrowTodgrow(dri, grPedidos.Rows(nRow))
                nRow += 1
            Next
        End With
        SumRowsCols(grPedidos, dtPedidos)

        GetPedidos = True

    End Function

    ''' <summary>
    ''' Counts the contract's orders with the query stored under the form name and "Pedidos"; the
    ''' first cell of the first result row is the count, and 0 is returned when the query or the
    ''' result is missing.
    ''' </summary>
    Private Function QuantosPedidos() As Integer

        QuantosPedidos = 0

        Dim eleGroup As XElement = XElement.Parse(cmdPedidos.Tag)
        Dim mcBuffer() As String

        Dim tSQL As String
        mcBuffer = clsGetTable.GetFormQuery(Me.Name, Me.Name, "Pedidos")
        If mcBuffer(0) = "" Then
            Exit Function
        End If
        tSQL = clsValue.ReplaceCtrlString(Me.Controls, mcBuffer(0), mcBuffer(1), 1, ":")

        Dim dtQTD As DataTable = RetDataTable(tSQL, Nothing, Nothing, 1, True, True)
        If dtQTD Is Nothing OrElse dtQTD.Rows.Count = 0 Then
            Exit Function
        End If

        QuantosPedidos = dtQTD.Rows(0).Item(0)

    End Function

#End Region

#Region "Para iniciar"
    ''' <summary>
    ''' Clears the input for a new contract: drops a pending cell edit, clears the controls tagged
    ''' notify "~" except those whose notify is "9", resets the items and the grid, and puts the
    ''' current user back with focus on PVendaNr.
    ''' </summary>
    Private Sub CancelInput()

        If FGrade.IsCurrentCellDirty Then
            FGrade.CancelEdit()
        End If

        Dim ctrlsInput As IEnumerable(Of Control) = clsForm.SelectControls(Me.Controls, Me.Controls("PVendaNr").Name, Me.Controls.Count - 1, "notify", "~")

        'Limpa controles editáveis
        clsCtrls.ClearCtrls(ctrlsInput.Where(Function(X) XElement.Parse(X.Tag).Attribute("notify").Value <> "9"))
        clsCtrls.MCControls(ctrlsInput)
        ' dtItens is dropped, so the next product lookup in GetCodigo rebuilds it from the lookup
        ' query.
        dtItens = Nothing
        InitDefault()
        Me.Controls("UsuarioNr").Text = EPC.UserNr
        Me.Controls("PVendaNr").Focus()

    End Sub
    ''' <summary>
    ''' Puts the screen into its empty state: blank item grid, current row at the first item row,
    ''' default Serie and the marker bar on Produtos.
    ''' </summary>
    Private Sub InitDefault()

        lbCaption.Padding = New Padding(60, 0, 0, 0)
        'Clear Grades
        InitGradeRows(302)
        nRowChange = nRowItens

        ' The cell-leave handling runs on the first item row in the column of the current cell.
        Aplicacao.GradeCellLeave(FGrade, New DataGridViewCellEventArgs(FGrade.CurrentCell.ColumnIndex, nRowChange))

        PreSerie(Me.Controls("Serie"), XElement.Parse(Me.Controls("Serie").Tag))

        SetbrVisoes(cmdProdutos)

    End Sub
#End Region

    ''' <summary>
    ''' Sets up the form, and every step must succeed: the database connection, the background image
    ''' named after the form, the XML-built controls and both grids. The form takes the image's size
    ''' and is centred in mdiRect.
    ''' </summary>
    Private Function SetComps() As Boolean

        SetComps = False

        If CheckBDConect() Then

            Dim imgSize As Size
            Me.BackgroundImage = clsForm.FormImage(Me.Name & ".png", imgSize)

            ' The image size is the form's size; a zero width means no image was loaded, and the
            ' form then cannot be set up.
            If imgSize.Width = 0 Then
                Exit Function
            End If

            ' Example: an MDI area 1200 wide and an 800-wide image put the form at X (1200 − 800)
            ' / 2 = 200.
            Me.Location = New Point((mdiRect.Width - imgSize.Width) / 2, (mdiRect.Height - imgSize.Height) / 2)

            lbClose.Location = New Point(imgSize.Width - lbClose.Width - 2, 2)
            lbCaption.Location = New Point(2, 2)
            ' The caption strip runs from X 2 to two pixels short of the close label and has its
            ' height.
            lbCaption.Size = New Point(lbClose.Left - 2, lbClose.Height)

            Me.Size = imgSize

            SetDecimais()

            SetComps = clsCtrls.InitXmlCtrls(Me.Controls, Me.Name, New Size(16, 16), 1)

            If SetComps Then
                'Style Grade
                GradeStyle(Me.FGrade, "Blue")
                ' The browse list is styled with the form's font by swapping the shared DGVBlue
                ' font for a moment; restoring it keeps the item and orders grids on the style's
                ' own font.
                Dim sBuff As Font = AGEClass.DGVBlue.Font
                AGEClass.DGVBlue.Font = Me.Font
                GradeStyle(Me.fgBrowse, "Blue")
                AGEClass.DGVBlue.Font = sBuff

                GradeStyle(Me.grPedidos, "Blue")

                ' Balloon tooltip on the browse button, telling the user F10 does the same.
                TTipForm = New ToolTip()
                TTipForm.AutoPopDelay = 5000
                TTipForm.InitialDelay = 1000
                TTipForm.ReshowDelay = 500
                TTipForm.ShowAlways = True
                TTipForm.IsBalloon = True
                TTipForm.SetToolTip(VisualFind, "Também F10")

                lbCaption.SendToBack()
                FGrade.BringToFront()
                Me.Controls("UsuarioNr").Text = EPC.UserNr

                'Grades
                SetComps = InitGrade()

            End If


        Else
            MessageBox.Show("Conexão não estabelecida.", "Banco de Dados", MessageBoxButtons.OK, MessageBoxIcon.None)
        End If

    End Function
    ''' <summary>
    ''' Builds the item grid columns from the GRCVProdutos definition and, only if that works, the
    ''' orders grid from GRCVPedidos; both use unsortable columns.
    ''' </summary>
    Private Function InitGrade() As Boolean

        InitGrade = True

        With FGrade
            .Rows.Clear()
            ' Cells are locked one by one on entering (CellEnter); Mono keeps every cell of a
            ' read-only row read-only whatever the cell says, so rows start editable.
        End With

        Dim clsDGV As New DGV
        InitGrade = clsDGV.XmlDGV(FGrade, "GRCVProdutos", 1, DataGridViewColumnSortMode.NotSortable, 0)


        If InitGrade Then
            With Me.grPedidos
                .Rows.Clear()
                ' Every order row is read-only: the template applies before rows are added.
                .RowTemplate.ReadOnly = True
            End With

            Dim clsDGVP As New DGV
            InitGrade = clsDGVP.XmlDGV(Me.grPedidos, "GRCVPedidos", 1, DataGridViewColumnSortMode.NotSortable, 0)
        End If

    End Function

    ''' <summary>
    ''' Recreates the item grid with nRows blank rows: row 0 receives totals, row 1 is a
    ''' zero-height, light-blue frozen separator.
    ''' </summary>
    Private Sub InitGradeRows(ByVal nRows As Integer)

        With FGrade
            .Rows.Clear()
            .Rows.Add(nRows)
            .Rows(1).Height = 0
            .Rows(1).DefaultCellStyle.BackColor = Color.LightBlue
            .Rows(1).Frozen = True
            ' Freezing Codigo keeps the code column in view while the grid scrolls sideways.
            .Columns("Codigo").Frozen = True
            .ClearSelection()
        End With

    End Sub

    ''' <summary>
    ''' Reads the default Serie for ContratoVenda documents from Contadores and stores it in Serie's
    ''' tag as defaultvalue, where PreSerie finds it.
    ''' </summary>
    Private Sub GetParametros()

        Dim iContVar As Integer = 0
        Dim iLastNF As Integer = 0

        Dim condSerie As XElement = XElement.Parse(Me.Controls("Serie").Tag)

        condSerie.SetAttributeValue("defaultvalue", EXECSQL("Select Serie From Contadores Where PVendaNr=0 And Doc='ContratoVenda'", Nothing, ""))
        Me.Controls("Serie").Tag = condSerie.ToString

    End Sub

    ''' <summary>
    ''' Passes the report name and parameters of the selected browse row, joined by a tab, through
    ''' Mula.argReport, runs the report and then clears the argument.
    ''' </summary>
    Private Sub ProcReport()

        With Me.fgBrowse
            Mula.argReport = .CurrentRow.Cells("report").FormattedValue & vbTab & .CurrentRow.Cells("params").FormattedValue
        End With
        Cursor.Current = Cursors.WaitCursor

        FReport.MontarReport(Me.Controls, Nothing, "", 1, "")

        Mula.argReport = ""
        FReport.Dispose()

    End Sub
    ''' <summary>
    ''' Double-clicking the caption re-centres the form in mdiRect.
    ''' </summary>
    Private Sub lbCaption_DoubleClick(sender As Object, e As EventArgs) Handles lbCaption.DoubleClick

        Me.Location = New Point((mdiRect.Width - Me.Width) / 2, (mdiRect.Height - Me.Height) / 2)

    End Sub

    ''' <summary>
    ''' The click position inside the label is stored negated, so adding it to the cursor position
    ''' during the drag yields the form's new location.
    ''' </summary>
    Private Sub lbCaption_MouseDown(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseDown

        mouseOffset = New Point(-e.X, -e.Y)
        isMouseDown = True

    End Sub

    Private Sub lbCaption_MouseMove(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseMove

        If isMouseDown = True Then
            Dim mousePos As Point = Control.MousePosition
            mousePos.Offset(mouseOffset.X, mouseOffset.Y)
            ' Example: grabbed at (30, 10) with the cursor at screen (500, 300), the form moves to
            ' (470, 290).
            Me.Location = mousePos
        End If

    End Sub

    Private Sub lbCaption_MouseUp(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseUp

        isMouseDown = False

    End Sub

    Private Sub FGrade_Scroll(sender As Object, e As ScrollEventArgs) Handles FGrade.Scroll

        VisualFind.Visible = False

    End Sub

    ''' <summary>
    ''' Detaches the validation handlers of the active text box and of the grid before closing, so
    ''' closing does not run them on half-filled input.
    ''' </summary>
    Private Sub lbClose_Click(sender As Object, e As EventArgs) Handles lbClose.Click

        If TypeOf (Me.ActiveControl) Is TextBox Then
            RemoveHandler Me.ActiveControl.Leave, AddressOf clsCtrls.TxtLost
            RemoveHandler Me.ActiveControl.Validating, AddressOf clsCtrls.TextValidating
        End If
        RemoveHandler FGrade.CellValidating, AddressOf clsDGV.CellValidating
        Me.Close()

    End Sub

    ''' <summary>
    ''' Calls a parameterless private instance method by name, ignoring case, and converts its
    ''' result to Boolean. Any failure — no such method, a method that needs arguments, or an
    ''' exception inside it — yields False.
    ''' </summary>
    Private Function CallMetodo(ByVal Metodo As String) As Boolean
        CallMetodo = True
        Try
            Dim mtd As MethodInfo = Me.GetType().GetMethod(Metodo, BindingFlags.InvokeMethod Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
            ' Example: "preiniciar" finds PreIniciar and returns its True.
            CallMetodo = mtd.Invoke(Me, New Object() {})
        Catch ex As Exception
            CallMetodo = False
        End Try
    End Function
    ''' <summary>
    ''' Opens the FApoio panel next to the sender. An optional prevalidated method must first return
    ''' True, and the panel's image and XML are loaded once per style index.
    ''' </summary>
    Private Function cmdApoio(ByVal sender As Control, ByVal elem As XElement) As Boolean

        cmdApoio = True
        Dim imgSize As Size
        Dim nStyle As Integer
        ' defaultvalue selects slot 0 or 1 of the two-slot caches.
        nStyle = elem.AttributeValue("defaultvalue")

        If elem.AttributeValue("prevalidated") <> "" Then
            Try
                cmdApoio = CallMetodo(elem.AttributeValue("prevalidated"))
            Catch ex As Exception
                cmdApoio = False
                ex = Nothing
            End Try
            If Not cmdApoio Then
                Exit Function
            End If
        End If


        If imgApoio(nStyle) Is Nothing Then
            imgApoio(nStyle) = clsForm.FormImage(elem.AttributeValue("brwcodigo"), imgSize)
        End If
        If xeleApoio(nStyle) Is Nothing Then
            xeleApoio(nStyle) = OpenXElement(elem.AttributeValue("getcodigo"))
        End If
        elem.SetAttributeValue("tag", xeleApoio(nStyle).ToString)
        Dim sExpression() As String
        sExpression = elem.AttributeValue("expressao").Split(",")
        ' expressao holds an "x,y" offset from the sender's top-left corner that is turned into
        ' screen coordinates. Example: sender at (400, 250) with "10,30" becomes "410,280".
        Dim curPoint As Point = sender.PointToScreen(New Point(0, 0))
        sExpression(0) = curPoint.X + sExpression(0)
        sExpression(1) = curPoint.Y + sExpression(1)
        elem.SetAttributeValue("expressao", sExpression(0) & "," & sExpression(1))

        ' The panel is opened with the form's handle, the layout XML, the image and the position;
        ' FApoio is disposed straight afterwards.
        FApoio.BackDoor(Me.Handle, elem.AttributeValue("tag"), imgApoio(nStyle), elem.AttributeValue("expressao"))
        FApoio.Dispose()

    End Function

    ''' <summary>
    ''' True when the first item row has a product, that is, when the contract has at least one
    ''' item.
    ''' </summary>
    Private Function VDIniciar() As Boolean
        'Verifica FGrade em busca de valor =""
        VDIniciar = True
        With FGrade
            If .Rows(nRowItens).Cells("ProdutoNr").FormattedValue = "" Then
                VDIniciar = False
            End If
        End With
    End Function


    ''' <summary>
    ''' Copies the form's title onto the FApoio caption before the panel is shown.
    ''' </summary>
    Private Function PreIniciar() As Boolean
        PreIniciar = True
        FApoio.lbCaption.Text = Me.Text
    End Function
    ''' <summary>
    ''' Sets the contract's start date from the FApoio Iniciar box. An empty date fails, a date
    ''' before the issue date is rejected, and the user must confirm; the dialog defaults to No.
    ''' </summary>
    Private Function FIniciar() As Boolean

        FIniciar = True

        If FApoio.Controls("Iniciar").Text = "" Then
            FIniciar = False
        ElseIf CDate(FApoio.Controls("Iniciar").Text) < CDate(Me.Controls("EmitidoEm").Text) Then
            MessageBox.Show("Inicio deve ser maior igual a Dia de Emissão.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            FIniciar = False
        ElseIf MessageBox.Show("Confirma o Inicio do Contrato?", Text, MessageBoxButtons.YesNo,
                            MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes _
                            Then

            ' The screen value is set before the database update and reverted if the update fails.
            ' Answering No changes nothing and still returns True.
            Me.Controls("Inicio").Text = FApoio.Controls("Iniciar").Text

            ' Dates are written as yyyyMMdd text, a format SQL Server reads regardless of language
            ' settings.
            Dim SQLQry As String = "UPDate ContratoVenda Set Inicio='" & CDate(Me.Controls("Inicio").Text).ToString("yyyyMMdd") & "'" &
                                   " Where Serie='" & Me.Controls("Serie").Text.Replace("'", "''") & "' And ContratoNr=" & DBNumber(Me.Controls("ContratoNr").Text)

            FIniciar = moInsertSql(SQLQry, Nothing, Nothing) > 0

            If FIniciar Then
                MessageBox.Show("Contrato iniciado!", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' Once started, the controls with notify 9 are disabled and Iniciar cannot be used
                ' again.
                clsCtrls.EnabledControls(clsForm.SelectControls(Me.Controls, 1, Me.Controls.Count - 1, "notify", "9"), False)
                cmdIniciar.Enabled = False
                ButtonGrade(cmdProdutos, New EventArgs)
            Else
                MessageBox.Show(IIf(Mula.var = "", "Não foi possível gravar Inicio.", Mula.var), Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                Mula.var = ""
                Me.Controls("Inicio").Text = ""
            End If
        End If

    End Function


    ''' <summary>
    ''' Copies the form's title onto the FApoio caption before the end-date panel opens.
    ''' </summary>
    Private Function PreEncerrar() As Boolean
        PreEncerrar = True
        FApoio.lbCaption.Text = Me.Text
    End Function
    ''' <summary>
    ''' Sets the contract's end date from the FApoio Encerrar box, under the same rules as FIniciar:
    ''' non-empty, not before Inicio, confirmed with No as default.
    ''' </summary>
    Private Function FEncerrar() As Boolean

        FEncerrar = True

        If FApoio.Controls("Encerrar").Text = "" Then
            FEncerrar = False
        ElseIf CDate(FApoio.Controls("Encerrar").Text) < CDate(Me.Controls("Inicio").Text) Then
            MessageBox.Show("Encerramento deve ser maior igual Inicio.", Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            FEncerrar = False
        ElseIf MessageBox.Show("Confirma o Encerramento do Contrato?", Text, MessageBoxButtons.YesNo,
                            MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
            ' Termino gets the new date before the update; from then on LiberaCelula, VDUPDate and
            ' the Delete key treat the contract as closed.
            Me.Controls("Termino").Text = FApoio.Controls("Encerrar").Text

            Dim SQLQry As String = "UPDate ContratoVenda Set Termino='" & CDate(Me.Controls("Termino").Text).ToString("yyyyMMdd") & "'" &
                                   " Where Serie='" & Me.Controls("Serie").Text.Replace("'", "''") & "' And ContratoNr=" & DBNumber(Me.Controls("ContratoNr").Text)

            FEncerrar = moInsertSql(SQLQry, Nothing, Nothing) > 0

            If FEncerrar Then
                MessageBox.Show("Encerramento gravado.", Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                cmdEncerrar.Enabled = False
                ButtonGrade(cmdProdutos, New EventArgs)
            Else
                MessageBox.Show(IIf(Mula.var = "", "Não foi possível gravar Encerramento.", Mula.var), Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                Mula.var = ""
                ' A failed update restores the empty end date, so the contract stays open on
                ' screen.
                Me.Controls("Termino").Text = ""
            End If
        End If

    End Function
    ''' <summary>
    ''' Opens the report dialog for the selected browse row; the argument passes report, params, the
    ''' HGrade text and the row's Header, joined by tabs.
    ''' </summary>
    Private Sub ShowReport()

        Dim drCurrent As DataGridViewRow = fgBrowse.CurrentRow

        Mula.argReport = drCurrent.Cells("Report").FormattedValue & vbTab & drCurrent.Cells("Params").FormattedValue & vbTab & Me.Controls("HGrade").Text & vbTab & drCurrent.Cells("Header").FormattedValue
        FReport.ShowDialog(Me)
        Mula.argReport = ""
        Cursor.Current = Cursors.Default

    End Sub

    Private Sub cmdIniciar_Click(sender As Object, e As EventArgs) Handles cmdIniciar.Click

    End Sub

    ''' <summary>
    ''' Runs InitXmlCtrls again with the form name, the same call SetComps makes during setup.
    ''' </summary>
    Private Sub XBrowse()
        clsCtrls.InitXmlCtrls(Me.Controls, Me.Name, New Size(16, 16), 1)
    End Sub
    ''' <summary>
    ''' Runs the query from the sender's Browse element and shows the rows in an ETLBrowse window.
    ''' It returns True only when the sender's tag, read again after the window closes, has
    ''' choice="true"; an empty result returns False.
    ''' </summary>
    Private Function ShowDTBrowse(ByVal sender As Control) As Boolean

        Dim sTable As New DataTable
        ' Only the Browse child element is kept for the query; the full tag is parsed again after
        ' the browse because the window may rewrite it.
        Dim eleBrowse As New XElement(XElement.Parse(sender.Tag.ToString).Element("Browse"))
        GetTable(eleBrowse, sTable)
        If sTable.Rows.Count > 0 Then
            Dim elemStyle As New XElement(XElement.Parse(CType(Me.Controls("GridStyle"), Label).Tag))
            Dim frmBrw As New ETL.ETLBrowse With {.ShowInTaskbar = False}
            frmBrw.ShowBrowse(sender, elemStyle, sTable)
            frmBrw.Dispose()
            Dim elemLeave As New XElement(XElement.Parse(sender.Tag.ToString))
            ShowDTBrowse = elemLeave.Element("Browse").Attribute("choice").Value = "true"
        End If
        sTable.Clear()
        sTable.Dispose()

    End Function

    ''' <summary>
    ''' Fills dt from the query stored under the form name and the element's query and number
    ''' attributes. The parameters come from the control names listed in sQuery(1), and an empty
    ''' query leaves dt empty.
    ''' </summary>
    Private Sub GetTable(ByVal e As XElement, ByVal dt As DataTable)

        Dim sQuery() As String

        dt.Rows.Clear()

        sQuery = DBSQL.Funcs.GetQuery(Me.Name, e.AttributeValue("query"), e.AttributeValue("number"))

        Select Case sQuery(0)
            Case ""
            Case Else
                Dim dtpar As List(Of SqlParameter) = StringDataRowParameters(sQuery(1))
                ' When the parameter list is "Form", the :Form: placeholder becomes the quoted
                ' form name.
                If sQuery(1) = "Form" Then
                    sQuery(0) = sQuery(0).Replace(":Form:", "'" & Me.Name & "'")
                End If
                Using laQuery As New SqlDataAdapter(sQuery(0), SQLConnect)
                    laQuery.SelectCommand.Parameters.AddRange(dtpar.ToArray)
                    laQuery.Fill(dt)
                End Using

        End Select

    End Sub

    ''' <summary>
    ''' Turns a comma-separated list of control names into SQL parameters; Find searches nested
    ''' controls too, and names with no match are skipped.
    ''' </summary>
    Private Function StringDataRowParameters(ByVal Qry As String) As List(Of SqlParameter)
        Dim lsCtrls As New List(Of Control)
        For Each mcpar As String In Qry.Split(",")
            Dim cpar As Control = Me.Controls.Find(mcpar, True).FirstOrDefault
            If cpar IsNot Nothing Then
                lsCtrls.Add(cpar)
            End If
        Next
        Dim laPar As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(lsCtrls, laPar, False)
        Return laPar

    End Function

    ''' <summary>
    ''' Runs the report for the chosen browse row, passing report and params joined by a tab, and
    ''' the row itself, to MontarReport; the wait cursor lasts only for the call.
    ''' </summary>
    Private Function EscReport(ByVal sender As Control, ByVal dgr As DataGridViewRow) As Boolean
        Cursor.Current = Cursors.WaitCursor
        Mula.argReport = dgr.Cells("Report").FormattedValue & vbTab & dgr.Cells("Params").FormattedValue
        FReport.MontarReport(Me.Controls, dgr, "", 1, "")
        Mula.argReport = ""
        FReport.Dispose()
        Cursor.Current = Cursors.Default
        Return True

    End Function

    ''' <summary>
    ''' Attached to EMunicipio's TextChanged event during Load.
    ''' </summary>
    Private Sub ContratoVenda_TextChanged(sender As Object, e As EventArgs)
        Dim i As Integer = 0

    End Sub

End Class
