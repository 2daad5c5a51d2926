' Windows Forms screen that maintains product records in SQL Server: the base Produto row, one
' ProdutoEmpresa row per company (PVendaNr), optional copies of structure and cost rows when
' duplicating, and a SOAP GTIN query signed with a company certificate. Many Boolean functions
' here take the control that triggered them, plus a DataTable for lookups, and have no caller
' inside the class; they keep the control states, the composed product name and the derived prices
' and weights in step as fields change. Load must run XESeletor, SetComps and FormAcessos in that
' order, because later handlers read ModeloProd, ProdutoComposto, TTipForm and clsAcesso. Saving
' runs VDDataEntry, then InsertForm or EditForm and InsertEmpresa inside one transaction on the
' shared ETL.Global.SQLConnect, committing only when the row count is positive. CancelInput then
' resets the screen for the next entry.
Imports System.Text.RegularExpressions
Imports MeGrid
Imports DBSQL
Imports System.Drawing.Imaging
Imports AGEDocs
Imports System.Xml
Imports ETL
Imports FenvaRa
Imports OForm
Imports ACBrLib.Core.NFe
Imports ACBrLib.NFe
Imports System.Security.Cryptography.X509Certificates
Imports System.Data.SqlClient
Imports AGE.QSQL

Public Class Produto
    ''' <summary>
    ''' Holds the per-control error icons; ExistNoticia scans it before deletes and saves, so any
    ''' error left set here blocks those actions until ClearNoticia or posXDCodigo clears it.
    ''' </summary>
    Private Noticia As New ErrorProvider
    Private ColorFollow As Color = Color.Black
    Private ColorStop As Color = Color.Red
    Private drAcesso As DataRow
    Private ItensRows As Integer = 25
    Private nRowItens As Integer = 1
    ''' <summary>
    ''' Image folder from parameter 5500, always stored with exactly one trailing backslash by
    ''' SetComps.
    ''' </summary>
    Private PathImagem As String
    ''' <summary>
    ''' Parameter 50; while it is 1 (also the value kept when the parameters row is missing),
    ''' CompoeProduto rebuilds the product name and the Produto box stays read-only.
    ''' </summary>
    Private ProdutoComposto As Integer = 1
    Private ModeloProd As String
    Private clsAcesso As AGEClass.Acessocls
    ''' <summary>
    ''' Set by ValidaGTIN, either from the certificate bytes stored on the company row or by the
    ''' certificate reference, and used to sign the GTIN request.
    ''' </summary>
    Private Cert As X509Certificate2
    ''' <summary>
    ''' Created in SetComps; DescUnConsumo and DescUnTrib write to it, so they must not run before
    ''' SetComps.
    ''' </summary>
    Private TTipForm As ToolTip

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            ' Adds an extended window style bit to the ones the base form supplies; it takes
            ' effect when the window handle is created.
            Dim cp = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or &H2000000
            Return cp
        End Get
    End Property
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' keyData includes modifier bits, so Shift or Alt with an F key lies above Keys.F12 and
        ' misses the first case; plain F1 to F12 are consumed here and never reach the focused
        ' control.
        Select Case True
            Case keyData >= Keys.F1 And keyData <= Keys.F12
                TeclasAcao(keyData)
                Return True
            Case keyData = Keys.Back : Return MyBase.ProcessCmdKey(msg, keyData)
            ' Alt+F4 goes through MeClose so the active text box loses its validation handlers
            ' before closing, instead of the form closing directly.
            Case keyData = (Keys.F4 Or Keys.Alt) : MeClose(CType(Controls("MeClose"), Galdenix.Button)) : Return True
            Case Else : Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function
    Private Sub TeclasAcao(Tecla As Keys)
        Select Case Tecla
            ' Opens the help search in the default browser with the form title as the term, spaces
            ' turned into '+' (a title of "Cadastro de Produto" becomes "Cadastro+de+Produto").
            Case Keys.F1 : Process.Start("https://ajuda.example/support/search/solutions?sortBy=relevance&term=" + Replace(Me.Text, " ", "+"))
            Case Keys.F3 : CancelInput()
            ' Delete and save keys act only when the access right equals exactly 1; any other
            ' value ignores the key silently.
            Case Keys.F7 : If clsAcesso.Excluir = 1 Then DeleteForm()
            Case Keys.F5 : If clsAcesso.Gravar = 1 Then UPDateForm()
            ' Only while a debugger is attached: fills the DDE box of a Programador window with
            ' the form name twice, comma separated.
            Case Keys.F11 : If Debugger.IsAttached Then Dim prog As New ETL.Programador : prog.Controls("DDE").Text = Me.Name + "," + Me.Name + ","
            Case Keys.F12 : ImportExcel()
            ' F2, F4 and F6 have no action here but are still swallowed by ProcessCmdKey, since it
            ' returns True for the whole F1 to F12 range.
            Case Keys.F2
            Case Keys.F4
            Case Keys.F6
        End Select
    End Sub
    Private Sub Produto_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Publishes this window's handle to the MDI parent each time the form becomes active, so
        ' shared menu actions target the current screen.
        AGEMDI.DDE.Text = Me.Handle
        ' Toolbar buttons follow the user's rights; CInt of a True comparison is -1 in VB, so the
        ' last flag is -1 when both save and delete rights are non-zero and 0 otherwise.
        Aplicacao.MenuBotoes(clsAcesso.Gravar, 1, 1, clsAcesso.Excluir, 0, CInt(clsAcesso.Gravar <> 0 And clsAcesso.Excluir <> 0))
        AUTIOSQL.SetDecimais()
    End Sub
    Private Sub Produto_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Teardown order: drop the stored form query, clear errors and background images, drop the
        ' rights object, blank the MDI buttons, then dispose before ExitForm.
        OForm.Funcs.DelFormquery(Me.Name.ToString)
        Noticia.Clear()
        Me.BackgroundImage = Nothing
        For Each Pn As Panel In Me.Controls.OfType(Of Panel)() : Pn.BackgroundImage = Nothing : Next
        clsAcesso = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        Me.Dispose()
        OForm.Funcs.ExitForm()
    End Sub
    Private Sub Produto_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Each step can abort loading; FormAcessos runs last because Activated and the F5/F7 keys
        ' read clsAcesso.
        If Not OForm.Funcs.XESeletor(Me.Controls, Me.Name.ToString) Then Me.Close() : Exit Sub
        If Not SetComps() Then Me.Close() : Exit Sub
        FormAcessos()
    End Sub

