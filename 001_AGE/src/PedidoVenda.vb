' Drives a borderless order-entry window with an item grid (FGrade) and a document-reference grid
' (fgDocs), both bound to named controls that the form looks up at run time. Load checks read
' access, runs the XESeletor step, then builds the grids and defaults; Activated and FormClosed
' publish and then clear the menu-button state and the shared dialogForms tuple. Function keys
' reach TeclasAcao through ProcessCmdKey, so save and delete only run when clsAcesso allows them.
' Document references go from the dkDocs panel into PedidoDocRef and are then mirrored into
' fgDocs, while the Release functions chain ordered checks over the form state into one Boolean
' answer.
Imports System.Data.SqlClient
Imports AGEDeclares
Imports B = AGE.AUTIOSQL
Imports A = AGE.AGEControls
Imports DB = DBSQL.Funcs

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class PedidoVenda
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally makes sure the base form is disposed even if disposing the component container
        ' throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'PedidoVenda
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.White
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(120, 59)
        Me.ControlBox = False
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.ForeColor = System.Drawing.Color.Black
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "PedidoVenda"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Pedido de Venda"
        Me.ResumeLayout(False)

    End Sub

    ''' <summary>
    ''' InitializeComponent adds no child controls, so every control fetched by name elsewhere has
    ''' to exist before those lookups run.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Herança Form
#Region "Inheriting From Form"

    Dim Noticia As New ErrorProvider
    Dim ColorFollow As Color = Color.Black
    Dim ColorStop As Color = Color.Red

    Dim drAcesso As DataRow
    ''' <summary>
    ''' Number of rows InitGrade adds to the item grid once its columns are laid out.
    ''' </summary>
    Dim ItensRows As Integer = 25
    Dim nRowItens As Integer = 1
    ''' <summary>
    ''' Index of the Qtde column, filled in Load only after InitGrade has created the columns.
    ''' </summary>
    Dim ColQtde As Integer
    ''' <summary>
    ''' Colour that ReleaseGrade looks for in the Codigo column; any cell in it with this colour
    ''' makes the check return True.
    ''' </summary>
    Dim ColorTip As Color = Color.Red
    Dim ColorText As Color
    Dim aPedido() As String = {"", ""}
    Dim nCall As Integer = 0
    Dim dtPedido As New DataTable
    Dim dtItens As New DataTable
    Dim drSaldo As DataRow
    Dim dtPlano As New DataTable
    Dim dtEventos As New DataTable
    Dim dtRemet As New DataTable
    Dim dtAdqui As New DataTable
    '---
    Dim nValorPedido As Decimal = 0

    Dim clsGrupo As New Comercial.CFOPGrupo
    Dim clsLoteMinimo As New Comercial.LoteMinimo
    Dim clsAcesso As New AGEClass.Acessocls
    Dim clsPerson As New Comercial.PVPerson
    Dim TTipForm As New ToolTip
    ''' <summary>
    ''' Both grids stay Nothing until Load finds them by name, so no handler that uses them may run
    ''' before Load.
    ''' </summary>
    Dim FGrade As MeGrid.Grid
    Dim fgDocs As MeGrid.Grid

    ''' <summary>
    ''' Keys.F1 to Keys.F11 go to TeclasAcao and are consumed. A modifier adds a large flag bit,
    ''' e.g. Alt+F4 is F4 Or Keys.Alt, which lies far above F12, so the range test only catches
    ''' unmodified keys and Alt+F4 falls through to its own branch.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        If keyData >= Keys.F1 And keyData < Keys.F12 Then
            TeclasAcao(keyData)
            Return True
        ElseIf keyData = Keys.Back Then
            Return MyBase.ProcessCmdKey(msg, keyData)
        ElseIf keyData = (Keys.F4 Or Keys.Alt) Then
            ' Alt+F4 goes through MeClose, so its cleanup runs instead of a plain window close.
            MeClose(Controls("MeClose"))
            Return True
        Else
            Return MyBase.ProcessCmdKey(msg, keyData)

        End If
    End Function
#End Region
    '-----------------------------------------------------------------------------------------------------

#Region "Form Controls"
    ''' <summary>
    ''' First copies the formatted values of fgDocs row 0 into the dkDocs body controls with
    ''' matching names. It then gathers handles of insert-tagged controls from the form (.dr, .u-)
    ''' and from the panel (.dc), binds them into Pars and returns the PedidoDocRef insert text
    ''' built from the same handles.
    ''' </summary>
    Private Function PrepareQryDocInsert(Pars As List(Of SqlParameter)) As String
        Dim dkDocs As Panel = Controls("dkDocs").Controls("Body")
        For Each Z As DataGridViewCell In fgDocs.Rows(0).Cells
            dkDocs.Controls(Z.OwningColumn.Name).Text = Z.FormattedValue
        Next
        Dim Docs = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".dr", ".u-"}).Select(Function(X) X.Handle)
        Dim dkclie As Panel = Controls("dkDocs").Controls("Body")
        Dim DocRef = OForm.Controls.SelectCtrls(dkclie.Controls.OfType(Of Control), "insert", False, {".dc"}).Select(Function(X) X.Handle)
        DB.HandlesParameters(Docs.Concat(DocRef), Pars)
        PrepareQryDocInsert = A.QryInsert("PedidoDocRef", Docs.Concat(DocRef))
    End Function
    ''' <summary>
    ''' Blocks the insert while any TextBox beside the button is marked required (nullvalue "0") and
    ''' is still empty. That field's caption is shown and it gets focus.
    ''' </summary>
    Private Function InsertDoc(sender As Galdenix.Button) As Boolean
        Cursor.Current = Cursors.WaitCursor
        SetUSer()
        Dim OK As Boolean = True
        Dim FocusFound = sender.Parent.Controls.OfType(Of TextBox).Where(Function(C) OForm.XETag.Attribute(C, "nullvalue") = "0" And C.Text = "").FirstOrDefault
        If FocusFound Is Nothing Then

            Dim DocDrs = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".u+", ".u-"})
            Dim Docs = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".dr"})
            Dim DocRefs = OForm.Controls.SelectCtrls(sender.Parent.Controls.OfType(Of Control), "insert", False, {".dc"})
            ' Item1 above zero means success. Item2 is the text shown to the user and Item3 is the
            ' detail that goes to the log.
            Dim Status = Pedidos.InsertDocRef(Docs.Concat(DocRefs), DocDrs)
            OK = (Status.Item1 > 0)
            Cursor.Current = Cursors.Default
            If OK = False Then
                If Status.Item2 <> "" Then
                    MessageBox.Show(Status.Item2, Me.Text,
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Asterisk)
                End If
                If Status.Item3 <> "" Then
                    DGCodes.AGESaveLog($"{Name}-InsertDoc", Status.Item2, Status.Item3)
                End If
            Else
                ' The grid is refreshed only after a successful insert, so a failed insert leaves
                ' the panel fields filled for another try.
                PopGridAfterInsert()
            End If
            Return OK
        Else
            MessageBox.Show($"Necessário informar {OForm.XETag.Caption(FocusFound)}", Me.Text)
            A.SetFocusFound(FocusFound)
            Return False
        End If
    End Function
    ''' <summary>
    ''' Updates the fgDocs row whose documentonr equals the panel's DocumentoNr, or appends a row if
    ''' none matches, so saving the same number twice overwrites instead of duplicating. Each panel
    ''' control whose relation contains ".dc." writes into the cell with its own name and is then
    ''' cleared.
    ''' </summary>
    Private Sub PopGridAfterInsert()
        fgDocs.EnterLeave = False
        Dim dkDocs As Control = Controls("dkDocs").Controls("Body")

        Dim dsP = CType(fgDocs.Rows.Cast(Of Object).Select(Function(r) CType(r, DataGridViewRow)).Where(Function(r) r.Cells("documentonr").Value = dkDocs.Controls("DocumentoNr").Text).FirstOrDefault, DataGridViewRow)
        Dim DocRefs = dkDocs.Controls.Cast(Of Object).Select(Function(C) CType(C, Control)).Where(Function(C) OForm.XETag.Attribute(C, "relation").Contains(".dc."))
        If dsP Is Nothing Then
            fgDocs.Rows.Add()
            dsP = CType(fgDocs.Rows(fgDocs.Rows.Count - 1), DataGridViewRow)
        End If
        For Each C As Control In DocRefs
            dsP.Cells(C.Name).Value = C.Text
            C.Text = ""
        Next
    End Sub
    ''' <summary>
    ''' Switches the document panel between the NFe mode (DocNFe = 1, focus on DocChave) and the NF
    ''' mode (focus on DocSerie). The chosen focus control is written into the sender's XML tag.
    ''' </summary>
    Private Function EscDoc(sender As Control) As Boolean
        Dim xsql As New XElement(XElement.Parse(sender.Tag.ToString()))

        Dim dkDocs As Control = Controls("dkDocs").Controls("Body")

        Dim NFFind = ""
        'NF ou NFE Escrituração
        If dkDocs.Controls("DocNFe").Text = 1 Then
            xsql.SetAttributeValue("focusfound", dkDocs.Controls("DocChave").Handle)
            NFFind = ".nfe."
        Else
            xsql.SetAttributeValue("focusfound", dkDocs.Controls("DocSerie").Handle)
            NFFind = ".nf."
        End If
        ' Every NF-related field is first cleared, disabled and made optional. Only the fields for
        ' the chosen mode are made required again, and InsertDoc enforces that.
        Dim lftb As List(Of TextBox) = dkDocs.Controls.OfType(Of TextBox).Where(Function(item) {".nf.", ".nfe.", ".nf.nfe."}.Contains(OForm.XETag.Attribute(item, "notify"))).ToList
        For Each ctrl In lftb
            ctrl.Text = ""
            ctrl.Enabled = False
            OForm.XETag.SetAttribute(ctrl, "nullvalue", "1")
        Next
        lftb.Clear()

        ' The test is a substring match, so a field tagged ".nf.nfe." contains both ".nf." and
        ' ".nfe." and is re-enabled in either mode.
        lftb = dkDocs.Controls.OfType(Of TextBox).Where(Function(item) OForm.XETag.Attribute(item, "notify").Contains(NFFind)).ToList
        For Each ctrl In lftb
            ctrl.Enabled = True
            OForm.XETag.SetAttribute(ctrl, "nullvalue", "0")
        Next
        dkDocs = Nothing
        sender.Tag = xsql.ToString
        Return True
    End Function
    ''' <summary>
    ''' Attached to FGrade in Load; every data error the grid raises is marked cancelled and not
    ''' reported.
    ''' </summary>
    Private Sub DG_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        e.Cancel = True
    End Sub

    Private Sub TeclasAcao(Tecla As Keys)
        Select Case True
            Case Tecla = (Keys.F1)
                ' Searches the support site for the form's title, with spaces turned into "+".
                Process.Start($"https://support.example/support/search/solutions?sortBy=relevance&term={Replace(Me.Text, " ", "+")}")
            Case Tecla = Keys.F3
                CancelInput(True)
            Case Tecla = Keys.F7
                ' Delete and save run only when the access flags loaded by FormAcessos equal 1.
                If clsAcesso.Excluir = 1 Then
                    DeleteForm()
                End If
            Case Tecla = Keys.F5
                If clsAcesso.Gravar = 1 Then
                    UPDateForm(True)
                End If
            Case (Tecla = Keys.F11 And Debugger.IsAttached)
                Dim frmP As New ETL.Programador
                With frmP
                    .Controls("DDE").Text = Me.Name & "," & Me.Name & ","
                End With
            Case Tecla = (Keys.F2)

            Case Tecla = (Keys.F4)
            Case Tecla = (Keys.F6)

        End Select
    End Sub

    Private Sub PedidoVenda_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Publishes this form's window handle through the shared DDE control each time the form
        ' gets focus.
        AGEMDI.DDE.Text = CInt(Me.Handle)
        Aplicacao.MenuBotoes(clsAcesso.Gravar, 1, 1, clsAcesso.Excluir, 0, clsAcesso.Gravar)
        Dim PedidoNr As Integer = OForm.XETag.Text(Me.Controls("MovimentoNr"))
        B.CurDecimal(PedidoNr)
    End Sub
    Private Function MeClose(sender As Galdenix.Button) As Boolean
        dialogForms.Item1 = IntPtr.Zero
        ' Errors from CheckExitForm are ignored so the close always goes ahead.
        Try : CheckExitForm() : Catch ex As Exception : End Try
        Me.Close()
        Return True
    End Function
    ''' <summary>
    ''' Clears the shared dialogForms entries and the menu buttons before disposing the base form
    ''' and calling ExitForm.
    ''' </summary>
    Private Sub PedidoVenda_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        OForm.Funcs.DelFormquery(Me.Name.ToString)
        Me.BackgroundImage = Nothing
        For Each p As Panel In Me.Controls.OfType(Of Panel)
            p.BackgroundImage = Nothing
        Next
        dialogForms.Item1 = IntPtr.Zero
        dialogForms.Item3 = ""
        dialogForms.Item2 = ""
        dtPedido = Nothing
        drSaldo = Nothing
        dtItens.Dispose()
        dtAdqui.Dispose()
        dtRemet.Dispose()
        dtPlano.Dispose()
        dtEventos.Dispose()
        clsGrupo = Nothing
        clsLoteMinimo = Nothing
        clsAcesso = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)

        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub
    ''' <summary>
    ''' The order matters: the access check and the selector must pass before any control lookup.
    ''' FGrade must be found before InitGrade, and ColQtde can only be read once InitGrade has made
    ''' the columns.
    ''' </summary>
    Private Sub PedidoVenda_Load(sender As Object, e As EventArgs) Handles Me.Load
        If FormAcessos() = False Then
            MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.Close()
        ElseIf OForm.Funcs.XESeletor(Controls, Name.ToString()) = False Then
            Me.Close()
        Else
            B.CurDecimal(1)
            SetUSer()
            SetComps()
            ColorText = Controls("PedidoNr").ForeColor
            FGrade = CType(Controls.Find("dgdados", True).FirstOrDefault, MeGrid.Grid)
            AddHandler FGrade.DataError, AddressOf DG_DataError
            AddHandler FGrade.KeyDown, AddressOf DG_Dados_KeyDown

            fgDocs = CType(Controls.Find("fgDocs", True).FirstOrDefault, MeGrid.Grid)
            InitGrade(ItensRows)
            ColQtde = FGrade.Columns("Qtde").Index
            InitDefault()
            ' Attached after InitDefault, so the defaults are filled in without this validation
            ' handler running.
            AddHandler FGrade.CellValidating, AddressOf OGrid.Funcs.CellValidating
        End If

    End Sub
    Private Function FormAcessos() As Boolean
        Dim qacesso As New QSQL.UserApl
        drAcesso = qacesso.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, CInt(EPC.UserNr), clsAcesso)
        ' Both parts are evaluated; access needs a returned row and a read flag above zero.
        Return (drAcesso IsNot Nothing) And clsAcesso.Ler > 0
    End Function

    Private Sub InitGrade(nRows As Integer)
        With FGrade
            ' EnterLeave stays off while columns and rows are built and is switched back on at the
            ' end.
            .EnterLeave = False
            OGrid.Funcs.XERowColumns(FGrade, "grpvcomercial", 1, 0)
            .Rows.Add(ItensRows)
            .Rows(0).DividerHeight = 2
            .Columns("Codigo").Frozen = True
            ' Row 0 and the Codigo column are frozen, so they stay visible while the rest of the
            ' grid scrolls.
            .Rows(0).Frozen = True
            .EnterLeave = True
        End With
        OGrid.Funcs.XERowColumns(fgDocs, "grpcdocs", 1, 0)
        Dim lcol = fgDocs.VisibleColumns.LastOrDefault
        ' The last visible column of the documents grid stretches to fill the remaining width.
        lcol.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
    End Sub
    Private Sub ResetForm()

    End Sub
