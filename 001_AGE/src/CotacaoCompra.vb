' Windows Forms screen for entering a purchase quotation. On load it checks the user's access and
' closes the form if access is denied. It then builds an item grid whose row 0 is a frozen header,
' with items from row 1 onward. Each filled item row is mirrored in dtItens at the grid index
' minus nRowItens, and every add, edit or delete keeps both in step. When a product code is
' entered, a configured SQL query runs and Fiscal checks tax and price against row 0 of dtRemet,
' dtAdqui and dtEventos. The result is then copied into dtItens and the grid, followed by
' recomputing totals, freight apportionment and the order value. Function keys dispatch cancel,
' save and delete, and validation messages are kept per control in an ErrorProvider.
Imports AGE.Comercial
Imports AGEClass
Imports AGEDeclares
Imports ETL.[Global]
Imports MeGrid
Imports OForm

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class CotacaoCompra
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Only the designer controls are created here; access checks, grid columns and data tables are
    ''' prepared in the Load handler.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Descartar substituições de formulário para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Sits in Finally so the base form is disposed even when disposing the component
            ' container throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Exigido pelo Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'OBSERVAÇÃO: o procedimento a seguir é exigido pelo Windows Form Designer
    'Pode ser modificado usando o Windows Form Designer.  
    'Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'CotacaoCompra
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.White
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(218, 142)
        Me.ControlBox = False
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.ForeColor = System.Drawing.Color.Black
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Name = "CotacaoCompra"
        Me.Text = "Cotação de Compra"
        Me.ResumeLayout(False)

    End Sub

    Public Event UpdateCompleted As UpdateHandler 'Update Event 

    ''' <summary>
    ''' Holds one message per control; ExistNoticia scans these messages for the first non-empty one
    ''' before a delete proceeds.
    ''' </summary>
    Private Noticia As New ErrorProvider
    ''' <summary>
    ''' Replaced during Load with the fore color of CotacaoNr, while ColorStop marks grid cells that
    ''' failed a fiscal check.
    ''' </summary>
    Private ColorFollow As Color = Color.Black
    Private ColorStop As Color = Color.Red
    Private drAcesso As DataRow
    ''' <summary>
    ''' InitGrade adds this many empty rows below the frozen header row.
    ''' </summary>
    Private ItensRows As Integer = 25 'Itens da Folha, antes de repetir o Cabeçalho
    ''' <summary>
    ''' Offset between grid and table rows: with 1, grid row 3 holds dtItens row 2.
    ''' </summary>
    Private nRowItens As Integer = 1 'Posição da Grade a Partir da qual os itens serão gravados
    Private nRowChange As Integer 'Linha Corrente da Grade
    ''' <summary>
    ''' Set in Load after the columns exist; PosPrecoVendido passes this column's name to Fiscal as
    ''' the quantity column.
    ''' </summary>
    Private ColQtde As Integer 'Coluna Qtde
    Private vRateio As Decimal = 0D
    Private VMC As Integer = 0
    Private ModoInsert As Integer = 0 '0-Inserção 1-Consulta
    Private nCall As Integer = 0
    Private dtPedido As New DataTable 'Cabeçalho
    Private dtPedidoio As DataTable
    Private dtItens As New DataTable 'Grade
    Private dtItemIO As DataTable
    Private dtPlano As New DataTable 'BgPedido
    Private dtEventos As New DataTable 'Eventos
    ''' <summary>
    ''' Only row 0 is read, both as a query parameter source and as context for Fiscal checks, so a
    ''' row must exist before any item is entered.
    ''' </summary>
    Private dtAdqui As New DataTable 'Saida
    Private dtRemet As New DataTable 'Entrada
    Private clsLoteMinimo As New LoteMinimo
    Private clsAcesso As Acessocls
    Private clsPerson As New PVPerson
    Private clsGrupo As New Comercial.CFOPGrupo
    Private TTipForm As New ToolTip
    Private FGrade As MeGrid.Grid
    Private fgDocs As MeGrid.Grid
    Private HwndCall As IntPtr = Me.Handle

    ''' <summary>
    ''' Modifier bits make combinations such as Alt+F4 or Shift+F5 larger than F12, so only
    ''' unmodified F1 to F11 are consumed and routed to TeclasAcao. Alt+F4 closes through MeClose
    ''' instead of the default close.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Select Case True
            Case (keyData >= Keys.F1) And (keyData < Keys.F12)
                TeclasAcao(keyData)
                Return True
            Case KeyData = Keys.Back
                Return MyBase.ProcessCmdKey(msg, keyData)
            Case KeyData = Keys.Alt + Keys.F4
                MeClose(Me.Controls("MeClose"))
                Return True
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function

    ''' <summary>
    ''' F5 and F7 run only when the stored permission equals 1, and F11 acts only under a debugger.
    ''' F4, F6 and the other keys in range are swallowed with no action.
    ''' </summary>
    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F3
                CancelInput()
            Case Keys.F7
                If clsAcesso.Excluir = 1 Then DeleteForm()
            Case Keys.F5
                If clsAcesso.Gravar = 1 Then UPDateForm(False)
            Case Keys.F11
                If System.Diagnostics.Debugger.IsAttached Then
                    With New ETL.Programador
                        .Controls("DDE").Text = Name & "," & Name & ","
                    End With
                End If
            Case Keys.F4
            Case Keys.F6
        End Select
    End Sub

    Private Sub FocusControl(sender As Control)
        Dim vr As String = sender.Parent.Name.ToLower
        AGEControls.SetFocusFound(sender)
    End Sub

    ''' <summary>
    ''' Searches TextBox and Label entries for the first one with a pending error. It returns True
    ''' whenever one exists; showmsg only decides whether the message is displayed and a TextBox is
    ''' focused.
    ''' </summary>
    Private Function ExistNoticia(Optional showmsg As Boolean = True) As Boolean
        Dim NoticiaCtl = XETag.ControlsEntry(Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Label"}, "nullvalue", {"0"}, "[").Where(Function(X) Noticia.GetError(X) <> "").FirstOrDefault
        Dim result As Boolean = NoticiaCtl IsNot Nothing
        If result And showmsg Then
            MessageBox.Show(Noticia.GetError(NoticiaCtl), XETag.Caption(NoticiaCtl), MessageBoxButtons.OK, MessageBoxIcon.Asterisk) 'Informação para prosseguir
            If TypeOf NoticiaCtl Is TextBox Then FocusControl(NoticiaCtl)
        End If
        Return result
    End Function

    Private Sub ShowNoticia(sender As Object, msg As Object)
        ' Default values are appended so that missing fields still parse: with an attribute of
        ' "1,4" the text becomes "1,4,3,2", giving alignment 1 and padding 4. The appended 3 and 2
        ' are used only when the attribute supplies no values.
        Dim error_value As String = XETag.Attribute(sender, "error") & ",3,2"
        Dim vError As String() = error_value.TrimStart(",").Split(",")
        Noticia.SetIconAlignment(sender, CType(Convert.ToInt32(vError(0)), ErrorIconAlignment))
        Noticia.SetIconPadding(sender, Convert.ToInt32(vError(1)))
        Noticia.SetError(sender, msg)
    End Sub

    Private Sub CompradorNoticia(sender As Control)
        ' The argument is ignored; this always clears the message on CompradorNr.
        ClearNoticia(Controls("CompradorNr"))
    End Sub

    Private Sub ClearComprador(ByVal sender As Control)
        ClearRelation(sender)
        ClearNoticia(Controls("CompradorNr"))
    End Sub

    Private Sub ClearNoticia(sender As Control)
        Noticia.SetError(sender, "")
    End Sub

    ''' <summary>
    ''' When an error is pending, it is shown and focused first; in every path the result is 0.
    ''' </summary>
    Private Function DeleteForm() As Integer
        Dim Result As Integer = 0
        If ExistNoticia(True) Then Return 0
        Return Result
    End Function

    Private Sub CotacaoCompra_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        ' Publishes this form's handle in the main window, then enables menu buttons from the
        ' permissions. The last flag is set only when both save and delete are allowed.
        AGEMDI.DDE.Text = CInt(Me.Handle)
        Aplicacao.MenuBotoes(clsAcesso.Gravar <> 0, 1, 1, clsAcesso.Excluir <> 0, 0, (clsAcesso.Gravar <> 0 And clsAcesso.Excluir <> 0))
        Dim MovNr As Integer = XETag.Text(Controls("MovimentoNr"))
        AUTIOSQL.CurDecimal(MovNr)
    End Sub

    Private Function FormAcessos() As Boolean
        With New QSQL.UserApl
            drAcesso = .GetAcesso(APLcls.APLNr, Name, EPC.UserNr, clsAcesso)
            ' And evaluates both sides, so clsAcesso.Ler is read even when no access row is found.
            Return (drAcesso IsNot Nothing) And clsAcesso.Ler > 0
        End With
    End Function

    ''' <summary>
    ''' Order matters here. Access and selector checks can close the form before any setup runs.
    ''' ColQtde can only be read after InitGrade has created the columns. The validation handler is
    ''' attached last, and DGVVFCols detaches and reattaches this same handler.
    ''' </summary>
    Private Sub CotacaoCompra_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.Close()
            Exit Sub
        End If

        If Not Funcs.XESeletor(Controls, Name.ToString) Then
            Me.Close()
            Exit Sub
        End If

        AUTIOSQL.CurDecimal(0)
        SetUSer()
        SetComps()

        ColorFollow = Controls("CotacaoNr").ForeColor

        FGrade = DirectCast(Controls.Find("dgdados", True).FirstOrDefault, MeGrid.Grid)
        AddHandler FGrade.DataError, AddressOf DG_DataError
        fgDocs = DirectCast(Controls.Find("fgDocs", True).FirstOrDefault, MeGrid.Grid)
        InitGrade(ItensRows)

        ColQtde = FGrade.Columns("Qtde").Index

        InitDefault()

        With New QSQL.UserApl
            .GetAcesso(APLcls.APLNr, Name, EPC.UserNr, clsAcesso)
        End With

        AddHandler FGrade.CellValidating, AddressOf OGrid.Funcs.CellValidating

        SetbrVisoes(Controls("cmdComercial"))
    End Sub

    Private Sub RemoveRowItem(dgr As DataGridViewRow)
        Dim dg As Grid = Controls("dgdados")
        ' Deletion needs insert mode, delete permission and a product in the current row. It is
        ' also refused when the status, formatted to three digits (5 becomes "005"), is in
        ' CreateInStatus.
        If (clsPerson.ModoInsert = 0) And (clsAcesso.Excluir = 1) And dg.CurrentRow.Cells("ProdutoNr").Value IsNot Nothing Then
            If Not AGENFe.CreateInStatus.Contains($"{CDec(XETag.Text(Controls("ComprovanteStatus"))):000}") Then
                dg.EnterLeave = False
                Dim CurCell = dg.CurrentCell
                DeleteRow(dg)
                ' After the removal, the focus stays in the same column on whichever row now sits
                ' at the current position.
                dg.CurrentCell = dg(CurCell.ColumnIndex, dg.CurrentRow.Index)
                dg.LeaveCell = True
            End If
        End If
    End Sub

    Private Sub DeleteRow(ByVal dg As DataGridView)
        Dim r = dg.CurrentRow.Index
        ' Grid row r maps to table row r-1. AcceptChanges removes the row at once, so the
        ' following rows shift up in both places: deleting grid row 3 makes old grid row 4 the new
        ' row 3, matching dtItens row 2.
        dtItens.Rows(r - 1).Delete()
        dtItens.AcceptChanges()
        dg.Rows.Remove(dg.CurrentRow)

        OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
        ' Totals are summed first. When freight is reapportioned, item values change, so the items
        ' are recalculated and summed again before the order value is computed.
        If RatearFrete(0) Then
            RecalItens()
            OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
        End If

        CalcValorPedido()

        ' A blank row is appended so the grid keeps the same number of rows.
        dg.Rows.Add()
    End Sub

    Private Sub DG_DataError(ByVal sender As Object, ByVal e As DataGridViewDataErrorEventArgs)
        ' Cancels every grid data error so that no default error dialog appears.
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' Shows only the columns tagged with the button's relation and moves the highlight bar. It
    ''' then puts the current cell in the first displayed column, moving it to row 1 when it was on
    ''' the header row. The result is always True.
    ''' </summary>
    Private Function ShowComercial(sender As Galdenix.Button) As Boolean
        DGVVFCols(XETag.Attribute(sender, "relation"))

        ShowControlForm(sender)
        SetbrVisoes(sender)
        FGrade.EnterLeave = False
        Dim CurCell = FGrade.CurrentCell
        If CurCell Is Nothing Then
            FGrade.CurrentCell = FGrade(FGrade.FirstDisplayedCell.ColumnIndex, 1)
        Else
            FGrade.CurrentCell = FGrade(FGrade.FirstDisplayedCell.ColumnIndex, IIf(CurCell.RowIndex = 0, 1, CurCell.RowIndex))
        End If

        Return True

    End Function

    Private Sub SetbrVisoes(cmd As Galdenix.Button)
        With Controls("brVisoes")
            .Height = cmd.Height
            .Top = cmd.Location.Y
        End With

        XETag.SetAttribute(Me.Controls("brVisoes"), "tag", cmd.Name)
        Me.Controls("LineFocus").Visible = False

    End Sub

    ''' <summary>
    ''' A pending edit is cancelled and the validation handler detached, so hiding the column being
    ''' edited does not trigger cell validation.
    ''' </summary>
    Private Sub DGVVFCols(tagvalue As String)

        If FGrade.CurrentCell IsNot Nothing Then
            If FGrade.CurrentCell.IsInEditMode Then
                FGrade.CancelEdit()
                FGrade.EndEdit()
            End If
        End If

        RemoveHandler FGrade.CellValidating, AddressOf OGrid.Funcs.CellValidating
        Dim ccols = OGrid.Funcs.SelectCols(FGrade, "relation", {tagvalue})

        ' Every column is hidden first, then only those whose relation matches are shown again.
        For Each cCol As DataGridViewColumn In FGrade.Columns : cCol.Visible = False : Next
        For Each cCol In ccols : cCol.Visible = True : Next

        AddHandler FGrade.CellValidating, AddressOf OGrid.Funcs.CellValidating

    End Sub

    Private Sub SetUSer()
        ' Stamps the logged user number in three fields and both timestamps with millisecond
        ' precision.
        For Each user In {"UsuarioNr", "UserCad", "UserAlt"}
            Controls(user).Text = keyUserNr
        Next
        Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub

    Private Sub InitGrade(nRows As Integer)

        With FGrade

            .EnterLeave = False
            ' Columns come from the "grpccomercial" layout; row 0 becomes the frozen header with a
            ' divider, and the Codigo column stays visible while scrolling horizontally.
            OGrid.Funcs.XERowColumns(FGrade, "grpccomercial", 1, 0)
            .Rows.Add(ItensRows)
            .Rows(0).DividerHeight = 2
            .Columns("Codigo").Frozen = True
            .Rows(0).Frozen = True

        End With

        OGrid.Funcs.XERowColumns(fgDocs, "grpcdocs", 1, 0)
        ' The last visible column of the documents grid stretches to fill the remaining width.
        fgDocs.VisibleColumns.LastOrDefault.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
    End Sub

    Private Function PosPrecoEmb(sender As Control, dgr As DataGridViewRow) As Boolean
        ' The decimal count comes from the "decimal" attribute in the XML tag of the PrecoVendido
        ' header.
        Dim d = CInt(XElement.Parse(dgr.Cells("PrecoVendido").OwningColumn.HeaderCell.Tag).@decimal)

        Dim minhaValor As Decimal = sender.Text
        ' Unit price equals package price divided by EmbFator: 12.00 with a factor of 5 and 2
        ' decimals gives 2.40. Decimal.Round rounds midpoints to even.
        Dim novoPrecoVendido = Decimal.Round(minhaValor / dgr.Cells("EmbFator").Value, d)
        Dim drItem = dtItens.Rows(dgr.Index - nRowItens)
        drItem("PrecoEmb") = minhaValor
        dgr.Cells("PrecoVendido").Value = novoPrecoVendido
        drItem("PrecoVendido") = novoPrecoVendido

        Return PosPrecoVendido(dgr)
    End Function

    Private Function PosPrecoVendido(dgr As DataGridViewRow) As Boolean
        Dim minhaValor As Decimal = dgr.Cells("PrecoVendido").Value

        Dim drItem = dtItens.Rows(dgr.Index - 1)
        Dim Yes As Boolean = False

        ' Fiscal decides whether the price is acceptable for the buyer and event context. Mula.var
        ' is read afterwards as the rejection reason.
        Yes = Fiscal.PrecoVendidoValida(drItem, dtAdqui.Rows(0), dtEventos.Rows(0), minhaValor, dgr.DataGridView.Columns(ColQtde).Name, Convert.ToInt32(clsPerson.VMC), 0, False)

        If Yes Then
            drItem("PrecoVendido") = minhaValor
            ' On success the discount held in the table row is copied back to the grid, and the
            ' line is recalculated and its warning cleared.
            dgr.Cells("ADesconto").Value = drItem("ADesconto")
            RecalLinha(dgr, 0)
            dgr.Cells("ADesconto").ToolTipText = ""
            dgr.Cells("ADesconto").Style.ForeColor = dgr.DefaultCellStyle.ForeColor
        Else
            If Mula.var <> "" Then 'Coloca a razão no cabeçalho da coluna
                ' The rejection reason goes into the msg attribute of the PrecoEmb header tag, and
                ' Mula.var is reset so later checks start empty.
                Dim xn As XElement = New XElement(XElement.Parse(FGrade.Columns("PrecoEmb").HeaderCell.Tag.ToString))
                xn.SetAttributeValue("msg", Mula.var)
                FGrade.Columns("PrecoEmb").HeaderCell.Tag = xn.ToString
                Mula.var = ""
            End If
        End If

        Return Yes
    End Function

    Private Function PosDesconto(sender As Control, dgr As DataGridViewRow) As Boolean

        Dim nRow As Integer = dgr.Index - nRowItens
        Dim minhaValor As Decimal = sender.Text
        Dim minhaQtde As Decimal = 0D
        Dim Yes As Boolean = False

        ' The quantity passed in is always 0; the row is taken at the grid index minus nRowItens.
        Yes = Fiscal.DescontoItem(dtItens.Rows(nRow), "Qtde", minhaValor, minhaQtde, Convert.ToInt32(clsPerson.VMC), 1)
        If Yes Then
            dtItens.Rows(nRow)("ADesconto") = minhaValor
            RecalLinha(dgr, 0)
            dgr.Cells("ADesconto").ToolTipText = ""
            CType(Controls("dgDados"), MeGrid.Grid).ChangeForeColor(dgr.DataGridView.RowsDefaultCellStyle.ForeColor)
        End If

        Return Yes

    End Function

    'Testa se é a ultima linha da grade, se for adiciona uma linha
    Private Sub DG_NewRow(hwnd As IntPtr, e As DataGridViewCellEventArgs)
        ' Rows.Count minus 1 is the last index: with 26 rows, an event on row 25 appends row 26,
        ' so a blank row is always available below.
        With CType(FromHandle(hwnd), Grid)
            If .Rows.Count - 1 = e.RowIndex Then
                .Rows.Add(1)
            End If
        End With

    End Sub

    Private Function GetCodigo(sender As Control, dgr As DataGridViewRow) As Boolean
        Dim Yes As Boolean = False

        ' The control's tag must be XML with a Geti element naming the query; GetQuery returns the
        ' SQL text and a parameter specification, and empty SQL text ends the lookup with False.
        Dim TagXml = New XElement(XElement.Parse(sender.Tag.ToString))
        Dim PUrchs = New XElement(TagXml.Element("Geti"))
        Dim vr = DBSQL.Funcs.GetQuery(Name, PUrchs.@query, PUrchs.@number)
        If vr(0) = "" Then Return False

        ' Only products with this exact code that are enabled for purchase and not suspended can
        ' match.
        Dim vWhere As String = " Where PD.Codigo=@pCodigo And PE.HCompra=1 and PE.Suspenso=0"

        ' The price table filters the search only when it is neither empty nor "-1"; otherwise
        ' products from every table are searched.
        If Controls("TabelaPrecoNr").Text <> "" And Controls("TabelaPrecoNr").Text <> "-1" Then
            vWhere = vWhere & " And TI.TabelaPrecoNr=" & Aplicacao.DBNumber(Controls("TabelaPrecoNr").Text)
        Else
        End If

        ' Every @xWhere is replaced; compare mode 0 is binary, so the match is case-sensitive.
        vr(0) = Replace(vr(0), "@xWhere", vWhere, 1, , 0)

        Controls("xWhere").Text = ""

        Dim ltDrs As New List(Of DataRow)
        Dim qtDcs As New List(Of SqlClient.SqlParameter)
        ' Parameter values are taken from the sender row and then the buyer row, with the typed
        ' code added as @pCodigo.
        ltDrs.AddRange({dtRemet.Rows(0), dtAdqui.Rows(0)})
        qtDcs = StringDataRowParameters(vr(1), ltDrs)
        qtDcs.Add(New SqlClient.SqlParameter("@pCodigo", sender.Text))

        Dim dtPG As New DataTable
        Using DApter As New SqlClient.SqlDataAdapter(vr(0), SQLConnect)
            DApter.SelectCommand.Parameters.AddRange(qtDcs.ToArray)
            DApter.Fill(dtPG)
        End Using

        Dim nRow As Integer = 0
        Dim Record As Integer = dgr.Index

        Yes = dtPG IsNot Nothing AndAlso dtPG.Rows.Count > 0

        If Not Yes Then Return Yes
        ' Only the first result row is used; it must have a quantity and a price above zero,
        ' otherwise the tag carries the refusal message and the result is False.
        Dim qtdegto0 As Boolean = dtPG.Rows(0)("Qtde") > 0 And dtPG.Rows(0)("PrecoVenda") > 0
        If qtdegto0 Then

            ' Prices are rounded to the unit precision before validation, so the checks and the
            ' stored row use the same values.
            dtPG.Rows(0)("PrecoVenda") = Decimal.Round(CDec(dtPG.Rows(0)("PrecoVenda")), curDec.Unitario)
            dtPG.Rows(0)("PrecoVendido") = Decimal.Round(CDec(dtPG.Rows(0)("PrecoVendido")), curDec.Unitario)

            Yes = CalcRowItem(dtPG.Rows(0), dgr)

            If Yes Then

                ' The first product found supplies the table's structure through a copy.
                If dtItens.Columns.Count = 0 Then
                    dtItens = dtPG.Copy
                Else
                    ' Grid row Record maps to table row Record-1. For Record 3 with 2 table rows,
                    ' 2 > 2 is false and the row is imported as index 2; with 5 rows, the matching
                    ' columns of row 2 are overwritten.
                    Dim inart As Boolean = dtItens.Rows.Count > Record - 1
                    If Not inart Then 'Adiciona
                        dtItens.ImportRow(dtPG.Rows(0))
                    Else
                        For Each dr As DataColumn In dtPG.Columns
                            If dtItens.Columns.Contains(dr.ColumnName) Then
                                dtItens.Rows(Record - 1)(dr.ColumnName) = dtPG.Rows(0)(dr.ColumnName)
                            End If
                        Next
                    End If
                End If

                For Each nCol As DataGridViewColumn In dgr.DataGridView.Columns
                    ' Every grid column must exist in the query result, since the DataRow indexer
                    ' throws for a missing column.
                    dgr.Cells(nCol.Name).Value = dtPG.Rows(0)(nCol.Name)
                Next

                OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
                If RatearFrete(0) Then
                    RecalItens()
                    OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
                End If

                CalcValorPedido()

            Else

                ' On a failed check, the tooltip reason moves into the control's tag and the cell
                ' returns to its normal look.
                TagXml.SetAttributeValue("msg", dgr.Cells("Codigo").ToolTipText)
                sender.Tag = TagXml.ToString
                dgr.Cells("Codigo").ToolTipText = ""
                dgr.Cells("Codigo").Style.ForeColor = dgr.DefaultCellStyle.ForeColor

            End If

            dtPG.Clear()
            dtPG = Nothing
        Else
            TagXml.SetAttributeValue("msg", "Não é possivel inserir produto com Preço de Compra R$ 0,00.")
            sender.Tag = TagXml.ToString
            Yes = False
        End If

        Return Yes

    End Function

    ''' <summary>
    ''' Selects the row while validating. An invalid tax setup returns False, marks Codigo red with
    ''' the reason, and still calculates the discount. A CFOP failure is expanded into detail built
    ''' from MovimentoNr, Operacao and Uso.
    ''' </summary>
    Private Function CalcRowItem(dri As DataRow, dgr As DataGridViewRow) As Boolean
        Dim isOK As Boolean = True

        dgr.Selected = True
        Mula.var = ""
        If Not Fiscal.TributacaoItemValida(dri, dtRemet.Rows(0), dtAdqui.Rows(0), False, 0) Then

            If Mula.var.ToLower = "cfop" Then
                Dim PedCFOP = {Controls("MovimentoNr").Text, Controls("Operacao").Text, Controls("Uso").Text}
                Mula.var = Fiscal.DetalhaCFOP(PedCFOP, dri, dtRemet.Rows(0), dtAdqui.Rows(0))
            End If
            dgr.Cells("Codigo").ToolTipText = Mula.var
            dgr.Cells("Codigo").Style.ForeColor = ColorStop
            CalcDesconto(dri, dgr)
            isOK = False

        Else
            ' Here the price check only warns: its result is ignored, and any message just marks
            ' ADesconto red before the line is calculated.
            Fiscal.PrecoVendidoValida(dri, dtAdqui.Rows(0), dtEventos.Rows(0), CDec(dri("PrecoVendido")), "Qtde", Convert.ToInt32(clsPerson.VMC), 0, False)
            If Mula.var <> "" Then dgr.Cells("ADesconto").ToolTipText = Mula.var : Mula.var = "" : dgr.Cells("ADesconto").Style.ForeColor = ColorStop
            CalcLinha(dri, dgr, 0D)

        End If

        Mula.var = ""

        ' Lead time is computed only when MovimentoNr is "0".
        If XETag.Text(Controls("MovimentoNr")) = "0" Then VDLeadTime(dgr, dri)

        dgr.Selected = False

        Return isOK
    End Function

End Class