#Region "Funções formulário"
    Private Sub CancelInput(Optional focus As Boolean = True)
        ' Detaches validation from the active text box first so clearing the fields does not fire
        ' validation; the same box gets its handlers back at the end.
        Dim tb As Control = CheckExitForm()
        Noticia.Clear()
        OForm.ext.LoadMoment(Me, True)
        ' TemEstrutura returns to "0" after the reset, since PreLoadDuplicaProduto and posCodigo
        ' read it as a flag.
        Me.Controls("TemEstrutura").Text = "0"
        SetUSer()
        ' With PVendaNr blank after the reset, this disables the company delete and update
        ' buttons.
        TrueEmpresa(CType(Controls("PVendaNr"), TextBox))
        If tb IsNot Nothing Then RestoreTextValidating(CType(tb, TextBox))
        ' None is enabled while a pop-up of this screen is open (Mono disables its owner), as when
        ' Duplicar's pop-up clears the screen; the pop-up closes then.
        If focus Then Me.Controls.OfType(Of TextBox).LastOrDefault(Function(c) c.Visible And c.Enabled And c.TabStop)?.Focus()
    End Sub
    Private Sub ClearEmpresa()
        ' Works on tab-order ranges: controls from Codigo's TabIndex up to the TabIndex of the
        ' control named in Codigo's xenabled attribute are disabled, e.g. Codigo at 5 and that
        ' control at 12 disables every control with TabIndex 5 to 12.
        Dim lTab = Me.Controls("Codigo").TabIndex
        Dim lTaxa = Me.Controls(XETag.Attribute(Me.Controls("Codigo"), "xenabled")).TabIndex
        Dim ctrsCodigo = Me.Controls.OfType(Of Control).ToList.Where(Function(Ctr) Ctr.TabIndex >= lTab And Ctr.TabIndex <= lTaxa)
        Dim ctrsEmpresa As IEnumerable(Of Control)
        For Each oCtr In ctrsCodigo : oCtr.Enabled = False : Next
        ' The second range, from PVendaNr to the control named in its own xenabled attribute, is
        ' cleared rather than disabled, so a new company can be typed for the same product.
        lTab = Me.Controls("PVendaNr").TabIndex
        lTaxa = Me.Controls(XETag.Attribute(Me.Controls("PVendaNr"), "xenabled")).TabIndex
        ctrsEmpresa = Me.Controls.OfType(Of Control).ToList.Where(Function(Ctr) Ctr.TabIndex >= lTab And Ctr.TabIndex <= lTaxa)
        OForm.Controls.ClearControls(ctrsEmpresa)
        Me.Controls("PVendaNr").Focus()
    End Sub
    Private Function PosEmbalagem(sender As TextBox) As Boolean
        ' Without a packaging unit the package holds one item and a blank packaging weight counts
        ' as 0, so gross weight reduces to net weight plus packaging; with a packaging unit only
        ' the name is recomposed.
        If Controls("Embalagem").Text = "" Then
            Controls("Conteudoe").Text = "1"
            Controls("PesoEmbalagem").Text = IIf(Controls("PesoEmbalagem").Text = "", "0", Controls("PesoEmbalagem").Text)
            CalcPeso(Controls("PesoEmbalagem"))
        Else
            CompoeProduto(Controls("embalagem"))
        End If
        Return True
    End Function
    Private Function PosConteudoU(sender As TextBox) As Boolean
        ' The unit content takes part in both the composed name and the IPI calculation, so both
        ' are refreshed.
        CompoeProduto(Controls("conteudoU"))
        CalcPrecoFinal(Controls("conteudoU"))
        Return True
    End Function
    Private Function PosConteudoE(sender As TextBox) As Boolean
        ' Package content changes the name, the gross weight (net weight times content) and the
        ' final price, in that order.
        CompoeProduto(Controls("conteudoE"))
        CalcPeso(Controls("conteudoE"))
        CalcPrecoFinal(Controls("ConteudoE"))
        Return True
    End Function
    Private Function ValidaGTIN(sender As Galdenix.Button) As Boolean
        ' Clears any earlier error on the barcode field before a new lookup; the result is True
        ' only when the service returns a product description.
        Noticia.SetError(Me.Controls("CodigoBarra"), "")
        Dim pGTIN As Boolean = False
        Dim mensagem As String = ""
        ' Takes the first company with either a certificate reference (NFeCertificado) or
        ' certificate bytes (CertDigital); the reference wins when both are present.
        Dim sql As String = "select top 1 NFeCertificado,CertDigital,NFePIN from pvenda " & _
            "where (not isnull(NFeCertificado,'')='' or Not CertDigital Is Null)"
        Dim dt As New DataTable
        Using da As New SqlClient.SqlDataAdapter(sql, ETL.Global.SQLConnect)
            da.Fill(dt)
        End Using
        Select Case True
            ' Cases are tested in order: no certificate at all, then an empty or "sem gtin"
            ' barcode (compared case-insensitively), and only then the web query.
            Case dt.Rows.Count = 0 : ShowNoticia(Me.Controls("CodigoBarra"), "Necessário informar uma empresa com certificado configurado." & vbCr & _
                    vbCr & "Acesse menu Administração -> Empresa e cadastre certificado")
            Case Me.Controls("CodigoBarra").Text.ToLower = "sem gtin" Or Me.Controls("codigobarra").Text = ""
                ShowNoticia(Me.Controls("CodigoBarra"), "Necessário informar um GTIN válido para pesquisa.")
            Case Else
                ' With no certificate reference, the certificate is built from the stored bytes
                ' and the PIN decoded by DeCodpwds; the local PIN copy is blanked right after use
                ' and also on failure.
                If dt.Rows(0)("NFeCertificado").ToString = "" Then
                    AGEDeclares.Mula.var = "" : Owner.Controls("CallFunctions").Text = Me.Handle
                    Dim sPin As String = AUTIOSQL.DeCodpwds(dt.Rows(0)("NFePIN").ToString) : AGEDeclares.Mula.var = ""
                    Try
                        Dim bCert() As Byte = dt.Rows(0)("CertDigital")
                        Cert = New X509Certificate2(bCert, sPin)
                        sPin = ""
                    Catch ex As Exception
                        ' A certificate that cannot be opened leaves an error icon on the barcode
                        ' and returns False without calling the service.
                        ShowNoticia(Me.Controls("CodigoBarra"), "Certificado Empresa: " + sender.Text + vbCr + ex.Message)
                        sPin = "" : Return False
                    End Try
                Else
                    Cert = AGEDocs.GetCertificado(dt.Rows(0)("NFeCertificado").ToString)
                End If
                Try
                    If Cert IsNot Nothing Then
                        ' Loads the SOAP template "SOAPGTIN", writes the barcode into its
                        ' consGTIN/GTIN element, and sends it to the URL in My.Settings.URLGTIN,
                        ' signed with Cert; the reply node read is retConsGTIN.
                        Dim xmlGtin As XmlDocument = DGCodes.OpenXMLDoc("SOAPGTIN")
                        Dim msgGTIN As XmlNode = xmlGtin.GetElementsByTagName("consGTIN")(0)
                        msgGTIN("GTIN").InnerText = Me.Controls("CodigoBarra").Text
                        Dim url As String = My.Settings.URLGTIN
                        Dim action As String = "http://www.portalfiscal.inf.br/nfe/wsdl/ccgConsGtin/ccgConsGTIN"
                        Dim objRet As XmlNode = HttpWeb.ResponseNode(xmlGtin, "retConsGTIN", url, action, Cert)
                        Select Case True
                            ' A reply with xProd means the GTIN is registered; the name and NCM
                            ' shown on screen are compared with the registered ones and each
                            ' difference adds a line to the message, which is still only
                            ' informational.
                            Case objRet("xProd") IsNot Nothing
                                If Me.Controls("Produto").Text <> objRet("xProd").InnerText Then mensagem = "-Nome atual do produto diverge do registrado pelo dono da marca!"
                                If Me.Controls("IPICodigo").Text <> objRet("NCM").InnerText Then mensagem += vbCr + vbCr + "-NCM atual do produto diverge do registrado pelo dono da marca!"
                                MessageBox.Show("Resultado pesquisa base de dados CCG:" + vbCr + vbCr + "Produto: " + objRet("xProd").InnerText + vbCr + vbCr + "NCM: " + objRet("NCM").InnerText + vbCr + vbCr + mensagem, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                pGTIN = True
                            ' Without xProd the service's xMotivo text is shown and the function
                            ' returns False.
                            Case Else : MessageBox.Show(objRet("xMotivo").InnerText, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End Select
                    Else : MessageBox.Show("Certificado não encontrado.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                Catch ex As Exception : MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
        End Select
        Return pGTIN
    End Function
    Private Function SetComps() As Boolean
        ' Returns False only when the connection check fails; otherwise loading continues even if
        ' the parameters row is missing.
        If Not DBSQL.Funcs.CheckConnect() Then Return False
        Dim pCarrega As Boolean = True
        Dim qPersonal As New Personal()
        ' Fetches several numbered parameters in one row; each column is read by its number as a
        ' string.
        Dim drPar As DataRow = qPersonal.NPersonal("50,51,5500,2000,2015")
        If drPar IsNot Nothing Then
            ProdutoComposto = CInt(drPar.Item("50").ToString)
            ModeloProd = drPar.Item("51").ToString
            PathImagem = drPar.Item("5500").ToString
            ' Normalises the folder so it ends in exactly one backslash: "C:\img" and "C:\img\\"
            ' both become "C:\img\".
            PathImagem = PathImagem.TrimEnd("\") + "\"
            ' The CDC field accepts as many characters as parameter 2000 has, e.g. a value of
            ' "000000" allows 6.
            CType(Controls("CDC"), TextBox).MaxLength = drPar.Item("2000").ToString.Length
        End If
        ' A composed name is read-only because CompoeProduto overwrites it from the template on
        ' every related change.
        If ProdutoComposto = 0 Then CType(Controls("Produto"), TextBox).ReadOnly = False Else CType(Controls("Produto"), TextBox).ReadOnly = True
        SetUSer()
        Me.Controls("TemEstrutura").Text = "0"
        TTipForm = New ToolTip() With {.AutoPopDelay = 5000, .InitialDelay = 1000, .ReshowDelay = 500, .ShowAlways = True, .IsBalloon = True}
        TTipForm.SetToolTip(Controls("NivelServico"), "Porcentagem de vezes em que a empresa deseja atender à demanda do cliente.")
        TTipForm.SetToolTip(Controls("TempoEReposicao"), "Dia(s) necessário(s) para processar um pedido, desde a sua criação até a sua entrega final.")
        TTipForm.SetToolTip(Controls("TempoReposicao"), "Dia(s) necessário(s) para processar um pedido, desde a sua criação até a sua entrega final.")
        TTipForm.SetToolTip(Controls("NVE"), "Nomenclatura de Valor Aduaneiro e Estatística")
        Return pCarrega
    End Function
    Private Function PosPrefixo(sender As TextBox) As Boolean
        ' Codigo can be typed only when no prefix is chosen; with a prefix the code comes from
        ' ContarPrefixoProduto at insert time.
        Me.Controls("Codigo").Enabled = sender.Text = ""
        Return True
    End Function
    Private Function PreCodigo(sender As TextBox) As Boolean
        ' The edit-code button needs three things at once: no prefix, a saved product (ProdutoNr
        ' filled) and a code still equal to the value loaded into its tag attribute.
        Me.Controls("EDCodigo").Enabled = Me.Controls("Prefixo").Text = "" And Me.Controls("ProdutoNr").Text <> "" And sender.Text = XETag.Attribute(sender, "tag")
        Return True
    End Function
    ''' <summary>
    ''' Runs when the typed code matches an existing product, with dt holding that product's row.
    ''' </summary>
    Private Function posCodigo(sender As TextBox, dt As DataTable) As Boolean
        Dim Required As String = XETag.Attribute(Me.Controls("Embalagem"), "notify")
        ' Controls selected by the Embalagem's notify attribute are locked when the product has a
        ' structure, since their values come from it.
        Dim lsCtrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control)(), "notify", False, {Required})
        For Each Ctr In lsCtrls : Ctr.Enabled = Not dt.Rows(0)("TemEstrutura") : Next
        ' Fills the form from the row before refreshing dependent states, because those read the
        ' loaded values.
        OForm.Funcs.DRControls(dt.Rows(0), Me)
        PosGrupo(Controls("grupo"))
        PosFabricadopor(Controls("fabricadopor"))
        CalcPrecoFinal(Controls("codigo"))
        DescUnConsumo(Controls("FatorUnConsumo"))
        DescUnTrib(Controls("FatorUNTrib"))
        Me.Controls("Prefixo").Enabled = False
        Me.Controls("Codigo").Enabled = Me.Controls("Prefixo").Text = ""
        Me.Controls("EDCodigo").Enabled = False
        Me.Controls("DPProduto").Enabled = True
        TrueEmpresa(CType(Controls("PVendaNr"), TextBox))
        ' Snapshots of cost and unit content as loaded; UpCustoProduto compares against them after
        ' an edit to decide whether to offer the cost update dialog.
        Controls("XPrecoCusto").Text = Controls("PrecoCusto").Text
        Controls("Conteudoux").Text = Controls("Conteudou").Text
        Dim bCustoEstru = CType(Controls("CustoEstrutura"), Galdenix.Check).Checked
        ' A cost taken from the structure (CustoEstrutura checked) locks manual cost and
        ' consumption factor.
        For Each sCtr In {"PrecoCusto", "FatorUnConsumo"}
            Controls(sCtr).Enabled = Not bCustoEstru
        Next
        ' With a multiplier present the sale price is derived from cost and stays locked; without
        ' one it is typed by hand.
        If Controls("Multiplicador").Text <> "" Then
            CalcMarkup()
            Controls("PrecoVenda").Enabled = False
        Else
            Controls("PrecoVenda").Enabled = True
        End If
        Controls("ProdutoEmb").Enabled = True
        Return True
    End Function
    ''' <summary>
    ''' Runs when the typed code is new: every control after the code in tab order is cleared, so
    ''' the screen starts a fresh product under that code.
    ''' </summary>
    Private Function PosxCodigo(sender As TextBox, dt As DataTable) As Boolean
        PosGrupo(Controls("grupo"))
        Dim lTab = sender.TabIndex
        Dim ctrls = Me.Controls.OfType(Of Control).ToList.Where(Function(Ctr) Ctr.TabIndex > lTab).OrderBy(Function(Ctr) Ctr.TabIndex)
        OForm.Controls.ClearControls(ctrls)
        Me.Controls("Prefixo").Text = ""
        Me.Controls("PrefixoNr").Text = ""
        Me.Controls("Prefixo").Enabled = False
        Me.Controls("DPProduto").Enabled = False
        TrueEmpresa(CType(Controls("PVendaNr"), TextBox))
        ' Rebuilds the name from the template after clearing, which may leave only literal
        ' template text.
        CompoeProduto(Controls("codigo"))
        Controls("ProdutoEmb").Enabled = False
        Return True
    End Function
    Private Function TrueCodigo(sender As TextBox) As Boolean
        Me.Controls("EDCodigo").Enabled = False
        TrueEmpresa(CType(Controls("PVendaNr"), TextBox))
        Return True
    End Function
    Private Function TrueEmpresa(sender As TextBox) As Boolean
        ' Company delete and update buttons are usable only while a company number is filled.
        Dim OK = sender.Text <> "" : Me.Controls("excempresa").Enabled = OK : Me.Controls("upempresa").Enabled = OK
        Return True
    End Function
    Private Function LVCodigo(sender As TextBox) As Boolean
        Me.Controls("EDCodigo").Enabled = False
        ' Passes False so the reset does not move focus away from where the user is going.
        CancelInput(False)
        Return True
    End Function
    Private Function posDCodigo(sender As TextBox, dt As DataTable) As Boolean
        ' The code already belongs to another product; the error icon names that product and False
        ' stops the entry.
        ShowNoticia(sender, "Código " & sender.Text & " já pertence ao produto " & dt.Rows(0)("DProduto").ToString)
        Return False
    End Function
    Private Function posXDCodigo(sender As TextBox, dt As DataTable) As Boolean
        Noticia.SetError(sender, "")
        Return True
    End Function
    Private Function ClearCompoe(sender As Control) As Boolean
        ' Clears every control whose relation attribute contains the sender's relation as a
        ' substring, then recomposes the name without their values.
        Dim relation = XETag.Attribute(sender, "relation")
        Dim CtrLimpa As List(Of Control) = Me.Controls.OfType(Of Control).Where(Function(T) XETag.Attribute(T, "relation").Contains(relation)).ToList
        OForm.Controls.ClearControls(CtrLimpa)
        Return CompoeProduto(sender)
    End Function
    Private Function CompoeProduto(sender As TextBox) As Boolean
        ' Name composition applies only when ProdutoComposto is 1 and DescrEstru is unchecked; in
        ' any other state the typed name is kept.
        If ProdutoComposto = 1 And Not CType(Controls("DescrEstru"), Galdenix.Check).Checked Then
            Me.Controls("Produto").Text = ""
            Dim sProduto = ModeloProd
            Dim pattern As String = "{(.*?)}"
            Dim regex As Regex = New Regex(pattern)
            Dim matches As MatchCollection = regex.Matches(ModeloProd)
            ' Markers must come in pairs; an odd count returns here with Produto already blanked
            ' on the line above.
            If matches.Count Mod 2 > 0 Then Return True
            Dim regexCtr As Regex = New Regex("@[a-zA-Z0-9]+")
            Dim nDec As Integer
            Try
                ' Each pair j, j+1 bounds an optional segment, and the first marker's inner text
                ' names the control that gates it. Example: template "@Tipo {Cor}- @Cor{/Cor}
                ' @Peso" with Tipo "Caneta", Cor "Azul" gives "Caneta - Azul ..."; with Cor empty
                ' the whole "{Cor}- @Cor{/Cor}" part is removed.
                For j As Integer = 0 To matches.Count - 1 Step 2
                    Dim aPar As String = matches(j).Groups(1).Value
                    Dim nCi = sProduto.IndexOf(matches(j).Value)
                    ' IndexOf finds the first occurrence, so the closing marker's text must differ
                    ' from the opening one and come after it; otherwise the length below is
                    ' negative and the catch empties the name.
                    Dim nCf = sProduto.IndexOf(matches(j + 1).Value)
                    Dim cLimite = sProduto.Substring(nCi + matches(j).Value.Length, nCf - nCi - matches(j).Value.Length)
                    Dim oCtr = regexCtr.Matches(cLimite)
                    If Controls(aPar).Text = "" Then
                        sProduto = sProduto.Replace(String.Format("{0}{1}{2}", matches(j).Value, cLimite, matches(j + 1).Value), "")
                    Else
                        Dim cGarantia As String = cLimite
                        For Each ob As Match In oCtr
                            Dim cCtr As String = ob.Value.TrimStart("@")
                            ' The decimal attribute decides what is stripped: with 2 decimals
                            ' ",00" is removed, so "10,00" is inserted as "10".
                            nDec = Val(XETag.Attribute(Controls(cCtr), "decimal"))
                            Dim cVTemp = String.Format(",{0}", String.Join("", Enumerable.Repeat("0", nDec)))
                            cLimite = cLimite.Replace(ob.Value, Controls(cCtr).Text.Replace(cVTemp, ""))
                        Next
                        sProduto = sProduto.Replace(String.Format("{0}{1}{2}", matches(j).Value, cGarantia, matches(j + 1).Value), cLimite)
                    End If
                Next
                ' After the segments, the @tokens left outside any pair are replaced the same way,
                ' e.g. "@Peso" with "10,00" at 2 decimals becomes "10".
                Dim matchesCtr As MatchCollection = regexCtr.Matches(sProduto)
                For Each ob As Match In matchesCtr
                    Dim cCtr As String = ob.Value.TrimStart("@")
                    nDec = Val(XETag.Attribute(Controls(cCtr), "decimal"))
                    Dim cVTemp = String.Format(",{0}", String.Join("", Enumerable.Repeat("0", nDec)))
                    sProduto = sProduto.Replace(ob.Value, Controls(cCtr).Text.Replace(cVTemp, ""))
                Next
            Catch ex As Exception : sProduto = ""
            End Try
            ' Removing an empty segment leaves double spaces ("Caneta  10"), which are collapsed
            ' to single ones ("Caneta 10").
            While sProduto.IndexOf("  ") > 0
                sProduto = sProduto.Replace("  ", " ")
            End While
            ' Drops trailing spaces and hyphens left by an empty final segment, e.g. "Caneta -"
            ' becomes "Caneta".
            Me.Controls("Produto").Text = sProduto.TrimEnd(" "c, "-"c, " "c)
        End If
        Return True
    End Function
    Private Function DescUnConsumo(sender As TextBox) As Boolean
        If Controls("UnConsumo").Text <> "" Then
            ' The tooltip states the conversion, e.g. UNCom "CX", factor "12" and UnConsumo "UN"
            ' give "1 CX equivale a 12 UN"; with no consumption unit the tooltip is cleared.
            TTipForm.SetToolTip(Controls("FatorUnConsumo"), "1 " & Controls("UNCom").Text & " equivale a " & Controls("FatorUnConsumo").Text & " " & Controls("UnConsumo").Text)
        Else : TTipForm.SetToolTip(Controls("FatorUnConsumo"), "")
        End If
        Return True
    End Function
    Private Function DescUnTrib(sender As TextBox) As Boolean
        If Controls("UNTrib").Text <> "" Then
            TTipForm.SetToolTip(Controls("FatorUNTrib"), "1 " & Controls("UNCom").Text & " equivale a " & Controls("FatorUnTrib").Text & " " & Controls("UnTrib").Text)
        Else : TTipForm.SetToolTip(Controls("FatorUNTrib"), "")
        End If
        Return True
    End Function
    Private Function EscGrupo(sender As Control, dgr As DataGridViewRow) As Boolean
        ' The chosen grid row fills every text box whose relation attribute matches the sender's,
        ' then the group rules are applied.
        Dim dr = CType(dgr.DataBoundItem, System.Data.DataRowView).Row
        Dim relation = XETag.Attribute(sender, "relation")
        Dim ctrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of TextBox)(), "relation", True, {relation})
        OForm.Funcs.DROfControls(ctrls, dr) : PosGrupo(sender)
        Return True
    End Function
    Private Function PosGrupo(sender As TextBox) As Boolean
        ' Group number "0" turns the consumption unit off: the unit is blanked, the factor forced
        ' to 1 and both fields locked.
        Dim bVisible = Controls("GrupoNr").Text <> "0"
        If Not bVisible Then
            Me.Controls("UnConsumo").Text = ""
            Me.Controls("FatorUnConsumo").Text = "1"
        End If
        Me.Controls("UnConsumo").Enabled = bVisible
        Me.Controls("FatorUnConsumo").Enabled = bVisible
        Return True
    End Function
    Private Function CalcPeso(sender As TextBox) As Boolean
        Dim nConteudo As Double = 0 : Dim nPeso As Double = 0 : Dim nEmbalagem As Double = 0
        Double.TryParse(XETag.Text(Controls("Conteudoe")), nConteudo)
        Double.TryParse(Controls("PesoLiquido").Text, nPeso)
        Double.TryParse(Controls("PesoEmbalagem").Text, nEmbalagem)
        ' Gross weight is net weight times package content plus packaging weight, e.g. 0.5 × 12 +
        ' 0.3 = 6.3; a field that fails to parse counts as 0.
        Dim nPesoBruto = (nPeso * nConteudo) + nEmbalagem
        Me.Controls("PesoBruto").Text = FormatNumber(nPesoBruto, AGEDeclares.SDec.Peso)
        Return True
    End Function
    Private Function CalcPrecoFinal(sender As TextBox) As Boolean
        Dim n As Double = 0.00 : Dim nIPI As Double = 0.00 : Dim nConteudoE As Double = 0.00
        ' Parsing follows the current culture, so values typed with the culture's decimal
        ' separator are read correctly and unparsable ones become 0.
        Double.TryParse(Controls("PrecoVenda").Text, n)
        Double.TryParse(Controls("IPI").Text, nIPI)
        Double.TryParse(XETag.Text(Controls("Conteudoe")), nConteudoE)
        ' IPI comes from Aplicacao.IPIValor using price, rate, the TPAIPI type and package
        ' content; the final price is the sale price plus that amount, each formatted with its own
        ' decimal setting.
        Dim nI As Double = Aplicacao.IPIValor(n, nIPI, Controls("TPAIPI").Text, nConteudoE, 1)
        Me.Controls("IPIValorx").Text = FormatNumber(nI, AGEDeclares.SDec.Tributo)
        Controls("PrecoFinal").Text = FormatNumber(n + nI, AGEDeclares.SDec.Total)
        Return True
    End Function
    Private Function VDDelete() As Boolean
        ' Cases run in order and the first true one leaves the result False; only when every check
        ' passes (product loaded, delete right, connection, active field valid, no pending error)
        ' does it become True.
        VDDelete = False
        Select Case True
            Case Controls("ProdutoNr").Text = ""
            Case clsAcesso.Excluir = 0
            Case Not DBSQL.Funcs.CheckConnect()
            Case Not VDActiveControl()
            Case ExistNoticia()
            Case Else : VDDelete = True
        End Select
    End Function
    Private Function DeleteForm() As Integer
        DeleteForm = 0
        Dim pMsg As String : pMsg = "" : Dim ret As (msg As String, err As String) = ("", "")
        Select Case True
            Case Not VDDelete() : Exit Function
            Case MessageBox.Show("Deseja realmente excluir o Produto?", "Produto " & Controls("Produto").Text, MessageBoxButtons.YesNo) = DialogResult.No : Me.ActiveControl.Focus() : Exit Function
            Case Else
                ' One batch deletes the company rows before the product row, children first.
                Dim sSQL As String = "Delete From ProdutoEmpresa Where ProdutoNr=@ProdutoNr" & vbCr & _
                    "Delete From Produto Where ProdutoNr=@ProdutoNr"
                Dim Params As New List(Of SqlParameter)
                Params.Add(New SqlParameter("@ProdutoNr", CDec(Controls("ProdutoNr").Text)))
                ' Each query returns a text naming the first record that still uses the product
                ' (orders, structures, contracts, stock moves, price tables, production orders and
                ' others); they are passed to DeleteRow together with the delete batch.
                Dim aExistSQL As New ArrayList
                aExistSQL.Add("Select Top 1 Concat('Pedido de Venda ',Serie,'-',PedidoNr,', contém este Produto') ret From PedidoVItem Where ProdutoNr=@ProdutoNr")
                aExistSQL.Add("Select Top 1 Concat('Pedido de Compra ',Serie,'-',PedidoNr,', contém este Produto') ret From PedidoCItem Where ProdutoNr=@ProdutoNr")
                aExistSQL.Add("Select Top 1 'Produto possui Estrutura' ret From ProdutoCusto PE where PE.ProdutoNr=@ProdutoNr")
                aExistSQL.Add("Select Top 1 'Produto possui Estrutura' ret From ProdutoEstru PE where PE.ProdutoNr=@Produtonr")
                aExistSQL.Add("Select Top 1 Concat('Estrutura do Produto ',Codigo,', contém este Produto') ret From ProdutoEstru PE inner Join Produto PD on PD.ProdutoNr=PE.ProdutoNr where PE.ProdutoNre=@ProdutoNr")
                aExistSQL.Add("Select Top 1 Concat('Contrato ',Serie,' - ',ContratoNr,', contém este Produto') ret From ContratoVItem CVI where CVI.ProdutoNr=@ProdutoNr")
                aExistSQL.Add("Select Top 1 'Produto possui movimentação de estoque' ret From MVEstoqueItem MVI Inner Join MVEstoque MV on MVI.OcorrenciaNr=MV.OcorrenciaNr where MVI.ProdutoNr=@ProdutoNr")
                aExistSQL.Add("Select Top 1 Concat('Produto possui código externo para o colaborador ',ColaboradorNr) ret From ProdColaborador where ProdutoNr=@ProdutoNr")
                aExistSQL.Add("Select Top 1 'Produto possui Especificação de Qualidade' ret from EspQualidade where ProdutoNr=@ProdutoNr")
                aExistSQL.Add("Select Top 1 Concat('Tabela de Preço  ',TabelaPrecoNr,' contém esse produto') ret From TabelaPrecoItem where ProdutoNr=@ProdutoNr")
                aExistSQL.Add("Select Top 1 Concat('Ordem de Produção  ',OPSerie,' - ',OPNr,' contém esse produto') ret From OrdemProducao where ProdutoNr=@ProdutoNr")
                aExistSQL.Add("Select Top 1 Concat('Ordem de Produção  ',OPSerie,' - ',OPNr,' contém esse produto como insumo') ret From OPInsumo where ProdutoNr=@ProdutoNr")
                ret = DBSQL.Funcs.DeleteRow(aExistSQL, sSQL, Params)
        End Select
        ' ret.msg stays empty when VDDelete fails or the user answers No. In those cases
        ' the function returns before this point and the form is kept.
        If ret.err <> "" Then DGCodes.AGESaveLog("Produto - Exclui Produto", ret.err, "")
        If ret.msg <> "" Then
            MessageBox.Show(ret.msg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None) : Me.ActiveControl.Focus()
        Else : CancelInput()
        End If
    End Function
    Private Function ExcluiEmpresa(sender As Galdenix.Button) As Boolean
        Dim lRet As Integer = 0
        Dim pMsg As String : pMsg = "" : Dim ret As (msg As String, err As String) = ("", "")
        Select Case True
            Case Not VDDelete() : Exit Function
            Case MessageBox.Show("Deseja realmente excluir dados Empresa?", "Empresa " & Controls("PVendaNr").Text, MessageBoxButtons.YesNo) = DialogResult.No : Me.ActiveControl.Focus() : Exit Function
            Case Else
                ' Deletes only the selected company's row, yet it runs the same product-wide usage
                ' checks as DeleteForm.
                Dim sSQL As String = "Delete From ProdutoEmpresa Where PVendaNr=@PVendaNr And ProdutoNr=@ProdutoNr"
                Dim Params As New List(Of SqlParameter)
                Params.Add(New SqlParameter("@PVendaNr", CDec(Controls("PVendaNr").Text)))
                Params.Add(New SqlParameter("@ProdutoNr", CDec(Controls("ProdutoNr").Text)))
                Dim aExistSQL As New ArrayList
                aExistSQL.Add("Select Top 1 Concat('Pedido de Venda ',Serie,'-',PedidoNr,', contém este Produto') ret From PedidoVItem Where ProdutoNr=@ProdutoNr")
                aExistSQL.Add("Select Top 1 Concat('Pedido de Compra ',Serie,'-',PedidoNr,', contém este Produto') ret From PedidoCItem Where ProdutoNr=@ProdutoNr")
                aExistSQL.Add("Select Top 1 'Produto possui Estrutura' ret From ProdutoCusto PE where PE.ProdutoNr=@ProdutoNr")
                aExistSQL.Add("Select Top 1 'Produto possui Estrutura' ret From ProdutoEstru PE where PE.ProdutoNr=@Produtonr")
                aExistSQL.Add("Select Top 1 Concat('Estrutura do Produto ',Codigo,', contém este Produto') ret From ProdutoEstru PE inner Join Produto PD on PD.ProdutoNr=PE.ProdutoNr where PE.ProdutoNre=@ProdutoNr")
                aExistSQL.Add("Select Top 1 Concat('Contrato ',Serie,' - ',ContratoNr,', contém este Produto') ret From ContratoVItem CVI where CVI.ProdutoNr=@ProdutoNr")
                aExistSQL.Add("Select Top 1 'Produto possui movimentação de estoque' ret From MVEstoqueItem MVI Inner Join MVEstoque MV on MVI.OcorrenciaNr=MV.OcorrenciaNr where MVI.ProdutoNr=@ProdutoNr")
                aExistSQL.Add("Select Top 1 Concat('Produto possui código externo para o colaborador ',ColaboradorNr) ret From ProdColaborador where ProdutoNr=@ProdutoNr")
                aExistSQL.Add("Select Top 1 'Produto possui Especificação de Qualidade' ret from EspQualidade where ProdutoNr=@ProdutoNr")
                aExistSQL.Add("Select Top 1 Concat('Tabela de Preço  ',TabelaPrecoNr,' contém esse produto') ret From TabelaPrecoItem where ProdutoNr=@ProdutoNr")
                aExistSQL.Add("Select Top 1 Concat('Ordem de Produção  ',OPSerie,' - ',OPNr,' contém esse produto') ret From OrdemProducao where ProdutoNr=@ProdutoNr")
                aExistSQL.Add("Select Top 1 Concat('Ordem de Produção  ',OPSerie,' - ',OPNr,' contém esse produto como insumo') ret From OPInsumo where ProdutoNr=@ProdutoNr")
                ret = DBSQL.Funcs.DeleteRow(aExistSQL, sSQL, Params)
                ' Success means DeleteRow returned neither a message nor an error; early exits
                ' return False.
                If ret.msg = "" And ret.err = "" Then lRet = 1
        End Select
        If ret.err <> "" Then DGCodes.AGESaveLog("Produto - Exclui Empresa", ret.err, "")
        If ret.msg <> "" Then
            MessageBox.Show(ret.msg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None) : Me.ActiveControl.Focus()
        Else : CancelInput()
        End If
        Return lRet > 0
    End Function
    Private Function xEditCodigo(sender As Galdenix.Button) As Boolean
        ' Runs only for a saved product whose code differs from the loaded value in the tag
        ' attribute.
        If Controls("ProdutoNr").Text <> "" And Controls("Codigo").Text <> XETag.Attribute(Me.Controls("Codigo"), "tag") Then
            Dim Params As New List(Of SqlParameter)
            Params.Add(New SqlParameter("@ProdutoNr", CDec(Controls("ProdutoNr").Text)))
            Params.Add(New SqlParameter("@Codigo", Me.Controls("Codigo").Text))
            ' The update runs only if no product already has the new code.
            Dim txUpdate As String = "if Not Exists(Select 1 From Produto Where Codigo=@Codigo) UpDate Produto Set Codigo=@Codigo Where ProdutoNr=@ProdutoNr"
            Dim lRet As Integer = 0 : Dim aMsg = ""
            Using tran = ETL.Global.SQLConnect.BeginTransaction
                Try
                    Using Cmd As New SqlCommand With {.CommandText = txUpdate, .Connection = ETL.Global.SQLConnect, .Transaction = tran}
                        Cmd.Parameters.AddRange(Params.ToArray)
                        ' When the IF skips the update no statement reports a count and
                        ' ExecuteNonQuery returns -1, which is read here as "code already exists";
                        ' 0 means the product row was not found.
                        lRet = Cmd.ExecuteNonQuery()
                        If lRet = -1 Then lRet = 0 : aMsg = "Código existente - Edição Bloqueada." : GoTo msg
                        If lRet = 0 Then aMsg = "Não foi possível editar codigo." : GoTo msg
                        aMsg = "Código editado."
msg:
                    End Using
                Catch ex As Exception : lRet = 0 : aMsg = "Não foi possível editar codigo." & vbCr & ex.Message
                End Try
                Try
                    ' Commits only after one row was updated; a commit or rollback failure is
                    ' logged and reported as a connection error.
                    If lRet > 0 Then tran.Commit() Else tran.Rollback()
                Catch ex As Exception
                    aMsg = "Erro de Conexão Banco de Dados." & vbCr & ex.Message
                    tran.Dispose()
                    DGCodes.AGESaveLog(Me.Text + " - Edit Codigo", aMsg, "")
                End Try
            End Using
            If aMsg <> "" Then MessageBox.Show(aMsg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            If lRet < 1 Then
                ' On failure the code is restored from the tag and focus returns to Codigo; on
                ' success the tag takes the new code so later comparisons use it.
                Me.Controls("Codigo").Text = XETag.Attribute(Me.Controls("Codigo"), "tag")
                sender.GoFocus = "Codigo"
            Else : XETag.SetAttribute(Me.Controls("Codigo"), "tag", Me.Controls("Codigo").Text) : sender.GoFocus = "Marca"
            End If
        End If
        Return True
    End Function
    Private Function PosPVendaNr(sender As TextBox, dt As DataTable) As Boolean
        ' Loads the chosen company's row into the form and refreshes what depends on it: cost
        ' label, final price and cost locking.
        OForm.Funcs.DRControls(dt.Rows(0), Me)
        PosFabricadopor(Controls("fabricadopor"))
        CalcPrecoFinal(Controls("codigo"))
        Dim bCustoEstru = CType(Controls("CustoEstrutura"), Galdenix.Check).Checked
        For Each sCtr In {"PrecoCusto", "FatorUnConsumo"}
            Controls(sCtr).Enabled = Not bCustoEstru
        Next
        Return True
    End Function
    Private Function PosFabricadopor(sender As TextBox) As Boolean
        Dim ChAntecipada = CType(Controls("STAntecipada"), Galdenix.Check)
        ' Val of an empty text is 0, so only a value of exactly 1 clears and locks the anticipated
        ' tax check and labels the cost as production cost.
        If Val(Controls("Fabricadopor").Text) = 1 Then
            ChAntecipada.Checked = False
            ChAntecipada.Enabled = False
            Me.Controls("lcusto").Text = "Custo Produção"
        Else : ChAntecipada.Enabled = True
            Me.Controls("lcusto").Text = "Custo Aquisição"
        End If
        Return True
    End Function
    Private Function PosPrecoVenda(sender As TextBox) As Boolean
        ' Stamps the price-change date using the format in the field's format attribute.
        Me.Controls("PrecoAtualizado").Text = Now.ToString(XETag.Attribute(Me.Controls("PrecoAtualizado"), "format"))
        CalcPrecoFinal(Controls("PrecoVenda"))
        Return True
    End Function
    Private Function PosPrecoCusto(sender As TextBox) As Boolean
        Me.Controls("CustoAtualizado").Text = Now.ToString(XETag.Attribute(Me.Controls("CustoAtualizado"), "format"))
        Return True
    End Function
    Private Sub CalcMarkup()
        Dim n As Double = 0.00 : Dim nM As Double = 0.00 : Dim nPV As Double = 0.00
        Double.TryParse(Controls("PrecoCusto").Text, n)
        Double.TryParse(Controls("Multiplicador").Text, nM)
        ' Sale price is cost × multiplier; with Arredondar checked it is rounded up to a whole
        ' unit, e.g. 7,30 × 1,5 = 10,95 becomes 11.
        If Not CType(Controls("Arredondar"), Galdenix.Check).Checked Then
            nPV = n * nM
        Else : nPV = Math.Ceiling(n * nM)
        End If
        Me.Controls("PrecoVenda").Text = FormatNumber(nPV, AGEDeclares.SDec.Unitario)
    End Sub
    Private Function PosMarkup(sender As Control) As Boolean
        Dim n As Double = 0.00 : Dim nM As Double = 0.00 : Dim nPV As Double = 0.00
        Double.TryParse(Controls("PrecoCusto").Text, n)
        Double.TryParse(Controls("Multiplicador").Text, nM)
        ' A multiplier of zero, negative or unparsable makes the sale price equal to the cost and
        ' unlocks it for typing.
        If nM > 0 Then
            CalcMarkup() : Me.Controls("PrecoVenda").Enabled = False
        Else
            Me.Controls("PrecoVenda").Text = FormatNumber(n, AGEDeclares.SDec.Unitario) : Me.Controls("PrecoVenda").Enabled = True
        End If
        Me.Controls("PrecoAtualizado").Text = Now.ToString(XETag.Attribute(Me.Controls("PrecoAtualizado"), "format"))
        Return True
    End Function
    Private Function LeaveMarkup(sender As TextBox) As Boolean
        ' Leaving the markup field clears its related controls and always unlocks the sale price.
        OForm.Funcs.ClearRelation(sender) : Me.Controls("PrecoVenda").Enabled = True
        Return True
    End Function
    Private Function PosEscalaNR(sender As Galdenix.Check) As Boolean
        Dim relation = XETag.Attribute(sender, "relation")
        Dim notify = XETag.Attribute(sender, "notify")
        ' Related text boxes are cleared whenever the check changes, then enabled only while it is
        ' checked; labels are chosen by the notify attribute instead.
        Dim lsCtrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of TextBox)(), "relation", False, {relation})
        OForm.Controls.ClearControls(lsCtrls)
        For Each ctrl As TextBox In lsCtrls : ctrl.Enabled = sender.Checked : Next
        Dim lsCtrlsL = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Label)(), "relation", False, {notify})
        For Each ctrl As Label In lsCtrlsL : ctrl.Enabled = sender.Checked : Next
        Return True
    End Function
    Private Function CalcM3(sender As TextBox) As Boolean
        Dim nComprimento As Double
        Double.TryParse(Controls("Comprimento").Text, nComprimento)
        Dim nLargura As Double
        Double.TryParse(Controls("Largura").Text, nLargura)
        Dim nAltura As Double
        Double.TryParse(Controls("Altura").Text, nAltura)
        Dim nDec As Integer = CInt(XETag.Attribute(Me.Controls("m3"), "decimal"))
        ' Volume is length × width × height, rounded half away from zero to the field's decimal
        ' count, e.g. 1,2 × 0,8 × 0,5 = 0,48 shown as 0,480 with 3 decimals.
        Dim nResult As Double = CDec(Decimal.Round((nComprimento * nLargura * nAltura), nDec, MidpointRounding.AwayFromZero))
        Me.Controls("m3").Text = FormatNumber(nResult, nDec)
        Return True
    End Function
    Private Function CalcQtdPalete(sender As TextBox) As Boolean
        Dim nPCamadas As Double = 0 : Dim nPLastro As Double = 0
        Double.TryParse(Controls("pCamadas").Text, nPCamadas)
        Double.TryParse(Controls("pLastro").Text, nPLastro)
        ' Pallet quantity is layers × items per layer, e.g. 5 × 8 = 40.
        Dim nQtde As Double = nPCamadas * nPLastro
        Dim nDecPalete As Integer = CInt(XETag.Attribute(Me.Controls("QtdPalete"), "decimal"))
        Me.Controls("QtdPalete").Text = FormatNumber(nQtde, nDecPalete)
        Return True
    End Function

    Private Function UPDateForm(Optional boCancel As Boolean = True) As Boolean
        Cursor.Current = Cursors.WaitCursor
        Dim ret As (Linhas As Integer, msg As String, err As String) = (0, "", "")
        Dim sqlCusto As Boolean = False
        Select Case True
            ' Validation happens before the transaction opens, so a rejected entry touches nothing
            ' in the database.
            Case Not VDDataEntry() : Return False
            Case Else
                Using trSQL = ETL.Global.SQLConnect.BeginTransaction()
                    Select Case True
                        ' A blank ProdutoNr means a new product: the product row is inserted
                        ' first, then the company row; a saved product is edited instead.
                        Case Controls("ProdutoNr").Text = "" : ret = InsertForm(trSQL)
                            If ret.Linhas > 0 Then ret = InsertEmpresa(trSQL)
                        ' EditForm's result already includes its own InsertEmpresa call when the
                        ' product update succeeds.
                        Case Else : sqlCusto = True : ret = EditForm(trSQL)
                            If ret.Linhas > 0 Then ret = InsertEmpresa(trSQL)
                    End Select
                    ' Commits only on a positive row count, so a failed company step rolls back
                    ' the product insert or update too.
                    Try : If ret.Linhas > 0 Then trSQL.Commit() Else trSQL.Rollback()
                    Catch ex As Exception : ret.Linhas = 0 : ret.err = ex.Message : ret.msg = "Erro de Conexão Banco de Dados." : trSQL.Dispose()
                    End Try
                End Using
        End Select
        Cursor.Current = Cursors.Default
        ' The cost update dialog is offered only after a successful edit, never after an insert.
        If ret.Linhas > 0 And sqlCusto Then UpCustoProduto()
        If ret.msg <> "" Then MessageBox.Show(ret.msg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        If ret.err <> "" Then DGCodes.AGESaveLog(Me.Text + " - UPDateForm Then", ret.msg, ret.err)
        ' Passing boCancel False keeps the entered data on screen after saving.
        If ret.Linhas <> 0 And boCancel Then CancelInput()
        Return ret.Linhas > 0
    End Function
    Private Function InsEmpresa(sender As Galdenix.Button) As Boolean
        Dim ret As (Linhas As Integer, msg As String, err As String) = (0, "", "")
        Select Case True
            Case Not VDDataEntry() : Return False
            Case Else
                Using trSQL = ETL.Global.SQLConnect.BeginTransaction()
                    Select Case True
                        ' A disabled Codigo means a product is loaded, so only the company row is
                        ' upserted; otherwise it follows the same insert or edit paths as
                        ' UPDateForm.
                        Case Not Me.Controls("Codigo").Enabled : ret = InsertEmpresa(trSQL)
                        Case Controls("ProdutoNr").Text = "" : ret = InsertForm(trSQL)
                            If ret.Linhas > 0 Then ret = InsertEmpresa(trSQL)
                        Case Else : ret = EditForm(trSQL)
                            If ret.Linhas > 0 Then ret = InsertEmpresa(trSQL)
                    End Select
                    Try : If ret.Linhas > 0 Then trSQL.Commit() Else trSQL.Rollback()
                    Catch ex As Exception : ret.Linhas = 0 : ret.err = ex.Message : ret.msg = "Erro de Conexão Banco de Dados." : trSQL.Dispose()
                    End Try
                End Using
        End Select
        Cursor.Current = Cursors.Default
        If ret.msg <> "" Then MessageBox.Show(ret.msg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        If ret.err <> "" Then DGCodes.AGESaveLog(Me.Text + " - UPDateForm", ret.msg, ret.err)
        ' The company range is cleared whatever the result, ready for the next company.
        ClearEmpresa()
        Return ret.Linhas > 0
    End Function
    Private Function VDActiveControl() As Boolean
        VDActiveControl = True
        Select Case True
            ' With no active control or a non-text-box one, validation passes; a text box is
            ' checked by OForm and restored from its tag value when it fails.
            Case Me.ActiveControl Is Nothing
            Case Me.ActiveControl.[GetType]() Is GetType(TextBox)
                VDActiveControl = OForm.Funcs.VDActiveControl(CType(Me.ActiveControl, TextBox))
                If VDActiveControl Then
                    Noticia.SetError(Me.ActiveControl, "")
                Else : Me.ActiveControl.Text = XETag.Attribute(Me.ActiveControl, "tag")
                End If
            Case Else
        End Select
    End Function
    Private Sub CheckGrupoUnidades()
        ' Except for group "9", blank unit contents (current and snapshot) default to 1, so the
        ' comparisons in UpCustoProduto do not fail on empty text.
        If Controls("GrupoNr").Text <> "9" Then
            If Controls("Conteudou").Text = "" Then Controls("Conteudou").Text = "1"
            If Controls("Conteudoux").Text = "" Then Controls("Conteudoux").Text = "1"
        End If
    End Sub
    Private Function VDDataEntry() As Boolean
        ' Order matters: user stamps, group state and unit defaults are set before validation so
        ' required-field and minimum checks see final values.
        VDDataEntry = DBSQL.Funcs.CheckConnect()
        If Not VDDataEntry Then Exit Function
        VDDataEntry = False
        SetUSer()
        PosGrupo(CType(Me.Controls("Grupo"), TextBox))
        CheckGrupoUnidades()
        Select Case True
            Case Not VDActiveControl()
            Case ExistNullValue()
            Case ExistNoticia()
            Case MinValue()
            Case Else
                VDDataEntry = True
        End Select
    End Function
    Private Function ExistNoticia(Optional showmsg As Boolean = True) As Boolean
        ' Finds the first text box or label that still carries an error icon; when showmsg is True
        ' its message is shown and a text box gets focus.
        Dim ctr As Control = XETag.ControlsEntry(Me.Controls.OfType(Of Control)(), New List(Of Control), {"TextBox", "Label"}, "nullvalue", {"0"}, "[").Where(Function(X) Noticia.GetError(X) <> "").FirstOrDefault()
        ExistNoticia = ctr IsNot Nothing
        If ExistNoticia And showmsg Then
            MessageBox.Show(Noticia.GetError(ctr), XETag.Caption(ctr), MessageBoxButtons.OK, MessageBoxIcon.Information)
            If TypeOf (ctr) Is TextBox Then FocusControl(ctr)
        End If
    End Function
    Private Sub ShowNoticia(sender As Object, msg As Object)
        ' The Error attribute holds "alignment,padding"; ",3,2" is appended as defaults, so an
        ' empty attribute yields alignment 3 and padding 2, while "1,5" yields 1 and 5.
        Dim sErro = XETag.Attribute(sender, "Error") & ",3,2"
        Dim aErro = sErro.TrimStart(","c).Split(",")
        Noticia.SetIconAlignment(sender, Convert.ToInt32(aErro(0)))
        Noticia.SetIconPadding(sender, Convert.ToInt32(aErro(1)))
        Noticia.SetError(sender, msg)
    End Sub
    Private Function ClearNoticia(sender As Control) As Boolean
        Noticia.SetError(sender, "") : Return True
    End Function
    Private Function MinValue() As Boolean
        ' Fields with a non-empty minvalue attribute are compared as decimals; the first one below
        ' its minimum (text "0" with minvalue "1") warns, gets focus and returns True.
        Dim ctrErro As IEnumerable(Of Control) = XETag.ControlsEntry(Me.Controls.OfType(Of Control)(), New List(Of Control), {"TextBox", "Label"}, "minvalue", {""}, "<>")
        For Each ctr As Control In ctrErro
            If CDec(ctr.Text) < CDec(XETag.Attribute(ctr, "minvalue")) Then MessageBox.Show(String.Format("{0}{1}Valor deve ser maior ou igual a {2}", XETag.Caption(ctr), vbCr, XETag.Attribute(ctr, "minvalue")), "Valor Mínimo", MessageBoxButtons.OK, MessageBoxIcon.Warning) : AGEControls.SetFocusFound(ctr) : Return True
        Next
        Return False
    End Function
    Private Function ExistNullValue() As Boolean
        Dim btexists As Boolean = False
        ' nullvalue "0" marks a required text box; the first empty one is reported and focused.
        Dim ctr As TextBox = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of TextBox)(), "nullvalue", True, {"0"}).Where(Function(X) X.Text = "").FirstOrDefault()
        btexists = ctr IsNot Nothing
        If btexists Then MessageBox.Show("Necessário informar.", XETag.Caption(ctr), MessageBoxButtons.OK, MessageBoxIcon.None) : FocusControl(ctr)
        Return btexists
    End Function
    Private Function InitDupEmpresa() As String()
        ' Builds an INSERT…SELECT that copies the source product's company rows (DupProdutoNr)
        ' under the new ProdutoNr, with the current user and time; the columns are the controls
        ' tagged .pe- or .pe+ in their insert attribute.
        Dim campos As String = "Insert Into ProdutoEmpresa(ProdutoNr,Cadastrado,UserCad,"
        Dim values As String = " Select " & OForm.Funcs.DBNumber(Me.Controls("ProdutoNr")) & ",'" & Now.ToString("yyyyMMdd HH:mm:ss") & "'," & OForm.Funcs.DBNumber(Me.Controls("UserCad")) & ","
        For Each crtl As Control In OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".pe-", ".pe+"})
            campos += crtl.Name + "," : values += crtl.Name + ","
        Next
        campos = campos.TrimEnd(CType(",", Char)) : values = values.TrimEnd(CType(",", Char))
        values += " From ProdutoEmpresa Where ProdutoNr=" & OForm.Funcs.DBNumber(Me.Controls("DupProdutoNr"))
        ' Structure and cost rows are copied from the source product's version DupVersaoNr into
        ' version 0 of the new product.
        Dim sEstrutura As String = "Insert Into ProdutoEstru(ProdutoNr,VersaoNr,Item,ProdutoNre,Qtde,Reutiliza,UserCad,Cadastrado) Select " & OForm.Funcs.DBNumber(Me.Controls("ProdutoNr")) & ",0,Item,ProdutoNre,Qtde,Reutiliza," & OForm.Funcs.DBNumber(Me.Controls("UserCad")) & ",'" & Now.ToString("yyyyMMdd HH:mm:ss") & "' From ProdutoEstru Where ProdutoNr=" & OForm.Funcs.DBNumber(Me.Controls("DupProdutoNr")) & " and VersaoNr=" & OForm.Funcs.DBNumber(Me.Controls("DupVersaoNr"))
        Dim sCusto As String = "Insert Into ProdutoCusto(ProdutoNr,VersaoNr,Item,Qtde,Valor,RecursoNr,Fixo) Select " & OForm.Funcs.DBNumber(Me.Controls("ProdutoNr")) & ",0,Item,Qtde,Valor,RecursoNr,Fixo From ProdutoCusto Where ProdutoNr=" & OForm.Funcs.DBNumber(Me.Controls("DupProdutoNr")) & " and VersaoNr=" & OForm.Funcs.DBNumber(Me.Controls("DupVersaoNr"))
        ' Returned in the order DuplicaProduto runs them: company rows, structure, cost.
        Return {campos + ")" + values, sEstrutura, sCusto}
    End Function
    ''' <summary>
    ''' Builds only the company-row copy, the same statement as the first one from InitDupEmpresa.
    ''' </summary>
    Private Function InitDupEstrutura() As String
        Dim campos As String = "Insert Into ProdutoEmpresa(ProdutoNr,Cadastrado,UserCad,"
        Dim values As String = " Select " & OForm.Funcs.DBNumber(Me.Controls("ProdutoNr")) & ",'" & Now.ToString("yyyyMMdd HH:mm:ss") & "'," & OForm.Funcs.DBNumber(Me.Controls("UserCad")) & ","
        For Each crtl As Control In OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".pe-", ".pe+"})
            campos += crtl.Name + "," : values += crtl.Name + ","
        Next
        campos = campos.TrimEnd(CType(",", Char)) : values = values.TrimEnd(CType(",", Char))
        values += " From ProdutoEmpresa Where ProdutoNr=" & OForm.Funcs.DBNumber(Me.Controls("DupProdutoNr"))
        Return campos + ")" + values
    End Function
    Private Function InitEdit(Pars As List(Of SqlParameter), WPars As List(Of SqlParameter), Table As String, TagInsert() As String, TagWhere() As String) As String
        ' Builds "UPDate Table Set c=@c,… Where k=@k And …" from the controls tagged for SET and
        ' WHERE, e.g. "UPDate ProdutoEmpresa Set Preco=@Preco Where ProdutoNr=@ProdutoNr And
        ' PVendaNr=@PVendaNr"; the parameters are added to Pars and WPars.
        Dim sql As String = "UPDate " & Table & " Set "
        Dim cWhere = " Where "
        Dim ctrlsWhere = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of TextBox), "insert", False, TagWhere)
        DBSQL.Funcs.CtrlsParameters(ctrlsWhere, WPars, False)
        For Each crtl As Control In ctrlsWhere : cWhere += crtl.Name + "=@" + crtl.Name + " And " : Next
        ' Cuts the final " And "; this needs at least one control matching TagWhere.
        cWhere = cWhere.Substring(0, cWhere.Length - " And ".Length)
        Dim ctrlEntrys = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, TagInsert)
        DBSQL.Funcs.CtrlsParameters(ctrlEntrys, Pars, False)
        For Each crtl As Control In ctrlEntrys : sql += crtl.Name + "=@" + crtl.Name + "," : Next
        Return sql.TrimEnd(",") + cWhere
    End Function
    Private Function EditForm(Trans As SqlTransaction) As (Lines As Integer, msg As String, err As String)
        EditForm = (0, "", "")
        Dim Params As New List(Of SqlParameter)
        Dim WhereParams As New List(Of SqlParameter)
        ' SET takes controls tagged .pr+ or u+, WHERE those tagged .pr-.
        Dim sqlUP As String = InitEdit(Params, WhereParams, "Produto", {".pr+", "u+"}, {".pr-"})
        Try
            Using Cmd As New SqlCommand With {.CommandText = sqlUP, .Connection = ETL.Global.SQLConnect, .Transaction = Trans}
                Cmd.Parameters.AddRange(Params.Concat(WhereParams).ToArray)
                EditForm.Lines = Cmd.ExecuteNonQuery()
                ' After the product row updates, the result is replaced by InsertEmpresa's, so a
                ' company failure makes the whole edit fail.
                If EditForm.Lines = 0 Then EditForm.msg = "Não foi possível Editar Produto." Else EditForm = InsertEmpresa(Trans)
            End Using
        Catch ex As Exception : EditForm.Lines = 0 : EditForm.err = ex.Message : EditForm.msg = "Não foi possível Editar Produto."
        End Try
    End Function
    Private Function InsertEmpresa(Trans As SqlTransaction) As (Lines As Integer, msg As String, err As String)
        InsertEmpresa = (0, "", "")
        Dim Params As New List(Of SqlParameter)
        Dim WhereParams As New List(Of SqlParameter)
        ' One statement upserts the company row: update when a row exists for this company and
        ' product, otherwise insert.
        Dim sql As String = "if Exists(Select 1 From ProdutoEmpresa Where PVendaNr=@PVendaNr And ProdutoNr=@ProdutoNr) "
        Dim comando As String = InitEdit(Params, WhereParams, "ProdutoEmpresa", {".pe+", "u+"}, {".pr-", ".pe-"})
        Dim sqlInsert As String = " else Insert Into ProdutoEmpresa("
        Dim Values = ") Values("
        ' The insert's column list and values come from the same parameters as the update, with
        ' column names taken from the parameter names without "@".
        For Each Param As SqlParameter In Params.Concat(WhereParams)
            sqlInsert += Param.ParameterName.TrimStart("@"c) & ","
            Values += Param.ParameterName & ","
        Next
        sql = sql & comando & sqlInsert.TrimEnd(",") & Values.TrimEnd(",") + ")"
        Try
            Using Cmd As New SqlCommand With {.CommandText = sql, .Connection = ETL.Global.SQLConnect, .Transaction = Trans}
                Cmd.Parameters.AddRange(Params.Concat(WhereParams).ToArray)
                DBSQL.Funcs.ClipDeclare(Params)
                InsertEmpresa.Lines = Cmd.ExecuteNonQuery()
                If InsertEmpresa.Lines = 0 Then InsertEmpresa.msg = "Não foi possível Gravar Empresa Produto."
            End Using
        Catch ex As Exception : InsertEmpresa.Lines = 0 : InsertEmpresa.err = ex.Message : InsertEmpresa.msg = "Não foi possível Gravar Empresa Produto."
        End Try
    End Function
    Private Function ContarProduto(Trans As SqlTransaction) As (Lines As Integer, msg As String)
        ContarProduto = (0, "")
        Dim Params As New List(Of SqlParameter)
        ' Asks the shared counter for "Produto" with increment 1; the new number comes back in the
        ' @Contador output parameter and is written into ProdutoNr.
        Dim txSQL As String = DBSQL.Funcs.CreateParamContadores({"@PVendaNr", "@Serie", "@Doc", "@Contar", "@Contador"}, {0,
                                                    0, "Produto", 1, 0}, Params)
        Try
            Using Cmd As New SqlCommand With {.CommandText = txSQL, .Connection = ETL.Global.SQLConnect, .Transaction = Trans}
                Cmd.Parameters.AddRange(Params.ToArray) : Cmd.ExecuteNonQuery()
                Me.Controls("ProdutoNr").Text = Cmd.Parameters("@Contador").Value.ToString
                If Me.Controls("ProdutoNr").Text = "" Then ContarProduto.msg = "Falha na contagem de Produto."
            End Using
        Catch ex As Exception : ContarProduto.msg = "Não foi possível Contar Produto." & vbCr & ex.Message
        End Try
    End Function
    Private Function ContarPrefixoProduto(Trans As SqlTransaction) As (Lines As Integer, msg As String, err As String)
        ContarPrefixoProduto = (0, "", "")
        Dim Params As New List(Of SqlParameter)
        Try
            Params.Clear()
            ' Gets the next counter for the chosen prefix; it runs inside the insert transaction,
            ' so a rollback discards it too.
            Dim txSQL As String = DBSQL.Funcs.CreateParamContaPrefixo({"@PrefixoNr", "@Contar", "@Contador"}, {CDec(Me.Controls("PrefixoNr").Text), 1, 0}, Params)
            Using Cmd As New SqlCommand With {.CommandText = txSQL, .Connection = ETL.Global.SQLConnect, .Transaction = Trans}
                Cmd.Parameters.AddRange(Params.ToArray) : Cmd.ExecuteNonQuery()
                Dim returnID As Object = Cmd.Parameters.Item("@Contador").Value
                If returnID Is Nothing Then ContarPrefixoProduto.msg = "Falha na contagem de Produto Prefixo." : Exit Function
                Dim sMask As String = Controls("PFormato").Text
                ' The counter is zero-padded to the number of '#' in PFormato, e.g. mask "AB-####"
                ' and counter 42 give "0042", which FormatMask then lays into that mask to form
                ' the code.
                Dim nIntDecimal As Integer = sMask.Count(Function(X) X = "#")
                Dim mask As String = New String("0"c, nIntDecimal)
                returnID = String.Format("{0:" & mask & "}", returnID)
                Controls("Codigo").Text = OForm.ext.FormatMask(returnID.ToString, Controls("PFormato").Text)
            End Using
        Catch ex As Exception : ContarPrefixoProduto.Lines = 0 : ContarPrefixoProduto.err = ex.Message : ContarPrefixoProduto.msg = "Não foi possível Contar Produto Prefixo."
        End Try
    End Function
    Private Function InsertForm(Trans As SqlTransaction) As (Lines As Integer, msg As String, err As String)
        InsertForm = (0, "", "")
        Dim lSucess As String = ""
        ' With a prefix the code is generated first, and the success message names it so the user
        ' learns the assigned code.
        If Me.Controls("PrefixoNr").Text <> "" Then
            InsertForm = ContarPrefixoProduto(Trans)
            If InsertForm.msg <> "" Then Exit Function
            lSucess = String.Format("Produto gravado com código {0}", Me.Controls("Codigo").Text)
        End If
        ' Inserted columns are the controls tagged .pr+ or u-, with column names from AliasIns and
        ' parameters named after the controls.
        Dim lsCtrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".pr+", "u-"})
        Dim params As New List(Of SqlParameter) : DBSQL.Funcs.CtrlsParameters(lsCtrls, params, False)
        Dim sqlCampos As String = "Insert Into Produto("
        Dim sqlValues As String = ") Values("
        For Each crtl As Control In lsCtrls
            sqlCampos += XETag.AliasIns(crtl) + "," : sqlValues += "@" + crtl.Name + ","
        Next
        sqlCampos = sqlCampos.TrimEnd(CType(",", Char))
        sqlValues = sqlValues.TrimEnd(CType(",", Char)) + ")"
        ' One batch checks the code first: if no product uses it, the row is inserted and the new
        ' identity returned; otherwise a text naming the existing product number is returned.
        Dim txInsSQL As String = "Declare @ret as Decimal;" & vbCr
        txInsSQL += "Select @ret=ProdutoNr From Produto Where Codigo=@Codigo" & vbCr
        txInsSQL += "if @ret Is null begin " & vbCr & sqlCampos & sqlValues & vbCr
        txInsSQL += "  SELECT SCOPE_IDENTITY() ret end " & vbCr
        txInsSQL += " else Select Concat('Produto já cadastrado com nº ',@ret) ret "
        Try
            Using Cmd As New SqlCommand With {.CommandText = txInsSQL, .Connection = ETL.Global.SQLConnect, .Transaction = Trans}
                Cmd.Parameters.AddRange(params.ToArray)
                Dim ret = Cmd.ExecuteScalar
                Select Case True
                    ' A numeric result is the new ProdutoNr and counts as one line; any text is
                    ' the duplicate message and leaves Lines at 0 so the caller rolls back.
                    Case IsNumeric(ret)
                        InsertForm.Lines = 1 : Me.Controls("ProdutoNr").Text = ret.ToString
                        If lSucess <> "" Then InsertForm.msg = lSucess
                    Case Else : InsertForm.msg = ret.ToString
                End Select
            End Using
        Catch ex As Exception
            InsertForm.Lines = 0 : InsertForm.err = ex.Message : InsertForm.msg = "Não foi possível Inserir Produto."
        End Try
    End Function
    Private Function PreLoadDuplicaProduto(F As Form) As Boolean
        F.Controls("NewValue").Text = ""
        ' With a prefix, the new code is generated, so the code box is locked and its nullvalue
        ' becomes 1 (not required); without one it is 0 and must be filled.
        Dim OK = Me.Controls("Prefixo").Text = ""
        F.Controls("NewValue").Enabled = OK
        ' Copying the structure is offered and pre-checked only when the current product has one.
        F.Controls("DEstrutura").Enabled = CBool(Controls("TemEstrutura").Text)
        CType(F.Controls("DEstrutura"), Galdenix.Check).Checked = CBool(Controls("TemEstrutura").Text)
        XETag.SetAttribute(F.Controls("NewValue"), "nullvalue", Convert.ToInt32(Not OK))
        Return True
    End Function
    Private Function DuplicaProduto(sender As Galdenix.Button) As Boolean
        Dim ret As (Lines As Integer, msg As String, err As String) = (0, "", "")
        Dim cTypeDup As String = "empresa"
        SetUSer()
        Dim frm = sender.ParentForm
        If MsgBox("Confirma a criação do produto " & frm.Controls("NewValue").Text & " baseado nas informações do produto " & Controls("Codigo").Text & "?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Duplicar Produto") = MsgBoxResult.No Then Return False
        ' Keeps the source product number and version for InitDupEmpresa's SELECTs, then sets the
        ' new code and version 0 before InsertForm reads the fields.
        Me.Controls("DupProdutoNr").Text = Me.Controls("ProdutoNr").Text
        Me.Controls("DupVersaoNr").Text = Me.Controls("VersaoNr").Text
        Me.Controls("Codigo").Text = frm.Controls("NewValue").Text
        Me.Controls("VersaoNr").Text = "0"
        Using trSQL = ETL.Global.SQLConnect.BeginTransaction()
            ' InsertForm writes the new ProdutoNr into the form, which the copy statements then
            ' use as the target.
            ret = InsertForm(trSQL)
            If ret.Lines > 0 Then
                Dim aInsertDup() As String = InitDupEmpresa()
                Try
                    Using Cmd As New SqlCommand With {.CommandText = aInsertDup(0), .Connection = ETL.Global.SQLConnect, .Transaction = trSQL}
                        ret.Lines = Cmd.ExecuteNonQuery()
                        If ret.Lines = 0 Then
                            ret.msg = "Não foi possível Gravar Empresa Produto."
                        ElseIf CType(frm.Controls("DEstrutura"), Galdenix.Check).Checked Then
                            Cmd.CommandText = aInsertDup(1) : cTypeDup = "estrutura"
                            Cmd.ExecuteNonQuery()
                            Cmd.CommandText = aInsertDup(2) : cTypeDup = "custo"
                            Cmd.ExecuteNonQuery()
                        End If
                    End Using
                Catch ex As Exception : ret.Lines = 0
                    ' cTypeDup records the last step started, so the message names the step that
                    ' failed.
                    Select Case cTypeDup
                        Case "empresa" : ret.msg = "Não foi possível Gravar Empresa Produto."
                        Case "estrutura" : ret.msg = "Não foi possível Gravar Produto Estrutura."
                        Case Else : ret.msg = "Não foi possível Gravar Produto Custo."
                    End Select
                    DGCodes.AGESaveLog("Duplicar Produto", ret.msg, ex.Message)
                End Try
            End If
            Try : If ret.Lines > 0 Then trSQL.Commit() Else trSQL.Rollback()
            Catch ex As Exception : ret.Lines = 0 : ret.msg = "Erro de Conexão Banco de Dados." : trSQL.Dispose() : DGCodes.AGESaveLog(Me.Text + " - Duplicar Produto", ret.msg, ex.Message)
            End Try
        End Using
        frm.Controls("NewValue").Text = ""
        Cursor.Current = Cursors.Default
        If ret.msg <> "" Then MessageBox.Show(ret.msg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        ' The screen is reset whatever the outcome; the new product has to be loaded by its code
        ' to be seen.
        CancelInput() : Return True
    End Function
    Private Function PosCustoEstrutura(sender As Galdenix.Check) As Boolean
        Dim bCustoEstru = sender.Checked
        For Each sCtr In {"PrecoCusto", "FatorUnConsumo"}
            Controls(sCtr).Enabled = Not bCustoEstru
        Next
        If sender.Checked And Controls("Produtonr").Text <> "" Then
            ' A structure cost replaces the manual cost only for a saved product, using the
            ' company in PVendaNr.
            Dim nDec As Integer = CInt(XETag.Attribute(Me.Controls("PrecoCusto"), "decimal"))
            ' Cost is the sum of component quantity × component cost for that company, plus
            ' resources (quantity × value when not fixed, value ÷ capacity when fixed), both for
            ' the product's current version, rounded to the field's decimals. E.g. 3 × 1,50 + 1 ×
            ' 4,00 + 0,5 × 10,00 = 13,50.
            Dim SQL As String = "select round(sum(Estrutura+Recurso),@Dec) PrecoCusto from (" & vbNewLine & _
                             vbTab & "select 0 Tipo,PE.ProdutoNre,PD.Codigo,PE.Qtde*PEP.PrecoCusto Estrutura,0.0 Recurso " & vbNewLine & _
                             vbTab & vbTab & "from produtoestru PE Inner Join Produto PD on PD.ProdutoNr=PE.ProdutoNre" & vbNewLine & _
                             vbTab & vbTab & "Inner join Produto PO on PO.ProdutoNr=PE.ProdutoNr" & vbNewLine & _
                             vbTab & vbTab & "Inner Join ProdutoEmpresa PEP on PEP.ProdutoNr=PD.ProdutoNr and PEP.PVendaNr=@PVendaNr" & vbNewLine & _
                             vbTab & vbTab & "where PE.ProdutoNr=@Produtonr and PE.VersaoNr=PO.VersaoNr" & vbNewLine & _
                             vbTab & "Union All" & vbNewLine & _
                             vbTab & "select 1 tipo,PC.RecursoNr,'',0.0 Estrutura,iif(PC.Fixo=0,PC.Qtde*RC.Valor,RC.Valor/PE.Capacidade) Recurso" & vbNewLine & _
                             vbTab & vbTab & "from ProdutoCusto PC Inner Join Recursos RC on RC.RecursoNr=PC.RecursoNr " & vbNewLine & _
                             vbTab & vbTab & "Inner Join Produto PO on PO.ProdutoNr=PC.ProdutoNr" & vbNewLine & _
                             vbTab & vbTab & "Inner Join ProdutoEmpresa PE on PE.ProdutoNr=PC.ProdutoNr and PE.PVendaNr=@PvendaNr" & vbNewLine & _
                             vbTab & vbTab & "where PC.ProdutoNr=@ProdutoNr and PC.VersaoNr=PO.VersaoNr" & vbNewLine & _
                             ")X"
            Dim Params As New List(Of SqlParameter)
            Params.Add(New SqlParameter("@ProdutoNr", CDec(Controls("ProdutoNr").Text)))
            Params.Add(New SqlParameter("@PVendaNr", CDec(Controls("PVendaNr").Text)))
            Params.Add(New SqlParameter("@Dec", nDec))
            Dim cmdIN As New SqlCommand() With {.CommandText = SQL, .Connection = ETL.Global.SQLConnect}
            Using com As SqlCommand = cmdIN
                com.Parameters.AddRange(Params.ToArray) : Dim dr = com.ExecuteScalar
                ' No structure or resource rows gives a NULL sum, shown as zero.
                If Not IsDBNull(dr) Then
                    Me.Controls("PrecoCusto").Text = FormatNumber(dr, nDec)
                Else : Me.Controls("PrecoCusto").Text = "0,00"
                End If
            End Using
        End If
        Return True
    End Function
    Private Function ShowBrowse(sender As Control) As Boolean
        ' Opens the browse with the grid layout kept in GridStyle's Tag; the result is then read
        ' from the sender's Tag, so the browse must leave a Browse element with a choice attribute
        ' there.
        Dim dxGrid As New XElement(XElement.Parse(CType(Me.Controls("GridStyle"), Label).Tag))
        Dim flPesq As New ETL.ETLBrowse : flPesq.ShowInTaskbar = False : flPesq.ShowBrowse(sender, dxGrid, Nothing) : flPesq.Dispose()
        Dim xrGrid As New XElement(XElement.Parse(sender.Tag.ToString))
        Return xrGrid.Element("Browse").Attribute("choice").Value = "true"
    End Function
    Private Sub FocusControl(sender As Control)
        Dim bTextBox = sender.GetType() Is GetType(TextBox)
        Select Case True
            ' A visible, enabled, editable text box or any other visible enabled control gets
            ' focus directly; otherwise SetFocusFound is used.
            Case bTextBox And sender.Visible And sender.Enabled AndAlso Not CType(sender, TextBox).ReadOnly : sender.Focus()
            Case Not bTextBox And sender.Visible And sender.Enabled : sender.Focus()
            Case Else : AGEControls.SetFocusFound(sender)
        End Select
    End Sub
    Private Sub ResetCell(obGrid As Grid)
        If obGrid.CurrentCell IsNot Nothing Then
            ' A cell in edit mode is cancelled and closed so its pending value is not committed
            ' during a reset.
            If obGrid.CurrentCell.IsInEditMode Then
                obGrid.CancelEdit() : obGrid.EndEdit()
            End If
        End If
    End Sub
    Private Function UpCustoProduto() As Boolean
        ' Group "9" never triggers the dialog; others open it only when cost or unit content
        ' differ from the values loaded in posCodigo.
        If Me.Controls("GrupoNr").Text <> "9" Then
            Dim bCustos = CDec(Controls("PrecoCusto").Text) <> CDec(Controls("XPrecoCusto").Text)
            Dim bConteudo = CDec(Controls("Conteudou").Text) <> CDec(Controls("Conteudoux").Text)
            If bCustos Or bConteudo Then UPPrecoCusto.ShowDialog(Me) : UPPrecoCusto.Dispose()
        End If
        Return True
    End Function
    Private Function RequestCusto(Actions() As String) As IEnumerable(Of Control)
        ' The increase is new cost minus loaded cost, e.g. 12,00 − 10,00 = 2; Actions needs at
        ' least two slots for the names written into it.
        Me.Controls("Aumento").Text = CDec(Controls("PrecoCusto").Text) - CDec(Controls("XPrecoCusto").Text)
        Dim lsCtrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of TextBox)(), "notify", False, {".uc."})
        Actions(0) = "UPPrecoCusto" : Actions(1) = "CustoConteudo"
        Return lsCtrls
    End Function

