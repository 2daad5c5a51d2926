' A borderless MDFe entry form that keeps its working data in DataTables for documents, transport,
' cargo, company, carrier and vehicle, and drives an ACBrMDFe component that it creates in the
' constructor and releases on close. On load it checks the user's access rights and resolves the
' emitter, closing at once if either fails. It then turns the control names stored in XML Tag
' attributes into window handles and attaches the tree view handlers. Function keys are routed
' through ProcessCmdKey, and F3 reaches CancelInput, which clears every table, grid and the tree
' and returns focus to PVendaNr. Lookup callbacks take a chosen grid row or a one-row DataTable,
' copy its values into related controls and keep a copy of the table for later use.
Imports System.IO
Imports System.Xml.XPath
Imports System.Enum
Imports System.Drawing.Drawing2D
Imports System.Net.Mail
Imports System.ComponentModel
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Permissions
Imports System.Security.Cryptography
Imports System.Threading.Thread
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json

Imports AGEDeclares
Imports AGEClass
Imports AGE.AUTIOSQL
Imports AGE.QSQL
Imports AGE.ODBCSIS
Imports AGEPrompt.Prompt
Imports AGEEvent

Imports Galdenix
Imports Frags.Msg
Imports Frags.Prompt

Imports ACBrLib
Imports ACBrLib.MDFe
Imports ACBrLib.Core.MDFe
Imports System.IO.Compression
Imports AGE.QSQL.AGEFat

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class MDFe
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes the base Dispose run even if disposing the designer components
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
        'MDFe
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.White
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(225, 99)
        Me.ControlBox = False
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.ForeColor = System.Drawing.Color.Black
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "MDFe"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "MDFe"
        Me.ResumeLayout(False)

    End Sub

