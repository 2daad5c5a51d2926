' A Windows Forms window for managing invoices. InitializeComponent only sets the bare window
' properties and adds no controls. The panels, grids and labels used later (Header, Dialog,
' FGrade, dgHeader, HGrade, GridStyle) are looked up by name at load, and only after
' Funcs.XESeletor and SetComps succeed. Key presses in either grid are recorded by DG_KeyDown and
' then steer the scroll fix-up in HeaderCellPaint. Function keys pass through ProcessCmdKey to
' TeclasAcao. Other routines read NF-e folder settings, generate missing receivable titles, and
' summarise the filled search fields.
Imports Galdenix
Imports Frags.Button
Imports System.Data.SqlClient
Imports FenvaRa
Imports System.Text
Imports ACBrLib.Core.DFe
Imports OForm

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class GestaoNF
    Inherits System.Windows.Forms.Form

    Public Sub New()
        Me.InitializeComponent()
    End Sub

    'Descartar substituições de formulário para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally makes the base class release the window even if disposing the component
        ' container throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Exigido pelo Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'OBSERVAÇÃO: o procedimento a seguir é exigido pelo Windows Form Designer
    'Pode ser modificado usando o Windows Form Designer.  
    'Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        SuspendLayout()
        ' 
        ' GestaoNF
        ' 
        AutoScaleMode = AutoScaleMode.None
        BackColor = Color.White
        BackgroundImageLayout = ImageLayout.None
        ClientSize = New Size(279, 122)
        ControlBox = False
        DoubleBuffered = True
        Font = New Font("Microsoft Sans Serif", 10F)
        ForeColor = Color.Black
        FormBorderStyle = FormBorderStyle.None
        Margin = New Padding(4)
        Name = "GestaoNF"
        StartPosition = FormStartPosition.Manual
        Text = "Gestão Notas Fiscais"
        ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Holds the last key pressed in either grid, with modifier bits included; HeaderCellPaint
    ''' compares it with Keys.Right and Keys.Left, so Shift+Right or Ctrl+Left matches neither and
    ''' causes no header scroll.
    ''' </summary>
    Dim keyDirection As Keys
    Dim WColResize As Integer = Nothing
    Dim HGrade As Windows.Forms.Label
    Dim nRowSelect As Integer = Nothing
    ''' <summary>
    ''' Set by GetParametros: PastaConfig is the DFe folder beneath the startup path, and PastaXML
    ''' is resolved against the startup path unless the stored value is already absolute.
    ''' </summary>
    Dim PastaConfig As String
    Dim PastaXML As String
    Dim PastaLogo As String
    Dim pathExcel As String = ""
    ''' <summary>
    ''' Integer values copied from PCancelamentoNFe and PCorrecaoNFe by GetParametros; they stay 0
    ''' until it runs.
    ''' </summary>
    Dim PCancelamento As Integer = 0
    Dim PCorrecao As Integer = 0
    Dim nPesquisa As String = ""
    ''' <summary>
    ''' Search results; FGrade_RowEnter returns at once while this table is empty.
    ''' </summary>
    Dim dtPesquisa As New DataTable
    Dim dtEmpresa As New DataTable
    Dim dtDoc As New DataTable
    Dim dsChart As New DataSet
    Dim TTForm As New ToolTip
    Dim clsPesquisa As New AGEClass.AGEPesquisa
    Dim clsQuery As New AGEClass.AGEQuery
    Dim clsPerson As New Comercial.PVPerson
    Dim clsEveNFe As New Fiscal.NFeEventos
    Dim FGrade As MeGrid.Grid
    Dim dgHeader As MeGrid.Grid

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            ' CreateParams is read when the window handle is created, so the extra extended style
            ' bit ORed in here applies from the window's creation.
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or &H2000000
            Return cp
        End Get
    End Property

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Select Case True
            ' Keys.F1 to Keys.F11 are consecutive values and a modifier adds high bits to keyData,
            ' so only unmodified F1 to F11 land here; all of them are consumed (True) even when
            ' TeclasAcao does nothing for them, while F12 and modified keys fall through to the
            ' base class.
            Case keyData >= Keys.F1 And keyData <= Keys.F11
                TeclasAcao(keyData)
                Return True
            Case keyData = Keys.Back
                Return MyBase.ProcessCmdKey(msg, keyData)
            ' Tab is redirected only when the focused control is exactly a TextBox or
            ' Galdenix.Button (GetType Is does not match subclasses) and its XML tag has a
            ' non-empty tabfocus; that name is searched among the parent's controls and their
            ' children, and returning True skips the normal tab order.
            Case keyData = Keys.Tab
                Dim ctl As Control = Control.FromHandle(msg.HWnd)
                Dim tipoCtl As Type = ctl.GetType
                If tipoCtl Is GetType(Galdenix.Button) OrElse tipoCtl Is GetType(TextBox) Then
                    Dim tabFocus As String = XETag.Attribute(ctl, "tabfocus")
                    If tabFocus <> "" Then
                        Dim nextCtl As Control = ctl.Parent.Controls.Find(tabFocus, True).FirstOrDefault
                        nextCtl.Focus()
                        Return True
                    End If
                End If
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' Of the keys passed in, only F3 and F11 act: F3 resets the header through CancelInput, and
    ''' F11, only with a debugger attached, opens ETL.Programador with this form's name written into
    ''' its DDE control.
    ''' </summary>
    Private Sub TeclasAcao(Tecla As Keys)
        Select Case Tecla
            Case Keys.F3
                CancelInput()
                'chamada do programador
            Case Keys.F11
                If Debugger.IsAttached Then
                    Dim oProg = New ETL.Programador
                    oProg.Controls("DDE").Text = Me.Name & "," & Me.Name & ","
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Runs on every activation, so the window text and the MenuBotoes state are reapplied whenever
    ''' the user returns; FormClosed sets the same six arguments back to zero.
    ''' </summary>
    Private Sub GestaoNF_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        SetWindowText(tbForms.Rows(0)(0), Me.Handle)
        MenuBotoes(0, 0, 1, 0, 0, 0)
    End Sub

    Private Sub GestaoNF_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Each failure closes the form before any lookup below runs; the Find calls search nested
        ' controls, so the grids and label may sit inside panels.
        If Not Funcs.XESeletor(Me.Controls, Me.Name.ToString) Then
            Close()
        ElseIf Not SetComps() Then
            Close()
        Else
            clsPesquisa.ClassInit()
            FGrade = CType(Me.Controls.Find("FGrade", True).FirstOrDefault, MeGrid.Grid)
            dgHeader = CType(Me.Controls.Find("dgHeader", True).FirstOrDefault, MeGrid.Grid)
            ' Both grids send KeyDown to DG_KeyDown, so HeaderCellPaint sees the last arrow key
            ' whichever grid had focus.
            AddHandler dgHeader.CellPainting, AddressOf HeaderCellPaint
            AddHandler dgHeader.KeyDown, AddressOf DG_KeyDown
            GridHelper.GetSetGridSyncDown(Controls("Result"))
            AddHandler FGrade.KeyDown, AddressOf DG_KeyDown
            HGrade = CType(Me.Controls.Find("HGrade", True).FirstOrDefault, Windows.Forms.Label)
            ' The label's parent height is stored in its tag as defaultvalue at load, before
            ' anything else resizes the container.
            XETag.SetAttribute(HGrade, "defaultvalue", HGrade.Parent.Height)

            For Each chkBox As CheckedListBox In Me.Controls("Dialog").Controls.OfType(Of CheckedListBox)()
                AddHandler chkBox.LostFocus, AddressOf CheckListLost
                AddHandler chkBox.Leave, AddressOf CheckListLeave
                AddHandler chkBox.GotFocus, AddressOf CheckListFocus
            Next
            ' With forward, tab-stop-only, nested and wrap set, focus goes to the first tab stop
            ' following Header in nested tab order, which is inside Header when it holds one.
            Me.SelectNextControl(Me.Controls("Header"), True, True, True, True)
        End If

    End Sub

    ''' <summary>
    ''' Leaving or losing focus clears the highlighted item without touching the check marks, and
    ''' gaining focus highlights item 0, so only the list in use shows a highlight.
    ''' </summary>
    Private Sub CheckListLeave(sender As Object, e As EventArgs)
        With DirectCast(sender, CheckedListBox)
            .SelectedIndex = -1
        End With
    End Sub

    Private Sub CheckListLost(sender As Object, e As EventArgs)
        With DirectCast(sender, CheckedListBox)
            .SelectedIndex = -1
        End With
    End Sub

    Private Sub CheckListFocus(sender As Object, e As EventArgs)
        With DirectCast(sender, CheckedListBox)
            .SelectedIndex = 0
        End With
    End Sub

    Private Function ShowBrowse(sender As Control) As Boolean
        Dim xeBrowse As New XElement(XElement.Parse(CType(Me.Controls("GridStyle"), Windows.Forms.Label).Tag))
        Dim fBrowse As New ETL.ETLBrowse
        With fBrowse
            .ShowInTaskbar = False
            .ShowBrowse(sender, xeBrowse, Nothing)
            .Dispose()
        End With

        Dim xeCTL As New XElement(XElement.Parse(sender.Tag.ToString))

        Return CType(xeCTL.Element("Browse").Attribute("choice").Value, String) = "true"
    End Function

    ''' <summary>
    ''' Lists every AGENFe.Retorno value as a row of display name and number for the same browse
    ''' window that ShowBrowse uses.
    ''' </summary>
    Private Function ShowStatus(sender As Control) As Boolean

        Dim dt = New DataTable
        dt.Columns.Add("Status", GetType(String))
        dt.Columns.Add("StatusNr", GetType(Int32))
        For Each value As Integer In [Enum].GetValues(GetType(AGENFe.Retorno))
            ' The integer reaches Enum.Parse as its numeric text, which Parse accepts, so the row
            ' gets that member's name with underscores turned to spaces; a member A_B with value 3
            ' becomes the row ("A B", 3).
            dt.Rows.Add(New Object() {[Enum].Parse(GetType(AGENFe.Retorno), value).ToString.Replace("_", " "), value})
        Next

        ' Sorting the DefaultView orders the browse by name, while the table's own rows stay in
        ' GetValues order.
        dt.DefaultView.Sort = "Status"

        Dim xeGridProp = New XElement(XElement.Parse(CType(Me.Controls("GridStyle"), Windows.Forms.Label).Tag))
        Dim fBrowse As New ETL.ETLBrowse
        With fBrowse
            .ShowInTaskbar = False
            .ShowBrowse(sender, xeGridProp, dt)
            .Dispose()
            ' The table is cleared only after ShowBrowse has returned, so it keeps its rows for
            ' the whole browse call.
            dt.Clear()
            dt.Dispose()
        End With

        Dim xeCTL As New XElement(XElement.Parse(sender.Tag.ToString))

        Return CType(xeCTL.Element("Browse").Attribute("choice").Value, String) = "true"
    End Function

    ''' <summary>
    ''' Always reports success; the binding itself is done by OForm.Controls.BindPropBool.
    ''' </summary>
    Private Function BindBool(sender As Check) As Boolean
        OForm.Controls.BindPropBool(sender)
        Return True
    End Function

    ''' <summary>
    ''' Draws one caption across clsPesquisa.colspan header columns: a column named like another
    ''' plus trailing underscores (Valor_ or Valor__ after Valor) paints the header text of the
    ''' column without them, starting at that column's left edge. Nothing is merged when colspan is
    ''' below 2, and columns up to fixedcol are skipped.
    ''' </summary>
    Private Sub HeaderCellPaint(sender As Object, e As DataGridViewCellPaintingEventArgs)
        If clsPesquisa.colspan < 2 Then Exit Sub
        If e.ColumnIndex > dgHeader.Columns(clsPesquisa.fixedcol).Index Then
            Dim realName = dgHeader.Columns(e.ColumnIndex).Name.TrimEnd("_")
            Dim index As Integer = dgHeader.Columns(realName).Index
            Try
                Dim oldsize As Integer = dgHeader.GetColumnDisplayRectangle(e.ColumnIndex, True).Width()
                ' With cutOverflow True the rectangle covers only the visible part, so differing
                ' widths mean the column is partly scrolled out, and the offset moves back by the
                ' visible width. If the column fits but its base column is off screen, the offset
                ' moves by that width in the direction of the last arrow key.
                If dgHeader.GetColumnDisplayRectangle(e.ColumnIndex, False).Width <> dgHeader.GetColumnDisplayRectangle(e.ColumnIndex, True).Width Then
                    dgHeader.HorizontalScrollingOffset -= oldsize
                Else
                    If Not dgHeader.Columns(realName).Displayed Then
                        If keyDirection = Keys.Right Then
                            dgHeader.HorizontalScrollingOffset += oldsize
                        ElseIf keyDirection = Keys.Left Then
                            dgHeader.HorizontalScrollingOffset -= oldsize
                        End If
                    End If
                End If
                Dim headerCell As Rectangle = dgHeader.GetCellDisplayRectangle(index, -1, True)
                Dim columnWidth As Integer = dgHeader.GetCellDisplayRectangle(e.ColumnIndex, -1, True).Width
                headerCell.X += 1
                headerCell.Y += 1
                headerCell.Height -= 2
                ' The width spans colspan columns using the painted column's width, less 2 pixels
                ' per column; for colspan 3 and 80-pixel columns it is 3*80 - 3*2 = 234.
                headerCell.Width = ((columnWidth * clsPesquisa.colspan) - (clsPesquisa.colspan * 2))
                Using bgBrush As New SolidBrush(dgHeader.Columns(index).HeaderCell.Style.BackColor)
                    e.Graphics.FillRectangle(bgBrush, headerCell)
                End Using
                headerCell.Y += 1
                TextRenderer.DrawText(e.Graphics, dgHeader.Columns(index).HeaderText, dgHeader.ColumnHeadersDefaultCellStyle.Font, headerCell, dgHeader.ColumnHeadersDefaultCellStyle.ForeColor)
            Catch ex As Exception
                Return
            End Try
        End If
    End Sub

    Private Sub DG_KeyDown(sender As Object, e As KeyEventArgs)
        keyDirection = e.KeyData
    End Sub

    ''' <summary>
    ''' The PVendaNr, PVenda and ES texts are captured before MomentoCarga and written back after
    ''' it, so the chosen order survives whatever the reload does to those fields.
    ''' </summary>
    Private Sub CancelInput()
        Dim oPanel = CType(Me.Controls("Header"), Panel)

        Dim oldPedido = New String() {oPanel.Controls("PVendaNr").Text, oPanel.Controls("PVenda").Text, oPanel.Controls("ES").Text}
        Dim oldInfo = New String() {"PVendaNr", "PVenda", "ES"}

        MomentoCarga()
        ' Focus goes to the last visible, enabled tab stop in Header's collection order, and
        ' Dialog's UsuarioNr is refilled with the current user number.
        Me.Controls("Header").Controls.OfType(Of Control).LastOrDefault(Function(c) c.Visible And c.Enabled And c.TabStop).Focus()
        Me.Controls("Dialog").Controls("UsuarioNr").Text = AGEDeclares.EPC.UserNr

        For indexC = 0 To oldInfo.Length - 1
            oPanel.Controls(oldInfo(indexC)).Text = oldPedido(indexC)
        Next
        ' MovimentoNr is parsed as Decimal and then rounded to Int32 with halves going to even
        ' ("2.5" gives 2, "3.5" gives 4); PosEscES runs last, so it sees the restored ES text.
        PosEscES(oPanel.Controls("ES"), Convert.ToInt32(CDec(oPanel.Controls("MovimentoNr").Text)))
    End Sub

    Private Sub MomentoCarga()
        ext.LoadMoment(Me, True)
    End Sub

    Private Function MeClose(sender As Galdenix.Button) As Boolean
        FError.Clear()
        Me.Close()
        Return True
    End Function

    ''' <summary>
    ''' CheckExitForm still needs ActiveControl, so it runs before MyBase.Dispose, and its
    ''' exceptions are swallowed so the remaining steps always run. Clipboard.Clear empties the
    ''' system clipboard, not only data this form placed there.
    ''' </summary>
    Private Sub GestaoNF_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Funcs.DelFormquery(Me.Name.ToString)
        Try
            CheckExitForm()
        Catch ex As Exception

        End Try
        Me.BackgroundImage = Nothing
        My.Computer.Clipboard.Clear()
        MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        Funcs.ExitForm()
    End Sub

    Private Sub CheckExitForm()
        If Me.ActiveControl Is Nothing Then Return
        ' Select Case on a Type matches exact types, so a control derived from TextBox takes the
        ' Else branch. For a TextBox the Funcs leave and validation handlers are detached from it;
        ' for a grid cell editor, CancelEdit discards the pending value before EndEdit leaves edit
        ' mode.
        Select Case Me.ActiveControl.GetType
            Case GetType(TextBox)
                RemoveHandler Me.ActiveControl.Leave, AddressOf Funcs.TextLeave
                RemoveHandler Me.ActiveControl.Validating, AddressOf Funcs.TextValidating
                RemoveHandler Me.ActiveControl.Validated, AddressOf Funcs.TextValidated

            Case GetType(DataGridViewTextBoxEditingControl)
                CType(Me.ActiveControl, DataGridViewTextBoxEditingControl).EditingControlDataGridView.CancelEdit()
                CType(Me.ActiveControl, DataGridViewTextBoxEditingControl).EditingControlDataGridView.EndEdit()

            Case Else

        End Select
    End Sub

    ''' <summary>
    ''' Hides whatever container holds the button; always returns True.
    ''' </summary>
    Private Function Closecc(sender As Galdenix.Button) As Boolean
        sender.Parent.Visible = False
        Return True
    End Function

    ''' <summary>
    ''' Only the first docseconfig row is used, and with no rows an error is shown and False is
    ''' returned. PastaConfig is built from the startup path rather than from the PastaConfigNFe
    ''' column.
    ''' </summary>
    Private Function GetParametros() As Boolean
        Dim errString As String = "", oTrue As Boolean = False
        Dim tbConfigNFe As New DataTable
        Dim cmdText As String = "select PastaConfigNFe,PastaSaidaNFe,ConexaoSeguraNFe,ValidarEsquemaNFe,TimeOutNFe,SalvarBDNFe,PCancelamentoNFe,PCorrecaoNFe from docseconfig"
        Using dataAdapteConfigNFe = New SqlDataAdapter(cmdText, SQLConnect)
            dataAdapteConfigNFe.Fill(tbConfigNFe)
        End Using
        oTrue = tbConfigNFe.Rows.Count > 0
        If oTrue = False Then
            errString = "Local das Pastas de Configuração não encontrada."
        Else
            PastaConfig = Application.StartupPath.ToString & "\DFe\"
            PastaXML = tbConfigNFe.Rows(0)("PastaSaidaNFe").ToString
            PCancelamento = tbConfigNFe.Rows(0)("PCancelamentoNFe")
            PCorrecao = tbConfigNFe.Rows(0)("PCorrecaoNFe")

            tbConfigNFe.Clear()
            tbConfigNFe = Nothing

            ' Path.Combine returns PastaXML unchanged when it is already rooted, so C:\NFe\ stays
            ' C:\NFe\, while a relative value is appended to the startup path.
            If PastaXML = "" Then
                errString = "Pasta XML da NFe,não definida."
            Else
                ' A relative folder (the seeded "DFe\NFe\") is taken under the startup path, as
                ' AGENFe takes it.
                PastaXML = IO.Path.Combine(Application.StartupPath, PastaXML)
            End If
        End If
        ' Success depends only on errString, so either error path shows its message and returns
        ' False.
        oTrue = (errString = "")
        If errString <> "" Then
            MessageBox.Show(errString, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        End If
        Return oTrue
    End Function

    ''' <summary>
    ''' Finds invoiced sales orders with no receber row and, if the user agrees, generates their
    ''' receivable titles one order at a time.
    ''' </summary>
    Private Sub GetSemFinanceiro()
        Dim errString As String = ""
        Dim res As Boolean = False
        Dim condNatOP As String
        ' Only ComprovanteStatus 100 or 150 qualifies; the count and the order query share this
        ' condition, so both see the same set.
        condNatOP = "(PV.ComprovanteStatus=100 Or PV.ComprovanteStatus=150)"

        Dim strQuery As StringBuilder = New StringBuilder
        strQuery.Append("SELECT count(PV.PedidoNr) Pedidos From PedidoVenda PV Inner Join PVenda EP On EP.PVendaNr=PV.PVendaNr")
        strQuery.Append($" Where PV.MovimentoNr=1 And PV.GeraFatura=1 And {condNatOP} And PV.ComprovanteNr Is Not null")
        ' The NOT EXISTS matches receber on PVendaNr, serie against pedidoserie, and PedidoNr
        ' together, so an order is missing titles only when no receber row agrees on all three.
        strQuery.Append(" And Not EXISTS (SELECT rc.receberNr FROM receber rc WHERE pv.pvendanr=rc.pvendanr And pv.serie=rc.pedidoserie And pv.pedidonr = rc.pedidonr)")

        Dim oTable As New DataTable
        Using dataAdapter = New SqlDataAdapter(strQuery.ToString, SQLConnect)
            dataAdapter.Fill(oTable)
        End Using
        If oTable.Rows.Count > 0 Then
            If oTable.Rows(0)("Pedidos") > 0 Then
                If MessageBox.Show("Existe(m) " & oTable.Rows(0)("Pedidos").ToString & " pedido(s) faturado(s) cujos títulos a receber não foram gerados!" & vbCr & vbCr & "Deseja gerar títulos?", "Receber", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then Exit Sub
                Dim oTitulos As New DataTable
                Dim strSql As String = "" & GetPedido() & " Where PV.MovimentoNr=1 And PV.GeraFatura=1 And " & condNatOP & " And PV.ComprovanteNr Is Not null And Not EXISTS (SELECT rc.receberNr FROM receber rc WHERE pv.pvendanr=rc.pvendanr And pv.serie=rc.pedidoserie And pv.pedidonr = rc.pedidonr)"
                Using dataAdapter = New SqlDataAdapter(strSql, SQLConnect)
                    dataAdapter.Fill(oTitulos)
                End Using
                Dim oRCTitulo = New DataTable("Titulos")
                ' Only the columns of RCTitulos serve as a template; making them nullable lets
                ' partly filled title rows be added.
                oRCTitulo = DBSQL.Funcs.DTReturn(New List(Of SqlParameter), "Select * From RCTitulos Where ReceberNr=-1 And Parcela=-1", Nothing)
                For Each col As DataColumn In oRCTitulo.Columns
                    col.AllowDBNull = True
                Next
                Dim msgErrorR As (Integer, String, String) = (0, "", "")
                Dim cParcelas As New Financeira.Parcelas
                For Each objRow As DataRow In oTitulos.Rows
                    ' A missing first due date, or one earlier than ComprovanteDT, is recomputed
                    ' by DiaPrimeira from the receipt date, UnidadePP and ParcelaP; a missing
                    ' VLEntrada becomes 0.
                    If IsDBNull(objRow("DTPrimeira")) OrElse objRow("DTPrimeira") < objRow("ComprovanteDT") Then
                        objRow("DTPrimeira") = cParcelas.DiaPrimeira(CDate(objRow("ComprovanteDT")), CStr(objRow("UnidadePP")), CInt(objRow("ParcelaP")))
                    End If
                    If IsDBNull(objRow("VLEntrada")) Then objRow("VLEntrada") = 0
                    ' The template is emptied for each order, so BoomParcelas fills it with only
                    ' that order's instalments before GeraReceber reads them.
                    oRCTitulo.Rows.Clear()
                    cParcelas.BoomParcelas(oRCTitulo, objRow, objRow)
                    msgErrorR = Pedidos.GeraReceber(objRow, oRCTitulo)
                    ' A first tuple item of 0 stops the loop and leaves the remaining orders
                    ' untouched. Only the last tuple's message and log text are reported; with no
                    ' orders, the initial (0, "", "") reports nothing.
                    If msgErrorR.Item1 = 0 Then Exit For
                Next
                If msgErrorR.Item2 <> "" Then
                    MessageBox.Show(msgErrorR.Item2, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                If msgErrorR.Item3 <> "" Then DGCodes.AGESaveLog(Me.Text, msgErrorR.Item2, msgErrorR.Item3)
                oTitulos.Clear()
                oTitulos.Dispose()
            End If
            oTable.Clear()
            oTable.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Returns at once for a header row (negative index), an empty or missing dtPesquisa, or a
    ''' MovimentoNr of 0; otherwise checks dtPesquisa's columns for ComprovanteRecibo and
    ''' ComprovanteProtocolo.
    ''' </summary>
    Private Sub FGrade_RowEnter(sender As Object, e As DataGridViewCellEventArgs)
        Dim exists As Boolean = False

        If e.RowIndex < 0 Then Exit Sub
        If dtPesquisa Is Nothing OrElse dtPesquisa.Rows.Count = 0 Then Exit Sub
        If CType(Me.Controls("Header").Controls("MovimentoNr").Text, Double) = 0 Then Exit Sub

        exists = Aplicacao.ExistColTable(dtPesquisa.Columns, New String() {"ComprovanteRecibo", "ComprovanteProtocolo"})

    End Sub

    ''' <summary>
    ''' Scans Header and Dialog controls whose XML tag has a qnumber above 0, ordered by parent
    ''' TabIndex and then by own TabIndex. Each non-empty TextBox or checked Check adds its qnumber
    ''' to a sum and its name to a list. If TextBox Nome (qnumber 1) precedes checked Ativo (qnumber
    ''' 4), the sum is 5 and the list is "Nome,Ativo," with a trailing comma.
    ''' </summary>
    Private Function NumberQuery(Optional nAcao As Integer = 0) As String
        Dim qnumber As Double = 0
        Dim arrayQn As String = ""
        Dim txtDecimal As Decimal = 0
        Dim objList As List(Of Control) = Me.Controls("Header").Controls.OfType(Of Control).Concat(Me.Controls("Dialog").Controls.OfType(Of Control)).ToList()
        For Each Ctr As Control In objList.Where(Function(o) CType(XETag.Attribute(o, "qnumber"), Double) > 0).OrderBy(Function(o) o.Parent.TabIndex).ThenBy(Function(o) o.TabIndex)
            Dim c As XElement = XElement.Parse(Ctr.Tag)
            Select Case True
                Case TypeOf Ctr Is TextBox
                    If Ctr.Text <> "" Then
                        qnumber += Val(c.@qnumber)
                        If txtDecimal = c.@qnumber Then txtDecimal = 0
                        arrayQn &= Ctr.Name & ","
                    End If
                Case TypeOf Ctr Is Check
                    If CType(Ctr, Check).Checked Then
                        qnumber += Val(c.@qnumber)
                        arrayQn &= Ctr.Name & ","
                    End If
            End Select
        Next

        qnumber += txtDecimal

        ' nAcao 0 selects the sum, which IIf returns as Object and the function turns into text
        ' such as "5"; any other value returns the comma list.
        NumberQuery = IIf(nAcao = 0, qnumber, arrayQn)
    End Function


End Class
