' Runs stored, parameterised searches into a pair of grids and then drives import or export
' actions on the results. Load runs the selector, connection, parameter and access checks in turn
' and closes the form at the first one that fails. It then wires the grids, which it finds by
' name. A button whose tag carries visao, activate and callback attributes calls GetPesquisa. That
' method loads the query and its JSON layout, binds dtPesquisa to FGrade, mirrors the columns into
' dgHeader for totals and exposes one action button. Actions such as PreImagens, GetPedidos and
' GetVendedores then work on dtPesquisa and on the settings read at load.
Imports System.ComponentModel
Imports System.Reflection
Imports Newtonsoft
Imports Newtonsoft.Json
Imports System.Windows.Forms.DataVisualization.Charting

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class IntMercos
    Inherits System.Windows.Forms.Form

    'Descartar substituições de formulário para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes sure the base form is disposed even if disposing the component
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        SuspendLayout()
        ' 
        ' IntMercos
        ' 
        AutoScaleMode = AutoScaleMode.None
        BackColor = Color.White
        BackgroundImageLayout = ImageLayout.None
        ClientSize = New Size(451, 220)
        ControlBox = False
        DoubleBuffered = True
        Font = New Font("Microsoft Sans Serif", 10F)
        ForeColor = Color.Black
        FormBorderStyle = FormBorderStyle.None
        Name = "IntMercos"
        StartPosition = FormStartPosition.Manual
        Text = "Integração Mercos"
        ResumeLayout(False)

    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Cleared when the form closes; nothing else in this file reads or writes it.
    ''' </summary>
    Private typeCache As New Dictionary(Of String, Type)()
    Private listCustons As New List(Of String)
    Private idwww As Decimal
    Private idIntegrado As Object
    Private drAcesso As DataRow

    Private dtPesquisa As DataTable = New DataTable
    Private clsPesquisa As New AGEClass.AGEPesquisa

    Private clsQuery As New AGEClass.AGEQuery

    '**** DataGridView
    Dim WColResize As Integer = 0

    ''' <summary>
    ''' Shared tooltip for the form; GetPesquisa uses it to show the layout name and search number
    ''' on HGrade.
    ''' </summary>
    Dim TTForm As New ToolTip() With {.AutoPopDelay = 5000, .InitialDelay = 1000, .ReshowDelay = 500, .ShowAlways = True}
    Dim HGrade As Label
    Dim FollowMe As Label
    Dim FGrade As MeGrid.Grid
    Dim dgHeader As MeGrid.Grid
    Dim dgItens As MeGrid.Grid

    Dim curVisao As Galdenix.Button

    Private clsurl As New Mercos.MEURLs

    Private clsPerson As New Comercial.PVPerson

    Private IndPres As Integer = 0
    Private TransacaoNr As Integer = 0
    Private PathImagem As String
    Private sqlEventos As String = ""
    Private vldItem As Integer = 0
    Private dtPedidos As DataTable
    Private dtItens As New DataTable
    Private dtEmpresa As New DataTable
    Private clsAcesso As AGEClass.Acessocls

    ''' <summary>
    ''' Window creation parameters for this form. An extra extended style bit is ORed in, so any
    ''' bits set by the base class are kept.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim CP As CreateParams = MyBase.CreateParams
            CP.ExStyle = CP.ExStyle Or &H2000000
            Return CP
        End Get
    End Property

    ''' <summary>
    ''' Intercepts keys before the focused control sees them. Returning True stops further handling,
    ''' and every other path hands the key back to the base class.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean

        ' Se o KeyPreview continua falso, o evento de KeyDown ainda assim é disparado, bastando apenas que
        ' a propriedade "handled" da estrutura de evento seja igual a false, para que possa capturar o evento.

        ' Keys with Shift, Ctrl or Alt carry modifier bits and fall outside the F1 to F11 range.
        If keyData >= Keys.F1 And keyData <= Keys.F11 Then ' Teclas de macro
            ' F1 through F11 are all sent to TeclasAcao and consumed, even when TeclasAcao has no
            ' case for that key. F12 lies outside the range and goes to the base class.
            TeclasAcao(keyData)
            Return True    ' Está tratado, não é preciso passar para os próximos eventos
        ElseIf keyData = Keys.Back Then
            Return MyBase.ProcessCmdKey(msg, keyData)
        ElseIf keyData = Keys.Tab Then
            ' Tab can jump to a named control: if the focused button or TextBox has a "tabfocus"
            ' tag attribute, the control with that name is searched recursively under its parent
            ' and focused. Otherwise normal tab order applies.
            Dim ct As Control = Control.FromHandle(msg.HWnd)
            Dim t As Type = ct.GetType()
            If t Is GetType(Galdenix.Button) OrElse t Is GetType(TextBox) Then
                Dim [goTo] As String = OForm.XETag.Attribute(ct, "tabfocus")
                If [goTo] <> "" Then
                    Dim nxt As Control = ct.Parent.Controls.Find([goTo], True).FirstOrDefault
                    nxt.Focus()
                    Return True
                End If
            End If
        Else
            Return MyBase.ProcessCmdKey(msg, keyData)
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' Handles the function keys routed from ProcessCmdKey; only F1 and F11 do anything.
    ''' </summary>
    Private Sub TeclasAcao(Tecla As Keys)
        Dim idFil As String

        Select Case Tecla
            Case Keys.F1

                ' Spaces in the form caption become "+" so the caption can be passed as the help
                ' search term in the query string.
                idFil = Replace(Me.Text, " ", "+")
                Process.Start("https://helpdesk.example/support/search/solutions?sortBy=relevance&term=" & idFil)

            Case Keys.F11
                Dim ist As Object = Debugger.IsAttached
                ' The programmer window is created only while a debugger is attached. Its "DDE"
                ' control receives the form name twice, separated by commas.
                If ist Then
                    Dim PgR As New ETL.Programador
                    PgR.Controls("DDE").Text = Me.Name & "," & Me.Name & ","
                End If
        End Select
    End Sub

    Private Sub IntMercos_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        ' Each activation writes this form's window handle to the MDI parent's DDE control and
        ' resets the menu buttons and decimal setting. Switching between forms therefore keeps
        ' those in step with the active one.
        AGEMDI.DDE.Text = CInt(Me.Handle)

        Aplicacao.MenuBotoes(0, 0, 1, 0, 0, 0)
        AUTIOSQL.CurDecimal(1)


    End Sub

    ''' <summary>
    ''' Teardown order: the form's query registration is dropped and caches and images are released
    ''' before the menu is reset, the form disposed and ExitForm called.
    ''' </summary>
    Private Sub IntMercos_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        Dim idApl As String = Me.Name.ToString

        OForm.Funcs.DelFormquery(idApl)

        typeCache.Clear()

        TTForm = Nothing

        BackgroundImage = Nothing

        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()

        OForm.Funcs.ExitForm()
    End Sub

    ''' <summary>
    ''' The three guards run in order: selector setup, then connection and parameters, then user
    ''' access. The first failure closes the form before any grid lookup or handler wiring happens.
    ''' </summary>
    Private Sub IntMercos_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not OForm.Funcs.XESeletor(Me.Controls, Me.Name.ToString) Then
            Me.Close()
            Exit Sub
        End If

        If Not SetComps() Then
            Me.Close()
            Exit Sub
        End If

        If Not FormAcessos() Then
            Me.Close()
            Exit Sub
        End If

        SetUSer()

        OForm.ext.ClassInit(clsPesquisa)

        ' The grids are created outside InitializeComponent, so they are found by name at run
        ' time. Every later method relies on these fields being set here.
        FGrade = Controls.Find("FGrade", True).FirstOrDefault
        dgHeader = Controls.Find("dgHeader", True).FirstOrDefault
        dgItens = Controls.Find("dgItens", True).FirstOrDefault

        AddHandler dgHeader.LostFocus, AddressOf DG_LostFocus
        AddHandler dgHeader.CellClick, AddressOf DGH_CellClick

        AddHandler FGrade.RowEnter, AddressOf DG_RowEnter
        AddHandler FGrade.CellClick, AddressOf DG_CellClick


        ' ** Defaul Label DataGrid
        HGrade = Controls.Find("HGrade", True).FirstOrDefault
        ' Keeps the original panel height and caption in the label's tag. GetPesquisa reads
        ' "defaultvalue" back as the starting height when it resizes the panel.
        OForm.XETag.SetAttribute(HGrade, "defaultvalue", HGrade.Parent.Height)
        OForm.XETag.SetAttribute(HGrade, "caption", HGrade.Text)
        FollowMe = Controls.Find("FollowMe", True).FirstOrDefault
        With dgHeader.Parent
            Dim pnlB As Control = .Controls("BarHeader")
            pnlB.BackColor = SystemColors.Control
            Dim vsb As VScrollBar = FGrade.Controls.OfType(Of VScrollBar)().FirstOrDefault
            ' BarHeader is sized to the grid's vertical scrollbar width, so the header strip lines
            ' up with the scrollbar area of FGrade.
            pnlB.Width = vsb.Width
        End With

    End Sub

    ''' <summary>
    ''' Runs the search chosen by the clicked button. The button's "visao" tag selects the stored
    ''' query, "activate" names the action button to show, and "callback" becomes that button's
    ''' OnClick. It returns False when no company is set, no query exists, the query is not a
    ''' SELECT, or the query returns Nothing.
    ''' </summary>
    Private Function GetPesquisa(sender As Galdenix.Button) As Boolean
        Me.Controls("footer").Controls("Mensagem").Text = "Informações"

        If dtEmpresa.Rows.Count = 0 Then
            MessageBox.Show("Necessário informar Empresa.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If

        SetUSer()

        ' Get Query
        Dim SQL As String = ""
        Dim Numero As String = OForm.XETag.Attribute(sender, "visao")
        Dim Activate As String = OForm.XETag.Attribute(sender, "activate")
        WColResize = 0

        dtTeclado = New DataTable
        ' The query model is a template: ":Consulta:" becomes the form name and ":Numero:" the
        ' visao number. The returned row supplies Query, Componentes and JSONParam.
        dtTeclado = DBSQL.Funcs.DTReturn(New List(Of SqlClient.SqlParameter), Replace(Replace(clsQuery.QueryModel, ":Consulta:", Me.Name), ":Numero:", Numero), Nothing)

        If dtTeclado.Rows.Count = 0 OrElse dtTeclado.Rows.Item(0).Item("Query").ToString = "" Then
            MsgBox("Consulta não disponível.", vbInformation, "Consulta " & Numero)
            ResetPesquisa()
            Return False
        End If

        ' Not Select?
        If DBSQL.Funcs.CheckNotSelect(dtTeclado.Rows.Item(0).Item("Query").ToString) Then
            MessageBox.Show("Pesquisa não permite Inserção, Edição e Exclusão.", Me.Text, MessageBoxButtons.OK)
            dtTeclado.Clear()
            Return False
        End If

        SQL = dtTeclado.Rows.Item(0).Item("Query").ToString

        '****** Params Create
        Dim ctrlsParams As List(Of Control)
        ctrlsParams = New List(Of Control)
        ' Componentes is a comma list of control names whose values become SQL parameters for the
        ' stored query.
        ctrlsParams = CreateListControl(dtTeclado.Rows.Item(0).Item("Componentes").ToString)

        ' JSONParam holds the layout settings (header, layout, rowtotal, changecols, novisible,
        ' fixedcol, colresize). Null members are skipped, so ClassInit on the next line still
        ' applies to them.
        clsPesquisa = JsonConvert.DeserializeObject(Of AGEClass.AGEPesquisa)(dtTeclado.Rows.Item(0).Item("JSONParam").ToString, New JsonSerializerSettings() With {.NullValueHandling = NullValueHandling.Ignore})
        OForm.ext.ClassInit(clsPesquisa)
        dtTeclado.Clear()

        TTForm.SetToolTip(HGrade, clsPesquisa.layout & "-" & Numero)

        Dim Par As String() = {"Header"}
        For Each Klm As String In Par
            For Each Ctrl As Control In Me.Controls(Klm).Controls
                ' Header placeholders take the text of the matching controls inside the "Header"
                ' container. For example, "[Empresa]" is replaced by the text of the control named
                ' Empresa.
                clsPesquisa.header = Replace(clsPesquisa.header, "[" & Ctrl.Name & "]", Ctrl.Text)
            Next
        Next

        dtPesquisa = New DataTable

        Dim sqlParams As New List(Of System.Data.SqlClient.SqlParameter)()
        DBSQL.Funcs.CtrlsParameters(ctrlsParams, sqlParams, False)

        dtPesquisa = DBSQL.Funcs.DTReturn(sqlParams, SQL, Nothing)
        If dtPesquisa Is Nothing Then Return False

        FGrade.Parent.Visible = True
        dgHeader.Parent.Visible = FGrade.Parent.Visible


        Me.Controls("Result").Controls("Tools").Enabled = True

        For Each d As DataColumn In dtPesquisa.Columns
            ' Columns are made writable and nullable because later actions write into rows, for
            ' example PreImagens setting imagem_base64, msg and Exportar.
            d.ReadOnly = False
            d.AllowDBNull = True
        Next

        FGrade.EnterLeave = False

        FGrade.DataSource = Nothing
        FGrade.Rows.Clear()
        FGrade.Columns.Clear()

        dgHeader.EnterLeave = False
        dgHeader.Rows.Clear()
        dgHeader.Columns.Clear()

        FGrade.DataSource = dtPesquisa
        HGrade.Text = clsPesquisa.header
        dgHeader.ScrollBars = ScrollBars.None
        OGrid.Funcs.XERowColumns(FGrade, clsPesquisa.layout, 0, 0)

        ' dgHeader receives clones of FGrade's columns in display order, so both grids keep the
        ' same column sequence and widths. Header columns cannot be sorted, so the totals row
        ' stays fixed.
        For Each dcol As DataGridViewColumn In FGrade.Columns.OfType(Of DataGridViewColumn).OrderBy(Function(X) X.DisplayIndex)
            dgHeader.Columns.Add(CType(dcol.Clone, DataGridViewColumn))
            dgHeader.Columns(dcol.Name).SortMode = DataGridViewColumnSortMode.NotSortable
            dgHeader.Columns(dcol.Name).ReadOnly = True

            FGrade.Columns(dcol.Name).ReadOnly = True
        Next

        ' rowtotal blank rows are added for totals; SumRowsCols writes into the last of them, at
        ' index rowtotal - 1.
        For i As Integer = 1 To clsPesquisa.rowtotal
            dgHeader.Rows.Add()
        Next

        If clsPesquisa.rowtotal > 0 And dtPesquisa.Rows.Count > 0 Then OGrid.Funcs.SumRowsCols(dgHeader, dtPesquisa, clsPesquisa.rowtotal - 1)

        If clsPesquisa.changecols IsNot Nothing AndAlso clsPesquisa.changecols.Count > 0 Then
            Dim cng As Integer = 0

            ' changecols is a flat list of name and width-change pairs. For example, {"Nome", 40}
            ' widens Nome by 40 pixels in both grids; the Step 2 loop reads each pair as items i
            ' and i + 1.
            For i As Integer = 0 To clsPesquisa.changecols.Count - 1 Step 2

                cng = clsPesquisa.changecols.Item(i + 1)

                With FGrade.Columns(clsPesquisa.changecols.Item(i))
                    .Width += cng
                End With

                With dgHeader.Columns(clsPesquisa.changecols.Item(i))
                    .Width += cng
                End With
            Next
        End If

        If Not String.IsNullOrEmpty(clsPesquisa.novisible) Then
            ' novisible is a comma-separated list of column names hidden in both grids, so the two
            ' stay aligned.
            Dim colsHidden As String() = clsPesquisa.novisible.Split(",")

            For I As Integer = 0 To colsHidden.Count - 1
                FGrade.Columns(colsHidden(I)).Visible = False
                dgHeader.Columns(colsHidden(I)).Visible = False
            Next

        End If

        dgHeader.Columns(clsPesquisa.fixedcol).Frozen = True
        FGrade.Columns(clsPesquisa.fixedcol).Frozen = True

        '*********************************************************************

        Dim HH As Integer = Convert.ToInt32(OForm.XETag.Attribute(HGrade, "defaultvalue"))
        ' The panel starts at the saved default height. With no horizontal scrollbar, the part of
        ' the last displayed row that is cut off is removed. For example, a 22-pixel row showing
        ' only 15 pixels reduces the height by 7.
        Dim hsb As HScrollBar = FGrade.Controls.OfType(Of HScrollBar).SingleOrDefault
        If hsb.Visible = False Then
            Dim LastFG As Integer = MeGrid.Grid.LastDisplayedRowOf(FGrade)
            If LastFG > -1 Then
                Dim lgt As Integer = FGrade.GetRowDisplayRectangle(LastFG, True).Height ' Nesta linha que o CurrentChanged, vai setar o comando
                HH -= (FGrade.Rows(LastFG).Height - lgt)
            End If
        End If
        HGrade.Parent.Height = HH

        ' Records the width of the resizable column after layout and width changes, before the
        ' header border is adjusted.
        clsPesquisa.wcolresize = FGrade.Columns(clsPesquisa.colresize).Width
        ChangedgHeaderBorder()

        If dtPesquisa.Rows.Count > 0 Then
            ' Focus goes to the result grid when there are rows and to the header grid when the
            ' result is empty.
            sender.GoFocus = CInt(FGrade.Handle)
            FGrade.Rows(0).Selected = True
            dgHeader.Rows(0).Cells("Exportar").Value = True
        Else
            sender.GoFocus = CInt(dgHeader.Handle)
        End If

        dgHeader.EnterLeave = True
        FGrade.EnterLeave = True

        FollowMe.Top = sender.Top + 2
        FollowMe.Visible = True


        Dim gBTN As Control = Me.Controls("Result").Controls("Tools")
        Dim cmd As Galdenix.Button
        ' Every action button is hidden, then only the one named by "activate" is shown. That
        ' button is enabled only when the search returned rows, and its click runs the button's
        ' "callback".
        For Each cmd In gBTN.Controls.OfType(Of Galdenix.Button)
            cmd.Visible = False
        Next

        gBTN.Controls(Activate).Visible = True
        gBTN.Controls(Activate).Enabled = dtPesquisa.Rows.Count > 0
        CType(gBTN.Controls(Activate), Galdenix.Button).OnClick = OForm.XETag.Attribute(sender, "callback")

        ' Ata indicação de mudança de cabeçalho
        DG_LostFocus(dgHeader, EventArgs.Empty)

        ' Remembers the button that produced the current result.
        curVisao = sender

        Return True
    End Function

    ''' <summary>
    ''' Clears the rows but keeps the columns and layout, and puts the form caption back on HGrade.
    ''' </summary>
    Private Sub ResetPesquisa()
        OForm.ext.LoadMoment(Me, False)

        HGrade.Text = Me.Text
        If Not dtPesquisa Is Nothing Then dtPesquisa.Rows.Clear()

        dgHeader.Rows.Clear()

    End Sub

    ''' <summary>
    ''' Turns a comma list of control names into controls, searching recursively and keeping the
    ''' list order. An empty string yields an empty list, and names that are not found are skipped;
    ''' for example, "DataIni,DataFim" gives two controls if both exist.
    ''' </summary>
    Private Function CreateListControl(Ctrs As String) As List(Of Control)
        Dim Ctrlst As String() = Ctrs.Split(",")
        Dim rParam As New List(Of Control)

        If Ctrs = "" Then Return rParam

        For Each s As String In Ctrlst
            Dim ctrl As Control = Controls.Find(s, True).FirstOrDefault
            If Not ctrl Is Nothing Then rParam.Add(ctrl)
        Next

        Return rParam
    End Function

    Private Sub ResizeCol()
        Dim vsb As VScrollBar = FGrade.Controls.OfType(Of VScrollBar).SingleOrDefault
        ' Convert.ToInt32 of True is 1, so this is the scrollbar width when it is visible and 0
        ' otherwise. For example, with WColResize 300 and a visible 17-pixel bar, the column
        ' becomes 283.
        Dim sVsb As Integer = vsb.Width * Convert.ToInt32(vsb.Visible)

        FGrade.Columns(clsPesquisa.colresize).Width = WColResize - sVsb


        Dim Border As Control = Controls.Find("BorderHeader", True).FirstOrDefault
        With dgHeader
            .Columns(clsPesquisa.colresize).Width = FGrade.Columns(clsPesquisa.colresize).Width
            ' The border fills the scrollbar gap in the header and is shown only while the
            ' scrollbar is visible.
            If sVsb <> 0 Then Border.Width = Math.Abs(sVsb)

            Border.Visible = vsb.Visible
        End With

    End Sub

    ''' <summary>
    ''' Access is granted when GetAcesso returns a row for this application, form name and user.
    ''' Nothing makes Load close the form.
    ''' </summary>
    Private Function FormAcessos() As Boolean

        Dim QSQL As New QSQL.UserApl()

        drAcesso = QSQL.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, CInt(EPC.UserNr), clsAcesso)

        Return Not drAcesso Is Nothing
    End Function

    Private Function SetComps() As Boolean
        If Not DBSQL.Funcs.CheckConnect Then Return False

        AUTIOSQL.CurDecimal(1)


        Dim CT = False
        Dim v2 As New AGEWEB.Mobile
        Dim myType As Type = v2.GetType
        Dim myFields As FieldInfo() = myType.GetFields(BindingFlags.Instance Or BindingFlags.Public)
        Dim nfld As String = ""

        For Each myfield As FieldInfo In myFields
            nfld = myfield.Name
            Exit For
        Next

        Dim nPar As DataRow = DBSQL.Funcs.NPersonal({"5500", "1005", "1007", "5700", "6400"})
        If Not nPar Is Nothing Then
            ' The image path always ends in exactly one backslash: both "C:\img" and "C:\img\"
            ' become "C:\img\".
            PathImagem = nPar.Item("5500").ToString.TrimEnd("\") & "\"

            ' Unparsable text leaves zero in the person settings, because TryParse writes its
            ' default on failure.
            Integer.TryParse(nPar.Item("1005").ToString, clsPerson.DiasEntrega)
            Decimal.TryParse(nPar.Item("1007").ToString, clsPerson.VMC)
            Integer.TryParse(nPar.Item("5700").ToString, clsPerson.FormaRateio)
            Integer.TryParse(nPar.Item("6400").ToString, clsPerson.DIFALDestino)

        Else
            MessageBox.Show("Parametros necessários não encontrados.", Me.Text)
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Fills the user number fields with the current user and the two timestamp fields with the
    ''' current time, down to milliseconds.
    ''' </summary>
    Private Sub SetUSer()
        Dim Par As String() = {"UsuarioNr", "UserCad", "UserAlt"}

        For Each Kl As String In Par
            Me.Controls(Kl).Text = ETL.[Global].keyUserNr.ToString
        Next

        Dim parD As String() = {"Cadastrado", "Atualizado"}

        For Each Kl As String In parD : Me.Controls(Kl).Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff") : Next

    End Sub

    Private Function MeClose(sender As Galdenix.Button) As Boolean
        ' Clears the error collection before closing, so errors from this form do not carry over.
        ETL.[Global].FError.Clear()
        Me.Close()
        Return True
    End Function

    Private Function PreImagens(sender As Galdenix.Button) As Boolean

        For Each dR As DataRow In dtPesquisa.Rows
            ' Dir returns the first file whose name is the row's codigo with any extension, or an
            ' empty string when none exists.
            Dim fileCusromers As String = Dir(PathImagem & dR("codigo").ToString & ".*", FileAttribute.Archive)

            If Not fileCusromers = "" Then
                ' Only the last four characters are compared with the allowed list. For example,
                ' "123.png" gives ".png", which matches, and the file's bytes are stored in
                ' base64.
                If (".jpg.gif.png").Contains(fileCusromers.Substring(fileCusromers.Length - 4).ToLowerInvariant()) Then
                    dR("imagem_base64") = Convert.ToBase64String(IO.File.ReadAllBytes(PathImagem & fileCusromers))
                Else
                    dR("msg") = "Sem Imagem (.jpg, .gif, .png)"
                    ' Rows without a usable image get a message and are excluded from the export.
                    dR("Exportar") = False
                End If
            Else
                dR("msg") = "Sem Imagem (.jpg, .gif, .png)"
                dR("Exportar") = False
            End If
        Next

        ' Export runs after every row has been prepared; its result does not change the return
        ' value.
        Dim Exportado As Boolean = WAExport(sender)
        Return True
    End Function

    Private Function GetPedidos(sender As Galdenix.Button) As Boolean

        ' Select Case True takes the first case that is true, so the series check runs first, then
        ' the transaction number, then idIntegrado. Any failure shows a message and stops the
        ' import.
        Select Case True
            Case Not Pedidos.Preserie(Me.Controls.Item("Serie"), "PedidoVenda")
                MessageBox.Show("Não foi possível obter a Série atual do Pedido de Venda", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return False
            Case TransacaoNr = 0
                MessageBox.Show($"Transação não definida no cadastro de API.{vbCr}{vbCr}" &
                                "Não é possivel realizar importação de pedidos.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return False
            Case idIntegrado Is Nothing OrElse CDec(idIntegrado) = 0
                MessageBox.Show($"Necessário definir 'Status Customizado'.{vbCr}{vbCr}" &
                                "Não é possivel realizar importação de pedidos.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return False
        End Select

        Cursor = Cursors.WaitCursor
        ' False means pedidos are imported; GetVendedores passes True for the same routine.
        If Not GetImportacoes(sender, False) Then Return False

        clsPesquisa.header = "Importar Pedido(s) de Venda"
        HGrade.Text = clsPesquisa.header
        ' The item grid's columns are built from the "GRIMItens" layout only the first time; later
        ' calls just clear its rows.
        If dgItens.Columns.Count = 0 Then OGrid.Funcs.XERowColumns(dgItens, "GRIMItens", 1, 0)
        dgItens.Rows.Clear()
        Dim tk = WAImport(sender)

        dgHeader.LeaveCell = True
        Cursor = Cursors.Default
        Return True
    End Function

    ''' <summary>
    ''' Imports sellers through the same routine as orders, but with no series, transaction or
    ''' status checks and no item grid.
    ''' </summary>
    Private Function GetVendedores(sender As Galdenix.Button) As Boolean
        Cursor = Cursors.WaitCursor
        If Not GetImportacoes(sender, True) Then Return False

        clsPesquisa.header = "Importar Vendedor(es)"
        HGrade.Text = clsPesquisa.header
        Dim tk = WAImport(sender)

        dgHeader.LeaveCell = True
        Cursor = Cursors.Default
        Return True
    End Function
End Class
