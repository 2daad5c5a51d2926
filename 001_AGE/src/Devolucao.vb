' Drives a purchase-return order form whose item grid is backed by in-memory DataTables and
' checked against the database. Load first checks the user's rights, builds the grids and reads
' the column index sets from tag attributes. Later handlers depend on those fields. Function keys
' are routed from ProcessCmdKey to TeclasAcao, which saves, cancels or calls DeleteForm. Grid
' edits go through the Pos* and GetCodigo handlers. Each one checks a typed value against the
' matching dtItens row, which sits one index below its grid row because grid row 0 holds no item.
Imports System.Data.SqlClient
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Runtime.InteropServices
Imports System.Xml.Linq
Imports ETL
Imports DBSQL
Imports OForm
Imports OGrid
Imports NFe
Imports Fiscal
Imports System.Linq
Imports Galdenix
Imports MeGrid
Imports _1C
Imports ACBrLib.NFe
Imports ACBrLib.Core.NFe
Imports System.ComponentModel
Imports System.Data.SqlTypes
Imports AGENFe
Imports AGEDeclares
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Collections

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Devolucao
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes the base Dispose run even when disposing the component container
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'Devolucao
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.White
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(311, 236)
        Me.ControlBox = False
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.ForeColor = System.Drawing.Color.Black
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "Devolucao"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Devolução de Compra"
        Me.ResumeLayout(False)

    End Sub

    ''' <summary>
    ''' Runs only the designer setup; access rights, grids and column sets are prepared later in
    ''' Devolucao_Load.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Filled in FormAcessos through GetAcesso. Its Ler, Gravar and Excluir values gate reading,
    ''' saving and deleting throughout the form.
    ''' </summary>
    Private clsAcesso As AGEClass.Acessocls
#Region "Declares"
    Private Noticia As New ErrorProvider()
    Private clsPerson As New AGE.Comercial.PVPerson
    Private clsGrupo As New AGE.Comercial.CFOPGrupo
    Private TTipForm As New ToolTip With {.IsBalloon = True}
    Private FGrade As MeGrid.Grid
    Private fgDocs As MeGrid.Grid
    Private ColorStop As Color = Color.Red
    Private drAcesso As DataRow
    ''' <summary>
    ''' ItensRows is the row count passed to InitGrade. nRowItens is the offset between a grid row
    ''' and its dtItens row, so grid row 3 maps to dtItens row 2.
    ''' </summary>
    Private ItensRows As Integer = 25
    Private nRowItens As Integer = 1
    ''' <summary>
    ''' Index of the "Qtde" column, read in Load once the grid exists; PosPrecoVendido passes that
    ''' column's name to the price check.
    ''' </summary>
    Private ColQtde As Integer
    Private vRateio As Decimal = 0
    ''' <summary>
    ''' These three index sets are deferred LINQ queries built in Load, so they are re-evaluated
    ''' against the grid's columns each time they are enumerated.
    ''' </summary>
    Private colsPedido As IEnumerable(Of Integer)
    Private colsUp As IEnumerable(Of Integer)
    Private colsNoUp As IEnumerable(Of Integer)
    Private panelAcionadores As New Dictionary(Of IntPtr, IntPtr)
    ''' <summary>
    ''' dtPedido row 0 supplies the delete keys, while row 0 of dtAdqui, dtRemet and dtEventos feeds
    ''' the price checks and item queries, so those rows must be loaded before the handlers run.
    ''' </summary>
    Private dtPedido As New DataTable
    Private dtItens As New DataTable
    Private dtDocs As New DataTable
    Private dtPlano As New DataTable
    Private dtEventos As New DataTable
    Private dtAdqui As New DataTable
    Private dtRemet As New DataTable
    ''' <summary>
    ''' DeleteForm only allows deletion when the order's three-digit status code occurs in this
    ''' string.
    ''' </summary>
    Private Shared ReadOnly StatusCarteira As String = AGENFe.StatusCarteira
#End Region

#Region "FormAcoes"
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        ' F1 through F11 are intercepted for the form; F12 is outside the range and falls through
        ' to the base handling.
        If keyData >= Keys.F1 And keyData < Keys.F12 Then
            'Call back F1..F11 KeyEvents to All Forms
            TeclasAcao(keyData)
            ' Returning True marks the key as handled, so the focused control never sees it.
            Return True
        ElseIf keyData = Keys.Back Then
            'Call back Anything Object Not Focused
            Return MyBase.ProcessCmdKey(msg, keyData)
        ElseIf keyData = (Keys.F4 Or Keys.Alt) Then
            ' Alt+F4 closes through MeClose with the control named "MeClose" instead of the
            ' default close.
            MeClose(Me.Controls.Item("MeClose"))
            Return True
        Else
            Return MyBase.ProcessCmdKey(msg, keyData)
        End If
    End Function
    ''' <summary>
    ''' F2, F4 and F6 have empty cases, and F8 to F10 have none, so those keys are swallowed without
    ''' effect.
    ''' </summary>
    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F1 'Ajuda do Sistema
                ' The form caption becomes the help search term, with spaces turned into plus
                ' signs: "Devolução de Compra" becomes "Devolução+de+Compra".
                Process.Start("https://support.example/support/search/solutions?sortBy=relevance&term=" & Replace(Me.Text, " ", "+"))
            Case Keys.F2
            Case Keys.F3 'Cancelar Edição
                CancelInput()
            Case Keys.F4
            Case Keys.F5 'Gravar
                ' Saving by key runs only when Gravar equals exactly 1.
                If clsAcesso.Gravar = 1 Then
                    UPDateForm(True)
                End If
            Case Keys.F6
            Case Keys.F7 'Excluir Pedido
                If clsAcesso.Excluir = 1 Then
                    DeleteForm()
                End If
            Case Keys.F11 'Acionador Suporte Local
                ' The F11 support hook does anything only while a debugger is attached; it fills
                ' the DDE control of a new Programador with "Name,Name,".
                If Debugger.IsAttached Then
                    With New Programador
                        .Controls("DDE").Text = String.Concat(Me.Name, ",", Me.Name, ",")
                    End With
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Returns the number of rows deleted, or 0. The guards run in order (rights, connection,
    ''' active control, pending notices, status), and any failed guard returns 0 without a message.
    ''' </summary>
    Private Function DeleteForm() As Integer
        If (clsAcesso.Excluir = 0) Then Return 0
        If Not DBSQL.Funcs.CheckConnect Then Return 0
        If Not VDActiveControl() Then Return 0
        If ExistNoticia(True) Then Return 0
        ' The status text is converted to a number and padded to three digits, so "5" is checked
        ' as "005". The text must be numeric, and PedidoNr must be non-empty.
        If StatusCarteira.Contains(String.Format("{0:000}", CDec(Me.Controls("ComprovanteStatus").Text))) And Not String.IsNullOrEmpty(Me.Controls("PedidoNr").Text) Then
        Else
            Return 0
        End If
        ' Item1 holds the affected-row count, Item2 the message shown to the user and Item3 the
        ' exception detail that is written to the log.
        Dim Resultado = (0, "", "")
        If MessageBox.Show("Deseja realmente excluir o Pedido?", "Exclusão Pedido", MessageBoxButtons.YesNo) = DialogResult.No Then
            Me.Controls("PedidoNr").Focus()
            Return Resultado.Item1
        End If
        ' The three deletes run as one batch, child rows first: document references, then items,
        ' then the order header. The order matters if the tables reference each other.
        Dim SQLDelete As String = String.Format("Delete From PedidoDocRef Where MovimentoNr=@MovimentoNr And PVendaNr=@PVendaNr And ColaboradorNr=@ColaboradorNr And Serie=@Serie And PedidoNr=@PedidoNr" & vbCrLf &
                                                " Delete From PedidoVItem Where Serie=@Serie And PedidoNr=@PedidoNr" &
                                                "{0} Delete From PedidoVenda Where Serie=@Serie And PedidoNr=@PedidoNr", vbCr)
        ' Every key comes from dtPedido row 0, so a loaded order is required here.
        Dim sqlParameters As New List(Of SqlParameter) From {
            New SqlParameter("@Serie", dtPedido.Rows(0).Item("Serie")),
            New SqlParameter("@PedidoNr", dtPedido.Rows(0).Item("PedidoNr")),
            New SqlParameter("@MovimentoNr", dtPedido.Rows(0).Item("MovimentoNr")),
            New SqlParameter("@PVendaNr", dtPedido.Rows(0).Item("PVendaNr")),
            New SqlParameter("@ColaboradorNr", dtPedido.Rows(0).Item("ColaboradorNr"))
        }
        ' The transaction is opened on the shared global connection, which CheckConnect verified
        ' above; all three deletes commit or roll back together.
        Using trans As SqlTransaction = ETL.[Global].SQLConnect.BeginTransaction()
            Try
                Using q As New SqlCommand
                    With q
                        .CommandText = SQLDelete
                        .Connection = ETL.[Global].SQLConnect
                        .Transaction = trans
                        .Parameters.AddRange(sqlParameters.ToArray)
                        ' For a batch, ExecuteNonQuery returns the total rows affected across all
                        ' statements, so 0 means nothing matched.
                        Resultado.Item1 = .ExecuteNonQuery
                        ' This exception is caught just below: the transaction is rolled back and
                        ' this text becomes the user message.
                        If Resultado.Item1 = 0 Then Throw New AGEClass.DataException("Não foi possível excluir Pedido de Devolução.")
                    End With
                End Using
                trans.Commit()
                Resultado.Item2 = "Pedido excluído"
            Catch wEx As AGEClass.DataException
                trans.Rollback()
                Resultado.Item1 = 0
                Resultado.Item2 = wEx.Message
            Catch ex As Exception
                trans.Rollback()
                Resultado.Item1 = 0
                Resultado.Item2 = "Não foi possível excluir Pedido de Devolução."
                Resultado.Item3 = ex.Message
            End Try
        End Using
        If Resultado.Item2 <> "" Then
            MessageBox.Show(Resultado.Item2, Me.Text, MessageBoxButtons.OK,
                    MessageBoxIcon.Information)
        End If
        ' Only unexpected errors reach the log, because a DataException leaves Item3 empty.
        If Resultado.Item3 <> "" Then
            DGCodes.AGESaveLog($"{Me.Name}-DeleteForm", Resultado.Item2, Resultado.Item3)
        End If
        ' On success CancelInput clears the form; on failure focus returns to the order number.
        If Resultado.Item1 > 0 Then
            CancelInput()
        Else
            Me.Controls("PedidoNr").Focus()
        End If
        Return Resultado.Item1
    End Function

#Region "Events"
    Private Sub Devolucao_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        ' Publishes this window's handle, as text, on the MDI's DDE control each time the form is
        ' activated.
        AGEMDI.DDE.Text = CStr(CInt(Me.Handle))
        ' Toolbar flags follow the user's rights; the last one needs both save and delete rights.
        Aplicacao.MenuBotoes(clsAcesso.Gravar <> 0, 1, 1, clsAcesso.Excluir <> 0, 0, clsAcesso.Gravar <> 0 And clsAcesso.Excluir <> 0)
        ' MovimentoNr must hold integer text, or CType throws during activation.
        Dim npedido = CType(Me.Controls("MovimentoNr").Text, Integer)
        AUTIOSQL.CurDecimal(npedido)
    End Sub
    Private Function FormAcessos() As Boolean
        With New AGE.QSQL.UserApl
            drAcesso = .GetAcesso(AGEClass.APLcls.APLNr, Me.Name, EPC.UserNr, clsAcesso)
        End With
        ' Access needs an access row and a Ler value greater than zero.
        Return drAcesso IsNot Nothing And clsAcesso.Ler > 0
    End Function
    Private Sub Devolucao_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não liberado a este Formulário.", Me.Text, MessageBoxButtons.OK,
                    MessageBoxIcon.Information)
            Me.Close()
            Return
        End If
        ' If XESeletor fails, the form closes before any grid setup.
        If Not OForm.Funcs.XESeletor(Controls, Me.Name.ToString) Then
            Me.Close()
            Return
        End If
        Dim RGB As Size
        ' The dkDocs background is loaded from the file named in its tag's "image" attribute,
        ' under the \Recursos\ folder.
        Me.Controls.Item("dkDocs").BackgroundImage = OForm.Funcs.LoadImage(XETag.Attribute(Me.Controls.Item("dkDocs"), "image"), RGB, "\Recursos\")
        AUTIOSQL.CurDecimal(0)
        SetUSer()
        SetComps()
        fgDocs = CType(Me.Controls.Find("fgDocs", True).FirstOrDefault, MeGrid.Grid)
        FGrade = CType(Me.Controls.Find("dgdados", True).FirstOrDefault, MeGrid.Grid)
        ' The DataError handler cancels every grid data error, so no default error dialog appears.
        AddHandler FGrade.DataError, AddressOf DG_DataError
        InitGrade(ItensRows)
        ' Read after InitGrade, because it needs the grid's "Qtde" column.
        ColQtde = FGrade.Columns("Qtde").Index
        InitDefault()
        AddHandler FGrade.CellValidating, AddressOf OGrid.Funcs.CellValidating
        Dim colsupTag As String = XETag.Attribute(FGrade, "colsup")
        ' The "colsup" tag is a comma list of column names turned into indexes; for example
        ' "Qtde,PrecoVendido" yields the indexes of those two columns.
        colsUp = CType(FGrade.Columns, IEnumerable).OfType(Of DataGridViewColumn).Where(Function(Col) colsupTag.Split(","c).Contains(Col.Name)).[Select](Function(Col) Col.Index)
        ' colsPedido holds the columns whose "insert" attribute equals ".pv.".
        colsPedido = CType(FGrade.Columns, IEnumerable).OfType(Of DataGridViewColumn).Where(Function(Col) XECol.Attribute(Col, "insert") = ".pv.").[Select](Function(Col) Col.Index)
        Dim colsnoupTag As String = XETag.Attribute(FGrade, "colsnoup")
        colsNoUp = CType(FGrade.Columns, IEnumerable).OfType(Of DataGridViewColumn).Where(Function(Col) colsnoupTag.Split(","c).Contains(Col.Name)).[Select](Function(Col) Col.Index)
    End Sub
    Private Sub DG_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        e.Cancel = True
    End Sub

#End Region
#End Region
#Region "Construct Form"
    ''' <summary>
    ''' The sender tag's Show element lists panel names. With "pnA,pnB,pnC", pnA is brought to the
    ''' front and shown, pnB and pnC are hidden, and pnA's handle is returned.
    ''' </summary>
    Private Function ShowControlForm(sender As Control) As IntPtr
        Dim xmlShows As XElement = New XElement(XElement.Parse(sender.Tag.ToString()))
        Dim CtrlShows As String() = xmlShows.Element("Show").Value.Split(","c)
        Dim pnShow As Control = Me.Controls.Item(CtrlShows(0))
        pnShow.BringToFront()
        pnShow.Visible = True
        For SeqShow = 1 To CtrlShows.Count - 1
            Me.Controls.Item(CtrlShows(SeqShow)).Visible = False
        Next
        Return pnShow.Handle
    End Function
    ''' <summary>
    ''' Focus moves to the caption label first so the grid leaves edit mode, then columns are
    ''' filtered by the button's relation and the view is switched.
    ''' </summary>
    Private Function ShowComercial(sender As Galdenix.Button) As Boolean
        Me.Controls("lbCaption").Focus()
        DGVVFCols(XETag.Attribute(sender, "relation"))
        ShowControlForm(sender)
        SetbrVisoes(sender)
        FGrade.EnterLeave = False
        Dim currCell = FGrade.CurrentCell
        If currCell Is Nothing Then
            FGrade.CurrentCell = FGrade.Item(FGrade.FirstDisplayedCell.ColumnIndex, 1)
        Else
            ' Row 0 is never selected; a current cell on row 0 moves to row 1, the first item row.
            FGrade.CurrentCell = FGrade.Item(FGrade.FirstDisplayedCell.ColumnIndex, IIf(currCell.RowIndex = 0, 1, currCell.RowIndex))
        End If
        Return True
    End Function
    Private Function ShowDocs(sender As Galdenix.Button) As Boolean
        Me.Controls("lbCaption").Focus()
        ShowControlForm(sender)
        SetbrVisoes(sender)
        Return True
    End Function
    ''' <summary>
    ''' Aligns the brVisoes marker with the clicked button and records that button's name in the
    ''' marker's tag.
    ''' </summary>
    Private Sub SetbrVisoes(cmd As Galdenix.Button)
        With Me.Controls("brVisoes")
            .Height = cmd.Height
            .Top = cmd.Location.Y
        End With
        XETag.SetAttribute(Me.Controls("brVisoes"), "tag", cmd.Name)
        Me.Controls("LineFocus").Visible = False
    End Sub
    ''' <summary>
    ''' Any pending edit is cancelled first, and CellValidating is detached while visibility
    ''' changes, so hiding columns does not validate half-typed values.
    ''' </summary>
    Private Sub DGVVFCols(tagvalue As String)
        If Not FGrade.CurrentCell Is Nothing Then
            If FGrade.CurrentCell.IsInEditMode Then
                FGrade.CancelEdit()
                FGrade.EndEdit()
            End If
        End If
        RemoveHandler FGrade.CellValidating, AddressOf OGrid.Funcs.CellValidating
        FGrade.EnterLeave = False
        ' Only the columns whose "relation" matches tagvalue end up visible; all others are hidden
        ' first.
        Dim Desativadas As IEnumerable(Of DataGridViewColumn) = OGrid.Funcs.SelectCols(FGrade, "relation", tagvalue)
        For Each Col As DataGridViewColumn In FGrade.Columns
            Col.Visible = False
        Next
        For Each Col In Desativadas
            Col.Visible = True
        Next
        FGrade.EnterLeave = True
        AddHandler FGrade.CellValidating, AddressOf OGrid.Funcs.CellValidating
    End Sub
    ''' <summary>
    ''' Stamps the current user into the three user fields and the current time, with milliseconds,
    ''' into both timestamps.
    ''' </summary>
    Private Sub SetUSer()
        For Each usr In {"UsuarioNr", "UserCad", "UserAlt"}
            Me.Controls(usr).Text = ETL.[Global].keyUserNr
        Next
        Me.Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Me.Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub
    ''' <summary>
    ''' Accepts the quantity only up to the row's QTPedido. With 10 ordered, entering 8 is stored
    ''' and the row recalculated; entering 12 returns False and leaves the data unchanged.
    ''' </summary>
    Private Function PosQtde(sender As Control, dgr As DataGridViewRow) As Boolean
        Dim qtde As Decimal = CType(sender.Text, Decimal)
        Dim dr As DataRow = dtItens.Rows(dgr.Index - 1)
        Dim calRow As Boolean = qtde <= dr("QTPedido")
        If calRow Then
            dr(sender.Name) = qtde
            RecalLinha(dgr, 0)
            ' AcceptChanges clears the row state after recalculation, so the edit is not left
            ' pending.
            dr.AcceptChanges()
        End If
        Return calRow
    End Function
    Private Function PosPrecoVendido(sender As Control, dgr As DataGridViewRow) As Boolean
        Dim preco = CType(sender.Text, Decimal)
        Dim dr As DataRow = dtItens.Rows(dgr.Index - 1)
        ' Nonzero from PrecoVendidoValida means the price is allowed; the check also receives the
        ' event and acquirer rows and the quantity column name.
        Dim calRow As Boolean = Fiscal.PrecoVendidoValida(dr, dtAdqui.Rows(0), dtEventos.Rows(0), preco, dgr.DataGridView.Columns(ColQtde).Name, Convert.ToInt32(clsPerson.VMC), 0, False) <> 0
        If calRow Then
            dr("PrecoVendido") = preco
            ' ADesconto is copied back from the data row after the price check, then the cell's
            ' warning tooltip and color are reset.
            dgr.Cells("ADesconto").Value = dr("ADesconto")
            RecalLinha(dgr, 0)
            dgr.Cells("ADesconto").ToolTipText = ""
            dgr.Cells("ADesconto").Style.ForeColor = dgr.DefaultCellStyle.ForeColor
        Else
            ' On rejection, any message left in Mula.var is stored as the "msg" attribute of the
            ' editor's XML tag. Mula.var is then cleared in every case so it cannot leak into the
            ' next check.
            If Mula.var <> "" Then
                Dim xmlEvento As XElement = New XElement(XElement.Parse(sender.Tag.ToString()))
                xmlEvento.SetAttributeValue("msg", Mula.var)
                sender.Tag = xmlEvento.ToString()
            End If
        End If
        Mula.var = ""
        Return calRow
    End Function
    Private Function PosDesconto(sender As Control, dgr As DataGridViewRow) As Boolean
        ' Uses nRowItens instead of a literal 1 to map the grid row to dtItens; both give the same
        ' row.
        Dim seqdr As Integer = dgr.Index - nRowItens
        Dim desconto = CType(sender.Text, Decimal)
        Dim vdescto As Decimal = 0
        ' DescontoItem returns nonzero when the discount is accepted for the row's "Qtde"; only
        ' then is ADesconto stored and the row recalculated.
        Dim calRow As Boolean = Fiscal.DescontoItem(dtItens.Rows(seqdr), "Qtde", desconto, vdescto, Convert.ToInt32(clsPerson.VMC), 1) <> 0
        If calRow Then
            dtItens.Rows(seqdr)("ADesconto") = desconto
            RecalLinha(dgr, 0)
            dgr.Cells("ADesconto").ToolTipText = ""
            CType(Me.Controls("dgDados"), MeGrid.Grid).ChangeForeColor(dgr.DataGridView.RowsDefaultCellStyle.ForeColor)
        End If
        Return calRow
    End Function

    ''' <summary>
    ''' Looks up a product by the typed code and fills both the grid row and dtItens; returns False
    ''' when the query is missing, the code is not found or the row calculation fails.
    ''' </summary>
    Private Function GetCodigo(sender As Control, dgr As DataGridViewRow) As Boolean
        Dim calRow As Boolean = False
        Dim sell As New XElement(XElement.Parse(sender.Tag.ToString()))
        Dim xmlsel As XElement = New XElement(sell.Element("Geti"))
        ' GetQuery returns the SQL in element 0 and the parameter list in element 1; empty SQL
        ' ends the lookup.
        Dim cSQL As String() = DBSQL.Funcs.GetQuery(Me.Name, xmlsel.@query, xmlsel.@number)
        If cSQL(0) = "" Then Return False
        ' A price-table filter is added only when TabelaPrecoNr is neither empty nor "-1". The
        ' xWhere control serves as scratch text and is cleared right after its text is substituted
        ' for "@xWhere".
        If Me.Controls("TabelaPrecoNr").Text <> "" And Me.Controls("TabelaPrecoNr").Text <> "-1" Then
            Me.Controls("xWhere").Text = " Where PD.Codigo=@Codigo And TI.TabelaPrecoNr=@TabelaPrecoNr"
        Else
            Me.Controls("xWhere").Text = " Where PD.Codigo=@Codigo"
        End If
        cSQL(0) = Replace(cSQL(0), "@xWhere", Me.Controls("xWhere").Text)
        Me.Controls("xWhere").Text = ""
        Dim dtsParameters As New List(Of DataRow)
        Dim sqlParameters As New List(Of SqlParameter)
        ' Query parameters are resolved from the sender and acquirer rows, then @Codigo is added
        ' from the typed text.
        dtsParameters.AddRange({dtRemet.Rows(0), dtAdqui.Rows(0)})
        sqlParameters = StringDataRowParameters(cSQL(1), dtsParameters)
        sqlParameters.Add(New SqlParameter("@Codigo", sender.Text.ToString))

        Dim dtItem As New DataTable
        Using ada As New SqlDataAdapter(cSQL(0), ETL.[Global].SQLConnect)
            ada.SelectCommand.Parameters.AddRange(sqlParameters.ToArray)
            ada.Fill(dtItem)
        End Using
        Dim nItem As Integer = 0
        Dim ida = dgr.Index
        calRow = dtItem IsNot Nothing AndAlso dtItem.Rows.Count > 0
        If Not calRow Then
            ' When nothing is found, the grid row is restored from its existing dtItens row so the
            ' typed code is undone; this needs every grid column to exist in dtItens.
            If dtItem.Rows.Count = 0 AndAlso ida >= 1 AndAlso ida <= dtItens.Rows.Count Then
                For Each col As DataGridViewColumn In dgr.DataGridView.Columns
                    dgr.Cells(col.Name).Value = dtItens.Rows(ida - 1)(col.Name)
                Next
            End If
            Return calRow
        Else
            ' The first item found gives dtItens its schema. A row past the end is imported, and
            ' an existing row has only the shared columns overwritten.
            If dtItens.Columns.Count = 0 Then
                dtItens = dtItem.Copy
            Else
                If dtItens.Rows.Count <= ida - 1 Then
                    dtItens.ImportRow(dtItem.Rows(0))
                Else
                    For Each col As DataColumn In dtItem.Columns
                        If dtItens.Columns.Contains(col.ColumnName) Then dtItens.Rows(ida - 1)(col.ColumnName) = dtItem.Rows(0)(col.ColumnName)
                    Next
                End If
            End If
            ' Every grid column must be present in the query result, or this copy throws.
            For Each col As DataGridViewColumn In dgr.DataGridView.Columns
                dgr.Cells(col.Name).Value = dtItem.Rows(0)(col.Name)
            Next
            Dim rc As (Boolean, String) = (False, "")
            ' CalcRowItem returns success and a message. Success recalculates the order total;
            ' failure marks the code cell red with the message as its tooltip.
            rc = CalcRowItem(dtItem.Rows(0), dgr)
            If rc.Item1 Then
                CalcValorPedido()
                dgr.Cells("Codigo").ToolTipText = ""
                dgr.Cells("Codigo").Style.ForeColor = dgr.DefaultCellStyle.ForeColor
            Else
                dgr.Cells("Codigo").ToolTipText = rc.Item2
                dgr.Cells("Codigo").Style.ForeColor = ColorStop
            End If
            dtItem.Clear()
            dtItem.Dispose()
            Return rc.Item1
        End If
    End Function
#End Region

End Class
