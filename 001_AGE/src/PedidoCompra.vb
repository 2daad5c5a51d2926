' A borderless purchase-order form: on load it checks the user's access, builds its controls and
' sets up an item grid and a documents grid. Keys F1–F9 go to TeclasAcao, which cancels, saves or
' deletes according to the permissions held in clsAcesso. Field errors live in the Noticia
' ErrorProvider, and ExistNoticia blocks deletion while any remain. Grid row 0 is a frozen top
' row, so grid row N maps to dtItens row N - nRowItens. Price and discount edits are validated
' against that row, then the line, freight split and order total are recalculated.
Imports MeGrid
Imports FragAux

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class PedidoCompra
    Inherits System.Windows.Forms.Form

    'Exigido pelo Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Public Event UpdateCompleted As UpdateHandler
    Private Noticia As ErrorProvider = New ErrorProvider
    Dim ColorFollow As Color = Color.Black
    Dim ColorStop As Color = Color.Red
    Dim drAcesso As DataRow
    ''' <summary>
    ''' Number of blank item rows InitGrade adds to the grid.
    ''' </summary>
    Dim ItensRows As Integer = 25
    ''' <summary>
    ''' Offset between grid rows and dtItens rows, because grid row 0 is frozen and holds no item.
    ''' </summary>
    Dim nRowItens As Integer = 1, nRowChange As Integer
    Dim ColQtde As Integer
    Dim vRateio As Decimal = 0
    Dim VMC As Integer = 0
    Dim ModoInsert As Integer = 0

    Dim PedidoSaldo As Boolean = False
    Dim nCall As Integer = 0
    Dim drSaldo As DataRow

    Dim dtPedido As New DataTable
    Dim dtPedidoio As DataTable
    Dim dtItens As New DataTable
    Dim dtItemIO As DataTable
    Dim dtPlano As New DataTable
    Dim dtEventos As New DataTable
    Dim dtAdqui As New DataTable
    Dim dtRemet As New DataTable

    Dim clsLoteMinimo As New AGE.Comercial.LoteMinimo
    Dim clsAcesso As AGEClass.Acessocls
    Dim clsPerson As New AGE.Comercial.PVPerson
    Dim clsGrupo As New AGE.Comercial.CFOPGrupo
    Private TTipForm As New ToolTip
    Dim FGrade As MeGrid.Grid
    Dim fgDocs As MeGrid.Grid
    ''' <summary>
    ''' Reading Handle in a field initializer creates the window handle while the form is being
    ''' constructed, before InitializeComponent runs.
    ''' </summary>
    Dim HwndCall As IntPtr = Me.Handle

    Public Sub New()
        InitializeComponent()
    End Sub

    'Descartar substituições de formulário para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'OBSERVAÇÃO: o procedimento a seguir é exigido pelo Windows Form Designer
    'Pode ser modificado usando o Windows Form Designer.  
    'Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'PedidoCompra
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(223, 144)
        Me.ControlBox = False
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.ForeColor = System.Drawing.Color.Black
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "PedidoCompra"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Pedido de Compra"
        Me.ResumeLayout(False)

    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' Alt and other modifier bits push a combined key value above Keys.F10, so Alt+F4 skips
        ' this range and reaches its own branch.
        If keyData >= Keys.F1 And keyData < Keys.F10 Then
            TeclasAcao(keyData) : Return True
        ElseIf keyData = Keys.Back Then
            Return MyBase.ProcessCmdKey(msg, keyData)
        ElseIf keyData = (Keys.F4 Or Keys.Alt) Then
            MeClose(Controls.Item("MeClose")) : Return True
        Else
            Return MyBase.ProcessCmdKey(msg, keyData)
        End If
    End Function

    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F3
                CancelInput(True)
            Case Keys.F7
                ' Delete and save run only when the matching permission flag equals 1.
                If clsAcesso.Excluir = 1 Then DeleteForm()
            Case Keys.F5
                If clsAcesso.Gravar = 1 Then UPDateForm(False)
            Case Keys.F11
                If Diagnostics.Debugger.IsAttached Then
                    Dim dbg As New ETL.Programador
                    dbg.Controls("DDE").Text = Name & "," & Name & ","
                End If
            Case Keys.F4

            Case Keys.F6

        End Select
    End Sub

    Private Sub FocusControl(ByVal sender As Control)
        ' A control inside the "bentrega" container is only reachable after the recebedor panel is
        ' shown, so the panel is opened before focus is set.
        Select Case sender.Parent.Name.ToLower
            Case "bentrega"
                ShowRecebedor(Controls.Item("cmdRecebedor"))
        End Select
        AGEControls.SetFocusFound(sender)
    End Sub

    Private Function ExistNoticia(Optional ByVal showmsg As Boolean = True) As Boolean
        ' Collects the TextBox and Label controls picked out by their tags and keeps those that
        ' currently carry an ErrorProvider message.
        Dim Errors = From X In OForm.XETag.ControlsEntry(Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Label"}, "nullvalue", {"0"}, "[")
                    Where Noticia.GetError(X) <> ""
        Dim Cert1 As Control = Errors.FirstOrDefault
        If Cert1 IsNot Nothing And showmsg Then
            MessageBox.Show(Noticia.GetError(Cert1), OForm.XETag.Caption(Cert1), MessageBoxButtons.OK, MessageBoxIcon.Information)
            If TypeOf Cert1 Is TextBox Then FocusControl(Cert1)
        End If
        ' The result reports whether any error exists even when showmsg is False, so callers can
        ' check without showing a message.
        Return Cert1 IsNot Nothing
    End Function


    Private Sub ShowNoticia(sender As Object, msg As Object)
        ' The tag's error attribute holds "alignment,padding"; ",3,2" is appended as a fallback
        ' and a leading comma trimmed. An empty attribute gives "3,2", which is MiddleRight with 2
        ' pixels. "1,5" gives "1,5,3,2", so only 1 and 5 are used.
        Dim ErroTag() As String = (OForm.XETag.Attribute(sender, "error") & ",3,2").TrimStart(",").Split(",")
        Noticia.SetIconAlignment(sender, Convert.ToInt32(ErroTag(0)))
        Noticia.SetIconPadding(sender, Convert.ToInt32(ErroTag(1)))
        Noticia.SetError(sender, msg)
    End Sub

    Private Sub CompradorNoticia(sender As Control)
        ' Always clears the error on CompradorNr, whichever control raised the call.
        ClearNoticia(Me.Controls.Item("CompradorNr"))
    End Sub

    Private Sub ClearComprador(sender As Control)
        ClearRelation(sender)
        ClearNoticia(Me.Controls.Item("CompradorNr"))
    End Sub


    Private Sub ClearNoticia(ByVal sender As Control)
        Noticia.SetError(sender, "")
    End Sub


    Private Function DeleteForm() As Integer
        Dim vReg As Integer = 0
        ' Any pending field error stops deletion before the database is touched.
        If ExistNoticia() Then
            Return 0
        ElseIf Controls.Item("ComprovanteStatus").Text = "-1" And (Not String.IsNullOrEmpty(Controls.Item("PedidoNr").Text)) And clsAcesso.Excluir = 1 Then
                ' The typed number must match the order loaded into dtPedido, which only happens
                ' after the field is validated with TAB. Row 0 of dtPedido must therefore exist
                ' here.
                If CDec(Controls.Item("PedidoNr").Text) = CDec(dtPedido.Rows(0).Item("PedidoNr")) Then

                    If MessageBox.Show("Deseja realmente excluir o Pedido?", "Exclusão Pedido", MessageBoxButtons.YesNo) = DialogResult.No Then
                        Controls.Item("PedidoNr").Focus() : Return vReg
                    End If
                    ' The three statements run as one batch in a single transaction: document
                    ' references and items are removed before the order header row.
                    Dim SQL As String = "Delete From PedidoDocRef Where MovimentoNr=@MovimentoNr And PVendaNr=@PVendaNr And ColaboradorNr=@ColaboradorNr And Serie=@Serie And PedidoNr=@PedidoNr" & vbCr
                    SQL += "Delete From PedidoCItem Where Serie=@Serie And PedidoNr=@PedidoNr" & vbCr
                    SQL += "Delete From PedidoCompra Where Serie=@Serie And PedidoNr=@PedidoNr"
                    Dim Pars As New List(Of SqlClient.SqlParameter)

                    Pars.Add(New SqlClient.SqlParameter("@Serie", dtPedido.Rows(0).Item("Serie")))
                    Pars.Add(New SqlClient.SqlParameter("@PedidoNr", dtPedido.Rows(0).Item("PedidoNr")))
                    Pars.Add(New SqlClient.SqlParameter("@MovimentoNr", dtPedido.Rows(0).Item("MovimentoNr")))
                    Pars.Add(New SqlClient.SqlParameter("@PVendaNr", dtPedido.Rows(0).Item("PVendaNr")))
                    Pars.Add(New SqlClient.SqlParameter("@ColaboradorNr", dtPedido.Rows(0).Item("ColaboradorNr")))

                    Using trans As SqlClient.SqlTransaction = ETL.Global.SQLConnect.BeginTransaction
                        Try
                            Using cmdTrans As New SqlClient.SqlCommand With {.CommandText = SQL, .Connection = ETL.Global.SQLConnect, .Transaction = trans}
                                cmdTrans.Parameters.AddRange(Pars.ToArray)
                                ' For the batch, ExecuteNonQuery reports the rows affected across
                                ' the statements. For example, a header with three items and no
                                ' references gives 4.
                                vReg = cmdTrans.ExecuteNonQuery
                                ' A zero count means nothing matched the keys, so the transaction
                                ' is rolled back and nothing is committed.
                                If vReg > 0 Then
                                    trans.Commit()
                                Else
                                    trans.Rollback()
                                    MessageBox.Show("Não foi possível excluir Pedido de Compra.", "Excluir Pedido", MessageBoxButtons.OK)
                                End If
                            End Using
                        Catch ex As Exception
                            trans.Rollback()
                            vReg = 0
                            MessageBox.Show(ex.Message, "Excluir Pedido", MessageBoxButtons.OK)
                        End Try
                    End Using
                Else
                    MessageBox.Show("Necessário validar Nº Pedido, tecle TAB.", "Validar Pedido", MessageBoxButtons.OK)
                End If
            End If
        If vReg > 0 Then
            MessageBox.Show("Pedido excluído", Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            ' After a successful delete, the form is reset through CancelInput.
            CancelInput(True)
        Else
            Controls.Item("PedidoNr").Focus()
        End If
        Return vReg
    End Function


    Private Sub PedidoCompra_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Publishes this form's handle through the MDI's DDE control each time the form becomes
        ' active.
        My.Forms.AGEMDI.DDE.Text = CInt(Me.Handle)
        ' CInt(CBool(x)) yields -1 for a nonzero permission and 0 otherwise, so those slots get
        ' -1/0 while the others get a literal 1. The last slot needs both save and delete rights.
        Aplicacao.MenuBotoes(CInt(CBool(clsAcesso.Gravar)), 1, 1, CInt(CBool(clsAcesso.Excluir)), 0, CInt(CBool(clsAcesso.Gravar) And CBool(clsAcesso.Excluir)))
        ' The MovimentoNr tag text is converted to an Integer and passed to CurDecimal.
        Dim InCode As Integer = OForm.XETag.Text(Controls.Item("MovimentoNr"))

        AUTIOSQL.CurDecimal(InCode)
    End Sub

    Private Function FormAcessos() As Boolean
        Dim qApl As New AGE.QSQL.UserApl
        drAcesso = qApl.GetAcesso(AGEClass.APLcls.APLNr, Name, CInt(AGEDeclares.EPC.UserNr), clsAcesso)
        ' Access is granted only when an access row was found and the read level is above zero.
        Return drAcesso IsNot Nothing And clsAcesso.Ler > 0
    End Function

    Private Sub PedidoCompra_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation) : Me.Close()
        ElseIf Not OForm.Funcs.XESeletor(Controls, Name.ToString) Then
            Me.Close()
        Else
            ' CurDecimal gets 0 here, before MovimentoNr has a value; Activated later passes the
            ' real code.
            AUTIOSQL.CurDecimal(0)

            SetUSer()
            SetComps()
            ColorFollow = Controls.Item("PedidoNr").ForeColor
            ' Both grids must be found before InitGrade, which uses FGrade and fgDocs.
            FGrade = Controls.Find("dgdados", True).FirstOrDefault
            AddHandler FGrade.DataError, AddressOf DG_DataError
            fgDocs = Controls.Find("fgDocs", True).FirstOrDefault
            InitGrade(ItensRows)
            ' ColQtde can only be read after InitGrade, because XERowColumns creates the columns.
            ColQtde = FGrade.Columns.Item("Qtde").Index
            InitDefault()
            Dim qApl As New AGE.QSQL.UserApl
            ' Reloads the access flags into clsAcesso after the defaults are set.
            qApl.GetAcesso(AGEClass.APLcls.APLNr, Name, CInt(AGEDeclares.EPC.UserNr), clsAcesso)
            ' Cell validation is attached only once the grid and its defaults are in place.
            AddHandler FGrade.CellValidating, AddressOf OGrid.Funcs.CellValidating
            SetbrVisoes(Controls.Item("cmdComercial"))
        End If

    End Sub


    Private Sub RemoveRowItem(ByVal dgr As DataGridViewRow)
        Dim dgItens As Grid = Controls.Item("dgdados")
        If clsPerson.ModoInsert = 0 And clsAcesso.Excluir = 1 And Not clsPerson.PedidoSaldo And dgItens.CurrentRow.Cells("ProdutoNr").Value IsNot Nothing Then
            ' The status is formatted to three digits (status 5 becomes "005"). Rows are not
            ' removed while the order is in one of the CreateInStatus statuses.
            If AGENFe.CreateInStatus.Contains(String.Format("{0:000}", CDec(OForm.XETag.Text(Controls.Item("ComprovanteStatus"))))) = False Then
                dgItens.EnterLeave = False
                Dim dgc As DataGridViewCell = dgItens.CurrentCell
                DeleteRow(dgItens)
                ' Puts the current cell back in the same column on whichever row is current after
                ' the removal.
                dgItens.CurrentCell = dgItens.Item(dgc.ColumnIndex, dgItens.CurrentRow.Index)
                dgItens.LeaveCell = True
            End If
        End If
    End Sub
    Private Sub DeleteRow(ByVal dg As DataGridView)
        Dim KRow As Integer = dg.CurrentRow.Index
        ' AcceptChanges removes the deleted row physically, so dtItens indexes stay aligned with
        ' grid rows. Grid row 3, for example, is dtItens row 2.
        dtItens.Rows(KRow - 1).Delete() : dtItens.AcceptChanges()
        dg.Rows.Remove(dg.CurrentRow)
        OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
        ' If freight is re-split, the items are recalculated and the totals summed again so they
        ' include the new shares.
        If RatearFrete(0) Then RecalItens() : OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
        CalcValorPedido()
        ' A blank row is appended so the grid keeps the same number of rows after the removal.
        dg.Rows.Add()
    End Sub

    Private Sub DG_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        ' With this handler set, invalid cell data is cancelled quietly instead of the grid's
        ' default error dialog being shown.
        e.Cancel = True
    End Sub

    Private Function ShowComercial(sender As Galdenix.Button) As Boolean
        Controls.Item("lbCaption").Focus()
        ' Shows only the item columns whose "relation" tag matches the pressed button's relation
        ' attribute.
        DGVVFCols(OForm.XETag.Attribute(sender, "relation"))
        ShowControlForm(sender)
        SetbrVisoes(sender)
        FGrade.EnterLeave = False : Dim DgC As DataGridViewCell = FGrade.CurrentCell
        If DgC Is Nothing Then
            FGrade.CurrentCell = FGrade.Item(FGrade.FirstDisplayedCell.ColumnIndex, 1)
        Else
            ' The cursor lands in the first displayed column. Row 0 is the frozen top row, so a
            ' current cell there, or no current cell at all, is moved to row 1.
            FGrade.CurrentCell = FGrade.Item(FGrade.FirstDisplayedCell.ColumnIndex, IIf(DgC.RowIndex = 0, 1, DgC.RowIndex))
        End If
        Return True
    End Function

    Private Sub SetbrVisoes(cmd As Galdenix.Button)
        With Controls.Item("brVisoes")
            ' Lines up the marker bar with the pressed button.
            .Height = cmd.Height : .Top = cmd.Location.Y
        End With
        ' The marker's tag records which view button is active.
        OForm.XETag.SetAttribute(Controls.Item("brVisoes"), "tag", cmd.Name)
        Controls.Item("LineFocus").Visible = False
    End Sub

    Private Sub DGVVFCols(ByVal tagvalue As String)
        If FGrade.CurrentCell IsNot Nothing Then
            If FGrade.CurrentCell.IsInEditMode Then
                ' A half-typed value is discarded so that hiding its column does not commit or
                ' validate it.
                FGrade.CancelEdit() : FGrade.EndEdit()
            End If
        End If
        ' Validation is detached while columns are hidden and shown, then re-attached once the
        ' switch is done.
        RemoveHandler FGrade.CellValidating, AddressOf OGrid.Funcs.CellValidating
        Dim dgCols = OGrid.Funcs.SelectCols(FGrade, "relation", {tagvalue})
        For Each Cols As DataGridViewColumn In FGrade.Columns
            Cols.Visible = False
        Next
        For Each dgCol As DataGridViewColumn In dgCols
            dgCol.Visible = True
        Next
        AddHandler FGrade.CellValidating, AddressOf OGrid.Funcs.CellValidating
    End Sub


    Private Sub SetUSer()
        ' The registering, altering and current user fields all start as the logged-in user.
        For Each str As String In {"UsuarioNr", "UserCad", "UserAlt"}
            Controls.Item(str).Text = CStr(ETL.Global.keyUserNr)
        Next
        Controls.Item("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Controls.Item("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub

    Private Sub ResetForm()

    End Sub

    Private Sub InitGrade(ByVal nRows As Integer)
        Dim dg = FGrade
        dg.EnterLeave = False
        OGrid.Funcs.XERowColumns(FGrade, "grpccomercial", 1, 0)
        ' Row 0 gets a divider and is frozen together with the Codigo column, so both stay in view
        ' while scrolling.
        dg.Rows.Add(ItensRows) : dg.Rows(0).DividerHeight = 2 : dg.Columns("Codigo").Frozen = True : dg.Rows(0).Frozen = True
        dg = Nothing

        OGrid.Funcs.XERowColumns(fgDocs, "grpcdocs", 1, 0)
        Dim UC As DataGridViewColumn = fgDocs.VisibleColumns.LastOrDefault
        ' The docs grid's last visible column stretches to fill the remaining width.
        UC.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
    End Sub


    Private Function PosPrecoEmb(ByVal sender As Control, ByVal dgr As DataGridViewRow) As Boolean

        ' The number of decimal places comes from the "decimal" attribute in the XML held in the
        ' PrecoVendido header tag.
        Dim xDecimal As Integer = XElement.Parse(CStr(dgr.Cells("PrecoVendido").OwningColumn.HeaderCell.Tag)).@decimal
        Dim PrecoEmb As Decimal = CDec(sender.Text)
        ' Unit price is package price divided by the package factor, rounded to the column's
        ' decimals. For example, 10.00 with factor 3 and 2 decimals gives 3.33. Decimal.Round uses
        ' banker's rounding, so 2.5 with 0 decimals gives 2.
        Dim PrecoVend As Decimal = Decimal.Round(PrecoEmb / dgr.Cells("EmbFator").Value, xDecimal)
        Dim dr As DataRow = dtItens.Rows(dgr.Index - nRowItens)

        dr("PrecoEmb") = PrecoEmb
        dgr.Cells.Item("PrecoVendido").Value = PrecoVend : dr("PrecoVendido") = PrecoVend
        ' The derived unit price is then checked and applied by PosPrecoVendido.
        Return PosPrecoVendido(dgr)
    End Function

    Private Function PosPrecoVendido(dgr As DataGridViewRow) As Boolean
        Dim PrecoVendido As Decimal = dgr.Cells.Item("PrecoVendido").Value
        Dim dr As DataRow = dtItens.Rows(dgr.Index - 1), Eval As Boolean = False
        ' Validation uses the item row, the first buyer row, the first event row, the quantity
        ' column name and the VMC value.
        Eval = Fiscal.PrecoVendidoValida(dr, dtAdqui.Rows(0), dtEventos.Rows(0), PrecoVendido, dgr.DataGridView.Columns(ColQtde).Name, CInt(clsPerson.VMC), 0, False)
        If Eval Then
            ' On success, the row's current ADesconto is copied back into the cell, the line is
            ' recalculated and the warning look is cleared.
            dr("PrecoVendido") = PrecoVendido : dgr.Cells.Item("ADesconto").Value = dr("ADesconto")
            RecalLinha(dgr, 0) : dgr.Cells.Item("ADesconto").ToolTipText = ""
            dgr.Cells("ADesconto").Style.ForeColor = dgr.DataGridView.RowsDefaultCellStyle.ForeColor
        ElseIf AGEDeclares.Mula.var <> "" Then
            ' On failure, the message is stored as a "msg" attribute in the PrecoEmb header tag's
            ' XML and then cleared from Mula.var so it cannot carry over to the next check.
            Dim xD As New XElement(XElement.Parse(FGrade.Columns("PrecoEmb").HeaderCell.Tag.ToString))
            xD.SetAttributeValue("msg", AGEDeclares.Mula.var)
            FGrade.Columns("PrecoEmb").HeaderCell.Tag = xD.ToString
            AGEDeclares.Mula.var = ""
        End If
        Return Eval
    End Function

    Private Function PosDesconto(ByVal sender As Control, ByVal dgr As DataGridViewRow) As Boolean
        ' Grid row index minus nRowItens gives the matching dtItens row.
        Dim Item As Integer = (dgr.Index - nRowItens)
        Dim ADesconto As Decimal = CDec(sender.Text), VDesconto As Decimal = 0
        Dim Eval As Boolean = False
        Eval = Fiscal.DescontoItem(dtItens.Rows(Item), "Qtde", ADesconto, VDesconto, CInt(clsPerson.VMC), 1)
        If Eval Then
            dtItens.Rows(Item)("ADesconto") = ADesconto
            RecalLinha(dgr, 0) : dgr.Cells.Item("ADesconto").ToolTipText = ""
            ' The "dgDados" lookup finds the "dgdados" grid because ControlCollection keys ignore
            ' case.
            DirectCast(Controls.Item("dgDados"), Grid).ChangeForeColor(dgr.DataGridView.RowsDefaultCellStyle.ForeColor)
        End If
        Return Eval
    End Function

    Private Sub DG_NewRow(hwnd As IntPtr, e As DataGridViewCellEventArgs)
        Dim UltimaLinha As Integer = DirectCast(Control.FromHandle(hwnd), Grid).Rows.Count - 1
        ' When the event is on the last row, one more row is added so a blank row always follows
        ' the row being filled. With 26 rows, an event on row 25 makes it 27.
        If UltimaLinha = e.RowIndex Then
            DirectCast(Control.FromHandle(hwnd), Grid).Rows.Add(1)
        End If
    End Sub

End Class