#Region "Componentes"
    ''' <summary>
    ''' Created in the constructor and released in MDFe_FormClosed, which clears its list before
    ''' disposing it.
    ''' </summary>
    Private ACMDFE As ACBrMDFe
    ''' <summary>
    ''' Holds one message per control. ShowNoticia sets a message, ClearNoticia and PosPVendaNr
    ''' clear one, MeClose and CancelInput clear them all, and ExistNoticia looks for any that
    ''' remain.
    ''' </summary>
    Private Noticia As New System.Windows.Forms.ErrorProvider
    Private drAcesso As DataRow
    ''' <summary>
    ''' Set by PosPVendaNr, either from the stored certificate bytes and the decoded password or
    ''' through AGEDocs.GetCertificado.
    ''' </summary>
    Private NFeCert As X509Certificate2
    Private TVUnidades As TreeView = Nothing
    Private NodeSel As TreeNode
    ''' <summary>
    ''' CancelInput sets this back to -1 before it calls SetInsStatus.
    ''' </summary>
    Private nStatus As Integer = -1
    Private FGrade As New MeGrid.Grid
    ''' <summary>
    ''' Pairs of column name and width: even slots hold names and odd slots receive widths at load,
    ''' so {"NomeCurto","0"} becomes {"NomeCurto","120"} when that column is 120 pixels wide.
    ''' </summary>
    Private aColsResize() As String = {"NomeCurto", "0"}
    Private clsAcesso As New Acessocls
    ''' <summary>
    ''' ShowMunicipio groups its rows into unloading municipalities. ResetForm empties it and the
    ''' form disposes it on close.
    ''' </summary>
    Private dtDocs As New DataTable
    Private dtTrans As New DataTable
    Private dtCarga As New DataTable
    Private dtvCarga As New DataTable
    Private drNF As DataRow
    ''' <summary>
    ''' Filled with a copy of the lookup table only after the company's certificate resolves;
    ''' dtTransportadora and dtVeiculo are filled the same way by their Pos handlers.
    ''' </summary>
    Private dtEmpresa As New DataTable
    Private dtCliente As New DataTable
    Private dtFornecedor As New DataTable
    Private dtTransportadora As New DataTable
    Private dtVeiculo As New DataTable
    Private dtPesquisa As DataTable
    Private MDFEAssinado As String = ""

    Public Sub New()
        Me.InitializeComponent()

        'Carrega o Componente ACBrMDFe
        ACMDFE = New ACBrMDFe("", "")
    End Sub

    ''' <summary>
    ''' Select Case True takes the first case that matches. Because keyData carries modifier bits,
    ''' Shift+F1 falls outside the F1 to F11 range and goes to the base handler.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        Select Case True
            ' An empty case: Shift+Enter matches no later case and goes on to the base handler.
            Case keyData = Keys.Shift + Keys.Enter

            ' A Tab key on a control that is not a TextBox falls through to the base handler.
            Case keyData = Keys.Tab
                Dim ctl As Control = Control.FromHandle(msg.HWnd)
                If ctl.GetType = GetType(TextBox) Then
                    Return OForm.Funcs.TextTabEnter(ctl)
                End If
            Case keyData = (Keys.Shift + Keys.Tab)
                Dim ctl As Control = Control.FromHandle(msg.HWnd)
                If ctl.GetType = GetType(TextBox) Then
                    Return OForm.Funcs.TextShiftTab(ctl)
                End If
            ' Every key from F1 through F11 is consumed here, even those TeclasAcao does nothing
            ' with, such as F2.
            Case (keyData >= Keys.F1 And keyData <= Keys.F11)
                TeclasAcao(keyData)
                Return True
            Case keyData = Keys.Delete
                Dim ctl As Control = Control.FromHandle(msg.HWnd)
                If ctl.GetType = GetType(TreeView) Then
                    ' The name is compared in lower case, so a control named "tvUnidades" matches.
                    If ctl.Name.ToLower = "tvunidades" Then
                        Return TVUDeleteNode()
                    End If
                End If
            Case keyData = (Keys.Alt + Keys.F4)
                ' MeClose does not use its sender argument; the lookup only satisfies its
                ' signature.
                MeClose(Controls("MeClose"))
                Return True
        End Select

        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                ' Opens a web search on the form caption with spaces turned into plus signs, so
                ' "MDFe Emissao" becomes "MDFe+Emissao".
                Call Process.Start("https://helpdesk.example/support/search/solutions?sortBy=relevance&term=" & Replace(Me.Text, " ", "+"))
            Case Keys.F3
                CancelInput()
            Case Keys.F11
                ' Acts only while a debugger is attached, and passes the form name twice, for
                ' example "MDFe,MDFe,".
                If System.Diagnostics.Debugger.IsAttached Then
                    Dim ofrm As New ETL.Programador
                    ofrm.Controls("DDE").Text = Me.Name & "," & Me.Name & ","
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Returns True when at least one control picked by ControlsEntry has a pending error. If
    ''' showmsg is True, it shows the first such error with that control's caption and, for a
    ''' TextBox, moves focus to it.
    ''' </summary>
    Private Function ExistNoticia(Optional showmsg As Boolean = True) As Boolean
        Dim msgctl As Control

        msgctl = OForm.XETag.ControlsEntry(Me.Controls.OfType(Of Control),
                                           New List(Of Control),
                                           {"TextBox", "Label"},
                                           "nullvalue",
                                           {"0", "1"}, Chr(AscW("["))).
                                           Where(Function(X) Noticia.GetError(X) <> "").FirstOrDefault
        ' The return value is assigned through the function name and read again in the test below.
        ExistNoticia = (msgctl IsNot Nothing)

        If ExistNoticia And showmsg Then
            MessageBox.Show(Noticia.GetError(msgctl),
                            OForm.XETag.Caption(msgctl),
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Information)
            If TypeOf msgctl Is TextBox Then AGEControls.SetFocusFound(msgctl)
        End If
    End Function
    Private Sub ShowNoticia(sender As Object, msg As Object)
        ' The defaults ",3,2" are appended to the control's "error" attribute. An attribute of "1"
        ' yields "1,3,2", giving alignment 1 and padding 3, while "1,5" yields "1,5,3,2", giving
        ' alignment 1 and padding 5, and the extra entries are ignored.
        Dim parameter As String = OForm.XETag.Attribute(sender, "error") & ",3,2"
        Dim p() As String = parameter.TrimStart(",").Split(",")

        Noticia.SetIconAlignment(sender, Convert.ToInt32(p(0)))
        Noticia.SetIconPadding(sender, Convert.ToInt32(p(1)))
        Noticia.SetError(sender, msg)
    End Sub
    ''' <summary>
    ''' Builds the list of unloading municipalities from dtDocs, adds any codes typed into the
    ''' fgCarregamento grid that the grouping lacks, and shows them in a browse window. It returns
    ''' True only when the browse records a choice.
    ''' </summary>
    Private Function ShowMunicipio(sender As Control) As Boolean
        Dim tbMunicipio As New DataTable

        tbMunicipio = AGEMDFe.MDFEAgrupaMunicipios(dtDocs)
        ' Rows.Find below needs this key. If the grouped table holds code A and the grid lists A
        ' and B, only B is appended.
        tbMunicipio.PrimaryKey = {tbMunicipio.Columns("cMunDescarga")}

        Dim fgRows As Integer = tbMunicipio.Rows.Count
        Dim fg As MeGrid.Grid = Me.Controls("dkCarregamento").Controls("fgCarregamento")
        For Each dgr As DataGridViewRow In fg.Rows
            ' The scan stops at the first grid row whose code cell is blank, so rows after a blank
            ' one are never merged.
            If dgr.Cells("MUNIBGEC").FormattedValue = "" Then Exit For
            Dim dtr As DataRow = tbMunicipio.Rows.Find(dgr.Cells("MUNIBGEC").FormattedValue)
            If dtr Is Nothing Then
                dtr = tbMunicipio.NewRow
                For Each col As DataGridViewColumn In fg.Columns
                    Dim colName As String = col.Name.ToLower
                    Select Case colName
                        Case "municipioc"
                            dtr("xMunDescarga") = dgr.Cells(col.Name).FormattedValue
                        Case "munibgec"
                            dtr("cMunDescarga") = dgr.Cells(col.Name).FormattedValue
                    End Select
                Next
                tbMunicipio.Rows.Add(dtr)
            End If
        Next
        fg = Nothing

        ' The Tag of the GridStyle label holds the XML layout that is handed to the browse window.
        Dim xe As New XElement(XElement.Parse(CType(Me.Controls("GridStyle"), Label).Tag))

        Dim ofrm As New ETL.ETLBrowse()
        ofrm.ShowInTaskbar = False
        ofrm.ShowBrowse(sender, xe, tbMunicipio)
        ofrm.Dispose()

        Dim sele As New XElement(XElement.Parse(sender.Tag.ToString))
        ' The result is read back from the sender's Tag, and any value of the choice attribute
        ' other than "true" counts as no selection.
        Return sele.Element("Browse").Attribute("choice").Value = "true"
    End Function
    ''' <summary>
    ''' Copies the chosen municipality's name and code into the final-trip text boxes that sit
    ''' beside the sender in its parent container.
    ''' </summary>
    Private Function EscMunFinal(sender As Control, dgr As DataGridViewRow) As Boolean
        With sender.Parent
            .Controls("MunFimViagem").Text = dgr.Cells("xMunDescarga").FormattedValue
            .Controls("cMunFimViagem").Text = dgr.Cells("cMunDescarga").FormattedValue
        End With
        Return True
    End Function
    Private Sub ClearNoticia(sender As Control)
        Noticia.SetError(sender, "")
    End Sub
    ''' <summary>
    ''' A visible, enabled control that is not a TextBox gets focus directly. Text boxes and hidden
    ''' or disabled controls go through AGEControls.SetFocusFound.
    ''' </summary>
    Private Sub FocusControl(sender As Control)
        Dim boIsText As Boolean = (sender.GetType Is GetType(TextBox))

        Select Case True
            Case (Not boIsText And sender.Visible And sender.Enabled)
                sender.Focus()
            Case Else
                AGEControls.SetFocusFound(sender)
        End Select
    End Sub
#End Region
#Region "Form Load"
    ''' <summary>
    ''' Runs on every activation, so the menu buttons always reflect this form's save and delete
    ''' rights while it is in front.
    ''' </summary>
    Private Sub MDFe_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        AGEMDI.DDE.Text = Me.Handle
        Aplicacao.MenuBotoes(clsAcesso.Gravar, 1, 1, clsAcesso.Excluir, 0, clsAcesso.Gravar + clsAcesso.Excluir)
        CurDecimal(1)
    End Sub
    ''' <summary>
    ''' Detaches validation from the active text box before closing, so a half-filled field does not
    ''' block the close.
    ''' </summary>
    Private Function MeClose(sender As Galdenix.Button) As Boolean
        Noticia.Clear()
        CheckExitForm()
        Me.Close()
        Return True
    End Function
    Private Sub MDFe_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Call OForm.Funcs.DelFormquery(Me.Name.ToString)

        dtDocs.Dispose()

        dtEmpresa = Nothing
        dtTransportadora = Nothing
        dtVeiculo = Nothing

        For Each pn As Panel In Me.Controls.OfType(Of Panel)()
            pn.BackgroundImage = Nothing
        Next

        ' The list is cleared before the component is disposed. The ini file in the startup folder
        ' is then deleted and the menu buttons reset.
        Me.ACMDFE.LimparLista()
        Me.ACMDFE.Dispose()
        Me.ACMDFE = Nothing
        IO.File.Delete(Application.StartupPath & "\ACBrLib.Ini")

        Me.BackgroundImage = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)

        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub
    ''' <summary>
    ''' Returns the active TextBox after removing its validation handlers, or Nothing. Callers that
    ''' continue working must put them back with RestoreTextValidating, as CancelInput does.
    ''' RemoveHandler works with a new delegate because delegates that name the same method and
    ''' target are equal.
    ''' </summary>
    Private Function CheckExitForm() As Windows.Forms.Control
        If Me.ActiveControl IsNot Nothing Then
            Dim ctrType As Type = Me.ActiveControl.GetType
            If ctrType Is GetType(TextBox) Then
                RemoveHandler Me.ActiveControl.Validating, New System.ComponentModel.CancelEventHandler(AddressOf OForm.Funcs.TextValidating)
                RemoveHandler Me.ActiveControl.Validated, New EventHandler(AddressOf OForm.Funcs.TextValidated)
                Return Me.ActiveControl
            End If
        End If
        Return Nothing
    End Function
    Private Sub RestoreTextValidating(sender As TextBox)
        AddHandler sender.Validating, New System.ComponentModel.CancelEventHandler(AddressOf OForm.Funcs.TextValidating)
        AddHandler sender.Validated, New EventHandler(AddressOf OForm.Funcs.TextValidated)
    End Sub

    Private Function FormAcessos() As Boolean
        Dim QSQL As New QSQL.UserApl
        drAcesso = QSQL.GetAcesso(APLcls.APLNr, Me.Name, EPC.UserNr, clsAcesso)
        ' Both sides of And are evaluated. Access is granted only when a row exists and the read
        ' right is above zero.
        Return drAcesso IsNot Nothing And clsAcesso.Ler > 0
    End Function
    ''' <summary>
    ''' The steps run in a fixed order. Access is checked first, then XESeletor runs, and then the
    ''' emitter is resolved through GetEmitenteModal. Later steps rely on the grid, the tree view
    ''' and the Tag attributes that the earlier steps prepare.
    ''' </summary>
    Private Sub MDFe_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If FormAcessos() = False Then
            MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.Close()
        ElseIf OForm.Funcs.XESeletor(Me.Controls, Me.Name) = False Then
            Me.Close()
        Else
            FGrade = Me.Controls("dkNFe").Controls("FGrade")

            CurDecimal(1)
            '
            SetComps()
            '
            If Not GetEmitenteModal() Then
                Me.Close()
                Exit Sub
            End If

            Dim Forma As Integer = &H112C
            Dim Ter As Integer = 4

            TVUnidades = Me.Controls("dkUnidades").Controls("tvUnidades")
            ' Reading Handle forces the tree view's native window to exist before the message is
            ' sent to it.
            SendMessage(TVUnidades.Handle, Forma, CType(Ter, IntPtr), CType(Ter, IntPtr))

            ' Step 2 visits only the name slots and writes each column's current width into the
            ' slot that follows.
            For pos As Integer = 0 To aColsResize.Length - 1 Step 2
                aColsResize(pos + 1) = FGrade.Columns(aColsResize(pos)).Width
            Next

            ResizeCols(FGrade)

            ' For each of these attributes, a control whose attribute holds another control's name
            ' has that name replaced by the handle of the named control, searched at any depth.
            ' For example, focusfound="Placa" becomes the handle of Placa. A name that matches no
            ' control leaves cbp as Nothing.
            Dim arr() As String = {"focusfound", "tabfocus", "shiftfocus"}
            For Each el As String In arr
                Dim TBS As IEnumerable(Of Control) =
                    OForm.XETag.ControlsEntry(Me.Controls.OfType(Of Control),
                                          New List(Of Control),
                                          {"TextBox", "Check", "Panel"},
                                          el,
                                          {""}, "<>")
                For Each X As Control In TBS
                    Dim cbp As Control = Me.Controls.Find(OForm.XETag.Attribute(X, el), True).FirstOrDefault
                    OForm.XETag.SetAttribute(X, el, cbp.Handle)
                Next
                TBS = Enumerable.Empty(Of Control)()
            Next

            ' Each text box in dkFinalizar with a bind attribute gets the handle of the form-level
            ' control with the same name. Controls(name) searches only the form's direct children.
            With Me.Controls("dkFinalizar")
                Dim TBS As List(Of TextBox) = .Controls.OfType(Of TextBox)().
                                              Where(Function(T) XElement.Parse(T.Tag).Attribute("bind") IsNot Nothing).
                                              ToList

                For Each T As TextBox In TBS
                    OForm.XETag.SetAttribute(T, "bind", Me.Controls(T.Name).Handle)
                Next

            End With

            AddHandlers()
        End If
    End Sub
    ''' <summary>
    ''' Called last in Load because TVUnidades is assigned only there.
    ''' </summary>
    Private Sub AddHandlers()
        AddHandler TVUnidades.BeforeCollapse, New TreeViewCancelEventHandler(AddressOf TVUBeforeCollapse)
        AddHandler TVUnidades.BeforeSelect, New TreeViewCancelEventHandler(AddressOf TVUBeforeSelect)
        AddHandler TVUnidades.GotFocus, New EventHandler(AddressOf TVUFocus)
    End Sub
#End Region
#Region "Cancel"
    ''' <summary>
    ''' Works like ShowMunicipio but gives the browse no data table, and it returns the choice
    ''' recorded in the sender's Tag.
    ''' </summary>
    Private Function ShowBrowse(sender As Control) As Boolean
        Dim xe As New XElement(XElement.Parse(CType(Me.Controls("GridStyle"), Label).Tag))

        Dim ofrm As New ETL.ETLBrowse()
        ofrm.ShowInTaskbar = False
        ofrm.ShowBrowse(sender, xe, Nothing)
        ofrm.Dispose()

        Dim sele As New XElement(XElement.Parse(sender.Tag.ToString))
        Return sele.Element("Browse").Attribute("choice").Value = "true"
    End Function
    ''' <summary>
    ''' Validation stays detached while data is cleared and focus moves to PVendaNr, and is restored
    ''' only at the end. This stops the reset from triggering validation errors.
    ''' </summary>
    Private Sub CancelInput(Optional boFocus As Boolean = True)
        Dim Ctl As Control = CheckExitForm()

        Noticia.Clear()
        ResetForm()

        OForm.ext.LoadMoment(Me, True)

        With Me.Controls("Tools")
            .Controls("brVisoes").Top = .Controls("opNFe").Top
        End With

        nStatus = -1
        SetInsStatus()

        If boFocus Then
            Me.Controls("PVendaNr").Focus()
            OForm.Funcs.TextEnter(Me.Controls("PVendaNr"), EventArgs.Empty)
        End If

        If Ctl IsNot Nothing Then
            RestoreTextValidating(Ctl)
        End If
    End Sub
    ''' <summary>
    ''' dtTrans keeps exactly one blank row after a reset, while the other tables and every listed
    ''' grid are left empty.
    ''' </summary>
    Private Sub ResetForm()
        dtDocs.Rows.Clear()
        ResizeCols(FGrade)

        dtTrans.Rows.Clear()
        dtTrans.Rows.Add(dtTrans.NewRow())

        dtCarga.Rows.Clear()

        Dim grades As Array = {"fgcarregamento",
                                "fgPercurso",
                                "fgCondutores",
                                "fgReboques",
                                "fgContratantes",
                                "fgciot",
                                "fgPedagios",
                                "fgSeguros",
                                "fglacres"}
        clearGrades(grades)

        TVUnidades.Nodes.Clear()
    End Sub
    ''' <summary>
    ''' Clears the controls in the sender's own container that share its relation value.
    ''' </summary>
    Private Sub ClearRelation(sender As TextBox)
        Dim boIsRelated As String = OForm.XETag.Attribute(sender, "relation")

        Dim ctls As IEnumerable(Of Control) =
                OForm.Controls.SelectCtrls(sender.Parent.Controls.OfType(Of Control),
                                           "relation",
                                           False,
                                           {boIsRelated})
        OForm.Controls.ClearControls(ctls)
    End Sub
    ''' <summary>
    ''' Tries the chosen row's PVendaNr. If ReadTable rejects it, the previous text comes back, so
    ''' "10" stays "10" when the chosen "12" fails.
    ''' </summary>
    Private Function EscEmpresa(sender As Control, dgr As DataGridViewRow) As Boolean
        Dim tx As String = Me.Controls("PVendaNr").Text
        Me.Controls("PVendaNr").Text = dgr.Cells("PVendaNr").FormattedValue
        EscEmpresa = OForm.Funcs.ReadTable(Me.Controls("PVendaNr"))
        If Not EscEmpresa Then Me.Controls("PVendaNr").Text = tx
    End Function
    ''' <summary>
    ''' Checks the company's first row in a fixed order: the PIN first, then whether there is either
    ''' a certificate reference or stored certificate bytes. Only after both checks pass does it
    ''' load the certificate, and only a loaded certificate fills the form and returns True.
    ''' </summary>
    Private Function PosPVendaNr(sender As TextBox, dt As DataTable) As Boolean
        PosPVendaNr = False

        Noticia.SetError(sender, "")

        Select Case True
            Case dt.Rows(0).Item("NFEPin").ToString = ""
                '
                ShowNoticia(sender, "Empresa: " & sender.Text & vbCr &
                                    "Necessário informar senha do certificado." & vbCr & vbCr &
                                    "Acesse menu Administração -> Empresa e cadastre a senha do certificado.")
            Case dt.Rows(0).Item("NFeCertificado").ToString = "" And dt.Rows(0).Item("CertDigital") Is DBNull.Value
                '
                ShowNoticia(sender, "Empresa: " & sender.Text & vbCr &
                                    "Necessário informar certificado." & vbCr & vbCr &
                                    "Acesse menu Administração -> Empresa e cadastre certificado e senha.")
            Case Else
                '
                Mula.var = ""
                ' Requires an Owner form that has a CallFunctions control, otherwise this line
                ' throws.
                Owner.Controls("CallFunctions").Text = Me.Handle
                '
                Dim secret As String = DeCodpwds(dt.Rows(0).Item("NFePIN").ToString)
                '
                Mula.var = ""
                ' When the reference is empty, the stored bytes are opened with the decoded
                ' password, and any failure goes to FError instead of escaping.
                If dt.Rows(0).Item("NFeCertificado").ToString = "" Then
                    Try
                        Dim Cert As Byte() = CType(dt.Rows(0).Item("CertDigital"), Byte())
                        NFeCert = New X509Certificate2(Cert, secret)
                        '
                        If Not NFeCert Is Nothing Then
                            dtEmpresa = dt.Copy()
                            '
                            OForm.Funcs.DRControls(dt.Rows(0), Me)
                            PosPVendaNr = True
                        Else
                            ETL.Global.FError.SetError(sender, "Empresa: " & sender.Text & vbCr &
                                                    "Certificado não encontrado.")
                        End If
                    Catch ex As Exception
                        ETL.Global.FError.SetError(sender, "Certificado Empresa: " & sender.Text & vbCr &
                                                 ex.Message)
                    End Try
                Else
                    NFeCert = AGEDocs.GetCertificado(dt.Rows(0)("NFeCertificado"))
                    If NFeCert IsNot Nothing Then
                        dtEmpresa = dt.Copy
                        '
                        OForm.Funcs.DRControls(dt.Rows(0), Me)
                        PosPVendaNr = True
                    Else
                        ETL.Global.FError.SetError(sender, "Empresa: " & sender.Text & vbCr &
                                                "Certificado não encontrado no repositório do Windows.")
                    End If
                End If
                ' The decoded password is discarded once the certificate has been loaded or has
                ' failed.
                secret = ""
        End Select
    End Function
    ''' <summary>
    ''' Always returns True. It fills every form control that shares the sender's relation value
    ''' from the first row, searching the whole form, unlike ClearRelation, which searches only the
    ''' sender's container.
    ''' </summary>
    Private Function PosTransportadoraNr(sender As TextBox, dt As DataTable) As Boolean
        PosTransportadoraNr = True

        Dim boIsRelated As String = OForm.XETag.Attribute(sender, "relation")
        Dim ctls As IEnumerable(Of Control) =
                OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control),
                                           "relation",
                                           False,
                                           {boIsRelated})
        OForm.Funcs.DROfControls(ctls, dt.Rows(0))

        dtTransportadora = dt.Copy

    End Function
    ''' <summary>
    ''' The grid cell read here is the one whose name matches the sender control.
    ''' </summary>
    Private Function EscPlaca(sender As Control, dgr As DataGridViewRow) As Boolean
        sender.Text = dgr.Cells(sender.Name).FormattedValue
        EscPlaca = OForm.Funcs.ReadTable(sender)
    End Function
    ''' <summary>
    ''' Same pattern as PosTransportadoraNr, but for the vehicle: the related controls are filled
    ''' and a copy is kept in dtVeiculo.
    ''' </summary>
    Private Function PosChapaVeiculo(sender As TextBox, dt As DataTable) As Boolean
        PosChapaVeiculo = True

        Dim boIsRelated As String = OForm.XETag.Attribute(sender, "relation")
        Dim ctls As IEnumerable(Of Control) =
                OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control),
                                           "relation",
                                           False,
                                           {boIsRelated})
        OForm.Funcs.DROfControls(ctls, dt.Rows(0))

        dtVeiculo = dt.Copy

    End Function
    ''' <summary>
    ''' Only text boxes in dkUnidades whose names appear in its notify list contribute attributes,
    ''' in TabIndex order. A notify name with no matching text box is skipped.
    ''' </summary>
    Private Sub TVUSetNodeTag(Node As TreeNode, dr As DataRow)
        Dim fp As Control = Controls("dkUnidades")

        Dim Ctls() As String = OForm.XETag.Attribute(Me.Controls("dkUnidades"), "notify").Split(",")
        Dim TBS As List(Of TextBox) = fp.Controls.OfType(Of TextBox).
                                      Where(Function(T) Ctls.Contains(T.Name)).
                                      OrderBy(Function(T) T.TabIndex).
                                      ToList

        ' Example with notify "A,B": <row ItemDoc='1' ITTrans='2' ITCarga='3' A='x' B='y' />.
        ' Values are escaped as XML before they are inserted. Every notify name must also be a
        ' column of dr.
        Dim tagVal As String = "<row " & "ItemDoc='" & System.Security.SecurityElement.Escape(dr("ItemDoc").ToString) & "' " & "ITTrans='" & System.Security.SecurityElement.Escape(dr("ITTrans").ToString) & "' " & "ITCarga='" & System.Security.SecurityElement.Escape(dr("ITCarga").ToString) & "' "

        For Each T As Control In TBS
            tagVal &= T.Name & "='" & System.Security.SecurityElement.Escape(dr(T.Name).ToString) & "' "
        Next
        tagVal &= "/>"
        Node.Tag = tagVal
        fp = Nothing

    End Sub

#End Region

End Class
