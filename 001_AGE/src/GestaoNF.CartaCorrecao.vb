' Reverses stock for a document, opens the cancel and correction-letter panels, prints stored
' events, and issues an NF-e correction letter (CC-e) for the grid row being worked on. The button
' entry points ICancelar and ICCe load a panel image, then hand off to ShowCancelar or ShowCCe.
' Those validate the current row and open the panel. AddCCe then checks the panel input and calls
' CriarCCe, which sends the event through ACBrLib and, when it is accepted, stores it in NFEventos
' inside its own transaction. CancelaEstoque runs only inside a transaction the caller supplies.
' Most methods read FGrade.CurrentRow, while the correction flow passes the row index through the
' panel's "rownfe" attribute.
Imports System.Data.SqlClient

Partial Public Class GestaoNF
    Inherits Form

    ''' <summary>
    ''' Builds a reversing stock occurrence from the one on the current grid row in three dependent
    ''' steps: copy the header, copy the items negated, then debit Estoque. It never commits or
    ''' rolls back, so the caller must act on OK. OK is true only when the last step that ran
    ''' affected rows, and msg names the step that stopped the chain.
    ''' </summary>
    Private Function CancelaEstoque(ByVal Trans As SqlTransaction) As (OK As Boolean, msg As String)
        Dim Reg = 0
        Dim msg = ""
        Dim par As List(Of SqlParameter) = New List(Of SqlParameter)
        ' The helper fills par and returns the SQL to run. After execution the new occurrence
        ' number is read back from the @Contador parameter.
        Dim strSQL = DBSQL.Funcs.CreateParamContadores({"@PVendaNr", "@Serie", "@Doc", "@Contar", "@Contador"}, {0, 0, "Estoque", 1, 0}, par)
        Dim cmd As SqlCommand = New SqlCommand With {
            .CommandText = strSQL,
            .Connection = ETL.[Global].SQLConnect,
            .Transaction = Trans
        }
        Using cmd
            Try
                cmd.Parameters.AddRange(par.ToArray)
                cmd.ExecuteNonQuery()
                ' This number becomes the OcorrenciaNr of both the copied header and the copied
                ' items, which links the reversal together.
                Dim Contador = cmd.Parameters("@Contador").Value
                ' With no current row this throws, and the Catch turns that into a failed result
                ' with the exception text.
                Dim OcorrenciaNr = FGrade.CurrentRow.Cells("OcorrenciaNr").Value

                ' The header is copied under the new number with today's date and the fixed
                ' operation code, and 'X' is appended to the series, so series "1" becomes "1X".
                ' When the source occurrence has no header row, no row is inserted and the chain
                ' stops with the header message.
                Dim sql As String = "INSERT INTO MVEstoque (OcorrenciaNr,PVendaNr,Dia,OperacaoNr,UsoNr,ComprovanteTP,ComprovanteSerie,ComprovanteNr,ColaboradorNr,UserCad, Cadastrado) " +
                                    "Select DISTINCT @Contador, MVO.PVendaNr,@Dia" &
                                    ",32,MVO.UsoNr,MVO.ComprovanteTP,concat(MVO.ComprovanteSerie,'X'),MVO.ComprovanteNr,MVO.ColaboradorNr" &
                                    ",@UserCad,@Cadastrado" &
                                    " From MVEstoque MVO where MVO.OcorrenciaNr=@OcorrenciaNr"
                Dim cmd1 As SqlCommand = New SqlCommand With {
                    .CommandText = sql,
                    .Connection = ETL.[Global].SQLConnect,
                    .Transaction = Trans
                }
                Using cmd1
                    cmd1.Parameters.AddWithValue("@Contador", Contador)
                    ' Dia is stored as eight-digit yyyyMMdd text, while Cadastrado also carries
                    ' the time down to seconds.
                    cmd1.Parameters.AddWithValue("@Dia", Now.ToString("yyyyMMdd"))
                    cmd1.Parameters.AddWithValue("@UserCad", AGEDeclares.EPC.UserNr)
                    cmd1.Parameters.AddWithValue("@Cadastrado", Now.ToString("yyyyMMdd HH:mm:ss"))
                    cmd1.Parameters.AddWithValue("@OcorrenciaNr", OcorrenciaNr)
                    Reg = cmd1.ExecuteNonQuery()
                    If Reg > 0 Then
                        ' Items keep their product, lot and location but get Qtde multiplied by
                        ' -1, so a line of 5 is stored as -5 under the new occurrence.
                        sql = "INSERT INTO MVEstoqueItem (OcorrenciaNr, Item, ProdutoNr, nLote, Qtde, Valor, Referencia, PrecoCusto, PrecoVenda, LocalNr) " +
                                    "Select DISTINCT @Contador, MVI.Item,MVI.ProdutoNr,MVI.nLote,MVI.Qtde*-1,MVI.Valor,MVI.Referencia,MVI.PrecoCusto" &
                                    ",MVI.PrecoVenda,MVI.LocalNr From MVEstoqueItem MVI where MVI.OcorrenciaNr=@OcorrenciaNr"
                        Dim cmd2 As SqlCommand = New SqlCommand With {
                       .CommandText = sql,
                       .Connection = ETL.[Global].SQLConnect,
                       .Transaction = Trans
                       }
                        Using cmd2
                            cmd2.Parameters.AddWithValue("@Contador", Contador)
                            cmd2.Parameters.AddWithValue("@OcorrenciaNr", OcorrenciaNr)
                            Reg = cmd2.ExecuteNonQuery()
                            If Reg > 0 Then
                                ' This subtracts the quantities of the original occurrence, not
                                ' the negated copy. If any row would drop below zero, no row is
                                ' updated. For example, EstoqueFisico 3 with Qtde 5 blocks the
                                ' whole update. A failure is reported when no row was updated.
                                sql = "IF NOT EXISTS (Select 1 From MVEstoqueItem MVI Join Estoque On Estoque.ProdutoNr=MVI.ProdutoNr And Estoque.nLote=MVI.nLote And Estoque.LocalNr=MVI.LocalNr " &
                                                "Where MVI.OcorrenciaNr=@OcorrenciaNr And Estoque.EstoqueFisico - MVI.Qtde < 0) " &
                                                "UPDate Estoque SET Estoque.EstoqueFisico=Estoque.EstoqueFisico-MVI.Qtde " &
                                                "From MVEstoqueItem MVI Join Estoque On Estoque.ProdutoNr=MVI.ProdutoNr And Estoque.nLote=MVI.nLote And Estoque.LocalNr=MVI.LocalNr " &
                                                "Where MVI.OcorrenciaNr=@OcorrenciaNr And Estoque.EstoqueFisico - MVI.Qtde >= 0"
                                Dim cmd3 As SqlCommand = New SqlCommand With {
                                   .CommandText = sql,
                                   .Connection = ETL.[Global].SQLConnect,
                                   .Transaction = Trans
                                   }
                                Using cmd3
                                    cmd3.Parameters.AddWithValue("@OcorrenciaNr", OcorrenciaNr)
                                    Reg = cmd3.ExecuteNonQuery()
                                    ' Reg here counts Estoque rows updated. When the NOT EXISTS
                                    ' guard finds any row that would go negative, nothing runs and
                                    ' Reg is 0 or less.
                                    If Reg <= 0 Then
                                        msg = "Não foi possível atualizar Estoque."
                                    End If
                                End Using
                            Else
                                msg = "Não foi possível Inserir Ocorrência de Estoque-Itens."
                            End If
                        End Using
                    Else
                        msg = "Não foi possível Inserir Ocorrência de Estoque."
                    End If
                End Using
            Catch ex As Exception
                ' Any exception from the counter or the three statements ends here. Reg is reset
                ' so OK is false even if earlier statements succeeded inside the still-open
                ' transaction.
                msg = "Inserir Ocorrência de Estoque." & Environment.NewLine & ex.Message
                Reg = 0
            End Try
        End Using
        Return (Reg > 0, msg)
    End Function

    ''' <summary>
    ''' The Case branches are tried in order and the first true one wins. A multiple selection is
    ''' rejected before the NF-e flag, the deadline and the status are looked at. It returns True
    ''' only when every earlier check passes and the formatted status equals Faturado; each failure
    ''' shows its own message.
    ''' </summary>
    Private Function CKCCe() As Boolean
        Dim rtn As Boolean = False
        Dim prazo = CalcTempo()
        Dim rows = FGrade.SelectedRows.Count
        Dim row = FGrade.CurrentRow
        Select Case True
            Case rows > 1
                MessageBox.Show("Para essa operação, selecionar apenas um documento", Text, MessageBoxButtons.OK)
            ' A cell that Val reads as zero, including text with no leading number, is treated as
            ' not an electronic invoice.
            Case Val(row.Cells("EhNfe").Value) = 0
                MsgBox("Opção disponível apenas para Nota Fiscal Eletrônica", vbInformation, Text)
            ' The elapsed time from CalcTempo is compared with PCorrecao and shown to the user in
            ' hours.
            Case prazo > PCorrecao
                MessageBox.Show("Prazo de correção ultrapassado." & vbCr &
                                     "Tempo: " & prazo & "hs", Text, MessageBoxButtons.OK)
            Case row.Cells("ComprovanteStatus").FormattedValue = AGENFe.Retorno.Faturado
                rtn = True
            Case Else
                MessageBox.Show("Sem Status para Correção.", Text, MessageBoxButtons.OK)
        End Select
        row = Nothing
        Return rtn
    End Function

    ''' <summary>
    ''' Loads the cancel panel's background image from its "image" attribute. It then sets the
    ''' button's OnClick name to ShowCancelar before delegating, so the image load happens in this
    ''' entry point only.
    ''' </summary>
    Private Function ICancelar(sender As Galdenix.Button) As Boolean
        Dim p As Panel = DirectCast(Controls("Result").Controls("NFeCancelar"), Panel)
        p.BackgroundImage = OForm.Funcs.LoadImage(OForm.XETag.Attribute(p, "image"), Nothing, "\Recursos\")
        sender.OnClick = "ShowCancelar"
        Return ShowCancelar(sender)
    End Function

    ''' <summary>
    ''' Opens the cancel panel only when CKCancelar approves. A rejection is shown only if it
    ''' carries a message.
    ''' </summary>
    Private Function ShowCancelar(sender As Galdenix.Button) As Boolean
        Dim ck As (OK As Boolean, msg As String) = (False, "")
        ck = CKCancelar()
        If ck.OK Then
            VisiblePanels(OForm.XETag.Attribute(sender, "notify"))
            Dim p As Panel = DirectCast(Controls("Result").Controls("NFeCancelar"), Panel)
            Dim Prazo = CalcTempo()
            ' The remaining cancel time is the limit minus the elapsed time; for example, a limit
            ' of 24 and 10 elapsed shows 14.
            p.Controls("PrazoCancelar").Text = PCancelamento - Prazo
            p.Visible = True
            ' Moves focus from the panel's first child to the next tab stop, so the user lands in
            ' the panel ready to type.
            p.SelectNextControl(p.Controls(0), True, True, True, True)
        ElseIf ck.msg <> "" Then
            MessageBox.Show(ck.msg, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        Return ck.OK
    End Function

    ''' <summary>
    ''' Same pattern as ICancelar for the correction-letter panel, switching the button's handler
    ''' name to ShowCCe.
    ''' </summary>
    Private Function ICCe(sender As Galdenix.Button) As Boolean
        Dim p As Panel = DirectCast(Controls("Result").Controls("CartaCorrecao"), Panel)
        p.BackgroundImage = OForm.Funcs.LoadImage(OForm.XETag.Attribute(p, "image"), Nothing, "\Recursos\")
        sender.OnClick = "ShowCCe"
        Return ShowCCe(sender)
    End Function

    Private Function EventoPrint(ByVal Evento As Integer, Optional insert As String = "") As Boolean
        Dim Tag As XElement = New XElement(XElement.Parse(CType(Controls("GridStyle"), Label).Tag))
        Dim gcols As IEnumerable(Of DataGridViewColumn) = OGrid.Funcs.SelectCols(DirectCast(FGrade, DataGridView), "insert", {insert})
        Dim pars As New List(Of SqlParameter)
        For Each col As DataGridViewColumn In gcols
            pars.Add(New SqlParameter("@" & col.Name, FGrade.CurrentRow.Cells(col.Name).Value))
        Next
        pars.Add(New SqlParameter("@Evento", Evento))
        Dim Imprimir As Galdenix.Button = DirectCast(Controls("Result").Controls("Botoeira").Controls("Imprimir"), Galdenix.Button)
        Dim fields As XElement = XElement.Parse(Imprimir.Tag).Element("GetEvento")
        Dim sql = DBSQL.Funcs.GetQuery(Name, fields.@query, fields.@number)
        ' An empty query text ends here before any database access.
        If sql(0) = "" Then Return False
        Dim dtEvento As New DataTable
        Using dt As New SqlDataAdapter(sql(0), ETL.[Global].SQLConnect)
            dt.SelectCommand.Parameters.AddRange(pars.ToArray)
            dt.Fill(dtEvento)
        End Using
        If dtEvento.Rows.Count > 0 Then
            Dim OK As Boolean
            Dim ACBrNFe As ACBrLib.NFe.ACBrNFe = NFeConfig(OK)
            If Not OK Then Return False
            Try
                ACBrNFe.ImprimirEvento("",
                               dtEvento.Rows(0)("XML").ToString)
            Finally
                ACBrNFe.Close()
                ACBrNFe.Dispose()
            End Try

        End If
        Return dtEvento.Rows.Count > 0
    End Function

    ''' <summary>
    ''' Fills the correction panel for the current row after CKCCe passes. The row index is stored
    ''' in the panel's "rownfe" attribute, so AddCCe and CriarCCe later work on this row even if the
    ''' grid selection changes.
    ''' </summary>
    Private Function ShowCCe(sender As Galdenix.Button) As Boolean
        If Not CKCCe() Then Return False
        VisiblePanels(OForm.XETag.Attribute(sender, "notify"))
        Dim p As Panel = DirectCast(Controls("Result").Controls("CartaCorrecao"), Panel)
        p.Controls("dtCCe").Text = Now.ToString("yyyy-MM-ddTHH:mm:ss")
        Dim row = FGrade.CurrentRow
        ' Proposes the next sequence as the last stored CCe number plus one, so a row with CCe 2
        ' gets 3.
        p.Controls("Sequencia").Text = CDec(OGrid.XECol.CellValue(row.Cells("CCe"))) + 1
        p.Controls("CCCaption").Text = "Carta de Correção - " & row.Cells("Apelido").FormattedValue & " " & row.Cells("ComprovanteSerie").FormattedValue & " " & row.Cells("ComprovanteNr").FormattedValue
        OForm.XETag.SetAttribute(p, "rownfe", row.Index)
        row = Nothing
        p.Visible = True
        p.SelectNextControl(p.Controls(0), True, True, True, True)
        Return True
    End Function

    ''' <summary>
    ''' Validates the panel input and passes it to CriarCCe. It returns False with a message for a
    ''' short justification or a sequence that does not grow, and silently when the connection check
    ''' fails.
    ''' </summary>
    Private Function AddCCe(sender As Galdenix.Button) As Boolean
        Dim rtn As Boolean = False
        Dim Justifica As String = sender.Parent.Controls("Justifica").Text
        ' The double-space replace is a single pass, so four spaces become two. Line breaks are
        ' removed without a space, so "a" CRLF "b" becomes "ab".
        Justifica = Justifica.Replace("  ", " ").Replace(vbCrLf, "")
        Justifica = Justifica.Replace(vbCr, "").Replace(vbLf, "")
        Justifica = Justifica.TrimStart(" "c).TrimEnd(" "c)
        Dim Seq As Integer = 0
        Dim SeqAnterior As Integer = 0
        ' A non-numeric sequence or CCe value leaves 0, so an empty Sequencia field is always
        ' rejected unless the previous value is negative.
        Integer.TryParse(sender.Parent.Controls("Sequencia").Text, Seq)
        Dim rNFe As DataGridViewRow = FGrade.Rows(CInt(OForm.XETag.Attribute(sender.Parent, "rownfe")))
        Integer.TryParse(CStr(rNFe.Cells("CCe").FormattedValue), SeqAnterior)
        Select Case True
            ' The 18-character minimum is measured after the normalization above.
            Case Justifica.Length < 18
                MessageBox.Show("Justificativa de Correção deve ter pelo menos 18 caracteres.", Text, MessageBoxButtons.OK)
            Case Seq <= SeqAnterior
                MessageBox.Show("Sequência deve ser maior que " & rNFe.Cells("CCe").FormattedValue, Text, MessageBoxButtons.OK)
            Case Not DBSQL.Funcs.CheckConnect()
            Case Else
                rtn = CriarCCe(Justifica, Seq, CInt(OForm.XETag.Attribute(sender.Parent, "rownfe")), OForm.XETag.Attribute(sender.Parent, "insert"))
        End Select
        Return rtn
    End Function

    ''' <summary>
    ''' Sends a correction-letter event for the grid row at the given index and, when it is
    ''' accepted, records it in NFEventos, updates the row's CCe cell and clears the panel text
    ''' boxes. It returns True only when both the send and the database insert succeed.
    ''' </summary>
    Private Function CriarCCe(ByVal Justifica As String, ByVal Sequencia As Integer, ByVal row As Integer, insert As String) As Boolean
        Dim rtn As Boolean = False

        Dim OK As Boolean
        Dim ACBrNFe As ACBrLib.NFe.ACBrNFe = NFeConfig(OK)
        If Not OK Then Return False
        Dim pars As List(Of SqlParameter)
        ' SetUSer must run before the save step, so the Dialog controls already hold the current
        ' user and timestamps when they are turned into parameters.
        SetUSer()
        ' Rebuilds the current time with seconds forced to zero, so 14:37:52 becomes 14:37:00,
        ' then formats it with the local UTC offset. This depends on the current culture parsing
        ' its own short date and time back.
        Dim dataevento As String = CDate(Now.ToShortDateString & " " & Now.ToShortTimeString & ":00").ToString("yyyy-MM-ddTHH:mm:sszzz")
        Dim rNFe As DataGridViewRow = FGrade.Rows(row)
        Dim evento As New ACBrLib.NFe.EventoCCe
        With evento
            .dhEvento = CDate(dataevento)
            .xCorrecao = Justifica
            .chNFe = rNFe.Cells("ComprovanteChave").FormattedValue
            .tpEvento = ACBrLib.NFe.TipoEventoNFe.teCCe
            .nSeqEvento = Sequencia
            .cOrgao = 35
            .CNPJ = dtEmpresa.Rows(0)("CNPJCPF")
        End With
        ACBrNFe.CarregarEvento(evento)
        Try
            Dim Resposta As ACBrLib.NFe.EventoResposta = ACBrNFe.EnviarEvento(1)
            ' The response status is checked first, then the status of its first item. Only the
            ' one pair of values handled here leads to saving, and any other value just shows the
            ' library's reason text.
            Select Case Resposta.CStat
                Case 128
                    Dim it As ACBrLib.NFe.EventoItemResposta = Resposta.Items(0)
                    Select Case it.CStat
                        Case 135
                            Dim insertSQL = "Insert Into NFEventos(PVendaNr,ComprovanteTP,ComprovanteSerie,ComprovanteNr,ComprovanteProtocolo,Evento,ComprovanteTEmissao,Lote,Data,Hora,ComprovanteCStatus,Texto,XML,Cadastrado,UserCad) " &
                                            "Values(@PVendaNr,@ComprovanteTP,@ComprovanteSerie,@ComprovanteNr,@ComprovanteProtocolo,@Evento,@ComprovanteTEmissao,@Lote,@Data,@Hora,@ComprovanteCStatus,@Texto,@XML,@Cadastrado,@UserCad)"
                            Dim gcols As IEnumerable(Of DataGridViewColumn) = OGrid.Funcs.SelectCols(DirectCast(FGrade, DataGridView), "insert", {insert})
                            ' Picks the Dialog text boxes tagged for insert, with the "u-"
                            ' argument passed to the selector, and turns them into parameters
                            ' alongside the grid columns.
                            Dim ctrls = OForm.Controls.SelectCtrls(CType(Controls("Dialog").Controls, Control.ControlCollection).OfType(Of TextBox), "insert", False, {"u-"})
                            pars = New List(Of SqlParameter)
                            DBSQL.Funcs.CtrlsParameters(ctrls, pars, False)
                            ' Column values come from the bound DataRow rather than the formatted
                            ' cells, so raw stored values are inserted.
                            Dim RowData As DataRow = CType(FGrade.Rows(row).DataBoundItem, DataRowView).Row
                            For Each col As DataGridViewColumn In gcols
                                pars.Add(New SqlParameter("@" & col.Name, RowData(col.Name)))
                            Next
                            pars.Add(New SqlParameter("@Texto", evento.xCorrecao))
                            pars.Add(New SqlParameter("@XML", it.XML))
                            pars.Add(New SqlParameter("@Evento", evento.tpEvento.ToString))
                            pars.Add(New SqlParameter("@Lote", it.nSeqEvento))
                            pars.Add(New SqlParameter("@ComprovanteProtocolo", it.nProt))
                            pars.Add(New SqlParameter("@ComprovanteCStatus", it.CStat))
                            pars.Add(New SqlParameter("@Data", CDate(evento.dhEvento.ToShortDateString)))
                            ' Hora is the short time with its colon removed, read as an integer;
                            ' with a 24-hour pattern, "14:37" becomes 1437.
                            pars.Add(New SqlParameter("@Hora", CInt(evento.dhEvento.ToShortTimeString.Replace(":", ""))))
                            pars.Add(New SqlParameter("@ComprovanteTEmissao", 1))
                            Dim MSG = ""
                            Dim Reg = 0
                            ' This transaction is separate from any other and covers only the
                            ' event insert. If the insert throws, the transaction is disposed
                            ' uncommitted and ADO.NET rolls it back.
                            Using Trans As SqlTransaction = ETL.[Global].SQLConnect.BeginTransaction()
                                Dim cmd As SqlCommand = New SqlCommand With {
                                    .CommandText = insertSQL,
                                    .Connection = ETL.[Global].SQLConnect,
                                    .Transaction = Trans
                                    }
                                Using cmd
                                    Try
                                        cmd.Parameters.AddRange(pars.ToArray)
                                        Reg = cmd.ExecuteNonQuery()
                                        If Reg = 0 Then
                                            Trans.Rollback()
                                            MSG = "Não foi possível Inserir Evento Carta Correção."
                                        Else
                                            Trans.Commit()
                                            ' The grid's CCe cell advances only after commit, so
                                            ' the next ShowCCe proposes this sequence plus one. A
                                            ' failed insert leaves the event accepted by the
                                            ' service but not recorded here.
                                            FGrade.Rows(row).Cells("CCe").Value = Sequencia
                                            MSG = it.XMotivo
                                            rtn = True
                                        End If
                                    Catch ex As Exception
                                        MSG = ex.Message
                                    End Try
                                End Using
                            End Using
                            MessageBox.Show(MSG, Me.Text, MessageBoxButtons.OK)

                        Case Else
                            MessageBox.Show(it.XMotivo, Text, MessageBoxButtons.OK)
                    End Select
                Case Else
                    MessageBox.Show(Resposta.XMotivo, Text, MessageBoxButtons.OK)
            End Select
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK)
        End Try
        ACBrNFe.Close()
        ACBrNFe.Dispose()
        ' The panel text boxes are cleared only on success, so after a failure the user can retry
        ' with the justification still in place.
        If rtn Then
            Dim p As Panel = DirectCast(Controls("Result").Controls("CartaCorrecao"), Panel)
            OForm.Controls.ClearControls(p.Controls.OfType(Of TextBox))
        End If
        rNFe = Nothing
        Return rtn
    End Function

    ''' <summary>
    ''' Sets the current user number as the "defaultvalue" attribute of the three user controls on
    ''' the Dialog. It also writes the current time, with milliseconds, into the two timestamp
    ''' controls.
    ''' </summary>
    Private Sub SetUSer()
        Dim LabelUser() As String = {"UsuarioNr", "UserCad", "UserAlt"}
        For Each Ctrl As String In LabelUser
            OForm.XETag.SetAttribute(Controls("Dialog").Controls(Ctrl), "defaultvalue", ETL.[Global].keyUserNr.ToString)
        Next
        Dim ctrlDT() As String = {"Cadastrado", "Atualizado"}
        For Each Ctrl As String In ctrlDT
            Controls("Dialog").Controls(Ctrl).Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Next
    End Sub
End Class