#End Region
#Region "OPControls"
    Private Sub SetUSer()
        ' New and changed records take the current user as their default, and the visible
        ' timestamps are refreshed on each reset and save.
        For Each spA In {"UsuarioNr", "UserCad", "UserAlt"}
            XETag.SetAttribute(Me.Controls(spA), "defaultvalue", ETL.Global.keyUserNr.ToString)
        Next
        Me.Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss")
        Me.Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss")
    End Sub
    Private Function CheckExitForm() As Control
        If Me.ActiveControl Is Nothing Then Return Nothing
        Select Case Me.ActiveControl.[GetType]()
            Case GetType(TextBox)
                ' Returns the text box with its Validating and Validated handlers removed; the
                ' caller must re-attach them with RestoreTextValidating.
                RemoveHandler Me.ActiveControl.Validating, AddressOf OForm.Funcs.TextValidating
                RemoveHandler Me.ActiveControl.Validated, AddressOf OForm.Funcs.TextValidated
                Return Me.ActiveControl
            Case GetType(DataGridViewTextBoxEditingControl)
                Dim obGrid As Grid = CType(CType(Me.ActiveControl, DataGridViewTextBoxEditingControl).EditingControlDataGridView, Grid)
                ResetCell(obGrid)
            Case Else
        End Select
        Return Nothing
    End Function
    Private Sub RestoreTextValidating(sender As TextBox)
        AddHandler sender.Validating, AddressOf OForm.Funcs.TextValidating
        AddHandler sender.Validated, AddressOf OForm.Funcs.TextValidated
    End Sub
