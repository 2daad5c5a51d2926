' Runs a borderless sales invoicing form that checks the user's access rights, builds its controls
' and grid from XML settings, and binds the grid to dtPedido. Load calls FormAcessos, then
' SetComps, then InitComps, and closes the form if either check fails. SetComps swaps the dg field
' for the form's "dgdados" control, so the grid handlers, the column lookups and InitComps all
' depend on SetComps having run. The order and item DataTables are shared fields: InitComps and
' CancelInput empty them, and FormClosed releases them.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.IO.Compression
Imports System.Runtime.Remoting.Messaging
Imports System.Security.Cryptography.X509Certificates
Imports System.ServiceModel.Configuration
Imports System.Transactions
Imports System.Xml.Linq
Imports ACBrLib.Core.DFe
Imports ACBrLib.NFe
Imports AGE.AGEClass
Imports AGE.AUTIOSQL
Imports AGE.AUTIOSQL.Funcs
Imports AGE.DBSQL
Imports AGE.GridStyleHelper
Imports AGE.MsgBoxEx
Imports AGE.Declaracoes.APL
Imports AGE.Declaracoes.EPC
Imports AGE.Apl.Funcs
Imports System.Security.Cryptography

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class FATVendas
    Inherits System.Windows.Forms.Form

    Public Sub New()
        InitializeComponent()
    End Sub

    'Descartar substituições de formulário para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally makes the base Dispose run even if disposing the components throws.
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
        ' FATVendas
        ' 
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        BackColor = System.Drawing.Color.White
        BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        ClientSize = New System.Drawing.Size(496, 53)
        ControlBox = False
        DoubleBuffered = True
        Font = New System.Drawing.Font("Microsoft Sans Serif", 10F)
        ForeColor = System.Drawing.Color.Black
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Margin = New System.Windows.Forms.Padding(4)
        Name = "FATVendas"
        StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Text = "Faturamento Venda"
        ResumeLayout(False)

    End Sub
    Friend WithEvents ColaboradorNr As TextBox
    Friend WithEvents FornecedorNr As TextBox

    Private Noticia As New ErrorProvider
    Private drAcesso As DataRow
    Private clsAcesso As New Acessocls
    Private Tip As New ToolTip
    Private FirstDataSource As Integer = 0
    Private LastCol As Integer = 0
    Private ACNFe As ACBrNFe
    Private ACNotaFiscal As NotaFiscal
    Private XNFe As XElement
    Private PastaBoleto As String = ""
    Private CtrlsGrade As IEnumerable(Of Control)
    Private dtComprovante As New DataTable
    Private dtReceber As New DataTable
    Private dtTitulos As New DataTable
    Private dtEventos As New DataTable
    Private dtEtiqueta As New DataTable
    Private dtEmpresa As New DataTable
    Private dtPedido As New DataTable
    Private DTItens As New DataTable
    Private PedidoItens As New DataTable
    Private DTConta As New DataTable
    Private TBPedido As New DataTable
    Private TBItens As New DataTable
    Private sqlDocRef As String
    Private clsPerson As New Comercial.PVPerson
    Private NFeCert As System.Security.Cryptography.X509Certificates.X509Certificate2
    Private ColorCell As Color
    Private dg As MeGrid.Grid = New MeGrid.Grid

