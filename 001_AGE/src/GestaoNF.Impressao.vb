' Supports the fiscal-document management form: it checks whether the selected document may be
' cancelled, reverses its receivables and loads company and document data into controls. It also
' prints DANFE or event documents through a pop-up menu. FGrade's current or selected rows feed
' every routine. ShowPrint builds a menu whose items reach ShowMenuItem, which sends each choice
' to IDANFE or EventoPrint by the item's text. IDANFE loads all eligible XMLs, from the database
' or a folder, into one ACBrNFe instance and prints them in a single call. ReverteFinanceiro runs
' on the caller's transaction over ETL.Global.SQLConnect, so the caller decides whether to commit
' or roll back.
Imports System.Data.SqlClient
Imports System.Text
Imports ACBrLib.Core.NFe
Imports ACBrLib.NFe
Imports FragButton
Imports MeGrid
Partial Public Class GestaoNF
    Inherits System.Windows.Forms.Form
#Region "Declarações"
#End Region
#Region "Options"
    ''' <summary>
    ''' Marks the still-active receivables of the row's order as reversed, inside the caller's
    ''' transaction, and returns a count plus a message that is empty unless no row matched.
    ''' </summary>
    Private Function ReverteFinanceiro(Trans As SqlTransaction, dgr As DataGridViewRow, Optional insert As String = ".rv.") As (Integer, String)
        Dim Msg As String = ""
        Dim comand As String
        Dim resultado As Integer = 1
        If Controls("Header").Controls("MovimentoNr").Text = "2" Then
            resultado = 0
        End If
        SetUSer()
        ' Columns picked from FGrade by the insert marker supply the key parameters and also the
        ' values listed in the error message.
        Dim dgc = OGrid.Funcs.SelectCols(FGrade, "insert", insert)
        Dim convCtrls = OForm.Controls.SelectCtrls(Controls("Dialog").Controls.OfType(Of TextBox), "insert", False, "u+")
        Dim cmd As New List(Of SqlParameter)
        ' Parameters from the dialog's text boxes share one list with the grid-column parameters,
        ' so @UserAlt and @Atualizado in the UPDATE must come from one of these two sources.
        DBSQL.Funcs.CtrlsParameters(convCtrls, cmd, False)

        Dim selectRow = CType(dgr.DataBoundItem, DataRowView).Row
        For Each Col As DataGridViewColumn In dgc
            ' Each parameter takes the raw value from the bound DataRow, not the formatted cell,
            ' and is named after the column, so column names must match @PVendaNr, @Serie and
            ' @PedidoNr.
            cmd.Add(New SqlParameter("@" & Col.Name, selectRow.Item(Col.Name)))
        Next
        'Atribuição da ordem de execução dos comandos SQL
        comand = _
            "UPDate Receber Set " &
            "Cancelado=(select max(r2.cancelado) from receber r2 where r2.recebernr=receber.ReceberNr)+1," &
            "UserAlt=@UserAlt," &
            "Atualizado=@Atualizado " &
            "Where " &
            "PVendaNr=@PVendaNr And PedidoSerie=@Serie And PedidoNr=@PedidoNr And Cancelado=0"
        Dim i As Integer = 0
        Using SqlCmd As New SqlCommand
            ' Only rows with Cancelado=0 change, and each gets the highest Cancelado on its
            ' ReceberNr plus one. If earlier reversals left 1 and 2, the active row becomes 3;
            ' with no earlier reversal the maximum is the row's own 0, giving 1.
            SqlCmd.CommandText = comand
            SqlCmd.Connection = ETL.[Global].SQLConnect
            ' A command on a connection with an open transaction must carry that transaction, or
            ' SqlClient refuses to execute it.
            SqlCmd.Transaction = Trans
            SqlCmd.Parameters.AddRange(cmd.ToArray)
            i = SqlCmd.ExecuteNonQuery
            ' Zero affected rows means no active receivable matched the order keys.
            If i = 0 Then
                Msg = "Receber - Contar Cancelado" & vbCr &
                      "Não foi possível Inserir Evento." & vbCr & "Comprovante: "
                For Each col In dgc
                    Msg &= dgr.Cells(col.Name).FormattedValue & "-"
                Next
                ' Values are joined with "-", so the trailing separator is trimmed.
                Msg = Msg.TrimEnd("-"c)

            End If
            ' The count is set to 1 after the check, so callers must look at the message, not the
            ' count, to learn that nothing was updated.
            i = 1
        End Using
        Return (i, Msg)
    End Function
    ''' <summary>
    ''' Decides whether the current row may be cancelled and returns (Result, Message). A False
    ''' result with an empty message means the user declined, the connection failed or the routine
    ''' handled the row itself.
    ''' </summary>
    Private Function CKCancelar() As (Boolean, String)
        Dim ReValue As (Result As Boolean, Message As String) = (False, "")
        Dim Passou As Boolean = False
        Dim NR As Integer = FGrade.SelectedRows.Count
        ' The status is turned into its enum name before any check, with underscores shown as
        ' spaces, so it can be quoted in the rejection message.
        Dim Tx As String = System.Enum.Parse(GetType(AGENFe.Retorno), FGrade.CurrentRow.Cells("ComprovanteStatus").Value).ToString.Replace("_", " ")
        ' Select Case True takes the first true branch, so these checks are ordered.
        Select Case True
            Case NR > 1
                ReValue.Message = "Para essa operação, selecionar apenas um documento"
                Return ReValue
            ' The status is formatted to three digits and then compared as a number.
            Case CType(String.Format("{0:000}", FGrade.CurrentRow.Cells("ComprovanteStatus").Value), Double) = 110
                ReValue.Message = "Documento " & Tx
                Return ReValue
            Case CType(String.Format("{0:000}", FGrade.CurrentRow.Cells("ComprovanteStatus").Value), Double) = 101
                ReValue.Message = "Documento " & Tx
                Return ReValue
            Case Not DBSQL.Funcs.CheckConnect()
                Return (False, "")
        End Select

        ' The header text is converted to Integer: 0 runs the order-level branch, and any other
        ' value runs the fiscal checks, where 2 changes the shipping wording.
        Dim Cancel As Integer = Controls("Header").Controls("MovimentoNr").Text
        Dim selectRow = CType(FGrade.CurrentRow.DataBoundItem, DataRowView).Row
        With FGrade
            Select Case Cancel
                Case 0
                    Select Case True
                        Case Val(.CurrentRow.Cells("Pago").FormattedValue) > 0
                            ReValue.Message = "Documento Fiscal com " & .CurrentRow.Cells("Pago").FormattedValue & " parcela(s) paga(s)." & CChar(vbCr) & CChar(vbCr) & "Para efetuar cancelamento, os pagamentos devem ser estornados!"
                        ' The dialog defaults to No, so pressing Enter does not confirm.
                        Case CType(MsgBox("Confirma o Cancelamento do Pedido de Entrada?",
                                          MsgBoxStyle.DefaultButton2 + MsgBoxStyle.YesNo + MsgBoxStyle.Question, "Gestão de Documentos Fiscais"), MsgBoxResult) = MsgBoxResult.Yes
                            ReValue.Result = True
                        Case Else
                    End Select
                Case Else
                    ' CalcTempo's result is compared in hours with the PCancelamento limit.
                    Dim sTc As Integer = CalcTempo()
                    Select Case True
                        'Não Autorizada
                        Case Not AGENFe.CreateInStatus.Contains(String.Format("{0:000}", selectRow("ComprovanteStatus"))) 'Se não for autorizada
                            ' Statuses outside CreateInStatus are voided and the row is dropped
                            ' from dtPesquisa. Result stays False with no message, so the caller
                            ' does nothing more.
                            InutilizaNFe()
                            dtPesquisa.Rows.Remove(selectRow)
                        ' A missing issue date or issue time ends the check silently with False.
                        Case IsDBNull(.CurrentRow.Cells("ComprovanteDT").Value)
                        Case IsDBNull(.CurrentRow.Cells("ComprovanteHEmissao").Value)
                            'Nota Vencida
                        Case sTc > PCancelamento And .CurrentRow.Cells("ehNFe").FormattedValue = 1
                            ' With PCancelamento 24 and sTc 30 the text reads "expirado em 6h".
                            ' Two confirmations are required, and once both are accepted the
                            ' shipping, Romaneio, MDF-e and return checks below are skipped.
                            If CType(MsgBox("Prazo para Cancelamento expirado em " & Int(sTc) - PCancelamento & "h." & vbCr & vbCr & vbCr & "Deseja continuar?",
                                            MsgBoxStyle.DefaultButton2 + MsgBoxStyle.YesNo + MsgBoxStyle.Question, "Gestão de Documentos Fiscais"), MsgBoxResult) = MsgBoxResult.Yes Then
                                If CType(MsgBox("Será gerado evento de cancelamento fora do prazo. Esse procedimento é passível de multa por parte da Receita Federal,conforme ajuste SINIEF 12/12." &
                                                vbCr & vbCr & "Deseja continuar?",
                                                MsgBoxStyle.DefaultButton2 + MsgBoxStyle.YesNo + MsgBoxStyle.Question, "Gestão de Documentos Fiscais"), MsgBoxResult) = MsgBoxResult.Yes Then
                                    ReValue.Result = True
                                End If
                            End If
                            'existe registro de entrada
                        Case Not (.CurrentRow.Cells("DTEmbarque").FormattedValue = "") And Not Cancel = 2
                            ' A non-empty DTEmbarque blocks cancellation. This wording is used
                            ' when MovimentoNr is not 2.
                            ReValue.Message = .CurrentRow.Cells("Apelido").Value &
                                              " embarcada em " &
                                              .CurrentRow.Cells("DTEmbarque").Value &
                                              " - Ordem de Embarque: " & .CurrentRow.Cells("OEmbarque").Value & CChar(vbCr) & CChar(vbCr) &
                                              "De acordo com a cláusula décima segunda do Ajuste SINIEF 07/05, o prazo de cancelamento do documento é de " &
                                              PCancelamento &
                                              " horas contadas a partir do momento em que foi concedida a autorização de uso, desde que não tenha ocorrido a circulação da mercadoria."
                        ' When MovimentoNr is 2 the same date is read as an entry record.
                        Case Not (.CurrentRow.Cells("DTEmbarque").FormattedValue = "") And Cancel = 2
                            ReValue.Message = .CurrentRow.Cells("Apelido").Value &
                                              " com registro de entrada em " &
                                              .CurrentRow.Cells("DTEmbarque").Value & CChar(vbCr) & CChar(vbCr) &
                                              "De acordo com a cláusula décima segunda do Ajuste SINIEF 07/05, o prazo de cancelamento do documento é de " & PCancelamento &
                                              " horas contadas a partir do momento em que foi concedida a autorização de uso, desde que não tenha ocorrido a circulação da mercadoria." & CChar(vbCr) & CChar(vbCr) &
                                              "O registro de entrada caracteriza circulação de mercadoria e não será possivel efetuar o cancelamento."
                        Case Val(.CurrentRow.Cells("Romaneio").FormattedValue) > 0
                            ReValue.Message = "Documento pertence ao Romaneio " & .CurrentRow.Cells("Romaneio").Value & " - " & .CurrentRow.Cells("SerieRomaneio").Value & CChar(vbCr) &
                                              "Para efetuar o cancelamento é preciso remove-lo do Romaneio."
                        Case Not (Val(.CurrentRow.Cells("MDFENr").FormattedValue) = 0)
                            ReValue.Message = .CurrentRow.Cells("Apelido").Value & " vinculada ao MDF-e " & .CurrentRow.Cells("MDFENr").FormattedValue
                        ' A linked return document (RComprovanteNr not null) is the last block;
                        ' only when every check passes does Result become True.
                        Case Not IsDBNull(selectRow("RComprovanteNr"))
                            ReValue.Message = "Pedido possui NF de Retorno, cancelamento bloqueado."
                        Case Else
                            ReValue.Result = True
                    End Select
            End Select
        End With
        Return ReValue
    End Function
    ''' <summary>
    ''' Flags the text box in red with a tooltip for the first missing SEFAZ setting, stores the
    ''' company table and fills matching sibling controls. It returns True in every path and needs
    ''' at least one row.
    ''' </summary>
    Private Function PosPVendaNr(sender As TextBox, dt As DataTable) As Boolean
        Dim blValue As Boolean = True
        Select Case True
            ' Only the first failing check is shown: a missing PIN hides a missing certificate.
            Case dt.Rows(0)("NFEPin").ToString = ""
                TTForm.SetToolTip(sender, "Senha do certificado digital não cadastrada." & vbCr & vbCr & "Não será possível enviar eventos para a SEFAZ!")
                sender.ForeColor = Color.Red
            ' The certificate counts as missing only when both the file name is empty and the
            ' stored certificate is null.
            Case dt.Rows(0)("NFeCertificado").ToString = "" And dt.Rows(0)("CertDigital") Is DBNull.Value
                ' Non-breaking spaces keep "para a SEFAZ!" together when the tooltip wraps.
                TTForm.SetToolTip(sender, "Certificado Digital não localizado." & vbCr & vbCr & "Não será possível enviar eventos" & ChrW(160) & "para" & ChrW(160) & "a" & ChrW(160) & "SEFAZ!")
                sender.ForeColor = Color.Red
            Case dt.Rows(0)("NFeAmbiente") Is DBNull.Value
                TTForm.SetToolTip(sender, "Necessário configurar ambiente de DF-e." & vbCr & vbCr & "Não será possível enviar eventos" & ChrW(160) & "para" & ChrW(160) & "a" & ChrW(160) & "SEFAZ!")
                sender.ForeColor = Color.Red
            Case Else
                TTForm.SetToolTip(sender, "")
                sender.ForeColor = Color.Black
        End Select
        dtEmpresa = dt
        ' Only controls named after a column of dt are filled, in TabIndex order.
        Dim L = (From Ctr As Control In sender.Parent.Controls.OfType(Of Control)().ToList Where dt.Columns.Contains(Ctr.Name)).OrderBy(Function(Ctr) Ctr.TabIndex)
        OForm.Funcs.DROfControls(L, dtEmpresa.Rows(0))
        Return blValue
    End Function
    ''' <summary>
    ''' Keeps the looked-up document table in dtDoc and copies its type into the sibling
    ''' ComprovanteTP control; it returns True.
    ''' </summary>
    Private Function PosComprovante(sender As TextBox, dt As DataTable) As Boolean
        Dim bValue As Boolean = True
        dtDoc = dt
        sender.Parent.Controls("ComprovanteTP").Text = dt.Rows(0)("ComprovanteTP")

        Return bValue
    End Function
    ''' <summary>
    ''' Opens a print menu beside the button for a single document; it returns False without a menu
    ''' when more than one row is selected.
    ''' </summary>
    Private Function ShowPrint(sender As Galdenix.Button) As Boolean
        If FGrade.SelectedRows.Count > 1 Then
            MessageBox.Show("Opção disponível para somente um Documento.", "Impressão Documento Selecionado", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return False
        End If

        Dim MnContexto As New ContextMenuStrip
        Dim point As Rectangle
        With MnContexto
            .Name = "menuPrint"
            .AutoClose = True
            .AllowMerge = True
            .AutoSize = True
            .ShowImageMargin = False
            .BackColor = sender.Parent.BackColor
            .ShowCheckMargin = False
        End With
        ' Dispose is posted with BeginInvoke so the menu is not disposed while it is still raising
        ' Closed.
        AddHandler MnContexto.Closed, Sub(s, e) BeginInvoke(New Action(AddressOf MnContexto.Dispose))
        Dim i As Integer = 1
        'Criation of new Item ToolStripMenuItem
        For Each Item In New String() {"DANFE", "Carta Correção", "Cancelamento"}
            Dim MnCor As New ToolStripMenuItem
            With MnCor
                .Name = "Menu" & i
                .Text = Item
            End With
            AddHandler MnCor.Click, AddressOf ShowMenuItem
            MnContexto.Items.Add(MnCor)
        Next

        ' An empty rectangle maps to the button's top-left corner in screen coordinates.
        point = sender.RectangleToScreen(point)
        ' Shifting left by the menu's width places the menu's right edge at the button's left
        ' side.
        MnContexto.Show(point.Left - MnContexto.Width, point.Y)
        'Select the First Item
        CType(MnContexto.Items(0), ToolStripMenuItem).Select()

        Return True
    End Function
    ''' <summary>
    ''' Dispatches a print-menu choice by its text, so these strings must stay in step with the
    ''' captions built in ShowPrint.
    ''' </summary>
    Private Sub ShowMenuItem(sender As Object, e As EventArgs)
        Cursor.Current = Cursors.WaitCursor
        Dim Item As String = DirectCast(sender, ToolStripMenuItem).Text
        Select Case Item.ToLower
            Case "danfe"
                IDANFE()
            Case "carta correção"
                ' Both events use the ".cc." marker and differ only in the event code passed to
                ' EventoPrint.
                EventoPrint(110110, ".cc.")
            Case "cancelamento"
                EventoPrint(110111, ".cc.")
            Case Else
        End Select
        Cursor.Current = Cursors.Default
    End Sub
    ''' <summary>
    ''' Loads the XML of each selected NF-e row into one ACBrNFe instance and prints them together,
    ''' returning True only when printing ran.
    ''' </summary>
    Private Function IDANFE() As Boolean
        Dim Printado As Boolean = False
        ' With nothing selected, the current row is selected so the query below finds it.
        If FGrade.SelectedRows.Count = 0 Then
            FGrade.CurrentRow.Selected = True
        End If
        Dim Status As Boolean
        Dim NFE As ACBrNFe = NFeConfig(Status)
        ' If configuration fails, the routine returns before the Try block.
        If Not Status Then Return False
        Try
            Dim i As Integer = 0
            Dim Valid = True
            ' Rows whose EhNFe is not 1 are skipped.
            Dim dgrChanges As List(Of DataGridViewRow) = (From r As DataGridViewRow In FGrade.SelectedRows Where r.Cells("EhNFe").Value = 1).ToList

            Dim sAux As New StringBuilder("", 1024)
            For Each dgr As DataGridViewRow In dgrChanges

                If CInt(dgr.Cells("XMLInBD").Value) = 1 Then
                    'Verificar conteudo
                    Dim dt As New DataTable
                    Dim Command As String = "Select ComprovanteXML From PedidoVXML Where Serie=@Serie And PedidoNr=@PedidoNr"
                    Using SDA As New SqlDataAdapter(Command, ETL.[Global].SQLConnect)
                        SDA.SelectCommand.Parameters.AddWithValue("@Serie", dgr.Cells("Serie").FormattedValue)
                        SDA.SelectCommand.Parameters.AddWithValue("@PedidoNr", dgr.Cells("PedidoNr").Value)
                        SDA.Fill(dt)
                    End Using
                    ' An empty or null stored XML is skipped silently and is not counted.
                    If dt.Rows.Count > 0 AndAlso Not IsDBNull(dt.Rows(0)(0)) Then
                        Try
                            NFE.CarregarXML(AGECompress.StringCompressor.DecompressString(dt.Rows(0)(0)))
                            i += 1
                        Catch ex As Exception
                            MessageBox.Show(ex.Message)
                            Valid = False
                            ' A single load failure sets the count to 0 and stops the loop, so
                            ' nothing prints even if earlier rows loaded.
                            i = 0
                            Exit For
                        End Try
                    End If
                ElseIf CInt(dgr.Cells("XMLInBD").Value) = 0 And AGEFileIO.ControlFile.FolderAcess(PastaXML) Then
                    ' The folder is PastaXML\XML\PVendaNr\Year-Month\ with the month not
                    ' zero-padded, so March yields a folder ending in -3\.
                    Dim Path As String = $"{PastaXML}XML\{CInt(dgr.Cells("PVendaNr").Value)}\{Year(dgr.Cells("ComprovanteDT").Value)}-{Month(dgr.Cells("ComprovanteDT").Value)}\"
                    Dim File As String = $"{Path}{dgr.Cells("ComprovanteChave").Value}-nfe.xml"
                    If System.IO.File.Exists(File) Then
                        Using ArquivoXML As New System.IO.StreamReader(File)
                            sAux.Append(ArquivoXML.ReadToEnd)
                        End Using
                        NFE.CarregarXML(sAux.ToString)
                        ' The shared StringBuilder is cleared after each load so one file's text
                        ' is not prepended to the next.
                        sAux.Clear()
                        i += 1
                    Else
                        ' A missing file marks the row's number cell red, with the expected path
                        ' in its tooltip, and is not counted.
                        dgr.Cells("ComprovanteNr").Style.BackColor = Color.Red
                        dgr.Cells("ComprovanteNr").ToolTipText = $"Documento não encontrado{CChar(vbCr)}{File}"
                    End If
                End If
            Next
            ' After a load error its message has already been shown, so nothing more is reported.
            Select Case True
                Case Not Valid
                Case i > 0
                    NFE.Imprimir("", 1, "", True)
                    Printado = True
                Case Else
                    MsgBox("Não existe DANFE para ser impresso.", MsgBoxStyle.Information, Me.Text)
            End Select

        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        End Try
        ' Close and Dispose run after the Try block, so they are reached even when loading or
        ' printing raised an exception.
        NFE.Close()
        NFE.Dispose()
        Return Printado
    End Function

#End Region 'Subs e Functions

End Class