#End Region
#Region "Controles anexos"
    Private Sub ShowAnexos()
        ' Attachments need a saved product; without one a message is shown and focus stays put.
        If Controls("ProdutoNr").Text <> "" Then Anexos.ShowDialog(Me) : Anexos.Dispose() : Me.Controls("Codigo").Focus() : Return
        MessageBox.Show("Necessário informar um Produto antes de anexar arquivos.", "Anexo", MessageBoxButtons.OK)
        Me.ActiveControl.Focus()
    End Sub
    Private Sub RequestAnexo()
        Anexos.Controls("lbCaption").Text = "Produto - Código: " & Me.Controls("Codigo").Text
        ' Adds the Browse and Get elements from ResponseAnexo's Tag to the attachment form's
        ' request XML, keyed by this form's name and the product number formatted as N2 with "."
        ' as separator.
        Dim xresponse As XElement = XElement.Parse(Me.Controls("ResponseAnexo").Tag.ToString)
        Dim Xrequest As XElement = XElement.Parse(Anexos.Controls("Form").Tag.ToString)
        Xrequest.Add({New XElement(xresponse.Element("Browse")), New XElement(xresponse.Element("Get"))})
        Anexos.Controls("Form").Tag = Xrequest.ToString
        Anexos.Controls("Form").Text = Me.Name
        Anexos.Controls("ChaveSerie").Text = "0"
        Anexos.Controls("ChaveNr").Text = FragsComps.KeyBoard.FormataDados(Me.Controls("ProdutoNr").Text, "N2", "Decimal", ".")
    End Sub
