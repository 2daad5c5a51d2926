' A Windows form for incoming electronic invoices (NF-e) of one sales point. It asks SEFAZ,
' through the ACBrLib NF-e component, for invoice summaries and events, counting by NSU. It stores
' them in the NFEntrada and NFEventos tables and lists them in a grid. From that grid it can send
' recipient manifestation events, save or print the invoice XML (DANFE) and link notes to purchase
' orders. The methods share four pieces of state: the component instance ACNFe, the company row
' dtEmpresa, the grid table dtNF and the XML folder PastaXML. The expected order is: load and bind
' the grid, choose the sales point (which configures the component and checks SEFAZ), then
' download, manifest, save or print.
Imports AGEClass
Imports AGEDeclares
Imports AGEDeclares.EPC
Imports ETL.Global
Imports MeGrid
Imports System.IO
Imports System.Xml
Imports Galdenix
Imports ACBrLib.Core.DFe
Imports ACBrLib.NFe
Imports ACBrLib.Core

''' <summary>
''' Each action method takes the clicked control and returns a Boolean, and nearly all read the
''' grid's current or selected rows, so a row must exist before they run.
''' </summary>
Public Class ConsultaDFe
    ''' <summary>
    ''' Shows validation errors on the active TextBox; VDActiveControl clears the error when the
    ''' text passes.
    ''' </summary>
    Private Noticia As New ErrorProvider
    Private TTipForm As ToolTip
    Private drAcesso As DataRow
    Private clsAcesso As Acessocls
    ''' <summary>
    ''' Set in SetComps to the grid named "dgDados"; most methods cast it to DataGridView to reach
    ''' rows and cells.
    ''' </summary>
    Private FGrade As Grid
    ''' <summary>
    ''' Width of the Colaborador column taken right after binding, so DownManifesto can restore it
    ''' once new rows arrive.
    ''' </summary>
    Private LastCol As Integer = 0
    ''' <summary>
    ''' Created without configuration here; NFeConfig disposes it and builds the working instance,
    ''' and the DANFE print routines dispose it again when they finish.
    ''' </summary>
    Private ACNFe As New ACBrNFe("", "")

    ''' <summary>
    ''' Base folder for downloaded XML, always ending in a backslash; left empty when no folder was
    ''' configured, and the download and print routines branch on that.
    ''' </summary>
    Private PastaXML As String = ""
    ''' <summary>
    ''' Bound to the grid, with ComprovanteChave as primary key (see SetComps), so a note's access
    ''' key finds its row through Rows.Find.
    ''' </summary>
    Private dtNF As New DataTable
    ''' <summary>
    ''' Company and sales-point data handed to PosPVendaNr; only row 0 is read, for UF, CNPJ,
    ''' certificate, PIN and environment.
    ''' </summary>
    Private dtEmpresa As DataTable
    Private TTGestaNF As ToolTip
    Private ToolTips As ToolTip
    'Rotinas do Formulário
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            ' Adds one extended window style bit to the base creation parameters for the whole
            ' form.
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or &H2000000
            Return cp
        End Get
    End Property

    ''' <summary>
    ''' Tab and Shift+Tab in a TextBox go to the shared text navigation helpers, and their result
    ''' decides whether the key is consumed. Shift+Enter and keys on other controls fall through to
    ''' the base class.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Select Case True
            Case keyData = (Keys.Shift Or Keys.Enter)
            Case keyData = Keys.Tab
                Dim ctrl = Control.FromHandle(msg.HWnd)
                Dim txtGotFocus = ctrl.GetType()
                If txtGotFocus Is GetType(System.Windows.Forms.TextBox) Then
                    Return OForm.Funcs.TextTabEnter(CType(ctrl, TextBox))
                End If
            Case keyData = (Keys.Shift Or Keys.Tab)
                Dim ctrl = Control.FromHandle(msg.HWnd)
                Dim txtGotFocus = ctrl.GetType()
                If txtGotFocus Is GetType(System.Windows.Forms.TextBox) Then
                    Return OForm.Funcs.TextShiftTab(CType(ctrl, TextBox))
                End If
            ' The range compare only matches unmodified F1 to F11, because any modifier adds a
            ' high flag bit to keyData. Every key in the range is consumed, including those
            ' TeclasAcao does not handle; Alt+F4 lies outside the range and is caught by the next
            ' case.
            Case keyData >= Keys.F1 And keyData <= Keys.F11
                TeclasAcao(keyData)
                Return True
            Case keyData = (Keys.Alt Or Keys.F4)
                Me.MeClose(DirectCast(Controls.Item("MeClose"), Button))
                Return True
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' F3 resets the input. F11 only does something while a debugger is attached: it opens a helper
    ''' form and puts the form name, twice and comma-separated, into that form's DDE control.
    ''' </summary>
    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F3
                Me.CancelInput()
            Case Keys.F11
                If Debugger.IsAttached Then
                    Dim Programador As New ETL.Programador
                    CType(Programador, Form).Controls.Item("DDE").Text = Name & "," & Name & ","
                End If
        End Select

    End Sub

    ''' <summary>
    ''' On every activation the form publishes its window handle in the main window's DDE control
    ''' and sets the toolbar buttons from the user's Gravar and Excluir rights.
    ''' </summary>
    Private Sub ConsultaDFe_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        AGEMDI.DDE.Text = CInt(Me.Handle)
        Aplicacao.MenuBotoes(Me.clsAcesso.Gravar, 1, 1, Me.clsAcesso.Excluir, 0, Me.clsAcesso.Gravar + Me.clsAcesso.Excluir)
        AUTIOSQL.CurDecimal(1)
    End Sub

    ''' <summary>
    ''' Clears shared state and the clipboard, releases the component, resets the toolbar and
    ''' disposes the form before the exit helper runs.
    ''' </summary>
    Private Sub ConsultaDFe_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        OForm.Funcs.DelFormquery(Me.Name.ToString)
        My.Computer.Clipboard.Clear()
        Me.clsAcesso = Nothing
        Me.BackgroundImage = Nothing
        Me.ACNFe.Close()
        Me.ACNFe.Dispose()
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub
    'End Rotinas

    Private Sub ConsultaDFe_Load(sender As Object, e As EventArgs) Handles Me.Load

        ' The checks run in order: user access first, then the shared control selector, then
        ' SetComps. A failure at any step closes the form before the grid or events are wired.
        If Not FormAcessos() Then
            Dim Alerta As String = "Acesso não autorizado"
            MessageBox.Show(Alerta, Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.Close()
            Exit Sub
        End If
        If Not OForm.Funcs.XESeletor(Controls, Name.ToString) Then
            Close()
            Exit Sub
        End If

        If Not SetComps() Then
            Close()
            Exit Sub
        End If


        'Set Entry
        Dim Focuss() As String = {"focusfound"}
        ' For every TextBox, Button or Check whose "focusfound" tag attribute is not empty, that
        ' attribute holds the name of another control. The name is replaced by that control's
        ' window handle, so later lookups go straight to the handle.
        Dim focusit As String
        For Each focusit In Focuss
            Dim TagList = OForm.XETag.ControlsEntry(Me.Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Button", "Check"},
     focusit, {""}, "<>")

            For Each Ctrl As Control In TagList
                ' Searches the whole control tree, nested containers included, for the named
                ' control.
                Dim comp As Control = Me.Controls.Find(OForm.XETag.Attribute(Ctrl, focusit), True).FirstOrDefault
                OForm.XETag.SetAttribute(Ctrl, focusit, CInt(comp.Handle))
            Next

            TagList = Enumerable.Empty(Of Control)
        Next
        'End Set Entry

        AddHandler CType(FGrade, DataGridView).RowEnter, AddressOf FGrade_RowEnter
    End Sub

    ''' <summary>
    ''' Links the current note to the purchase order typed in Serie and PedidoNr. It returns False
    ''' only when validation fails or a field is empty, and focuses the missing field; a failed
    ''' update still returns True after showing an error.
    ''' </summary>
    Private Function AddVinculo(sender As Button) As Boolean
        Select Case True
            Case Not Me.VDActiveControl
                Return False
            Case Me.Controls("Serie").Text = ""
                Me.Controls("Serie").Focus
                Return False
            Case Me.Controls("PedidoNr").Text = ""
                Me.Controls("PedidoNr").Focus
                Return False
        End Select

        Dim Drv As DataGridViewRow = CType(FGrade, DataGridView).CurrentRow
        Dim SQLUP As String = "UPDate NFEntrada Set PedidoSerie=@PedidoSerie,PedidoNr=@PedidoNr
 Where ComprovanteChave=@ComprovanteChave"
        Using Com As New SqlClient.SqlCommand With {.CommandText = SQLUP, .Connection = SQLConnect}
            Com.Parameters.AddWithValue("@PedidoSerie", Me.Controls("Serie").Text)
            ' PedidoNr must parse as a decimal, or CDec throws before the command runs.
            Com.Parameters.AddWithValue("@PedidoNr", CDec(Me.Controls("PedidoNr").Text))
            Com.Parameters.AddWithValue("@ComprovanteChave", Drv.Cells("ComprovanteChave").FormattedValue)
            ' Matching on the access key; zero affected rows means the note is no longer in
            ' NFEntrada.
            Dim reader As Integer = Com.ExecuteNonQuery
            If reader = 0 Then
                MessageBox.Show("Não foi possível vincular o Pedido.",
              Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Me.Controls("PedidoNr").Text = ""
                Me.Controls("PedidoNr").Focus()
            Else
                ' The bound DataRow is updated directly so the grid shows the link without another
                ' query.
                Dim GRRow As DataRow = Drv.DataBoundItem.Row
                GRRow("PedidoSerie") = Me.Controls("Serie").Text
                GRRow("PedidoNr") = CDec(Me.Controls("PedidoNr").Text)
                CType(FGrade, DataGridView).CurrentCell = CType(FGrade, DataGridView).Item(Drv.Cells("PedidoNr").OwningColumn.Index, Drv.Index)

                ' RowEnter is not raised when the current row stays the same, so it is called here
                ' to refresh the side panel. With PedidoNr now filled it hides cmdVincular, shows
                ' cmdRemover and locks both input fields.
                FGrade_RowEnter(FGrade, New DataGridViewCellEventArgs(Drv.Cells("PedidoNr").OwningColumn.Index, Drv.Index))
            End If

        End Using
        Drv = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Clears the purchase order link of the current note in the database and in the bound row,
    ''' then refreshes the panel. Because PedidoNr is now empty, the link button and its fields come
    ''' back.
    ''' </summary>
    Private Function RemoveVinculo(sender As Button) As Boolean
        Dim Drv As DataGridViewRow = CType(FGrade, DataGridView).CurrentRow
        Dim SQLUP As String = "UPDate NFEntrada Set PedidoSerie=Null,PedidoNr=Null Where ComprovanteChave=@ComprovanteChave"
        Using Com As New SqlClient.SqlCommand With {.CommandText = SQLUP, .Connection = SQLConnect}
            Com.Parameters.AddWithValue("@ComprovanteChave", Drv.Cells("ComprovanteChave").FormattedValue)
            Dim reader As Integer = Com.ExecuteNonQuery
            If reader = 0 Then
                MessageBox.Show("Não foi possível remover o vinculo do Pedido.",
              Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Else
                Dim drv2 As DataGridViewRow = CType(FGrade, DataGridView).CurrentRow
                Me.Controls("Serie").Text = ""
                Me.Controls("PedidoNr").Text = ""
                Dim GRRow As DataRow = drv2.DataBoundItem.Row
                GRRow("PedidoSerie") = DBNull.Value
                GRRow("PedidoNr") = DBNull.Value
                CType(FGrade, DataGridView).CurrentCell = CType(FGrade, DataGridView).Item(drv2.Cells("PedidoNr").OwningColumn.Index, drv2.Index)

                FGrade_RowEnter(FGrade, New DataGridViewCellEventArgs(drv2.Cells("PedidoNr").OwningColumn.Index, drv2.Index))
                drv2 = Nothing
            End If

        End Using
        Drv = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Only moves focus to Serie; the field is enabled only while the current row has no linked
    ''' order (see FGrade_RowEnter).
    ''' </summary>
    Private Sub VinculaPedido(dgr As DataGridViewRow)
        If Controls("Serie").Enabled Then
            Controls("Serie").Focus()
        End If

    End Sub

    ''' <summary>
    ''' Removal is attempted only for rows that show a PedidoNr; RemoveVinculo ignores the button it
    ''' is passed.
    ''' </summary>
    Private Sub RemoveKeyVinculo(dgr As DataGridViewRow)
        If Not dgr.Cells("PedidoNr").FormattedValue = "" Then
            RemoveVinculo(Controls("cmdRemover"))
        End If
    End Sub

    ''' <summary>
    ''' Keeps the link panel in step with the entered row. The header row (index -1) is ignored.
    ''' </summary>
    Private Sub FGrade_RowEnter(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex > -1 Then
            Dim drv As DataGridViewRow = CType(Me.FGrade, DataGridView).Rows(e.RowIndex)
            Me.Controls("lVincular").Text = String.Format("Vincular NF-e {0} - {1} ao Pedido Compra",
                                             drv.Cells("ComprovanteSerie").FormattedValue,
                                             drv.Cells("ComprovanteNr").FormattedValue)

            Me.Controls("CNPJCPF").Text = drv.Cells("CNPJCPF").FormattedValue
            Me.Controls("Serie").Text = drv.Cells("PedidoSerie").FormattedValue
            Me.Controls("PedidoNr").Text = drv.Cells("PedidoNr").FormattedValue
            drv = Nothing
            ' Example: an unlinked row gives empty PedidoNr, so cmdVincular shows, cmdRemover
            ' hides and Serie and PedidoNr become editable. A linked row gives the reverse.
            Controls("cmdVincular").Visible = (Controls("PedidoNr").Text = "")
            Controls("cmdRemover").Visible = (Controls("PedidoNr").Text <> "")

            Me.Controls("Serie").Enabled = Me.Controls("cmdVincular").Visible
            Me.Controls("PedidoNr").Enabled = Me.Controls("cmdVincular").Visible
        End If

    End Sub

    ''' <summary>
    ''' Opens the shared browse window with the column layout kept as XML in the GridStyle label's
    ''' Tag. The result comes from the sender's Tag after the window closes: True only if its Browse
    ''' element carries choice="true".
    ''' </summary>
    Private Function ShowBrowse(sender As Control) As Boolean
        Dim GridElx As New XElement(XElement.Parse(CType(Me.Controls.Item("GridStyle"), Label).Tag))
        Dim Brose As New ETL.ETLBrowse
        CType(Brose, Form).ShowInTaskbar = False
        Brose.ShowBrowse(sender, GridElx, Nothing)
        Brose.Dispose()

        Dim el As New XElement(XElement.Parse(sender.Tag.ToString))
        Return el.Element("Browse").Attribute("choice").Value = "true"

    End Function

    ''' <summary>
    ''' Loads the user's access row for this form and fills clsAcesso. Access needs both a row and a
    ''' read right greater than zero; And is not short-circuiting, so both operands are always
    ''' evaluated.
    ''' </summary>
    Private Function FormAcessos() As Boolean
        Dim SQLUser As New QSQL.UserApl
        Me.drAcesso = SQLUser.GetAcesso(APLcls.APLNr, Me.Name, EPC.UserNr, Me.clsAcesso)
        Return (Me.drAcesso IsNot Nothing) And (Me.clsAcesso.Ler > 0)
    End Function

    ''' <summary>
    ''' Runs once a sales point is picked; dt must hold at least one row, since row 0 is read
    ''' directly. Old results are cleared before the new company data is stored, and the component
    ''' is then reconfigured for that company, whose result is returned.
    ''' </summary>
    Private Function PosPVendaNr(sender As TextBox, dt As DataTable) As Boolean
        FGrade.EnterLeave = False
        Me.dtNF.Rows.Clear()
        Me.dtEmpresa = dt
        sender.Text = dt.Rows(0)("PVendaNr")
        Me.Controls("PVenda").Text = dt.Rows(0)("PVenda")
        Return NFeConfig()
    End Function

    ''' <summary>
    ''' Puts the form back to its load-time state, empties the note list and returns focus to the
    ''' sales point field.
    ''' </summary>
    Private Sub CancelInput()
        OForm.ext.LoadMoment(Me, True)
        dtNF.Rows.Clear()
        Me.Controls("PVendaNr").Focus()
    End Sub

    ''' <summary>
    ''' Reads PastaEntradaNFe from the single docseconfig row and fills PastaXML. It returns False
    ''' and shows the reason when the row is missing or the value is empty.
    ''' </summary>
    Private Function GetParametros() As Boolean
        Dim ParamErro As String = ""
        Dim Ok As Boolean = False
        Dim SQLCMD As String = "select PastaEntradaNFe from docseconfig"
        Using Comando As New SqlClient.SqlCommand With {.CommandText = SQLCMD, .Connection = ETL.Global.SQLConnect}
            Dim Tot As Object = Comando.ExecuteScalar
            Select Case True
                Case Tot Is Nothing : ParamErro = "Configuração de pastas não encontrada."
                Case Tot.ToString = "" : ParamErro = "Pasta download de XML da NFe não definida."
                Case Else
                    ' A NULL column reads as "" and is reported as an undefined folder. The
                    ' trailing backslash is normalized, so "C:\NFe" and "C:\NFe\" both become
                    ' "C:\NFe\"; a relative folder (the seeded "DFe\NFeEntrada\") is taken under
                    ' the startup path.
                    PastaXML = Path.Combine(Application.StartupPath, Tot.ToString.TrimEnd("\") & "\")
            End Select
        End Using

        ' Only an error is shown; success stays silent.
        If ParamErro <> "" Then
            MessageBox.Show(ParamErro, Text, MessageBoxButtons.OK, MessageBoxIcon.None)

        End If
        Return ParamErro = ""
    End Function

    ''' <summary>
    ''' Controls whose "relation" tag contains ".v." are enabled only while the note list has rows;
    ''' ToChangeFooter does the same for ".ft.".
    ''' </summary>
    Private Sub ToChangeVinculados()
        Dim Canged As Boolean = Me.dtNF.Rows.Count > 0
        Dim Comps = From C In Me.Controls.OfType(Of Control)
                    Where OForm.XETag.Attribute(C, "relation").Contains(".v.")
                    Select C
        For Each Cp As Control In Comps.ToList
            Cp.Enabled = Canged
        Next
    End Sub

    Private Sub ToChangeFooter()
        Dim Canged As Boolean = Me.dtNF.Rows.Count > 0
        Dim Comps = From C In Me.Controls.OfType(Of Control)
                    Where OForm.XETag.Attribute(C, "relation").Contains(".ft.")
                    Select C
        For Each Cp As Control In Comps.ToList
            Cp.Enabled = Canged
        Next
    End Sub

    ''' <summary>
    ''' A download runs only when cbNFManifesto is unchecked. Either way the linked and footer
    ''' controls are re-enabled or disabled from the current row count, and the method always
    ''' returns True.
    ''' </summary>
    Private Function GetPesquisa(sender As Button) As Boolean
        Select Case True
            Case Not CType(Me.Controls("cbNFManifesto"), Check).Checked
                DownManifesto(sender)
            Case Else
        End Select
        ToChangeVinculados()
        ToChangeFooter()
        Return True
    End Function

    ''' <summary>
    ''' Downloads new documents from SEFAZ, starting at the last known NSU, until the last NSU
    ''' returned equals the highest one. Each new summary is inserted into NFEntrada and the grid,
    ''' and each event into NFEventos. The NSU counter is then saved unless a database error
    ''' occurred.
    ''' </summary>
    Private Function DownManifesto(sender As Button) As Boolean
        Dim qrErro As String = ""
        Dim drtNF As DataRow
        Me.dtNF.Rows.Clear()
        SetUSer()
        'Atualiza Comprovantes
        Dim myelx As XElement = XElement.Parse(sender.Tag).Element("Get")

        ' The Get query only acts as a gate here: if none is configured under the sender's Tag,
        ' nothing is downloaded.
        Dim qrCom() As String = DBSQL.Funcs.GetQuery(Name, myelx.@query, myelx.@number)
        If qrCom(0) = "" Then Return False
        Dim LastNSU As String = ""
        ' A non-empty NSU box overrides the stored counter, so a download can be restarted from
        ' any NSU.
        If Me.Controls("NSU").Text = "" Then
            Dim SNSU As String = "Select Contador From Contadores Where PVendaNr=" & OForm.Funcs.DBNumber(CType(Me.Controls("PVendaNr"), TextBox)) & " And Doc='NSU'"
            Using Com As New SqlClient.SqlCommand With {.CommandText = SNSU, .Connection = SQLConnect}
                Dim MultiRow As Object = Com.ExecuteScalar
                Dim myOK As Boolean = True
                Select Case (MultiRow Is Nothing)
                    Case myOK
                        MessageBox.Show("Não foi possível obter último NSU.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)


                        Return False
                End Select
                LastNSU = MultiRow.ToString
            End Using
        Else
            LastNSU = Me.Controls("NSU").Text
        End If
        ' The Browse query loads the notes already stored for this sales point into dtNF. New
        ' summaries found among them are then skipped.
        myelx = New XElement(XElement.Parse(sender.Tag).Element("Browse"))

        qrCom = DBSQL.Funcs.GetQuery(Name, myelx.@query, myelx.@number)
        If qrCom(0) = "" Then Exit Function

        Cursor.Current = Cursors.WaitCursor
        Dim LstPar As New List(Of SqlClient.SqlParameter)
        LstPar.Add(New SqlClient.SqlParameter("@PVendaNr", CDec(Me.Controls("PVendaNr").Text)))
        LstPar.Add(New SqlClient.SqlParameter("@ISerie", ETNFe.ISerie))
        LstPar.Add(New SqlClient.SqlParameter("@TSerie", ETNFe.TSerie))
        LstPar.Add(New SqlClient.SqlParameter("@INF", ETNFe.INFNr))
        LstPar.Add(New SqlClient.SqlParameter("@TNF", ETNFe.TNFNr))
        ' Fixed value for the query's @Vinculado parameter.
        LstPar.Add(New SqlClient.SqlParameter("@Vinculado", 135))
        Using SQLAdapter As New SqlClient.SqlDataAdapter(qrCom(0), SQLConnect)
            SQLAdapter.SelectCommand.Parameters.AddRange(LstPar.ToArray)
            SQLAdapter.Fill(Me.dtNF)
        End Using
        Dim decNSU As Decimal = 0
        Dim RobotError As Boolean = False
        ' The columns tagged for insert with ".nfe." define both the NFEntrada field list (through
        ' each column's insert alias) and the parameter names (through the column name).
        Dim Campos = From C As DataGridViewColumn In OGrid.Funcs.SelectCols(CType(FGrade, DataGridView), "insert", {".nfe."})
        Dim LstParam As New List(Of SqlClient.SqlParameter)
        ' Example: columns A and B with aliases FA and FB build "if Not Exists(... @chDFe) Insert
        ' Into NFEntrada(FA,FB) Values(@A,@B)". The guard keeps a note already stored under that
        ' access key from being inserted twice.
        Dim cmdcamp As String = "if Not Exists(Select 1 From NFEntrada Where ComprovanteChave=@chDFe) Insert Into NFEntrada("
        Dim cmdvalue As String = ") Values("
        For Each eitm As DataGridViewColumn In Campos
            Dim FieldAlias As String = OGrid.XECol.AliasIns(eitm)
            cmdcamp += FieldAlias & ","
            cmdvalue += "@" & eitm.Name & ","
        Next
        ' Trim removes the trailing comma left by the loop; the field list's closing parenthesis
        ' comes from the start of cmdvalue.
        cmdcamp = cmdcamp.Trim(",")
        cmdvalue = cmdvalue.Trim(",") & ")"

        Dim IntC As Integer = 0
        ' Each round asks SEFAZ for the next batch after LastNSU. A call that throws ends the loop
        ' without setting RobotError, so the counter is still saved with the last NSU reached.
        Do
            Dim Resposta As New DistribuicaoDFeResposta(Of TipoEventoNFe)

            Try
                Resposta = ACNFe.DistribuicaoDFe(dtEmpresa.Rows(0)("UFC"), dtEmpresa.Rows(0)("CNPJ"), LastNSU, "")
            Catch ex As Exception
                MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Do
            End Try
            ' Example: ultNSU 500 with maxNSU 800 starts another round from 500, and the loop
            ' stops once ultNSU comes back as 800.
            LastNSU = Resposta.ultNSU
            decNSU = Resposta.maxNSU
            Select Case Resposta.CStat
                ' Only status 138 carries items to store; any other status shows its message and
                ' ends the loop.
                Case 138
                    Try
                        Using Com As New SqlClient.SqlCommand With {.CommandText = cmdcamp & cmdvalue, .Connection = SQLConnect}
                            For Each rspNFe As ResDFeResposta In Resposta.ResDFeResposta
                                ' Lookup by primary key. An access key already in dtNF, whether
                                ' from the Browse query or an earlier batch, is neither added
                                ' again nor inserted.
                                drtNF = dtNF.Rows.Find(CType(rspNFe, DistribuicaoDFeItemResposta).chDFe)
                                If drtNF Is Nothing Then
                                    drtNF = dtNF.NewRow
                                    drtNF("PVendaNr") = CDec(Me.Controls("PVendaNr").Text)
                                    drtNF("ComprovanteChave") = CType(rspNFe, DistribuicaoDFeItemResposta).chDFe
                                    ' Zero-based Substring(25, 9) and Substring(22, 3) take
                                    ' characters 26–34 and 23–25 of the access key, the note
                                    ' number and series.
                                    drtNF("ComprovanteNr") = CType(rspNFe, DistribuicaoDFeItemResposta).chDFe.Substring(25, 9)
                                    drtNF("ComprovanteSerie") = CType(rspNFe, DistribuicaoDFeItemResposta).chDFe.Substring(22, 3)
                                    drtNF("ComprovanteDT") = rspNFe.dhEmi
                                    drtNF("ValorNF") = rspNFe.vNF
                                    drtNF("Colaborador") = Aplicacao.RecuperaEspecial(rspNFe.xNome)
                                    drtNF("CNPJCPF") = FragsComps.KeyBoard.FormataDados(rspNFe.CNPJCPF, "cnpjcpf", "String", ".-/")
                                    drtNF("ComprovanteProtocolo") = rspNFe.nProt
                                    dtNF.Rows.Add(drtNF)
                                    ' The parameter values come from the grid row at the same
                                    ' index as the new table row. This matches the just-added row
                                    ' while the grid shows the table in its own order.
                                    Dim row As Integer = dtNF.Rows.Count - 1
                                    Campos.ToList.ForEach(Sub(C)
                                                              LstParam.Add(New SqlClient.SqlParameter("@" & C.Name, OGrid.XECol.CellValue(FGrade.Rows(row).Cells(C.Name))))
                                                          End Sub)
                                    ' chDFe feeds the Not Exists guard, apart from the column
                                    ' parameters.
                                    LstParam.Add(New SqlClient.SqlParameter("@chDFe", CType(rspNFe, DistribuicaoDFeItemResposta).chDFe))
                                    Com.Parameters.AddRange(LstParam.ToArray)
                                    Dim QTDRec As Integer = Com.ExecuteNonQuery
                                    Com.Parameters.Clear()
                                    LstParam.Clear()


                                End If

                            Next
                            ' Every event in the batch is inserted, with no duplicate check. Sales
                            ' point, document type, creation time and user come from form controls
                            ' and are built once for the whole batch.
                            Dim SQLInset As String = "Insert Into NFEventos (PVendaNr,ComprovanteTP,ComprovanteSerie,ComprovanteNr,ComprovanteProtocolo,Evento,ComprovanteTEmissao,
Lote,Data,Hora,Cadastrado,UserCad) Values(@PVendaNr,@ComprovanteTP,@ComprovanteSerie,@ComprovanteNr,@ComprovanteProtocolo,@Evento,@ComprovanteTEmissao,@Lote,@Data,@Hora,
@Cadastrado,@UserCad)"
                            Dim LstPar1 As New List(Of SqlClient.SqlParameter)
                            Dim ctrenvias As New List(Of Control) From {Controls("PVendaNr"), Controls("ComprovanteTP"), Controls("Cadastrado"), Controls("Usercad")}
                            DBSQL.Funcs.CtrlsParameters(ctrenvias, LstPar1, False)
                            Dim LSTPar2 As New List(Of SqlClient.SqlParameter)
                            Com.Parameters.Clear()
                            Com.CommandText = SQLInset
                            ' Series and number come from the event's access key, the same way as
                            ' for the notes, and the batch item's NSU is stored as Lote.
                            For Each eventos As ResEveResposta(Of TipoEventoNFe) In Resposta.ResEveResposta
                                LSTPar2.Add(New SqlClient.SqlParameter("@ComprovanteSerie", CType(eventos, DistribuicaoDFeItemResposta).chDFe.Substring(22, 3)))
                                LSTPar2.Add(New SqlClient.SqlParameter("@ComprovanteNr", CDec(CType(eventos, DistribuicaoDFeItemResposta).chDFe.Substring(25, 9))))
                                LSTPar2.Add(New SqlClient.SqlParameter("@ComprovanteProtocolo", eventos.nProt))
                                LSTPar2.Add(New SqlClient.SqlParameter("@Evento", eventos.tpEvento))
                                LSTPar2.Add(New SqlClient.SqlParameter("@ComprovanteTEmissao", "1"))
                                LSTPar2.Add(New SqlClient.SqlParameter("@Lote", CType(eventos, DistribuicaoDFeItemResposta).NSU))
                                LSTPar2.Add(New SqlClient.SqlParameter("@Data", eventos.dhEvento.Date))
                                ' The time is kept as an integer HHmm; for example 14:05 becomes
                                ' 1405.
                                LSTPar2.Add(New SqlClient.SqlParameter("@Hora", CInt(eventos.dhEvento.ToString("HHmm"))))
                                Com.Parameters.AddRange(LstPar1.Concat(LSTPar2).ToArray)
                                Dim res1 As Integer = Com.ExecuteNonQuery
                                ' An event insert that affects no rows is counted and reported
                                ' after the loop instead of stopping the download.
                                If res1 = 0 Then IntC += 1
                                Com.Parameters.Clear()
                                LSTPar2.Clear()
                            Next

                        End Using
                    Catch ex As Exception
                        ' A database failure sets RobotError, which keeps the NSU counter from
                        ' moving past documents that were not saved.
                        MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        RobotError = True
                        Exit Do
                    End Try
                Case Else
                    MessageBox.Show(Resposta.XMotivo, Me.Text & " - NSU " & LastNSU, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Do
            End Select
            ' LastNSU must hold a numeric string, since CDec converts it for both this check and
            ' the counter update.
            If CDec(LastNSU) = decNSU Then
                Exit Do
            End If
        Loop

        ' Reports how many event inserts affected no rows.
        If IntC > 0 Then
            MessageBox.Show("Não foi possível inserir " & CStr(IntC) & " evento(s) retornados pela SEFAZ", Me.Text,
              MessageBoxButtons.OK, MessageBoxIcon.None)

        End If
        'Atualiza contador NSU
        If CDec(LastNSU) > 0 And Not RobotError Then
            ' The counter for this sales point is saved only when the NSU is positive and no
            ' database error occurred. Zero affected rows means no counter row exists, and the
            ' user is told the value to set by hand.
            Dim cmd As String = "UPDate Contadores Set Contador=" & Aplicacao.DBNumber(LastNSU) & " where doc='NSU' and PVendaNr=" & Aplicacao.DBNumber(Me.Controls("PVendaNr").Text)
            Dim RowsAff As Integer = 0
            Using Com As New SqlClient.SqlCommand With {.CommandText = cmd, .Connection = SQLConnect}
                RowsAff = Com.ExecuteNonQuery
            End Using
            If RowsAff = 0 Then
                MessageBox.Show("Falha na atualização do contador NSU." & vbCr & "Alterar manualmente para " & LastNSU, Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            End If
        End If
        ' New rows can bring a vertical scrollbar, so the Colaborador column width is set again
        ' from its width at binding time.
        Me.ResetColWidth(CType(Me.FGrade, DataGridView).Columns("Colaborador"), LastCol)
        Cursor.Current = Cursors.Default
        Return True
    End Function

    ''' <summary>
    ''' Rebuilds the component for the company in dtEmpresa. It sets the certificate, decodes the
    ''' PIN and checks the SEFAZ service; on failure the instance is closed and disposed.
    ''' </summary>
    Private Function NFeConfig() As Boolean
        Dim OK As Boolean = False

        Dim DHEvento As String
        ' The seconds are zeroed; for example 14:05:37 becomes 14:05:00, which is then passed to
        ' the configuration as a date with the local offset.
        Dim dta As Date = Now.ToShortDateString & " " & Now.ToShortTimeString & ":00"
        DHEvento = dta.ToString("yyyy-MM-ddTHH:mm:sszzz")
        If Me.ACNFe IsNot Nothing Then
            Me.ACNFe.Close()
            Me.ACNFe.Dispose()
        End If

        ' Configuration is held in memory rather than in a file.
        Me.ACNFe = New ACBrNFe("[Memory]", "")

        AGENFe.Configuracao(Me.ACNFe, Me.dtEmpresa.Rows(0), CDate(DHEvento), dtEmpresa.Rows(0)("NFeAmbiente"))
        Me.ACNFe.Config.DFe.VerificarValidade = False


        ' A certificate stored as bytes in CertDigital wins and is passed as base64 PFX data.
        ' Otherwise NFeCertificado is used to look up an installed certificate, whose serial
        ' number is set. With neither, the method stops with False.
        Select Case True
            Case Not IsDBNull(dtEmpresa.Rows(0)("CertDigital"))
                Dim bytes As Byte() = dtEmpresa.Rows(0)("CertDigital")
                Dim base64Cert As String = Convert.ToBase64String(bytes, 0, bytes.Length)
                ACNFe.Config.DFe.DadosPFX = base64Cert
                OK = True
            Case dtEmpresa.Rows(0)("NFeCertificado").ToString <> ""
                Dim objCert = AGEDocs.GetCertificado(dtEmpresa.Rows(0)("NFeCertificado"))
                If objCert IsNot Nothing Then
                    Me.ACNFe.Config.DFe.NumeroSerie = objCert.SerialNumber.ToString
                    OK = True
                Else
                    MessageBox.Show("Certificado não valido", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            Case Else
                MessageBox.Show("Certificado não valido", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Select


        If Not OK Then
            Return False
        End If

        Mula.var = ""
        ' The form's handle is published in the owner's CallFunctions control; this needs an owner
        ' form that has such a control.
        Me.Owner.Controls("CallFunctions").Text = CInt(Me.Handle)
        Dim pwd = AUTIOSQL.DeCodpwds(dtEmpresa.Rows(0)("NFePIN").ToString)
        Me.ACNFe.Config.DFe.Senha = pwd

        pwd = ""
        Mula.var = ""
        ' From here on the result is that of the service check alone.
        OK = SEFAZStatus(Me.ACNFe)
        If Not OK Then
            ACNFe.Close()
            ACNFe.Dispose()
        End If
        Return OK
    End Function

    ''' <summary>
    ''' Status 107 passes silently. Any other status shows SEFAZ's reason and clears the component's
    ''' list, but still returns True; only an exception gives False.
    ''' </summary>
    Private Function SEFAZStatus(ACNFe As ACBrNFe) As Boolean
        Dim OK As Boolean = True
        Try
            Dim Resposta As New StatusServicoResposta
            Resposta = ACNFe.StatusServico()
            Select Case Resposta.CStat
                Case 107
                Case Else
                    MessageBox.Show(Resposta.XMotivo, "Mensagem SEFAZ", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    ACNFe.LimparLista()
                    Return OK
            End Select
        Catch ex As Exception
            ACNFe.LimparLista()
            MessageBox.Show(ex.Message, "Mensagem SEFAZ", MessageBoxButtons.OK, MessageBoxIcon.Information)
            OK = False
        End Try
        Return OK

    End Function

    ''' <summary>
    ''' Example: with nWidth 300 and a visible 17-pixel scrollbar the column becomes 283, so the
    ''' grid does not need horizontal scrolling.
    ''' </summary>
    Private Sub ResetColWidth(Col As DataGridViewColumn, nWidth As Integer)
        Dim vertScrollBar = Col.DataGridView.Controls.OfType(Of VScrollBar)().SingleOrDefault()
        Col.Width = IIf(vertScrollBar.Visible, nWidth - vertScrollBar.Width, nWidth)
    End Sub

    ''' <summary>
    ''' True when the folder exists and its attributes are not equal to ReadOnly alone; any
    ''' exception while checking also gives False.
    ''' </summary>
    Private Function PastaInfo(Pasta As String) As Boolean
        Dim Ok As Boolean = True
        Dim pastaO As New DirectoryInfo(Pasta)
        Try
            Select Case True
                Case Not pastaO.Exists
                    MessageBox.Show("Pasta não encontrada.", Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                    Ok = False
                ' The attributes are compared by equality, so this case matches only when ReadOnly
                ' is the single flag.
                Case pastaO.Attributes = FileAttributes.ReadOnly
                    MessageBox.Show("Pasta somente leitura.", Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                    Ok = False
            End Select
        Catch ex As Exception
            Ok = False
        End Try
        Return Ok
    End Function

    ''' <summary>
    ''' Builds the manifestation event for the code in EventoNr; the text is converted for the
    ''' Integer cases. Codes 1, 2 and 3 map to the first three event types, and any other value, the
    ''' empty string included, falls to OperNaoRealizada.
    ''' </summary>
    Private Function SetEventoNFe()
        Select Case Me.Controls("EventoNr").Text
            Case 1
                Dim Evnt = New EventoManifDestConfirmacao
                Evnt.tpEvento = 210200
                Return Evnt
            Case 2
                Dim Evnt = New EventoManifDestCiencia
                Evnt.tpEvento = 210210
                Return Evnt
            Case 3
                Dim Evnt = New EventoManifDestDesconhecimento
                Evnt.tpEvento = 210220
                Return Evnt
            Case Else
                Dim Evnt = New EventoManifDestOperNaoRealizada
                Evnt.tpEvento = 210240
                Return Evnt
        End Select

    End Function

    ''' <summary>
    ''' The default series is queried only once and then cached as the defaultvalue attribute in
    ''' Serie's Tag. The Serie text is filled only when empty, so a series typed by the user is
    ''' kept.
    ''' </summary>
    Private Function PreSerie(sender As TextBox) As Boolean
        Dim OK As Boolean = True
        Dim Aux As XElement = XElement.Parse(Controls("Serie").Tag)
        If Aux.@defaultvalue = "" Then
            Dim serieSQL As New SqlClient.SqlCommand With {.CommandText = "Select Serie From Contadores Where PVendaNr=0 And Doc='PedidoCompra'", .Connection = SQLConnect}
            Using serieSQL
                Try
                    Aux.@defaultvalue = serieSQL.ExecuteScalar
                Catch ex As Exception
                    MessageBox.Show(ex.Message, Me.Text & " - Série", MessageBoxButtons.OK, MessageBoxIcon.None)
                    Return False
                End Try
            End Using
            ' Writing the attribute back into the Tag is what makes the cache last until the next
            ' call.
            Controls("Serie").Tag = Aux.ToString
        End If
        Controls("Serie").Text = IIf(Controls("Serie").Text = "", Aux.@defaultvalue, Controls("Serie").Text)

        Return OK
    End Function

    ''' <summary>
    ''' Sends the chosen manifestation event for every selected note. The whole batch stops on the
    ''' first exception, but rows already sent keep their results.
    ''' </summary>
    Private Function Manifestar(Sender As Button) As Boolean

        If Me.Controls("EventoNr").Text = "" Then Return False
        Dim justxJust As String = ""
        ' Every event except code 2 asks for confirmation, with No as the default button;
        ' declining returns False.
        If Not Me.Controls("EventoNr").Text = "2" Then
            If MsgBox("A manisfestação de " & Me.Controls("Evento").Text & " é irreversível." &
                           vbCr & "Confirmar envio?",
                           MsgBoxStyle.DefaultButton2 + MsgBoxStyle.YesNo + MsgBoxStyle.Question, "MDF-e") = MsgBoxResult.No Then
                Exit Function
            End If

        End If
        ' With nothing selected, the current row is selected, so the loop below always has at
        ' least one row.
        If FGrade.SelectedRows.Count = 0 Then FGrade.CurrentRow.Selected = True
        Cursor.Current = Cursors.WaitCursor

        Dim DHEvento As String
        Dim dd As String = Now.ToString("yyyy-MM-ddTHH:mm:ss")

        DHEvento = dd
        If Me.Controls("Justificativa").Text = "" Then
            justxJust = "Manifestação de " & Me.Controls("Evento").Text
        Else
            justxJust = Me.Controls("Justificativa").Text
        End If

        ' One event object is reused for all rows; only chNFe changes per row.
        Dim Evento = SetEventoNFe()

        ' Codes 1, 2 and 3 send no justification; any other code gets the typed text, or
        ' "Manifestação de" plus the event name when the box is empty.
        Select Case Me.Controls("EventoNr").Text
            Case 1, 2, 3
            Case Else
                Evento.xJust = justxJust
        End Select

        Evento.cOrgao = 91 'UFBrasil.AN
        Evento.dhEvento = DHEvento
        Evento.CNPJ = dtEmpresa.Rows(0)("CNPJ")

        Evento.nSeqEvento = 1
        Evento.versaoEvento = "1.00"
        Try
            Using Com As New SqlClient.SqlCommand With {.Connection = SQLConnect}
                For Each Drv As DataGridViewRow In CType(FGrade, DataGridView).SelectedRows
                    Evento.chNFe = Drv.Cells("ComprovanteChave").FormattedValue
                    ' Only this note's event is sent; the list keeps those already sent otherwise.
                    ACNFe.LimparListaEventos()
                    ACNFe.CarregarEvento(Evento)
                    ' Each event goes out alone in lot 1.
                    Dim Resposta As EventoResposta = ACNFe.EnviarEvento(1)
                    Select Case Resposta.CStat
                        ' With status 128 only the first item is used (note the Exit For). Its
                        ' status is written to NFEntrada and to the grid; item status 135 shows as
                        ' "Vinculado" and anything else as "Rejeitado".
                        Case 128
                            For Each Itm As EventoItemResposta In Resposta.Items

                                ' Status and sales point are concatenated into the SQL;
                                ' manifestation and key go in as parameters.
                                Dim sql As String = "UPDate NFEntrada Set Manifesto=@Manifesto" _
                                    & ",Status=" & Itm.CStat &
                                    " Where PvendaNr=" & Aplicacao.DBNumber(Me.Controls("PVendaNr").Text) & " and ComprovanteChave=@ComprovanteChave"

                                Com.CommandText = sql
                                Com.Parameters.Clear()
                                Com.Parameters.AddWithValue("@Manifesto", Me.Controls("EventoNr").Text)
                                Com.Parameters.AddWithValue("@ComprovanteChave", Drv.Cells("ComprovanteChave").FormattedValue)
                                Com.ExecuteNonQuery
                                Drv.Cells("Manifestado").Value = Me.Controls("Evento").Text
                                Drv.Cells("Manifesto").Value = Me.Controls("EventoNr").Text
                                Drv.Cells("MSGEvento").Value = Itm.XMotivo
                                Drv.Cells("Status").Value = Itm.CStat
                                If Itm.CStat = 135 Then
                                    Drv.Cells("StatusX").Value = "Vinculado"
                                Else
                                    Drv.Cells("StatusX").Value = "Rejeitado"
                                End If
                                AGEDFe.VDTBSefazmsg(Itm.CStat, Itm.XMotivo, 1)
                                Exit For
                            Next

                        ' Any other batch status only updates the grid, from the batch's own
                        ' status and reason; the database is left unchanged.
                        Case Else

                            Drv.Cells("Manifestado").Value = Me.Controls("Evento").Text
                            Drv.Cells("Manifesto").Value = Me.Controls("EventoNr").Text
                            Drv.Cells("MSGEvento").Value = Resposta.XMotivo
                            Drv.Cells("Status").Value = Resposta.CStat
                            If Resposta.CStat = 135 Then
                                Drv.Cells("StatusX").Value = "Vinculado"
                            Else
                                Drv.Cells("StatusX").Value = "Rejeitado"
                            End If

                    End Select
                Next

            End Using
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Me.Controls("Evento").Focus
        Cursor.Current = Cursors.Default
        Return True
    End Function

    ''' <summary>
    ''' Deletes the current note from NFEntrada and from the grid. It does nothing when the note's
    ''' status equals the registered-and-linked event return; it returns True in every case.
    ''' </summary>
    Private Function NaoManifestar(sender As Button) As Boolean
        Dim drv As DataGridViewRow = CType(FGrade, DataGridView).CurrentRow

        Select Case True
            Case Not drv.Cells("Status").FormattedValue = ""
                Select Case drv.Cells("Status").FormattedValue
                    Case AGENFe.EventoRetorno.Evento_Registrado_e_Vinculado_NFe : Return True
                End Select

        End Select

        Dim SQLUP As String = "Delete From NFEntrada Where ComprovanteChave=@ComprovanteChave"
        Using Com As New SqlClient.SqlCommand With {.CommandText = SQLUP, .Connection = SQLConnect}
            Com.Parameters.AddWithValue("@ComprovanteChave", drv.Cells("ComprovanteChave").FormattedValue)
            Dim reader As Integer = Com.ExecuteNonQuery
            If reader = 0 Then
                MessageBox.Show("Não foi possível excluir o Comprovante.",
              Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Else
                ' Removing the bound DataRow removes the grid row too, since the grid is bound to
                ' dtNF.
                Dim GRRow As DataRow = CType(FGrade, DataGridView).CurrentRow.DataBoundItem.Row
                Me.dtNF.Rows.Remove(GRRow)

                ' The row that is current after the removal is shown; none is left when the grid empties.
                Dim drv2 As DataGridViewRow = CType(FGrade, DataGridView).CurrentRow
                If drv2 IsNot Nothing Then
                    CType(FGrade, DataGridView).CurrentCell = CType(FGrade, DataGridView).Item(drv2.Cells("PedidoNr").OwningColumn.Index, drv2.Index)

                    FGrade_RowEnter(FGrade, New DataGridViewCellEventArgs(drv2.Cells("PedidoNr").OwningColumn.Index, drv2.Index))
                End If
                drv2 = Nothing
            End If
        End Using
        drv = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Saves XML only when a folder is configured; with an empty PastaXML it does nothing and still
    ''' returns True.
    ''' </summary>
    Private Function Downxml(Sender As Button) As Boolean
        Dim ErroPasta As Boolean = PastaXML = ""

        If FGrade.SelectedRows.Count = 0 Then FGrade.CurrentRow.Selected = True
        Select Case True
            Case ErroPasta
            Case Else
                SaveXmlFolder()
        End Select


        Return True
    End Function

    ''' <summary>
    ''' For selected notes whose status is the registered-and-linked event return, downloads the
    ''' full XML by access key. The XML is stored compressed in NFEntrada.ComprovanteXML, and
    ''' DANFEBDPrint later reads it from there.
    ''' </summary>
    Private Sub SaveXmlBD()
        Dim myCod As Integer = 0
        Try
            Using Com As New SqlClient.SqlCommand With {.Connection = SQLConnect}
                For Each Drv As DataGridViewRow In CType(FGrade, DataGridView).SelectedRows
                    Select Case True
                        ' Rows with any other status are skipped and keep their cell colors.
                        Case Drv.Cells("Status").FormattedValue = AGENFe.EventoRetorno.Evento_Registrado_e_Vinculado_NFe
                            Dim Resposta As New DistribuicaoDFeResposta(Of TipoEventoNFe)
                            Resposta = ACNFe.DistribuicaoDFePorChave(dtEmpresa.Rows(0)("UFC"), dtEmpresa.Rows(0)("CNPJ"), Drv.Cells("ComprovanteChave").FormattedValue)
                            Select Case Resposta.CStat
                                Case 138
                                    For Each rsp As ResDFeResposta In Resposta.ResDFeResposta
                                        ' Every item returned for the key overwrites the same
                                        ' record, so the last item wins.
                                        Dim docxml As String = AGECompress.StringCompressor.CompressString(CType(rsp, DistribuicaoDFeItemResposta).XML)
                                        Dim SQLUP As String = "UPDate NFEntrada Set ComprovanteXML=@ComprovanteXML Where PVendaNr=@PVendaNr And ComprovanteChave=@ComprovanteChave"

                                        Com.CommandText = SQLUP
                                        Com.Parameters.Clear()
                                        Com.Parameters.AddWithValue("@ComprovanteXML", docxml)
                                        Com.Parameters.AddWithValue("@PVendaNr", dtEmpresa.Rows(0)("PVendaNr"))
                                        Com.Parameters.AddWithValue("@ComprovanteChave", Drv.Cells("ComprovanteChave").FormattedValue)
                                        Com.ExecuteNonQuery
                                    Next
                                    ' Counts notes, not items. A failed query paints the key cell
                                    ' red, and a later success resets it to the grid's default
                                    ' color.
                                    myCod += 1
                                    Drv.Cells("ComprovanteChave").Style.BackColor = CType(FGrade, DataGridView).DefaultCellStyle.BackColor
                                Case Else
                                    Drv.Cells("ComprovanteChave").Style.BackColor = Color.Red
                            End Select

                            Drv.Cells("Status").Value = Resposta.CStat
                            Drv.Cells("MSGEvento").Value = Resposta.XMotivo


                    End Select

                Next

            End Using
            MessageBox.Show(String.Format("{0}, DANFE(s) baixado(s)", myCod), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try


    End Sub
    ''' <summary>
    ''' Downloads each selected note's XML by access key into the folder for its sales point and
    ''' month. It also tries to link the note to a purchase order from the XML. The first exception
    ''' stops the remaining rows.
    ''' </summary>
    Private Sub SaveXmlFolder()
        Dim myCod As Integer = 0
        Try

            For Each Drv As DataGridViewRow In CType(FGrade, DataGridView).SelectedRows
                Dim PVndPasta = PastaXML
                ' Example: PastaXML "D:\App\DFe\NFeEntrada\", sales point 3 and a note from March
                ' give "D:\App\DFe\NFeEntrada\XML\3\<year>-3". The month is not zero-padded, and
                ' DANFEFolderPrint builds the same path to find the file again.
                PVndPasta = PVndPasta & String.Format("XML\{0}\{1}-{2}",
                                                          Me.Controls("PVendaNr").Text,
                                                          DateAndTime.Year(Drv.Cells("ComprovanteDT").Value),
                                                          DateAndTime.Month(Drv.Cells("ComprovanteDT").Value))
                If Not Directory.Exists(PVndPasta) Then
                    Directory.CreateDirectory(PVndPasta)
                End If
                Dim Resposta As New DistribuicaoDFeResposta(Of TipoEventoNFe)
                Resposta = ACNFe.DistribuicaoDFePorChave(dtEmpresa.Rows(0)("UFC"), dtEmpresa.Rows(0)("CNPJ"), Drv.Cells("ComprovanteChave").FormattedValue)
                Select Case Resposta.CStat
                    Case 138
                        For Each rsp As ResDFeResposta In Resposta.ResDFeResposta

                            ' The file name returned by the component is relative, so the working
                            ' directory is switched to the target folder first; the change stays
                            ' in effect for the whole process.
                            My.Computer.FileSystem.CurrentDirectory = PVndPasta
                            My.Computer.FileSystem.WriteAllText(CType(rsp, DistribuicaoDFeItemResposta).Arquivo, CType(rsp, DistribuicaoDFeItemResposta).XML, False)
                            ' Runs only on rows whose status was 138, and can fill PedidoSerie and
                            ' PedidoNr on the row.
                            XMLComparexPed(CType(rsp, DistribuicaoDFeItemResposta).XML, Drv)
                        Next
                        myCod += 1
                        Drv.Cells("ComprovanteChave").Style.BackColor = CType(FGrade, DataGridView).DefaultCellStyle.BackColor
                    Case Else
                        Drv.Cells("ComprovanteChave").Style.BackColor = Color.Red
                End Select

                Drv.Cells("Status").Value = Resposta.CStat
                Drv.Cells("MSGEvento").Value = Resposta.XMotivo

            Next

            MessageBox.Show(String.Format("{0}, DANFE(s) baixado(s)", myCod), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' With no folder configured the DANFE comes from XML stored in the database; otherwise from
    ''' XML files. The current row is selected when nothing is.
    ''' </summary>
    Private Function ShowDANFE(Sender As Button) As Boolean
        Dim ErroPasta As Boolean = PastaXML = ""
        If FGrade.SelectedRows.Count = 0 Then FGrade.CurrentRow.Selected = True
        Select Case True
            Case ErroPasta : DANFEBDPrint()
            Case Else
                DANFEFolderPrint()
        End Select


        Return True
    End Function

    ''' <summary>
    ''' Loads the XML file of each selected note and prints all loaded notes in one run. Missing
    ''' files mark the key cell red with a tooltip.
    ''' </summary>
    Private Sub DANFEFolderPrint()
        Dim myCod As Integer = 0

        Dim arquivo As String
        For Each Drv As DataGridViewRow In CType(FGrade, DataGridView).SelectedRows
            Dim PVndPasta = PastaXML
            PVndPasta = PVndPasta & String.Format("XML\{0}\{1}-{2}",
                                                          Me.Controls("PVendaNr").Text,
                                                          DateAndTime.Year(Drv.Cells("ComprovanteDT").Value),
                                                          DateAndTime.Month(Drv.Cells("ComprovanteDT").Value))

            ' Expects the file "<access key>-NFe.xml" in the folder that SaveXmlFolder uses.
            arquivo = PVndPasta & String.Format("\{0}-NFe.xml",
                                                          Drv.Cells("ComprovanteChave").Value)
            ' PastaInfo shows a message for a missing or read-only folder, once for each row that
            ' hits it.
            If PastaInfo(PVndPasta) Then
                If Not IO.File.Exists(arquivo) Then
                    Drv.Cells("ComprovanteChave").Style.BackColor = Color.Red
                    Drv.Cells("ComprovanteChave").ToolTipText = String.Format("XML não encontrado na pasta {0}", arquivo)

                Else
                    ACNFe.CarregarXML(arquivo)
                    myCod += 1
                End If
            End If

        Next

        ' Prints only when at least one XML loaded.
        If myCod > 0 Then
            ACNFe.Imprimir("", 1, "", True, Nothing, Nothing, Nothing)
        Else
            MessageBox.Show("Não encontrado nenhum DANFE para impressão.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        ' The component is disposed after printing, so a SEFAZ call afterwards needs a new
        ' instance from NFeConfig.
        ACNFe.Close()
        ACNFe.Dispose()
    End Sub

    ''' <summary>
    ''' Reads the compressed XML of each selected note from NFEntrada, decompresses it, loads it and
    ''' prints all loaded notes at once. Notes without a stored XML are skipped quietly, and a
    ''' decompression or load error paints the key cell red with the message as tooltip.
    ''' </summary>
    Private Sub DANFEBDPrint()
        Dim myCod As Integer = 0

        For Each Drv As DataGridViewRow In CType(FGrade, DataGridView).SelectedRows
            Dim dta As New DataTable
            Dim SQL As String = "Select ComprovanteXML From NFEntrada Where ComprovanteChave=@ComprovanteChave"
            Using adp As New SqlClient.SqlDataAdapter(SQL, SQLConnect)
                adp.SelectCommand.Parameters.AddWithValue("@ComprovanteChave", Drv.Cells("ComprovanteChave").FormattedValue)
                adp.Fill(dta)
            End Using
            If dta.Rows.Count > 0 Then
                If Not IsDBNull(dta.Rows(0)(0)) Then
                    Try
                        Dim myXML As String = AGECompress.StringCompressor.DecompressString(CStr(dta.Rows(0)(0)))
                        ACNFe.CarregarXML(myXML)
                        myCod += 1
                    Catch ex As Exception
                        Drv.Cells("ComprovanteChave").Style.BackColor = Color.Red
                        Drv.Cells("ComprovanteChave").ToolTipText = ex.Message
                    End Try

                End If
            End If
        Next
        ' Same print-or-message rule as DANFEFolderPrint, and this method also disposes the
        ' component at the end.
        If myCod > 0 Then
            ACNFe.Imprimir("", 1, "", True, Nothing, Nothing, Nothing)
        Else
            MessageBox.Show("Não encontrado nenhum DANFE para impressão.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        ACNFe.Close()
        ACNFe.Dispose()
    End Sub

    ''' <summary>
    ''' Links a note to a purchase order when every item that names an order (prod/xPed) names the
    ''' same one. Items without xPed are ignored. Example: "55", none, "55" links order 55; "55" and
    ''' "56" link nothing; and if the first item has no xPed, nothing is linked.
    ''' </summary>
    Private Sub XMLComparexPed(doc As String, row As DataGridViewRow)
        'Carrega o documento XML
        Dim xmlDocument As New XmlDocument()
        xmlDocument.LoadXml(doc)
        ' The XPath queries need the prefix "nfe" mapped to the NF-e namespace, since the elements
        ' carry that default namespace.
        Dim namespaceManager As New XmlNamespaceManager(xmlDocument.NameTable)
        namespaceManager.AddNamespace("nfe", "http://www.portalfiscal.inf.br/nfe")


        ' Localize o elemento <retEnviNFe>
        Dim retEnviNFeElement As XmlNode = xmlDocument.GetElementsByTagName("retEnviNFe").Item(0)

        ' Localize todos os elementos <det>
        Dim detElements As XmlNodeList = xmlDocument.SelectNodes("//nfe:det", namespaceManager)

        ' <xPed> do primeiro det
        Dim firstXPedElement As XmlNode = detElements(0).SelectSingleNode("nfe:prod/nfe:xPed", namespaceManager)

        ' Valor inicial do <xPed>
        Dim referenceXPed As String = Nothing

        ' Percorra todos os det e verifique se o <xPed> é igual
        ' ou se não há <xPed> em algum elemento
        Dim allXPedValuesAreEqual As Boolean = True
        ' The loop stops at the first value that differs from the first xPed found.
        For Each detElement As XmlNode In detElements
            Dim xPedElement As XmlNode = detElement.SelectSingleNode("nfe:prod/nfe:xPed", namespaceManager)

            If xPedElement IsNot Nothing Then
                Dim xPedValue As String = xPedElement.InnerText

                ' Se ainda não definimos o valor de referência, definimos agora
                If referenceXPed Is Nothing Then
                    referenceXPed = xPedValue
                ElseIf Not referenceXPed.Equals(xPedValue) Then
                    allXPedValuesAreEqual = False
                    Exit For
                End If
            End If
        Next

        ' Se todos os <xPed> são iguais, vincula o pedido de compra à NF-e
        If allXPedValuesAreEqual AndAlso firstXPedElement IsNot Nothing Then
            ' The order must exist, belong to the supplier with the same CNPJ/CPF and not be
            ' received yet (DTRecebimento null).
            Dim dtaped As New DataTable
            Dim SQL As String = "Select PC.Serie,PC.PedidoNr from pedidocompra PC Inner Join Colaborador CO On CO.ColaboradorNr=PC.ColaboradorNr
                where PC.PedidoNr=@PedidoNr And CO.CNPJCPF=@CNPJCPF and PC.DTRecebimento is null"
            Using adp As New SqlClient.SqlDataAdapter(SQL, SQLConnect)
                adp.SelectCommand.Parameters.AddWithValue("@PedidoNr", firstXPedElement.InnerText)
                ' The grid shows CNPJ/CPF with its punctuation, so ".-/" are stripped to match the
                ' stored digits.
                adp.SelectCommand.Parameters.AddWithValue("@CNPJCPF", Aplicacao.ClearString(row.Cells("CNPJCPF").Value, ".-/"))
                adp.Fill(dtaped)
            End Using
            If dtaped.Rows.Count > 0 Then
                Try
                    SQL = "UPDate NFEntrada Set PedidoSerie=@PedidoSerie,PedidoNr=@PedidoNr 
                        Where PVendaNr=@PVendaNr And ComprovanteChave=@ComprovanteChave"
                    Using Com As New SqlClient.SqlCommand With {.CommandText = SQL, .Connection = SQLConnect}
                        ' Only the first matching order is used; it updates NFEntrada and then the
                        ' row's cells. Any exception is ignored, leaving the note unlinked.
                        Com.Parameters.AddWithValue("@PedidoSerie", dtaped.Rows(0)("Serie"))
                        Com.Parameters.AddWithValue("@PedidoNr", dtaped.Rows(0)("PedidoNr"))
                        Com.Parameters.AddWithValue("@PVendaNr", CDec(Me.Controls("PVendaNr").Text))
                        Com.Parameters.AddWithValue("@ComprovanteChave", row.Cells("ComprovanteChave").Value)
                        Com.ExecuteNonQuery()
                        row.Cells("PedidoSerie").Value = dtaped.Rows(0)("Serie")
                        row.Cells("PedidoNr").Value = dtaped.Rows(0)("PedidoNr")

                    End Using


                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Prepares the form during load. When GetParametros fails it returns False, which closes the
    ''' form before any grid binding.
    ''' </summary>
    Private Function SetComps() As Boolean
        Dim Cancel As Boolean = False
        AUTIOSQL.SetDecimais()

        ' With missing folder settings the grid is never bound, and the form closes.
        If Not GetParametros() Then Return Cancel

        FGrade = CType(Me.Controls.Find("dgDados", True).FirstOrDefault, Grid)
        ' The table's structure comes from the definition named GRManifestoNFe, the same name used
        ' to lay out the grid columns.
        dtNF = DBSQL.Funcs.SQLCreateTable("GRManifestoNFe")
        ' The primary key is what lets DownManifesto find notes with Rows.Find; without it that
        ' call throws.
        dtNF.PrimaryKey = New DataColumn() {dtNF.Columns("ComprovanteChave")}
        CType(FGrade, DataGridView).DataSource = dtNF
        OGrid.Funcs.XERowColumns(CType(FGrade, DataGridView), "GRManifestoNFe", 0, 1)
        ' Taken after the columns are laid out, so the saved width is the designed one.
        Me.LastCol = CType(FGrade, DataGridView).Columns("Colaborador").Width
        ' The NF-e document type is read once here and later sent with every event insert.
        Me.Controls("ComprovanteTP").Text = AUTIOSQL.EXECSQL("select top 1 ComprovanteTP from comprovantes where apelido ='nfe'", Nothing, "")
        SetUSer()
        Return True
    End Function

    ''' <summary>
    ''' Detaches the shared validation handlers from the active TextBox, so closing the form does
    ''' not run its validation. It returns that control, so RestoreTextValidating can put the
    ''' handlers back; it returns Nothing for other controls.
    ''' </summary>
    Private Function CheckExitForm() As Control
        'Não faça nada se nenhum controle estiver ativo
        If Me.ActiveControl Is Nothing Then Return Nothing
        Dim Ctrl = Me.ActiveControl.GetType()
        Select Case True
            Case Ctrl Is GetType(System.Windows.Forms.TextBox)
                RemoveHandler Me.ActiveControl.Validating, AddressOf OForm.Funcs.TextValidating
                RemoveHandler Me.ActiveControl.Validated, AddressOf OForm.Funcs.TextValidated
                Return Me.ActiveControl
            Case Else
        End Select
        Return Nothing
    End Function

    Private Sub RestoreTextValidating(sender As TextBox)
        AddHandler sender.Validating, AddressOf OForm.Funcs.TextValidating
        AddHandler sender.Validated, AddressOf OForm.Funcs.TextValidated
    End Sub

    ''' <summary>
    ''' True when no control is active or the active control is not a TextBox. For a TextBox the
    ''' shared validator decides: success clears its error, and failure restores the text saved in
    ''' its "tag" attribute.
    ''' </summary>
    Private Function VDActiveControl() As Boolean
        Dim OK As Boolean = True
        Select Case True
            Case Me.ActiveControl Is Nothing
            Case Me.ActiveControl.GetType() Is GetType(System.Windows.Forms.TextBox)
                OK = OForm.Funcs.VDActiveControl(CType(Me.ActiveControl, TextBox))
                If OK Then
                    Noticia.SetError(Me.ActiveControl, "")
                Else
                    Me.ActiveControl.Text = OForm.XETag.Attribute(Me.ActiveControl, "tag")
                End If
            Case Else
        End Select
        Return OK
    End Function

    ''' <summary>
    ''' Sets the current user as the default for the three user fields and stamps the creation and
    ''' update times to the millisecond. DownManifesto calls it again so new events carry the time
    ''' of that download.
    ''' </summary>
    Private Sub SetUSer()
        Dim User() As String = {"UserCad", "UserAlt", "UsuarioNr"}
        For Each Ctrl As String In User
            OForm.XETag.SetAttribute(Me.Controls(Ctrl), "defaultvalue", keyUserNr.ToString)
        Next
        Me.Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Me.Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub

    ''' <summary>
    ''' Errors from detaching the validation handlers are ignored so the form always closes.
    ''' </summary>
    Private Function MeClose(sender As Button) As Boolean
        Try
            CheckExitForm()
        Catch
        End Try
        Me.Close()
        Return True
    End Function

End Class