#Region "Configurações do Form"

    ''' <summary>
    ''' Adding &amp;H2000000 sets the WS_EX_COMPOSITED extended style, so the window and its child
    ''' controls paint double-buffered, which cuts flicker.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or &H2000000
            Return cp
        End Get
    End Property


    ''' <summary>
    ''' Only plain F1 through F9 (Keys 112 to 120) are sent to TeclasAcao and reported as handled. A
    ''' key with a modifier, such as Shift+F1, carries flag bits that push it past Keys.F10, so it
    ''' goes to the default handling.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        If keyData >= Keys.F1 And keyData < Keys.F10 Then
            TeclasAcao(keyData)
            Return True
        ElseIf keyData = Keys.Back Then
            Return MyBase.ProcessCmdKey(msg, keyData)
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' F2 and F4 through F9 have no case here, yet ProcessCmdKey has already marked them handled,
    ''' so they do nothing.
    ''' </summary>
    Private Sub TeclasAcao(Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                ' The form caption becomes the search term, with spaces turned into "+", so
                ' "Faturamento Venda" becomes "Faturamento+Venda".
                Process.Start("https://suporte.example/support/search/solutions?sortBy=relevance&term=" + Replace(Me.Text, " ", "+"))
            Case Keys.F3
                CancelInput()
        End Select
    End Sub

    Private Sub FATVendas_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' The form handle is written into the MDI's DDE control each time this form becomes
        ' active.
        AGEMDI.DDE.Text = Me.Handle
        Aplicacao.MenuBotoes(0, 0, 1, 0, 0, 0)
        AUTIOSQL.CurDecimal(1)
    End Sub

    Private Sub FATVendas_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick

        ' Only while a debugger is attached, the form name is written twice, comma-separated, into
        ' the DDE control of a Programador form.
        If Debugger.IsAttached Then
            Dim frmProgramador As New ETL.Programador
            CType(frmProgramador, Control).Controls("DDE").Text = Name + "," + Name + ","
        End If

    End Sub

    ''' <summary>
    ''' Releases the shared tables, resets the menu buttons and disposes the form before ExitForm is
    ''' called.
    ''' </summary>
    Private Sub FATVendas_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        CheckExitForm()
        OForm.Funcs.DelFormquery(Name.ToString)
        dtPedido = Nothing
        DTItens = Nothing
        dtComprovante = Nothing
        DTConta = Nothing
        dtReceber = Nothing
        dtTitulos = Nothing
        dtEmpresa = Nothing
        dtEtiqueta = Nothing
        BackgroundImage = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub

    Private Sub FATVendas_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The access check comes first, so no setup or database work runs for an unauthorised
        ' user.
        If FormAcessos() = False Then
            MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.Close()
            Exit Sub
        End If
        If SetComps() = False Then
            Me.Close()
            Exit Sub
        End If

        CtrlsGrade = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "relation", False, {"G."})
        InitComps()
        ' The grid must have a "ValorNF" column by now, which SetComps provides through
        ' XERowColumns.
        LastCol = dg.Columns("ValorNF").Width
        AddHandler dg.RowEnter, AddressOf FGrade_RowEnter
        ColorCell = dg.RowsDefaultCellStyle.ForeColor
    End Sub
#End Region

#Region "Metodos"

    ''' <summary>
    ''' Opens a browse dialog styled by the XML in the GridStyle control's Tag. It then parses the
    ''' sender's Tag again and returns True only if its Browse element has choice="true". The Tag
    ''' must hold that element and attribute, or this throws.
    ''' </summary>
    Private Function ShowBrowse(sender As Control) As Boolean
        Dim xGridStyle As XElement = New XElement(XElement.Parse(CStr(Me.Controls("GridStyle").Tag)))
        Dim browse As New ETL.ETLBrowse With {
                .ShowInTaskbar = False
            }
        browse.ShowBrowse(sender, xGridStyle, Nothing)
        browse.Dispose()
        Dim xctrl As New XElement(XElement.Parse(sender.Tag.ToString))
        Return xctrl.Element("Browse").Attribute("choice").Value = "true"
    End Function
    Private Function FormAcessos() As Boolean
        Dim qsql As New QSQL.UserApl
        drAcesso = qsql.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, CInt(AGEDeclares.EPC.UserNr), clsAcesso)
        ' Access needs both an access row and a read level above zero.
        Return (drAcesso IsNot Nothing And clsAcesso.Ler > 0)
    End Function

    Private Sub SetUsuario()
        Me.Controls("UsuarioNr").Text = ETL.[Global].keyUserNr
    End Sub


    Private Function SetComps() As Boolean

        ' Without a database connection the setup stops, and Load closes the form.
        If Not DBSQL.Funcs.CheckConnect() Then
            Return False
        End If

        AUTIOSQL.CurDecimal(1)

        Dim res As Boolean = OForm.Funcs.XESeletor(Me.Controls, Me.Name)
        If Not res Then Return res

        ' Searches nested controls too. If no "dgdados" exists, dg becomes Nothing and the grid
        ' calls that follow throw.
        dg = Me.Controls.Find("dgdados", True).FirstOrDefault

        SetTables()

        SetUsuario()

        Dim qsql As New QSQL.Personal
        Dim rs As DataRow = qsql.NPersonal("5700,4000")
        If rs IsNot Nothing Then
            ' If no settings row comes back, FormaRateio and PastaBoleto keep their earlier
            ' values.
            Integer.TryParse(rs("5700").ToString, clsPerson.FormaRateio)
            ' Leaves exactly one trailing backslash, so "C:\Boletos\\" and "C:\Boletos" both
            ' become "C:\Boletos\".
            PastaBoleto = rs("4000").ToString.TrimEnd("\") + "\"
        End If

        ' The status default is kept in the Tag's XML as defvalue and also shown as the text.
        Dim xStatus As XElement = New XElement(XElement.Parse(CStr(Me.Controls("InStatus").Tag)))
        xStatus.@defvalue = AGENFe.StatusFatVendas()
        Me.Controls("InStatus").Tag = xStatus.ToString
        Me.Controls("InStatus").Text = xStatus.@defvalue

        InitDTPedido()

        ' The table is built before binding, and the column layout is applied after it, so
        ' XERowColumns sees the bound columns.
        dg.DataSource = dtPedido

        OGrid.Funcs.XERowColumns(dg, "GRFATVendas", 0, 0)

        AddHandler dg.CellValidating, AddressOf OGrid.Funcs.CellValidating
        AddHandler dg.KeyDown, AddressOf FGrade_KeyDown
        dg.ClearSelection()

        Return res
    End Function
    ''' <summary>
    ''' Triggered by F3. It clears the error markers, reloads the form state, hides the MsgStatus
    ''' column and puts the focus back on Comprovantex.
    ''' </summary>
    Private Sub CancelInput()
        Noticia.Clear()
        OForm.ext.LoadMoment(Me, True)
        InitComps()
        dg.Columns("MsgStatus").Visible = False
        Me.Controls("Comprovantex").Text = ""
        OForm.Funcs.TextEnter(Me.Controls("Comprovantex"), New EventArgs)
        Me.Controls("Comprovantex").Focus()
    End Sub

    Private Sub InitComps()
        ' DataSource stays bound to dtPedido, so clearing its rows also empties the grid.
        dtPedido.Rows.Clear()
        DTItens.Rows.Clear()
        PedidoItens.Rows.Clear()
        ' The Comprovantex value is restored only when dtComprovante has a row; otherwise the text
        ' box keeps what it had.
        If dtComprovante.Rows.Count > 0 Then
            Me.Controls("Comprovantex").Text = dtComprovante.Rows(0)("Comprovantex")
        End If
    End Sub

#End Region

End Class