#End Region

    ''' <summary>
    ''' A logged-in salesperson (loginVendedor &gt; 0) is filled in and the fields are locked; with
    ''' 0 they stay editable. The default value of LogVendedor is set in both cases.
    ''' </summary>
    Private Function VDVendedor(sender As TextBox) As Boolean
        Controls("VendedorNr").Enabled = (loginVendedor = 0)
        Controls("Vendedor").Enabled = (loginVendedor = 0)

        If loginVendedor > 0 Then


            Controls("VendedorNr").Text = loginVendedor
            Controls("Vendedor").Text = loginNomeCurto
            Controls("LogVendedor").Text = loginVendedor
        End If
        OForm.XETag.SetAttribute(Controls("LogVendedor"), "defaultvalue", loginVendedor)
        Return True
    End Function
    ''' <summary>
    ''' Returns the limit minus the credit the client has already used. For example, 1000 − 350 =
    ''' 650, and 1000 − 1200 gives −200, because there is no floor at zero.
    ''' </summary>
    Private Function CalCreditoCli(vLimite As Decimal) As Decimal
        Dim FindC As Boolean = False
        Dim nCreditoUtilizado = 0D
        Dim nCreditoAtual = 0D
        nCreditoUtilizado = Financeira.Credito.GetCliCredUtilizado(Controls("ColaboradorNr").Text)

        nCreditoAtual = vLimite - nCreditoUtilizado
        Return nCreditoAtual
    End Function
    Private Function PosProduto(sender As Control, dgr As DataGridViewRow) As Boolean
        Dim EditaDescr = OGrid.XECol.CellValue(dgr.Cells("EditaDescr"))
        If EditaDescr = 1 Then
            dgr.Cells("ITProduto").Value = sender.Text
            ' The data table row sits one below the grid row, e.g. grid row 3 writes dtItens row
            ' 2.
            dtItens.Rows(dgr.Index - 1)("ITProduto") = sender.Text
            dtItens.Rows(dgr.Index - 1)("Produto") = sender.Text
        End If
        Return True
    End Function
