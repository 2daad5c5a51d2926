' A borderless Windows Forms window that checks the user's access, builds its controls from a
' tag-driven layout, loads a record with its order rows into grids, works out per-order freight
' and switches action buttons from three status flags. On load, FormAcessos fills drAcesso and
' clsAcesso, then XESeletor and SetComps must both succeed before named controls are looked up and
' wired. When a record is entered, PosRomaneio copies its row into the controls, runs the search
' that fills dtPedidos and sets Status. StatusRomaneio reads Status together with the per-user
' rights in drAcesso, and UpdPrevisao rewrites dtPedidos before re-totalling the header grid.
Imports Galdenix
Imports FenvaRa
Imports Frags.Messages
Imports OForm.XETag
Imports OForm.Funcs
Imports OGrid.Funcs
Imports AGEDeclares
Imports AGEDeclares.OField
Imports AGE.AUTIOSQL
Imports AGEClass.APLcls
Imports LandeDor.AutoCompleta
Imports System.Data.OleDb
Imports Newtonsoft.Json

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Romaneios
    Inherits System.Windows.Forms.Form

    Dim Noticia As New ErrorProvider
    Dim drAcesso As DataRow
    ''' <summary>
    ''' Last key pressed in the header or product grids, recorded by DG_KeyDown so other handlers
    ''' can tell the direction of movement.
    ''' </summary>
    Dim keyDirection As Keys
    Dim HGrade As Label, HProdutos As Label
    Dim curVisao As Button
    Dim ColsEdit As IEnumerable(Of DataGridViewColumn)
    Dim ToolTips As ToolTip
    Dim dgHeader As MeGrid.Grid
    Dim FGProduto As MeGrid.Grid
    Dim HDGProduto As MeGrid.Grid
    Dim WColResize As Integer = 0, WColProduto As Integer = 0
    ''' <summary>
    ''' Used as a Boolean in UpdPrevisao: any nonzero value only copies the delivery forecast and
    ''' skips the freight calculation.
    ''' </summary>
    Dim gbFrete As Integer = 0
    Dim nPesquisa As String = ""
    Dim pathExcel As String = "", xeExcel As XElement
    Dim dtPedidos As New DataTable, dtProdutos As New DataTable, dtEtiqueta As New DataTable
    Dim clsAcesso As AGEClass.Acessocls
    Dim clsPesquisa As New AGEClass.AGERomaneio
    Dim clsQuery As New AGEClass.AGEQuery
    ''' <summary>
    ''' Montado, Liberado and Embarcado are set by PosRomaneio, cleared by MCRomaneio and read by
    ''' StatusRomaneio to enable controls.
    ''' </summary>
    Dim Status As New AGEClass.StatusRomaneio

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

    'Exigido pelo Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'OBSERVAÇÃO: o procedimento a seguir é exigido pelo Windows Form Designer
    'Pode ser modificado usando o Windows Form Designer.  
    'Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'Romaneios
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.White
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(274, 221)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.ForeColor = System.Drawing.Color.Black
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Name = "Romaneios"
        Me.Text = "Romaneio"
        Me.ResumeLayout(False)

    End Sub

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim CP As CreateParams = MyBase.CreateParams
            ' ORs one extended style bit into the base value, so every style the base class sets
            ' is kept.
            CP.ExStyle = CP.ExStyle Or &H2000000
            Return CP
        End Get
    End Property

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Select Case True
            ' Modifier keys are high bits of keyData, so Shift+F5 falls outside this range and
            ' goes to base handling; any plain F1 to F11 is consumed even though only F3 and F11
            ' do anything.
            Case (keyData >= Keys.F1) And (keyData <= Keys.F11)
                TeclasAcao(keyData)
                Return True
            Case keyData = Keys.Back
                Return MyBase.ProcessCmdKey(msg, keyData)
            ' This combination matches here so the later cases are not tried; it then falls
            ' through to the base handling below.
            Case keyData = (Keys.Back Or Keys.MButton Or Keys.LButton Or Keys.Shift)
            Case keyData = Keys.Tab
                ' Tab inside a plain TextBox is handed to TextTabEnter, whose result decides
                ' whether the key counts as handled.
                Dim ctr As Control = Control.FromHandle(msg.HWnd)
                If ctr.GetType() Is GetType(TextBox) Then
                    Return TextTabEnter(ctr)
                End If
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub TeclasAcao(Tecla As Keys)
        Select Case Tecla
            Case Keys.F3
                CancelInput()
            Case Keys.F11
                If Debugger.IsAttached Then
                    Dim prg As New ETL.Programador
                    prg.Controls("DDE").Text = Me.Name & "," & Me.Name & ","
                End If
        End Select
    End Sub

    Private Sub Romaneios_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Assigning the window handle to a Text property stores its number as a string on the main
        ' window.
        My.Forms.AGEMDI.DDE.Text = Me.Handle
        MenuBotoes(0, 1, 1, clsAcesso.Excluir, 0, 0)
        SetCurDecimal(1)
    End Sub

    Private Sub Romaneios_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        OForm.Funcs.DelFormquery(Me.Name.ToString)
        Me.BackgroundImage = Nothing : MenuBotoes(0, 0, 0, 0, 0, 0)
        Me.Dispose() : OForm.Funcs.ExitForm()
    End Sub

    Private Sub Romaneios_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.Close() : Exit Sub
        End If

        ' Layout building and component setup must both succeed before the Find calls below, which
        ' expect the named grids and labels to exist.
        If Not XESeletor(Me.Controls, Me.Name.ToString) Then Me.Close() : Exit Sub
        If Not SetComps() Then Me.Close() : Exit Sub

        FGrade = Me.Controls.Find("FGrade", True).FirstOrDefault
        AddHandler FGrade.KeyDown, AddressOf DG_KeyDown
        AddHandler FGrade.RowEnter, AddressOf FGrade_RowEnter
        AddHandler FGrade.DataBindingComplete, AddressOf FGrade_DataBindingComplete

        dgHeader = Me.Controls.Find("dgHeader", True).FirstOrDefault
        AddHandler dgHeader.LostFocus, AddressOf DG_LostFocus
        AddHandler dgHeader.KeyDown, AddressOf DG_KeyDown
        dgHeader.Parent.Controls("BorderHeader").BackColor = DefaultBackColor

        FGProduto = Me.Controls.Find("FGProduto", True).FirstOrDefault
        HDGProduto = Me.Controls.Find("HDGproduto", True).FirstOrDefault
        AddHandler HDGProduto.LostFocus, AddressOf DG_LostFocus
        AddHandler HDGProduto.KeyDown, AddressOf DG_KeyDown
        HDGProduto.Parent.Controls("BorderHeader").BackColor = DefaultBackColor

        HGrade = Me.Controls.Find("HGrade", True).FirstOrDefault
        ' Keeps the parent's starting height as the label's default value in its tag.
        OForm.XETag.SetAttribute(HGrade, "defaultvalue", HGrade.Parent.Height)
        HGrade.Text = OForm.XETag.Attribute(HGrade, "caption")
        HProdutos = Me.Controls.Find("HProduto", True).FirstOrDefault

        ToolTips = New ToolTip With {.AutoPopDelay = 5000, .InitialDelay = 1000, .ReshowDelay = 500, .ShowAlways = True}

        Dim DialogCtrl = Me.Controls("Dialog")
        ' Each checked list in Dialog selects its first item on focus and clears the selection
        ' when focus leaves.
        For Each ChekBox As CheckedListBox In DialogCtrl.Controls.OfType(Of CheckedListBox)()
            AddHandler ChekBox.LostFocus, AddressOf CheckListLost
            AddHandler ChekBox.Leave, AddressOf CheckListLeave
            AddHandler ChekBox.GotFocus, AddressOf CheckListFocus
        Next

        SetHandleButtons() : InitGrade()
        curVisao = Me.Controls.Find("cmdPedidos", True).FirstOrDefault
    End Sub

    Private Sub DG_LostFocus(sender As Object, e As EventArgs)
        CType(sender, MeGrid.Grid).ClearSelection()
    End Sub

    Private Sub DG_KeyDown(sender As Object, e As KeyEventArgs)
        keyDirection = e.KeyData
    End Sub

    Private Sub CheckListLeave(sender As Object, e As EventArgs)
        With CType(sender, CheckedListBox)
            .SelectedIndex = -1
        End With
    End Sub

    Private Sub CheckListLost(sender As Object, e As EventArgs)
        With CType(sender, CheckedListBox)
            .SelectedIndex = -1
        End With
    End Sub

    Private Sub CheckListFocus(sender As Object, e As EventArgs)
        With CType(sender, CheckedListBox)
            .SelectedIndex = 0
        End With
    End Sub

    Private Function FormAcessos() As Boolean
        Dim uApl As New QSQL.UserApl
        drAcesso = uApl.GetAcesso(APLcls.APLNr, Me.Name, EPC.UserNr, clsAcesso)
        ' Access is granted only when a row comes back and the read right is above zero.
        Return Not drAcesso Is Nothing And clsAcesso.Ler > 0
    End Function

    Private Function NumberQuery(Optional nAcao As Integer = 0) As String
        Dim n as Double = 0.00, ctrName = "", AddQuery As String
        ' Candidates are the Header and Dialog children whose tag has a positive qnumber, ordered
        ' by parent TabIndex and then their own TabIndex.
        Dim DialogCtrl = Me.Controls("Header").Controls.OfType(Of Control) _
                        .Concat(Me.Controls("Dialog").Controls.OfType(Of Control)), _
                         Controls = (From Ctr In DialogCtrl Where Val(OForm.XETag.Attribute(Ctr, "qnumber")) > 0 Order By Ctr.Parent.TabIndex, Ctr.TabIndex)
        ' Only TextBox, Label and Galdenix.Check are counted; other tagged controls are skipped.
        ' For example, a filled TextBox tagged 1 plus a ticked Check tagged 4 yields "5", or their
        ' names as "A,B," with a trailing comma when nAcao is nonzero.
        For Each Ctr As Control In Controls
            Dim qnumber = XElement.Parse(Ctr.Tag)
            Select Case True
                Case TypeOf Ctr Is TextBox
                    If Ctr.Text <> "" Then
                        n += Val(qnumber.@qnumber)
                        ctrName = ctrName & Ctr.Name & ","
                    End If
                Case TypeOf Ctr Is System.Windows.Forms.Label
                    If Ctr.Text <> "" Then
                        n += Val(qnumber.@qnumber)
                        ctrName = ctrName & Ctr.Name & ","
                    End If
                Case TypeOf Ctr Is Galdenix.Check
                    If DirectCast(Ctr, Galdenix.Check).Checked Then
                        n += Val(qnumber.@qnumber)
                        ctrName = ctrName & Ctr.Name & ","
                    End If
            End Select
        Next
        NumberQuery = IIf(nAcao = 0, n.ToString(), ctrName)
    End Function

    Private Sub UpdPrevisao()
        Dim PFooter As Control = Me.Controls("PFooter")
        If gbFrete Then
            For Each drPedido As DataRow In dtPedidos.Rows
                drPedido("PrevisaoEntrega") = PFooter.Controls("Previsao").Text
            Next
        Else
            Dim FreteFechado As Decimal = 0, aFreteR As Decimal = OForm.XETag.Text(PFooter.Controls("aFreteR"))
            For Each drPedido As DataRow In dtPedidos.Rows
                drPedido("PrevisaoEntrega") = PFooter.Controls("Previsao").Text
                ' A value that does not parse leaves FreteFechado at 0, so that row is treated as
                ' open freight.
                Decimal.TryParse(drPedido("FreteFechado").ToString(), FreteFechado)
                If FreteFechado > 0.00 Then
                    drPedido("FreteCusto") = 0.00 : drPedido("GeraFrete") = 0
                Else
                    drPedido("GeraFrete") = 1
                    ' Cost is goods value times the rate percent, rounded to SDec.Total places
                    ' away from zero; with 1250.00 at 3.5 this gives 43.75.
                    drPedido("FreteCusto") = Decimal.Round(drPedido("XMercadoria") * aFreteR / 100, SDec.Total, MidpointRounding.AwayFromZero)
                    drPedido("aFrete") = aFreteR
                End If
            Next
            ' Totals are summed into the grid row at rowtotal - 1, and the footer shows that row's
            ' formatted freight cost.
            SumRowsCols(dgHeader, dtPedidos, clsPesquisa.rowtotal - 1)
            PFooter.Controls("FreteCustoR").Text = dgHeader.Rows(clsPesquisa.rowtotal - 1).Cells("FreteCusto").FormattedValue
        End If
    End Sub

    Private Sub BoomPedido(curCell As DataGridViewCell)

    End Sub

    Private Function PosRomaneio(sender As TextBox, dt As DataTable) As Boolean
        ' Controls to refill are Header and PFooter children with a positive qnumber, ordered by
        ' TabIndex only, matched against the first row of dt.
        Dim DialogCtrl = Me.Controls("Header").Controls.OfType(Of Control) _
                        .Concat(Me.Controls("PFooter").Controls.OfType(Of Control)), _
                         Controls = (From Ctr In DialogCtrl Where Val(OForm.XETag.Attribute(Ctr, "qnumber")) > 0).OrderBy(Function(Ctr) Ctr.TabIndex)

        Noticia.Clear()
        ' The load's serie is kept: the queries of its orders and its release read it.
        Dim serie As String = Me.Controls("Header").Controls("RomaneioSerie").Text
        OForm.ext.LoadMoment(Me, True)
        Me.Controls("Header").Controls("RomaneioSerie").Text = serie
        DROfControls(Controls, dt.Rows(0))

        ' Both tables are emptied before the search so rows from the previous record are not kept.
        dtPedidos.Rows.Clear()
        dtProdutos.Rows.Clear()

        Dim DialogCT = Me.Controls("Dialog")
        HGrade.Text = OForm.XETag.Attribute(HGrade, "caption")
        Pesquisar(DialogCT.Controls("cmdPesquisar"))
        ' When the search finds no orders the status flags are left unchanged; every path returns
        ' True.
        If dtPedidos Is Nothing OrElse dtPedidos.Rows.Count = 0 Then Return True

        Status.Montado = True
        Status.Liberado = dt.Rows(0)("Liberado")
        ' A null DTEmbarque converts to an empty string, so only a filled date counts as embarked.
        Status.Embarcado = dt.Rows(0)("DTEmbarque").ToString() <> ""

        Dim PFooter As Control = Me.Controls("PFooter")
        ' The vehicle plate's null value follows the NExigePlaca field; PosTransportadora repeats
        ' this step when only the carrier changes.
        OForm.XETag.SetAttribute(PFooter.Controls("ChapaVeiculo"), "nullvalue", PFooter.Controls("NExigePlaca").Text)
        Return True
    End Function

    Private Function PosTransportadora(sender As TextBox) As Boolean
        Dim PFooter As Control = Me.Controls("PFooter")
        OForm.XETag.SetAttribute(PFooter.Controls("ChapaVeiculo"), "nullvalue", PFooter.Controls("NExigePlaca").Text)
        Return True
    End Function

    Private Sub TrueRomaneio(sender As TextBox)
        If sender.Text <> "" Then
            ' Every header TextBox is disabled and the sender alone re-enabled, so once a record
            ' number is set only that field stays editable.
            Dim HeaderCtrl = Me.Controls("Header").Controls.OfType(Of TextBox), Controls = (From Ctr In HeaderCtrl Order By Ctr.TabIndex)
            For Each Ctr In Controls
                Ctr.Enabled = False
            Next : sender.Enabled = True
            StatusRomaneio()
        End If
    End Sub

    Private Function LeaveRomaneio(sender As TextBox) As Boolean
        Dim Tag As String = OForm.XETag.Attribute(sender, "tag")
        ' Without a tag attribute the form is not reloaded; the result is True either way.
        If Tag = "" Then Return True
        OForm.ext.LoadMoment(Me, True)
        Return True
    End Function

    Private Sub MCRomaneio()
        Noticia.Clear()
        Status.Montado = False : Status.Liberado = False : Status.Embarcado = False
    End Sub

    Private Sub StatusRomaneio()
        Me.Controls("Dialog").Enabled = False
        ' With only Montado set the footer is enabled (False Xor False Xor True); adding Liberado
        ' disables it (False Xor True Xor True).
        Me.Controls("PFooter").Enabled = Status.Embarcado Xor Status.Liberado Xor Status.Montado

        With Me.Controls("Result").Controls("Botoeira")
            .Controls("cmdReport").Enabled = True
            .Controls("cmdEtiqueta").Enabled = True
            ' Montado alone gives True Xor (True Xor True) = True; once released it becomes True
            ' Xor (True Xor False) = False.
            .Controls("PedidoAvulso").Enabled = Status.Montado Xor ((Not Status.Embarcado) Xor (Not Status.Liberado))
            .Controls("SeparaCarga").Enabled = (Not Status.Embarcado) Xor Status.Liberado
            .Controls("LiberaCarga").Enabled = (Not Status.Liberado)
            ' ReabreCarga is taken from LiberaCarga before the rights check below, so it reflects
            ' only the released state and not the user's rights.
            .Controls("ReabreCarga").Enabled = Not .Controls("LiberaCarga").Enabled
            ' Each button also needs its matching column in the access row to have absolute value
            ' 1.
            .Controls("LiberaCarga").Enabled = .Controls("LiberaCarga").Enabled And Math.Abs(drAcesso("LiberaCarga")) = 1
            .Controls("ReabreCarga").Enabled = .Controls("ReabreCarga").Enabled And Math.Abs(drAcesso("ReabreCarga")) = 1
        End With

        With Me.Controls("Result").Controls("ResPedidos").Controls("FooPedidos")
            .Enabled = Status.Montado And Not Status.Liberado
        End With
    End Sub

    Private Function ShowEditControl(sender As Button) As Boolean
        Dim EditControl As New EditControl With {.ShowInTaskbar = False}
        EditControl.ShowForm(sender, "")
        ' The edit form reports back by writing a "return" attribute into the sender's tag; only
        ' the exact text "true" counts.
        Return (OForm.XETag.Attribute(sender, "return") = "true")
    End Function

    Private Function InfoPedidoAvulso(F As Form) As Boolean
        With F.Controls("Header")
            .Controls("Caption").Text = "Adicionar Pedido ao Romaneio"
        End With
        With F.Controls("Dialog")
            .Controls("UsuarioNr").Text = ETL.[Global].keyUserNr
            ' CDec requires the header's PVendaNr to hold a number, or the conversion throws.
            .Controls("PVendaNr").Text = CDec(Me.Controls("Header").Controls("PVendaNr").Text)
            ' The "000" format gives "-001", "001", "000", "100" and "150", joined as
            ' "-001,001,000,100,150".
            Dim listStatus As New List(Of String) From {
                String.Format("{0:000}", -1),
                String.Format("{0:000}", 1),
                String.Format("{0:000}", 0),
                String.Format("{0:000}", 100),
                String.Format("{0:000}", 150)
            }
            .Controls("NFStatus").Text = String.Join(",", listStatus)
        End With
        Return True
    End Function
End Class