#End Region
#Region "Popup de edição"
    Private Function ShowdkEdit(sender As Galdenix.Button) As Boolean
        Dim Parent = XETag.Attribute(sender, "parent")
        Dim ctrHandle = OForm.Funcs.FindControlByName(Me, Parent)
        ' The panel is found by the name in the button's parent attribute; when it is not found
        ' the popup is not shown.
        If ctrHandle = IntPtr.Zero Then Return False
        Dim pnForm As Panel = CType(Control.FromHandle(ctrHandle), Panel)
        sender.GoFocus = pnForm.Controls("NewCodigo").Handle
        pnForm.Controls("dkCaption").Text = sender.TipLabel
        XETag.SetAttribute(pnForm.Controls("dkConfirma"), "tabfocus", pnForm.Controls("NewCodigo").Handle)
        pnForm.Visible = True
        Return True
    End Function
    Private Function ShowEditControl(sender As Galdenix.Button) As Boolean
        Dim evEditControl As New EditControl() With {.ShowInTaskbar = False} : evEditControl.ShowForm(sender, "")
        Return XETag.Attribute(sender, "return") = "true"
    End Function
    Private Function EditCodigo(sender As Galdenix.Button) As Boolean
        If Not DBSQL.Funcs.CheckConnect() Then Return False
        Dim ret As (lines As Integer, msg As String, err As String) = (0, "", "")
        SetUSer()
        Dim Params As New List(Of SqlParameter)
        ' The new code comes from the popup next to the button; the user and time stamps come from
        ' the form fields.
        Params.Add(New SqlParameter("@Codigo", sender.Parent.Controls("NewValue").Text))
        Params.Add(New SqlParameter("@ProdutoNr", CDec(Controls("ProdutoNr").Text)))
        Dim lsCtrls As New List(Of Control) From {Me.Controls("UserAlt"), Me.Controls("Atualizado")}
        DBSQL.Funcs.CtrlsParameters(lsCtrls, Params, False)
        Dim SQL As String = "Update Produto Set Codigo=@Codigo,UserAlt=@UserAlt,Atualizado=@Atualizado Where ProdutoNr=@ProdutoNr"
        ' One batch rejects a code used by another product by returning a message; otherwise it
        ' updates and returns the row count.
        Dim SQLupDate As String = String.Format("Declare @ret as varchar(250);{0}" & _
                                              " Select @ret=Concat('Produto ',Produto,', possuí este novo código') From Produto" & vbCrLf & _
                                              " Where Codigo=@Codigo And Not ProdutoNr=@ProdutoNr{1}" & _
                                              " if @ret Is null begin {2}{3}{4}" & _
                                              " SELECT @@ROWCOUNT ret end {5}" & _
                                              " else Select @ret ret ", vbCr, vbCr, vbCr, SQL, vbCr, vbCr)
        Using trSQL = ETL.Global.SQLConnect.BeginTransaction()
            Try
                Dim Cmd As New SqlCommand() With {.CommandText = SQLupDate, .Connection = ETL.Global.SQLConnect, .Transaction = trSQL}
                Using com As SqlCommand = Cmd
                    com.Parameters.AddRange(Params.ToArray)
                    Dim ret1 = com.ExecuteScalar()
                    If IsNumeric(ret1) Then
                        ret.lines = CInt(ret1) : ret.msg = "Código Produto editado com sucesso."
                    Else : Throw New AGEClass.DataException(ret1.ToString)
                    End If
                End Using
                trSQL.Commit()
            Catch ex1 As AGEClass.DataException
                trSQL.Rollback() : ret.lines = 0 : ret.msg = ex1.Message
            Catch ex As Exception
                trSQL.Rollback() : ret.lines = 0 : ret.msg = "Não foi possível Editar Código Produto." : ret.err = ex.Message
            End Try
        End Using
        If ret.err <> "" Then DGCodes.AGESaveLog(String.Format("{0}-EdiCodigo", Me.Name), ret.msg, ret.err)
        If ret.msg <> "" Then MessageBox.Show(ret.msg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' On success the code field and its tag take the new value, so later change checks compare
        ' against it.
        If ret.lines > 0 Then
            Me.Controls("Codigo").Text = sender.ParentForm.Controls("NewValue").Text
            XETag.SetAttribute(Me.Controls("Codigo"), "tag", Me.Controls("Codigo").Text)
            sender.GoFocus = Me.Controls("Grupo").Handle
        End If
        Return ret.lines > 0
    End Function
#End Region
#Region "Funções novas Form"
    Private Function MeClose(sender As Galdenix.Button) As Boolean
        ' Errors while detaching validation are ignored so the form still closes.
        Try : CheckExitForm()
        Catch ex As Exception
        End Try : Me.Close() : Return True
    End Function
    Private Function PanelClose(sender As Galdenix.Button) As Boolean
        ' Clears every control in the button's panel and hides it.
        OForm.Controls.ClearControls(sender.Parent.Controls.OfType(Of Control)()) : CType(sender, Control).Parent.Visible = False : Return True
    End Function
    Private Sub FormAcessos()
        Dim Acesso As New UserApl()
        ' Reads the user's rights for this form into drAcesso, passing clsAcesso along, which the
        ' Activated event and the F5/F7 keys use.
        drAcesso = Acesso.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, CInt(AGEDeclares.EPC.UserNr), clsAcesso)
    End Sub
    Private Sub PopCadProduto(hwndForm As IntPtr)
        ' Called after the child form loads, by the name written in Me.Tag's afterload attribute;
        ' copies product number, name and barcode into it.
        Dim pnForm As Form = CType(Control.FromHandle(hwndForm), Form)
        pnForm.Controls("ProdutoNr").Text = Me.Controls("ProdutoNr").Text
        pnForm.Controls("Produto").Text = Me.Controls("Produto").Text
        pnForm.Controls("CodigoBarra").Text = Me.Controls("CodigoBarra").Text
    End Sub
    Private Function CadProdutoEmb(sender As Galdenix.Button) As Boolean
        Dim xresponse As XElement = XElement.Parse(CType(sender, Control).Tag.ToString)
        ' Position and offsets come from the button's Tag; the caller handle is written too, so
        ' the child form can find its caller.
        Me.Tag = String.Format("<row return='false' afterload='PopCadProduto' position='{0}' dx='{1}' dy='{2}' caller='{3}' />", xresponse.@position, xresponse.@dx, xresponse.@dy, CType(sender, Control).Handle)
        ProdutoEmb.ShowDialog(Me) : ProdutoEmb.Dispose()
        Return True
    End Function
    Private Sub ImportExcel()
    End Sub

#End Region
End Class