#Region "Relise Gride dkDados"
    ''' <summary>
    ''' The cases are tested in order and the first true one returns True; the result is False only
    ''' when none holds.
    ''' </summary>
    Private Function ReleaseGrade(sender As DataGridViewRow) As Boolean

        'Release Grade
        'Função para definir s colunas qdo preenchidas via POS estarão liberadas
        '
        Dim lCell = sender.DataGridView.CurrentCell
        Dim QtdeRows = lCell.RowIndex

        Select Case True
            Case Controls("ContratoNr").Text <> ""
                Return True
            Case Controls("dkEntrega").Visible
                Return True
            Case QtdeRows < 1
                Return True
            ' With the current row 3, the test looks at row 2 and returns True if its Codigo is
            ' empty. On row 1 this case is skipped because the test needs a row above 1.
            Case QtdeRows > 1 And sender.DataGridView.Rows(QtdeRows - 1).Cells("Codigo").Value Is Nothing
                Return True
            Case clsPerson.PedidoSaldo
                Return True
            Case (Not GetEventoPronto())
                Return True

            'Buscar Bloco Y no Layout da Nota 
            Case AGENFe.CreateInStatus.Contains($"{CDec(OForm.XETag.Text(Controls("ComprovanteStatus"))):000}")
                Return True
            Case clsPerson.ModoInsert = 2 Or Controls("MovimentoNr").Text = "2"
                Return True
            Case clsAcesso.Gravar <> 1
                Return True
            Case ExistNoticia(False) = True
                Return True
            Case (DGCodes.DGFindColColor(sender.DataGridView, sender.DataGridView.Columns("Codigo").Index, ColorTip) IsNot Nothing)
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Same ordered chain as ReleaseGrade, with an added check for an empty ProdutoNr in the
    ''' current row. The check for marked Codigo cells is left out.
    ''' </summary>
    Private Function ReleaseOpUso(sender As DataGridViewRow) As Boolean

        'Release Grade
        'Função para definir s colunas qdo preenchidas via POS estarão liberadas
        '
        Dim lCell = sender.DataGridView.CurrentCell
        Dim QtdeRows = lCell.RowIndex

        Select Case True
            Case Controls("ContratoNr").Text <> ""
                Return True
            Case Controls("dkEntrega").Visible
                Return True
            Case QtdeRows < 1
                Return True
            Case QtdeRows > 1 And sender.DataGridView.Rows(QtdeRows - 1).Cells("Codigo").Value Is Nothing
                Return True
            Case FGrade.Rows(QtdeRows).Cells("ProdutoNr").Value Is Nothing
                Return True
            Case clsPerson.PedidoSaldo
                Return True
            Case (Not GetEventoPronto())
                Return True

            'Buscar Bloco Y no Layout da Nota 
            Case AGENFe.CreateInStatus.Contains($"{CDec(OForm.XETag.Text(Controls("ComprovanteStatus"))):000}")
                Return True
            Case clsPerson.ModoInsert = 2 Or Controls("MovimentoNr").Text = "2"
                Return True
            Case clsAcesso.Gravar <> 1
                Return True
            Case ExistNoticia(False) = True
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' True if ReleaseGrade returns True or ModoInsert is 1. Otherwise the result is False only
    ''' when the brVisoes tag attribute reads "cmdcomercial", in any letter case.
    ''' </summary>
    Private Function ReleaseCodigo(sender As DataGridViewRow) As Boolean
        Dim OK = True
        Select Case True
            Case ReleaseGrade(sender)
                OK = True
            Case clsPerson.ModoInsert = 1
                OK = True
            Case Else
                Dim xeVisoes As New XElement(XElement.Parse(Controls("brVisoes").Tag.ToString))
                OK = (xeVisoes.Attribute("tag").Value.ToLower <> "cmdcomercial")

        End Select
        Return OK
    End Function


#End Region
End Class
