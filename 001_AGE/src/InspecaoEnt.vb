' Drives an incoming-inspection form. PosPVenda loads the products a query returns into FGrade,
' with items starting at row 2 and row 0 holding the count of distinct orders, and loads all their
' specification rows into dtEspec, which FGrade_RowEnter filters into fgEspec for the current
' product. The user ticks Inspecionado and Liberado per row, and F5 or cmdRegistrar runs
' UPDateForm, which validates and then calls InsertForm to write the stock document, its items,
' the order-item inspection marks and the stock balances in one SQL transaction. Control behaviour
' comes from XML kept in each control's Tag and is applied by the helper objects held in fields.
' Mula.key is shared state that tells ProcessCmdKey, TeclasAcao and Deactivate which key action is
' in progress. FormClosed sets the helpers to Nothing, so grid handlers that can still fire
' afterwards test for that first.
Imports AGE.AGEGrid
Imports AGE.AGEGrid.[DGV]
Imports AGE.AGEForms
Imports AGE.QSQL
Imports AGE.AGETables
Imports LandeDor
Imports AGE.AGEFileIO
Imports AGE.AGEClass.Acessocls
Imports System.Data.SqlClient
Imports AGE.AGEClass

Imports System.ComponentModel

Public Class InspecaoEnt
    Private isMouseDown As Boolean = False
    Private mouseOffset As Point
    Private drAcesso As DataRow
    Private clsAcesso As New Acessocls
    ''' <summary>
    ''' First item row of FGrade: row 0 carries the order count and row 1 is a zero-height frozen
    ''' separator, so items start at index 2.
    ''' </summary>
    Private nRowItens As Integer = 2
    ''' <summary>
    ''' nRowChange is the row of the last FGrade cell entered; InitDefault resets it to nRowItens.
    ''' </summary>
    Private nRowChange, ColQtde As Integer
    Private ColorTip As Color = Color.Red
    Private ColorText As Color = Keyb.BoxText.ColorFore
    Private imgApoio(1) As Image
    Private xeleApoio(1) As XElement
    ''' <summary>
    ''' dtProdutos mirrors the item rows placed in FGrade; dtEspec holds specification rows for
    ''' every loaded product and is filtered by ProdutoNr on each row change.
    ''' </summary>
    Private dtProdutos, dtEspec As New DataTable
    ''' <summary>
    ''' Counter series read in SetComps and passed to Contadores by InsertForm to number each stock
    ''' document.
    ''' </summary>
    Private SerieEstoque As String = ""

    Private clsTables As New PopTables
    Private clsImage As New ControlFile
    Private clsForm As New AGEForm
    Private clsCtrls As New FormControls
    Private clsKeyb As New KeyBoard
    Private clsCellType As New Keyb.DGCellType
    Private clsRotina As New UserApl
    Private clsDGV As New DGV
    Private clsGetTable As New GetTables
    Private clsValue As New AGEValue
    Private TTipForm As ToolTip
    '*********************** FORM --> DO NOT TOUCH **********************
    '*
    '********************************************************************

    Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            ' Adds WS_EX_COMPOSITED so the form and its children are painted double-buffered,
            ' which reduces flicker over the background image.
            cp.ExStyle = cp.ExStyle Or &H2000000
            Return cp
        End Get
    End Property

    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, keyData As System.Windows.Forms.Keys) As Boolean

        Dim objCtrl As Control

        Select Case True
            ' Keys.F1 through Keys.F9 are handed to TeclasAcao and always consumed,
            ' even without a matching case. With Shift, Ctrl or Alt the value falls outside the
            ' range, so those combinations take the other branches.
            Case keyData >= Keys.F1 And keyData < Keys.F10
                TeclasAcao(keyData)
                Return True
            Case keyData = Keys.Back
                Return MyBase.ProcessCmdKey(msg, keyData)
            Case keyData = Keys.Delete
                Return MyBase.ProcessCmdKey(msg, keyData)
            Case Else

                ' Any other key is routed by the type of control that owns the message's window
                ' handle.
                objCtrl = Control.FromHandle(msg.HWnd)
                Select Case objCtrl.GetType
                    Case GetType(TextBox)
                        Dim txtBox As TextBox = objCtrl

                        Select Case keyData
                            Case Keys.Tab, Keys.Enter
                                ' A multiline box keeps Tab and Enter: this If then falls out of
                                ' the Select and the key reaches the base handler at the end.
                                If txtBox.Multiline = False Then
                                    ' Mula.key = Enter marks keyboard navigation, so
                                    ' InspecaoEnt_Deactivate skips its own validation while focus
                                    ' moves.
                                    Mula.key = Keys.Enter
                                    objCtrl.Parent.SelectNextControl(txtBox, True, True, False, True)
                                    Return True
                                End If
                            Case Keys.Down
                                ' With the browse flag set, Down opens the browse list for the box
                                ' instead of acting as a normal arrow key.
                                If Keyb.Num.Brw Then
                                    clsCtrls.ClickBrowse(txtBox, New EventArgs)
                                    Return True
                                Else
                                    Return MyBase.ProcessCmdKey(msg, keyData)
                                End If
                            Case Else
                                ' KeybTxtBox returning True lets the key go on to normal
                                ' processing; False means the helper handled it and the key is
                                ' consumed.
                                Return If(clsKeyb.KeybTxtBox(txtBox, New KeyEventArgs(keyData)), MyBase.ProcessCmdKey(msg, keyData), True)
                        End Select

                    Case GetType(DataGridViewTextBoxEditingControl)
                        Select Case keyData
                            Case Keys.Tab, Keys.Enter
                                Mula.key = Keys.Enter
                                Dim currentGrid As DataGridView = CType(objCtrl, DataGridViewTextBoxEditingControl).EditingControlDataGridView
                                ' Tab and Enter in a cell editor are always consumed; CellTabEnter
                                ' decides where the cell moves and its result is kept in
                                ' Mula.Sucesso.
                                Mula.Sucesso = clsDGV.CellTabEnter(currentGrid.CurrentCell, New KeyEventArgs(keyData))

                                Return True
                            Case Keys.F10 And Keyb.Num.Brw
                                Dim currentGrid As DataGridView = CType(objCtrl, DataGridViewTextBoxEditingControl).EditingControlDataGridView
                                clsDGV.CellBrowse(currentGrid, New KeyEventArgs(keyData))
                                Return True

                            Case Else
                                ' Mula.Sucesso is the inverse of KeybTxtBox here, so True means
                                ' the helper took the key and it is consumed, and False passes it
                                ' to the base handler.
                                Mula.Sucesso = Not clsKeyb.KeybTxtBox(CType(objCtrl, TextBox), New KeyEventArgs(keyData))
                                Return If(Mula.Sucesso, True, MyBase.ProcessCmdKey(msg, keyData))
                        End Select

                    Case GetType(DataGridView)
                        Select Case True
                            Case keyData = Keys.Enter
                                ' The grid's Tag is XML; with notifybw="1", Enter on a check-box
                                ' cell is handed to ExitCell with that column's header XML instead
                                ' of moving to the next row.
                                Dim elem As XElement = XElement.Parse(CType(objCtrl, DataGridView).Tag)
                                If elem.@notifybw = "1" Then
                                    If TypeOf CType(objCtrl, DataGridView).CurrentCell Is DataGridViewCheckBoxCell Then
                                        Dim colName As String = CType(objCtrl, DataGridView).CurrentCell.OwningColumn.Name
                                        Dim elemCell As XElement = XElement.Parse(CType(objCtrl, DataGridView).Columns(colName).HeaderCell.Tag)
                                        clsDGV.ExitCell(elemCell, CType(objCtrl, DataGridView).CurrentCell, False)
                                        Return True
                                    End If
                                End If


                            ' -27 is set by fgBrowse_PreviewKeyDown after Tab returns focus from
                            ' the browse list to the editing cell; the next key reaching the grid
                            ' itself is swallowed once and the flag cleared.
                            Case Mula.key = -27
                                Mula.key = 0
                                Return True

                        End Select

                    Case GetType(CheckBox)
                        Select Case keyData
                            Case Keys.Enter
                                objCtrl.Parent.SelectNextControl(objCtrl, True, True, False, True)
                                Return True
                        End Select
                End Select

        End Select

        Return MyBase.ProcessCmdKey(msg, keyData)

    End Function

    ''' <summary>
    ''' Only F1, F3 and F5 have actions; the other function keys that ProcessCmdKey routes here are
    ''' consumed with no effect.
    ''' </summary>
    Private Sub TeclasAcao(Tecla As Keys)

        Select Case Tecla

            Case Keys.F1
                ' Opens a help search in the default browser, using the form caption as the search
                ' term with spaces turned into "+".
                Process.Start("https://helpdesk.example/support/search/solutions?sortBy=relevance&term=" + Replace(Me.Text, " ", "+"))

            Case Keys.F3
                CancelInput()

            Case Keys.F5
                ' Saving needs write permission (Gravar = 1). Mula.key holds F5 while the active
                ' control is validated and UPDateForm runs, so Deactivate does not validate again
                ' if a message box takes focus; it is cleared afterwards.
                If clsAcesso.Gravar = 1 Then
                    Mula.key = Tecla
                    If clsCtrls.VDActiveCtrl(Me.ActiveControl) Then UPDateForm()
                    Mula.key = 0
                End If

        End Select

    End Sub

    '*********************** FORM --> DO NOT TOUCH **********************
    '*
    '********************************************************************
    Private Sub InspecaoEnt_Activated(sender As Object, e As EventArgs) Handles Me.Activated

        ' Publishes this form's window handle through the MDI's DDE text and enables the save
        ' button only with write permission.
        AGEMDI.DDE.Text = CInt(Me.Handle)
        Aplicacao.MenuBotoes(0, 0, 1, 0, 0, 0)
        Me.Controls("cmdRegistrar").Enabled = clsAcesso.Gravar = 1

        AUTIOSQL.SetCurDecimal(1)
    End Sub

    Private Sub InspecaoEnt_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        ' Only with a debugger attached, a double-click writes the form name into the DDE text.
        If Debugger.IsAttached Then Programador.DDE.Text = Me.Name + "," + Me.Name + ","
    End Sub

    Private Sub InspecaoEnt_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed

        ' Tear-down: releases the grid source, clears the tables and drops the helper objects;
        ' handlers that can still fire afterwards test clsDGV or clsCtrls for Nothing.
        OForm.Funcs.DelFormquery(Me.Name.ToString)

        Me.BackgroundImage = Nothing

        My.Computer.Clipboard.Clear()

        TTipForm = Nothing

        fgBrowse.DataSource = Nothing
        Me.BackgroundImage = Nothing

        drAcesso = Nothing
        clsRotina = Nothing
        clsDGV = Nothing

        dtProdutos.Rows.Clear()
        dtEspec.Rows.Clear()

        clsTables = Nothing

        clsAcesso = Nothing
        clsImage = Nothing
        clsForm = Nothing
        clsKeyb = Nothing
        clsCtrls = Nothing

        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        ' The form is disposed before OForm.Funcs.ExitForm runs.
        MyBase.Dispose()

        OForm.Funcs.ExitForm()

    End Sub

    Private Function FormAcessos() As Boolean
        Dim clsAcessos As New UserApl
        ' GetAcesso is given clsAcesso, whose Ler and Gravar values this form reads afterwards for
        ' read and write permission.
        drAcesso = clsAcessos.GetAcesso(APLcls.APLNr, Me.Name, EPC.UserNr, clsAcesso)
        ' Access needs both a permission row and Ler above zero; And evaluates both sides, so Ler
        ' is read even when no row was found.
        Return Not drAcesso Is Nothing And clsAcesso.Ler > 0
    End Function

    Private Sub InspecaoEnt_Load(sender As Object, e As EventArgs) Handles Me.Load

        ' Load order matters: access is checked first, SetComps builds the controls and grids, and
        ' InitDefault then allocates the grid rows it relies on.
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não liberado a este Formulário.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Me.Close()
            Return
        End If

        If Not SetComps() Then
            Me.Close()
            Return
        End If

        FGrade.BringToFront()
        VisualFind.BringToFront()
        lbCaption.SendToBack()

        InitDefault()

        ' Each element of the border XML becomes a label parented to the form, placed on top,
        ' given the same fixed Tag XML and laid out by XEControlsProp.
        Dim bordercell As XElement = OForm.Controls.OpenXElement("BorderInspecaoEnt", ETL.Global.PathXML)
        For Each shapecell As XElement In bordercell.Elements
            Dim lbl As New Label
            lbl.Name = shapecell.@Name
            lbl.Tag = "<row relation='' notify='' mcve='VE' nullvalue='1' insert=''/>"
            With lbl
                .Parent = Me
                .BringToFront()
            End With
            OForm.Funcs.XEControlsProp(lbl, shapecell, True)
        Next

        ' These CellValidating handlers are detached in lbClose_Click before the form closes.
        AddHandler FGrade.CellValidating, AddressOf clsDGV.CellValidating
        AddHandler fgEspec.CellValidating, AddressOf clsDGV.CellValidating

    End Sub

    ''' <summary>
    ''' The result is used as the cell's ReadOnly value, so True locks. Select Case True takes the
    ''' first match, and empty cases keep True: rows 0 and 1 lock, and so does a row below an empty
    ''' item row. For example, row 5 locks when row 4 has no ProdutoNr. An empty Codigo cell in the
    ''' Codigo column is editable so a product can be typed. Any other cell of a row without
    ''' ProdutoNr locks, as does a column whose header XML has lock="1". Every other cell is
    ''' editable.
    ''' </summary>
    Private Function LiberaCelula(nRow As Integer, nCol As Integer) As Boolean
        Dim [Lib] As Boolean = True
        'Protege Total Itens
        Dim xeColumn As XElement = XElement.Parse(FGrade.Columns(nCol).HeaderCell.Tag)
        Select Case True
            Case nRow < nRowItens
            Case nRow > nRowItens And FGrade.Rows(nRow - 1).Cells("ProdutoNr").FormattedValue = ""
            Case FGrade.Columns(nCol).Name.ToLower = "codigo" And FGrade.Rows(nRow).Cells("Codigo").FormattedValue = ""
                [Lib] = False
            Case FGrade.Rows(nRow).Cells("ProdutoNr").FormattedValue = ""

            Case xeColumn.@lock = "1"

            Case Else
                [Lib] = False
        End Select

        Return [Lib]

    End Function

    ''' <summary>
    ''' Hides LineFocus and makes column sCol of row nRowChange current.
    ''' </summary>
    Private Sub ActiveCell(sCol As String)
        LineFocus.Visible = False
        clsCtrls.DGVActiveCell(FGrade, nRowChange, sCol)

    End Sub

    ''' <summary>
    ''' R is the cell rectangle in grid coordinates and P is the grid's location on the form. The
    ''' button is right-aligned inside the cell, one pixel in. For example, cell X 100 and width 80,
    ''' grid X 10 and button width 16 give X = 100 + 10 + 80 - 16 - 1 = 173. It is visible only for
    ''' an editable cell while the browse flag is on.
    ''' </summary>
    Private Sub TFVisualFind(R As Rectangle, P As Point, TF As Boolean, BKColor As Color)
        With VisualFind
            .BackColor = BKColor
            .Height = R.Height - 1
            .Location = New Point((R.X + P.X + R.Width) - .Width - 1, R.Y + P.Y)
            .Visible = TF = False And Keyb.Num.Brw
            .BringToFront()
        End With
    End Sub

    Private Sub FGrade_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles FGrade.CellEnter
        ' Mono's grid still moves its current cell while FormClosed disposes the form.
        If clsDGV Is Nothing Then Exit Sub
        With FGrade
            clsDGV.CellEnter(sender, e)
            nRowChange = e.RowIndex
            ' IIf evaluates both branches, so LiberaCelula still runs for rows 0 and 1, and its
            ' first case also returns True for them.
            .CurrentCell.[ReadOnly] = IIf(e.RowIndex < 2, True, LiberaCelula(e.RowIndex, e.ColumnIndex))
            ' The button takes the row's back colour so it blends with the cell it sits on.
            TFVisualFind(.GetCellDisplayRectangle(e.ColumnIndex, e.RowIndex, False), .Location, .CurrentCell.[ReadOnly], .CurrentRow.DefaultCellStyle.BackColor)
            ' Hands the entered column to ElemColTag.
            ElemColTag(.Columns(e.ColumnIndex))
        End With
    End Sub

    Private Sub FGrade_CellLeave(sender As Object, e As DataGridViewCellEventArgs) Handles FGrade.CellLeave
        If clsDGV Is Nothing Then Exit Sub
        clsDGV.CellLeave(sender, e)
        VisualFind.Visible = False

    End Sub

    Private Sub FGrade_CellMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles FGrade.CellMouseClick
        ' Header clicks (index -1) are ignored. Clicking the cell that is already current raises
        ' no CellEnter, so the enter logic is rerun here to refresh the lock and the browse
        ' button.
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
        FGrade_CellEnter(sender, New DataGridViewCellEventArgs(e.ColumnIndex, e.RowIndex))
    End Sub

    Private Sub FGrade_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles FGrade.DataError
        ' Handling DataError keeps the grid's default error dialog from appearing for a bad cell
        ' value.
        e.Cancel = False
    End Sub

    Private Sub VisualFind_Click(sender As Object, e As EventArgs) Handles VisualFind.Click
        ' Sends F10 to CellBrowse for the grid being edited, the same path as the F10 key in
        ' ProcessCmdKey.
        Dim currentGrid As DataGridView = CType(Me.ActiveControl, DataGridViewTextBoxEditingControl).EditingControlDataGridView
        clsDGV.CellBrowse(currentGrid, New KeyEventArgs(Keys.F10))

    End Sub

    Private Sub fgBrowse_DoubleClick(sender As Object, e As EventArgs) Handles fgBrowse.DoubleClick
        ' A double-click on the browse list acts as Enter on it and picks the highlighted entry.
        clsCtrls.DGVNavKeyDown(sender, New KeyEventArgs(Keys.Enter))
    End Sub

    Private Sub fgBrowse_GotFocus(sender As Object, e As EventArgs) Handles fgBrowse.GotFocus
        ' The browse list's Tag names, in datafield, the control it serves; for a TextBox the
        ' Leave handler is removed and then added, so it is attached once however often the list
        ' gets focus.
        Dim elem As XElement = XElement.Parse(sender.tag)
        If TypeOf Me.Controls(elem.@datafield) Is TextBox Then RemoveHandler Me.Controls(elem.@datafield).Leave, AddressOf clsCtrls.TxtLost : AddHandler Me.Controls(elem.@datafield).Leave, AddressOf clsCtrls.TxtLost
    End Sub

    Private Sub fgBrowse_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles fgBrowse.PreviewKeyDown
        Dim keyMatch As Boolean = False

        ' Only Tab and Shift+Tab are handled; other keys keep their normal behaviour in the browse
        ' list.
        Select Case e.KeyData
            Case Keys.Tab
                keyMatch = True
            Case Keys.Shift Or Keys.Tab
                keyMatch = True
        End Select

        If keyMatch Then
            Dim elem As XElement = XElement.Parse(CStr(fgBrowse.Tag))
            If TypeOf Me.Controls(elem.@datafield) Is DataGridView Then
                Dim TmpCtrl As DataGridView = Me.Controls(elem.@datafield)

                ' Puts the cell's stored value back into the editor, which discards whatever the
                ' browse list showed, and Mula.key = Escape marks the browse as cancelled.
                TmpCtrl.EditingControl.Text = TmpCtrl.CurrentCell.Value
                Mula.key = Keys.Escape
                If e.KeyData = Keys.Tab Then
                    ' Plain Tab returns focus to the cell editor and sets -27 so ProcessCmdKey
                    ' swallows the next key that reaches the grid; Shift+Tab leaves focus to
                    ' normal tab order.
                    TmpCtrl.EditingControl.Focus()
                    Mula.key = -27

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Pre-save checks in order, stopping at the first failure: an unfinished cell edit, no item in
    ''' the first item row, no database connection, then the required-value check of VDNullValue.
    ''' </summary>
    Private Function VDUPDate() As Boolean

        Dim Cnt As Boolean = True

        With FGrade
            Select Case True
                Case .IsCurrentCellDirty
                    MessageBox.Show("Termine a edição da célula atual e solicite gravação.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                    FGrade.EditingControl.Focus()
                    Cnt = False

                Case .Rows(nRowItens).Cells("ProdutoNr").FormattedValue = ""
                    MessageBox.Show("Nenhum Item informado.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                    FGrade.CurrentCell = Nothing
                    clsDGV.ActiveCell(FGrade, nRowItens, "Codigo")
                    Cnt = False

                Case Not CheckBDConect()
                    Cnt = False

                Case Else
                    Cnt = VDNullValue()
            End Select
        End With

        Return Cnt

    End Function

    ''' <summary>
    ''' The function name is the return value: True unless TextNullValue finds an empty control
    ''' among those whose nullvalue attribute is "0".
    ''' </summary>
    Private Function VDNullValue() As Boolean

        VDNullValue = True

        Dim Ctrls As IEnumerable(Of Control)
        Dim ctlNull As Control

        Ctrls = clsForm.SelectTexts(Me.Controls, "nullvalue", {"0"})
        ctlNull = clsCtrls.TextNullValue(Ctrls)
        If Not ctlNull Is Nothing Then
            ' A hidden or disabled control cannot take focus, so its Tag's focusfound attribute
            ' names the control to focus instead.
            If Not ctlNull.Visible Or Not ctlNull.Enabled Then
                Dim elem As XElement = XElement.Parse(ctlNull.Tag)
                Me.Controls(elem.@focusfound).Focus()
            Else
                ctlNull.Focus()
            End If
            VDNullValue = False
        End If
    End Function

    ''' <summary>
    ''' F3 reset: clears the controls tagged notify "s.", empties both tables, rebuilds the grid
    ''' rows through InitDefault and returns focus to PVendaNr with the current user filled in
    ''' again.
    ''' </summary>
    Private Sub CancelInput()

        If FGrade.IsCurrentCellDirty Then
            FGrade.CancelEdit()
        End If

        Dim Ctrls As IEnumerable(Of Control) = clsForm.SelectControls(Me.Controls, 1, Me.Controls.Count - 1, "notify", "s.")

        clsCtrls.ClearCtrls(Ctrls)
        dtProdutos.Rows.Clear()
        dtEspec.Rows.Clear()

        clsCtrls.MCControls(Ctrls)

        InitDefault()

        Me.Controls("UsuarioNr").Text = EPC.UserNr
        Me.Controls("PVendaNr").Focus()

    End Sub

    ''' <summary>
    ''' Recreates 200 item rows and 50 specification rows, puts nRowChange back on the first item
    ''' row, disables the RG-tagged controls until products are loaded, and runs the grid's leave
    ''' logic for the current cell.
    ''' </summary>
    Private Sub InitDefault()

        InitGradeRowsP(200)
        InitGradeRowsE(50)
        nRowChange = nRowItens

        clsCtrls.EnabledControls(clsForm.SelectCtrls(Controls, "notify", {"RG"}), False)
        GradeCellLeave(FGrade, New DataGridViewCellEventArgs(FGrade.CurrentCell.ColumnIndex, nRowChange))
    End Sub

    ''' <summary>
    ''' Returns False, and Load then closes the form, when the database is unreachable, the
    ''' background image is missing, the XML setup fails, or the operation, rejection location or
    ''' stock series cannot be found.
    ''' </summary>
    Private Function SetComps() As Boolean

        SetComps = False

        If CheckBDConect() Then

            Dim frmSize As Size = New Size

            Me.BackgroundImage = clsForm.FormImage(Me.Name & ".png", frmSize)
            ' FormImage reports the image size through frmSize; a width of 0 means no image, and
            ' the form is sized from that image.
            If frmSize.Width = 0 Then
                Return SetComps
            End If

            ' Centres the form inside the MDI area; for example, a 1000x700 area and an 800x600
            ' image give the location (100, 50).
            Me.Location = New Point((mdiRect.Width - frmSize.Width) / 2, (mdiRect.Height - frmSize.Height) / 2)
            lbClose.Location = New Point(frmSize.Width - lbClose.Width - 2, 2)
            lbCaption.Location = New Point(2, 2)
            lbCaption.Size = New Point(lbClose.Left - 2, lbClose.Height)
            Me.Size = frmSize

            SetDecimais()

            SetComps = clsCtrls.InitXmlCtrls(Me.Controls, Me.Name, New Size(16, 16), 1)
            If SetComps Then
                Dim strXML As String

                ' EXECSQL returns the row as tab-separated text; column 0 is OperacaoNr and column
                ' 1 is DocsNr.
                strXML = EXECSQL("Select Top 1 OperacaoNr,DocsNr from operacaocvp where Operacao='Inspeção' and MovimentoNr=-1", Nothing, "")
                If strXML = "" Then
                    MessageBox.Show("Não encontrada Operação 'Inspeção'", "Validação", MessageBoxButtons.OK, MessageBoxIcon.None)
                    ' SetComps is True at this point (set by InitXmlCtrls), so Not SetComps
                    ' returns False and Load closes the form; the two later returns work the same
                    ' way.
                    Return Not SetComps
                Else
                    Dim rowEnt As String() = strXML.Split(vbTab)

                    Me.Controls("OperacaoNr").Text = rowEnt(0)
                    Me.Controls("DocsNr").Text = rowEnt(1)


                    Dim elemOp As XElement = XElement.Parse(Me.Controls("OperacaoNr").Tag)
                    Dim elemDocs As XElement = XElement.Parse(Me.Controls("DocsNr").Tag)
                    ' The looked-up numbers are also written into each control's Tag XML as
                    ' defaultvalue, where the tag-driven helpers read their settings.
                    elemOp.@defaultvalue = rowEnt(0)
                    elemDocs.@defaultvalue = rowEnt(1)
                    Me.Controls("OperacaoNr").Tag = elemOp.ToString
                    Me.Controls("DocsNr").Tag = elemDocs.ToString

                End If

                Dim Pers As New Personal
                Dim drPers As DataRow

                ' The personal setting keyed "8100" fills LocalNrR, the location InsertForm gives
                ' to inspected rows that are not liberated.
                drPers = Pers.NPersonal("8100")
                If drPers IsNot Nothing Then
                    Me.Controls("LocalNrR").Text = drPers("8100").ToString
                Else
                    MessageBox.Show("Não configurado estoque de rejeição.", "Validação", MessageBoxButtons.OK, MessageBoxIcon.None)
                    Return Not SetComps
                End If

                Dim clsSeries As New Personal
                Dim drSeries As DataRow = Pers.NSeries("Estoque")
                If drSeries IsNot Nothing Then
                    SerieEstoque = drSeries("Estoque")
                Else
                    MessageBox.Show("Não encontrado Série Estoque", "Menu Tabela/Contadores", MessageBoxButtons.OK, MessageBoxIcon.None)
                    Return Not SetComps
                End If

                Dim tmpFont As Font

                GradeStyle(FGrade, "Blue")
                ' DGVBlue.Font is swapped for the form font only while fgBrowse and fgEspec are
                ' styled, then restored for the other grids.
                tmpFont = DGVBlue.Font
                DGVBlue.Font = Me.Font

                GradeStyle(fgBrowse, "Blue")
                GradeStyle(fgEspec, "Blue")

                DGVBlue.Font = tmpFont

                ' Balloon tooltip on the browse button that names F10 as its shortcut.
                TTipForm = New ToolTip
                With TTipForm
                    .AutoPopDelay = 5000
                    .InitialDelay = 1000
                    .ReshowDelay = 500
                    .ShowAlways = True
                    .IsBalloon = True
                    .SetToolTip(VisualFind, "Também F10")

                End With

                lbCaption.SendToBack()
                Me.FGrade.BringToFront()

                ' RG-tagged controls stay disabled until PosPVenda has loaded products.
                clsCtrls.EnabledControls(clsForm.SelectCtrls(Controls, "notify", {"RG"}), False)
                Me.Controls("UsuarioNr").Text = EPC.UserNr

                ' The grids are built last; a failure there also makes SetComps return False.
                SetComps = InitGrade()
            End If
        Else
            MessageBox.Show("Conexão não estabelecida.", "Banco de Dados", MessageBoxButtons.OK, MessageBoxIcon.None)
        End If

    End Function
    ''' <summary>
    ''' Rejects the entry when dtTeclado holds rows, then clears and refocuses ComprovanteNr;
    ''' returns True otherwise.
    ''' </summary>
    Private Function posComprovanteNr(sender As TextBox, elem As XElement) As Boolean
        posComprovanteNr = True
        If Not dtTeclado Is Nothing Then
            If dtTeclado.Rows.Count > 0 Then
                MessageBox.Show("Comprovante já lançado no estoque!", "Validação", MessageBoxButtons.OK, MessageBoxIcon.None)
                posComprovanteNr = False
                Me.Controls("ComprovanteNr").Text = ""
                Me.Controls("ComprovanteNr").Focus()
            End If
        End If

    End Function
    Private Function PosxComprovante(sender As TextBox, elem As XElement) As Boolean
        PosxComprovante = True
        ' Clears the controls tagged notify "DC".
        clsCtrls.ClearCtrls(clsForm.SelectCtrls(Me.Controls, "notify", {"DC"}))
    End Function

    Private Function PosDia(sender As TextBox, elem As XElement) As Boolean

        PosDia = True
        ' Both sides are converted to dates without the time of day, so today's date passes and
        ' only later dates are rejected.
        If CDate(sender.Text) > CDate(Now.ToShortDateString) Then
            MessageBox.Show("Data de Lançamento não deve ser maior que Hoje.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            PosDia = False
        End If

    End Function
    ''' <summary>
    ''' Reloads the items: clears both grids, fills the product query named in FGrade's Tag from the
    ''' form's controls, and copies each returned row into FGrade from row 2 on. If no query is
    ''' configured it returns True with nothing loaded.
    ''' </summary>
    Private Function PosPVenda(sender As TextBox, elem As XElement) As Boolean

        PosPVenda = True

        ClearDGV(FGrade, 2, 0, FGrade.Columns("Serie").Index, 0, 0)
        ClearDGV(fgEspec, 2, 0, 0, 0, 0)

        Dim selem As XElement = XElement.Parse(Me.Controls("FGrade").Tag)
        Dim xeEspec As XElement = XElement.Parse(Me.Controls("fgEspec").Tag)
        Dim query As String() = clsGetTable.GetFormQuery(Me.Name, selem.@get, selem.@getcodigo)

        If query(0) = "" Then
            Return PosPVenda
        End If
        Dim strSql As String = clsValue.ReplaceCtrlString(Me.Controls, query(0), query(1), 1, ":")

        ' A Nothing result is replaced by an empty table, so later Rows calls on dtProdutos do not
        ' fail.
        dtProdutos = clsGetTable.DTReturn(strSql, Nothing, ETL.Global.SQLConnect, False, False, PosPVenda)
        If dtProdutos Is Nothing Then
            dtProdutos = New DataTable
        End If

        If PosPVenda Then
            Dim nReg As Integer = dtProdutos.Rows.Count
            Dim nRowsGDV As Integer = FGrade.Rows.Count
            ' Grows the grid when the rows do not fit: 250 products with 200 grid rows add 250 + 2
            ' - 200 = 52 rows.
            If nRowsGDV < nReg + nRowItens Then
                FGrade.Rows.Add(nReg + nRowItens - nRowsGDV)
            End If
            Dim nRows As Integer = nRowItens
            For Each drProdut As DataRow In dtProdutos.Rows
                dtrowTodgrow(drProdut, FGrade.Rows(nRows))
                nRows = nRows + 1
            Next
            ' Row 0 shows the number of distinct PedidoNr values; for example, five items from two
            ' orders show 2.
            FGrade.Rows(0).Cells("PedidoNr").Value = Decimal.Round(dtProdutos.DefaultView.ToTable(True, {"PedidoNr"}).AsEnumerable.Distinct.Count, 0, MidpointRounding.AwayFromZero)

            query = clsGetTable.GetFormQuery(Me.Name, xeEspec.@get, xeEspec.@getcodigo)
            If query(0) = "" Then
                Return PosPVenda
            End If

            strSql = clsValue.ReplaceCtrlString(Me.Controls, query(0), query(1), 1, ":")

            ' Loads the specification rows for all products at once; FGrade_RowEnter filters them
            ' per product.
            dtEspec = clsGetTable.DTReturn(strSql, Nothing, ETL.Global.SQLConnect, False, False, True)
            If dtEspec Is Nothing Then
                dtEspec = New DataTable
            End If

            clsCtrls.EnabledControls(clsForm.SelectCtrls(Controls, "notify", {"RG"}), True)
            ' Opens editing on the first displayed column of the first item row.
            FGrade.CurrentCell = FGrade(MeGrid.Grid.FirstDisplayedCellOf(FGrade).ColumnIndex, nRowItens)

        Else
            MessageBox.Show("Empresa não possui Produto(s) para inspeção", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Clears only the controls after PVendaNr in tab order, so the value just typed stays.
            Dim Ctrls As IEnumerable(Of Control) = clsForm.SelectControls(Me.Controls, Me.Controls("PVendaNr").TabIndex + 1, Me.Controls.Count - 1, "notify", "s.")

            clsCtrls.ClearCtrls(Ctrls)

            clsCtrls.EnabledControls(clsForm.SelectCtrls(Controls, "notify", {"RG"}), False)
            FGrade.Rows(0).Cells("PedidoNr").Value = DBNull.Value
            dtEspec.Rows.Clear()

            PosPVenda = False
        End If

    End Function

    ''' <summary>
    ''' Undoes PosPVenda: empties both grids and both backing tables.
    ''' </summary>
    Private Function PosXPVenda(sender As TextBox, elem As XElement) As Boolean
        PosXPVenda = True

        ClearDGV(FGrade, 2, 0, FGrade.Columns("Serie").Index, 0, 0)
        ClearDGV(fgEspec, 0, 0, 0, 0, 0)

        FGrade.ClearSelection()
        fgEspec.ClearSelection()

        dtProdutos.Rows.Clear()
        dtEspec.Rows.Clear()

    End Function

    Private Function InitGrade() As Boolean

        InitGrade = True

        With FGrade
            .Rows.Clear()
            ' CellEnter locks or unlocks each cell through LiberaCelula. Rows do not start read-only:
            ' Mono keeps every cell of a read-only row read-only whatever the cell says.

            Dim grEntr As New DGV
            ' FGrade's columns come from the "GRIEProdutos" XML definition and fgEspec's from
            ' "GRIEEspec"; fgEspec is built only when the first succeeds.
            InitGrade = grEntr.XmlDGV(FGrade, "GRIEProdutos", 1, DataGridViewColumnSortMode.NotSortable, 0)
        End With

        If InitGrade Then
            With fgEspec
                .Rows.Clear()
                ' The specification grid is display-only, so its row template is read-only.
                .RowTemplate.ReadOnly = True

                Dim grEntr As New DGV
                InitGrade = grEntr.XmlDGV(fgEspec, "GRIEEspec", 1, DataGridViewColumnSortMode.NotSortable, 0)
            End With

        End If

    End Function

    Private Sub InitGradeRowsP(nRows As Integer)

        With FGrade
            ' The grid is hidden while rows are rebuilt so it is not repainted once per change.
            .Visible = False

            .Rows.Clear()
            .Rows.Add(nRows)
            ' Row 1 is frozen with zero height, which keeps row 0 fixed above the items while
            ' scrolling; the Codigo column is frozen as well.
            .Rows(1).Height = 0
            .Rows(1).DefaultCellStyle.BackColor = Color.LightBlue

            .Rows(1).Frozen = True
            .Columns("Codigo").Frozen = True

            .ClearSelection()

            .Visible = True

        End With
    End Sub

    Private Sub InitGradeRowsE(nRows As Integer)
        With fgEspec
            .Visible = False
            .Rows.Clear()
            .Rows.Add(nRows)
            .ClearSelection()
            .Visible = True
        End With
    End Sub

    ''' <summary>
    ''' Returns 1 after a successful save, which also resets the form through CancelInput; on any
    ''' failed check it returns 0 and the form keeps its data.
    ''' </summary>
    Private Function UPDateForm() As Integer

        Dim RetForm As Integer = 0

        Select Case True
            Case FGrade.IsCurrentCellDirty
                MsgBox("Termine a edição da célula atual e solicite gravação.", MsgBoxStyle.Information, "Inspeção de Entrada")
                ActiveCell(FGrade.Columns(FGrade.CurrentCell.ColumnIndex).Name)

            Case Not VDRegras()

            Case Not CheckBDConect()
                ' Without a connection, focus goes to the Comprovante control.
                Me.Controls("Comprovante").Focus()

            ' InsertForm returns CInt(True), which is -1, on success and 0 on failure, so <> 0
            ' means success.
            Case InsertForm() <> 0
                CancelInput()
                RetForm = 1

            Case Else
                ' Mula.var carries the message InsertForm set when it failed.
                If Not Mula.var = "" Then
                    MessageBox.Show(Mula.var, Me.Text, MessageBoxButtons.OK)
                    Mula.var = ""
                End If
                FGrade.Focus()

        End Select

        Return RetForm

    End Function

    ''' <summary>
    ''' After the required-value check, counts inspected and liberated rows among rows with a
    ''' ProdutoNr and asks for confirmation. For example, 3 inspected with 1 liberated shows
    ''' "Produtos: 3 Inspecionado(s) - 1 Liberado(s)". No inspected row, or answering No, returns
    ''' False.
    ''' </summary>
    Private Function VDRegras() As Boolean

        Dim Cnt As Boolean = VDNullValue()
        Select Case Cnt
            Case False
            Case Else
                Dim nInsp As Integer = 0
                Dim nLibe As Integer = 0
                For Each rowIns As DataGridViewRow In FGrade.Rows
                    If Not rowIns.Cells("ProdutoNr").FormattedValue = "" Then
                        If CBool(rowIns.Cells("Inspecionado").Value) Then nInsp += 1
                        If CBool(rowIns.Cells("Liberado").Value) Then nLibe += 1
                    End If
                Next
                Cnt = nInsp > 0

                Select Case True
                    Case nInsp = 0
                        MessageBox.Show("Nenhum item Inspecionado.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Case MessageBox.Show(String.Format("Produtos: {0} Inspecionado(s) - {1} Liberado(s)", nInsp, nLibe), "Confirma Inspeção/Liberação abaixo?", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = vbNo
                        Cnt = False
                End Select

        End Select

        Return Cnt

    End Function

    Private Function EditForm() As Integer
        'Não tratado. Em produção, não temos registros a USAR/INVALIDAR
        Return 0

    End Function
    ''' <summary>
    ''' All writes share one SQL transaction, committed only when the last command affected rows;
    ''' every failure path leaves RecsAffect at 0 or below, so it rolls back and Mula.var holds the
    ''' reason.
    ''' </summary>
    Private Function InsertForm() As Integer

        Cursor.Current = Cursors.WaitCursor

        Dim nOcorrenciaNr As String = ""
        Dim RecsAffect As Integer = 0
        Dim blRetorno As Boolean = False
        Dim dtEstoque As DataTable = Nothing

        Mula.var = ""

        Dim dtMoviIns() As String = {"", ""}
        Dim TextInsert As IEnumerable(Of Control)

        TextInsert = clsForm.SelectCtrls(Me.Controls, "insert", {"MV"})
        Dim ctlInsert As IEnumerable(Of Control) = clsForm.SelectCtrls(Me.Controls, "insert", {"MV-"})

        ' The WHERE part built from the MV- tagged controls checks whether this document is
        ' already in MVEstoque.
        dtMoviIns(0) = ""
        dtMoviIns(1) = clsForm.ControlsWhere(ctlInsert, 0)

        Dim strCmdSQL As String = "Select Count(*) Docs From MVEstoque Where " & dtMoviIns(1)

        Using TransacSQL As SqlTransaction = ETL.Global.SQLConnect.BeginTransaction

            Dim rows As DataTable = RetDataTable(strCmdSQL, TransacSQL, Nothing, 0, False, False)

            Select Case True
                ' When the count query returns Nothing, nothing is written; the transaction is
                ' disposed uncommitted at End Using and InsertForm returns 0.
                Case rows Is Nothing
                Case rows.Rows(0)(0) > 0
                    Mula.var = "Comprovante já Lançado no Estoque."
                Case Else

                    ' Takes the next number of the stock series inside the transaction; a
                    ' non-numeric result is the counter's error text and becomes the message.
                    Dim Cmd As String = Contadores(0, "Estoque", SerieEstoque, 1, TransacSQL)

                    nOcorrenciaNr = Cmd
                    If Not IsNumeric(nOcorrenciaNr) Then
                        Mula.var = "Contadores" + vbCr + nOcorrenciaNr
                    Else
                        ' The new number goes into OcorrenciaNr before the header insert, because
                        ' the MV-tagged controls that build it include that value.
                        Me.Controls("OcorrenciaNr").Text = nOcorrenciaNr

                        dtMoviIns = clsForm.ControlsInsert(TextInsert, 1)

                        Cmd = "Insert Into MVEstoque(" & dtMoviIns(0).ToString & ") Values(" & dtMoviIns(1).ToString & ")"

                        RecsAffect = moInsertSql(Cmd, TransacSQL, Nothing)

                        Select Case True
                            Case RecsAffect > 0
                                RecsAffect = 0
                                Dim nItem As Integer = 0

                                ' Columns tagged insert "MI" build each MVEstoqueItem insert.
                                Dim InsCols = clsDGV.SelectCols(FGrade, "insert", {"MI"})

                                ' Items start at row 2 and stop at the first row without a
                                ' ProdutoNr; rows not marked Inspecionado are skipped.
                                For nRowItem As Integer = 2 To FGrade.Rows.Count - 1
                                    Dim objRow As DataGridViewRow = FGrade.Rows(nRowItem)
                                    Select Case True
                                        Case objRow.Cells("ProdutoNr").FormattedValue = ""
                                            Exit For

                                        Case objRow.Cells("Inspecionado").FormattedValue = True
                                            Dim nInspect As Integer = 1
                                            ' A row that is not liberated is moved to the
                                            ' rejection location and marked with inspection status
                                            ' 2; a liberated row keeps its LocalNr and status 1.
                                            If Not objRow.Cells("Liberado").FormattedValue = True Then
                                                objRow.Cells("LocalNr").Value = Me.Controls("LocalNrR").Text
                                                nInspect = 2
                                            End If

                                            ' Item numbers count only the inspected rows, so they
                                            ' stay consecutive: 1, 2, 3.
                                            nItem += 1
                                            objRow.Cells("OcorrenciaNr").Value = nOcorrenciaNr
                                            objRow.Cells("Item").Value = nItem

                                            Dim nQtde As Decimal = objRow.Cells("Qtde").Value
                                            Cmd = "Insert Into MVEstoqueItem " & clsDGV.CellSqlIns(objRow, InsCols, 0)
                                            RecsAffect = moInsertSql(Cmd, TransacSQL, Nothing)

                                            Select Case True
                                                Case RecsAffect > 0
                                                    ' Marks the purchase-order item with status,
                                                    ' inspection date as yyyyMMdd, time without colons,
                                                    ' inspector and document number, found by Serie,
                                                    ' PedidoNr and PedidoItem.
                                                    Cmd = "UPDate PedidoCItem Set Inspecionado=" & nInspect & ",dtInspecao='" & CDate(Me.Controls("Dia").Text).ToString("yyyyMMdd") & "',hInspecao=" & DBNumber(Me.Controls("hInspecao").Text.Replace(":", "")) & ",InspetorNr=" & DBNumber(Me.Controls("InspetorNr").Text) & _
                                                            ",OcorrenciaNr=" & DBNumber(objRow.Cells("OcorrenciaNr").FormattedValue) & " Where Serie='" & CStr(objRow.Cells("Serie").FormattedValue).Replace("'", "''") & "' And PedidoNr=" & DBNumber(objRow.Cells("PedidoNr").FormattedValue) & " And Item=" & DBNumber(objRow.Cells("PedidoItem").FormattedValue)
                                                    RecsAffect = moInsertSql(Cmd, TransacSQL, Nothing)

                                                    Select Case True
                                                        Case RecsAffect <> 0
                                                        Case Else
                                                            If Mula.var = "" Then Mula.var = "Não foi possível atualizar Pedido de Compra." & vbCr & objRow.Cells("PedidoNr").FormattedValue
                                                            Exit For
                                                    End Select
                                                Case Else
                                                    If Mula.var = "" Then Mula.var = "Não foi possível inserir Produto." & vbCr & objRow.Cells("Produto").FormattedValue
                                                    Exit For
                                            End Select

                                            ' Adds the quantity to the existing balance for the
                                            ' point of sale, location, product and lot, with Ano
                                            ' 0.
                                            Cmd = "UPDate Estoque Set EstoqueFisico=EstoqueFisico+" & DBNumber(nQtde) & " Where PVendaNr=" & DBNumber(Me.Controls("PvendaNr").Text) & " And LocalNr=" & DBNumber(objRow.Cells("LocalNr").FormattedValue) & _
                                                  " And Ano=0 And ProdutoNr=" & DBNumber(objRow.Cells("ProdutoNr").FormattedValue) & " And nLote='" & CStr(objRow.Cells("nLote").FormattedValue).Replace("'", "''") & "'"
                                            RecsAffect = moInsertSql(Cmd, TransacSQL, Nothing)

                                            Select Case True
                                                ' No balance row was updated, so a new row is
                                                ' inserted with the same keys and the quantity as
                                                ' its starting balance.
                                                Case RecsAffect = 0

                                                    If dtEstoque Is Nothing Then
                                                        ' Read once per save, only for its column layout;
                                                        ' every later missing balance reuses it to create a
                                                        ' row.
                                                        dtEstoque = RetDataTable("Select * From Estoque Where PVendaNr=0 And LocalNr=-1 And Ano=-1 And ProdutoNr=-1 And nLote Is Null", TransacSQL, Nothing, 1, True, True)
                                                        dtEstoque.Columns("nLote").AllowDBNull = False
                                                    End If

                                                    Dim nrowEst As DataRow = dtEstoque.NewRow
                                                    Dim ctlEstoqueIns As IEnumerable(Of Control) = clsForm.SelectCtrls(Me.Controls, "insert", {"ET"})
                                                    ' The row is filled first from form controls and
                                                    ' then from grid columns, both tagged insert "ET".
                                                    clsForm.OfCtrlsDR(ctlEstoqueIns, nrowEst)

                                                    Dim dgvEstoqueIns = clsDGV.SelectCols(FGrade, "insert", {"ET"})

                                                    clsDGV.CellsDataRow(objRow, dgvEstoqueIns, nrowEst)

                                                    nrowEst("Ano") = 0
                                                    nrowEst("EstoqueFisico") = nQtde
                                                    ' The new balance has nothing reserved or in transfer
                                                    ' (Estoque keeps them not null).
                                                    nrowEst("EstoqueReservado") = 0
                                                    nrowEst("EstoqueTransf") = 0
                                                    Cmd = TableToSqlInsert(nrowEst, "Estoque")

                                                    RecsAffect = moInsertSql(Cmd, TransacSQL, Nothing)

                                                    Select Case True
                                                        Case RecsAffect <> 0
                                                        Case Else
                                                            If Mula.var = "" Then Mula.var = "Não foi possível atualizar saldo do Produto." & vbCr & objRow.Cells("Produto").FormattedValue
                                                            Exit For
                                                    End Select
                                            End Select
                                    End Select
                                Next

                            Case Else
                                Me.Controls("OcorrenciaNr").Text = ""
                                If Mula.var = "" Then Mula.var = "Não foi possível gravar Documento de Estoque."
                        End Select
                    End If

                    ' RecsAffect holds the count of the last command run, so a finished loop
                    ' commits and any Exit For, which left it at 0, rolls back.
                    blRetorno = RecsAffect > 0

                    Select Case blRetorno
                        Case True
                            TransacSQL.Commit()
                        Case Else
                            TransacSQL.Rollback()
                            If Mula.var = "" Then Mula.var = "Não foi possível gravar Movimentação de Estoque."
                    End Select
            End Select

        End Using

        Return CInt(blRetorno)

    End Function

    Private Sub lbCaption_DoubleClick(sender As Object, e As EventArgs) Handles lbCaption.DoubleClick
        ' Re-centres the form inside the MDI area.
        Me.Location = New Point((mdiRect.Width - Me.Width) / 2, (mdiRect.Height - Me.Height) / 2)
    End Sub

    Private Sub lbCaption_MouseDown(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseDown
        'mouse down, so allow dragging
        mouseOffset = New Point(-e.X, -e.Y)
        isMouseDown = True
    End Sub

    Private Sub lbCaption_MouseMove(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseMove
        If isMouseDown Then
            'form is moving, update form's location
            Dim mousePos As Point = MousePosition
            'MousePosition is the Control class' mouse location
            'add offset to get new form location
            mousePos.Offset(mouseOffset.X, mouseOffset.Y)
            Me.Location = mousePos
        End If
    End Sub

    Private Sub lbCaption_MouseUp(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseUp
        'mouse up, so let go
        isMouseDown = False
    End Sub

    ''' <summary>
    ''' The browse button's position is stale after scrolling, so it is hidden until a cell is
    ''' entered again.
    ''' </summary>
    Private Sub FGrade_Scroll(sender As Object, e As ScrollEventArgs) Handles FGrade.Scroll
        VisualFind.Visible = False
    End Sub

    Private Sub lbClose_Click(sender As Object, e As EventArgs) Handles lbClose.Click
        ' Handlers are detached first so that closing does not run the leave and validation logic
        ' of the active box or the grids.
        If TypeOf Me.ActiveControl Is TextBox Then
            RemoveHandler Me.ActiveControl.Leave, AddressOf clsCtrls.TxtLost
            RemoveHandler Me.ActiveControl.Validating, AddressOf clsCtrls.TextValidating
        End If

        RemoveHandler FGrade.CellValidating, AddressOf clsDGV.CellValidating
        RemoveHandler fgEspec.CellValidating, AddressOf clsDGV.CellValidating

        Me.Close()
    End Sub

    Private Sub XBrowse()

        ' Reapplies the XML setup to all controls.
        clsCtrls.InitXmlCtrls(Me.Controls, Me.Name, New Size(16, 16), 1)
    End Sub

    Private Sub cmdRegistrar_Click(sender As Object, e As EventArgs) Handles cmdRegistrar.Click
        UPDateForm()
    End Sub

    Private Sub InspecaoEnt_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
        Select Case True
            ' Validates the active control when the form loses focus, except while F5 or Enter
            ' navigation is in progress, with no active control, or after FormClosed has cleared
            ' clsCtrls.
            Case Mula.key = Keys.F5 Or Mula.key = Keys.Enter
            Case Me.ActiveControl Is Nothing
            Case clsCtrls Is Nothing
            Case Else
                clsCtrls.VDActiveCtrl(Me.ActiveControl)
        End Select

    End Sub

    Private Sub FGrade_RowEnter(sender As Object, e As DataGridViewCellEventArgs) Handles FGrade.RowEnter

        Select Case True
            ' Nothing changes in fgEspec until both tables hold rows.
            Case dtProdutos Is Nothing OrElse dtProdutos.Rows.Count = 0
            Case dtEspec Is Nothing OrElse dtEspec.Rows.Count = 0
            Case FGrade.Rows(e.RowIndex).Cells("ProdutoNr").FormattedValue = ""
                ' An item row without a product shows 15 empty specification rows.
                fgEspec.Rows.Clear()
                fgEspec.Rows.Add(15)
            Case Else
                Dim nRow As Integer = 0
                ' Compares ProdutoNr with the cell's edited value so an edit in progress is
                ' matched, then adds 15 empty rows after the matching specifications.
                Dim lsGrid As List(Of DataRow) = (From r As DataRow In dtEspec.Rows Where r("ProdutoNr") = FGrade.Rows(e.RowIndex).Cells("ProdutoNr").EditedFormattedValue).ToList

                fgEspec.Rows.Clear()
                fgEspec.Rows.Add(lsGrid.Count + 15)
                For Each drlsView As DataRow In lsGrid
                    dtrowTodgrow(drlsView, fgEspec.Rows(nRow))
                    nRow += 1
                Next
        End Select

        fgEspec.ClearSelection()

    End Sub

End Class
