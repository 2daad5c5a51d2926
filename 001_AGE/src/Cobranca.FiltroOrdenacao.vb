' Builds bank payment slips for the grid's selected rows and either prints them, e-mails each one
' to its payer, or writes a numbered CNAB remittance file; it also filters and sorts the result
' grid and starts exports and reports. ACExecuteBoleto drives the ACBoleto component in a fixed
' order: clear its list, set it up from the first account row, fill folders and logo, build the
' titles, then load the list for the chosen action and clear it again. SortTable and FilterTable
' both act on dtPesquisa.DefaultView, which backs FGrade. Both keep their state as XML in a
' button's Tag, and both realign dgHeader with FGrade afterwards.
Option Strict Off

Imports System.Data.SqlClient
Imports System.IO
Imports AGE.AGEFileIO
Imports AGE.Financeira

Partial Public Class Cobranca
    Inherits System.Windows.Forms.Form

#Region "Cobranca"

    ''' <summary>
    ''' acao selects the branch: "imprimir", "email" or "cnab"; any other text builds the titles and
    ''' does nothing with them. Every selected row of FGrade becomes one title, but the logo and the
    ''' e-mail sender settings are read from the company of the first selected row or the current
    ''' row.
    ''' </summary>
    Private Sub ACExecuteBoleto(acao As String)
        Dim Cmd As String = ""
        Dim mProc As Integer

        ' Clearing first keeps titles from an earlier call out of this batch.
        ACBoleto.LimparLista()

        Dim cf As New ControlFile
        If ControlFile.FolderAcess(PastaBoleto & "CNABREM") = False Then
            Exit Sub
        End If
        ' Setup uses only row 0 of dtConta, so all titles share one bank account.
        Bancos.InitACBoleto(dtConta.Rows(0), ACBoleto)

        If Not ACBoleto Is Nothing Then
            Dim lstDGV As DataGridViewSelectedRowCollection = FGrade.SelectedRows
            Dim cElem As XElement

            ' The logo is cached under Temp as Logo<PVendaNr>.JPG and is read from PVenda only
            ' when that file is missing.
            If Not System.IO.File.Exists(Application.StartupPath.ToString + String.Format("\\Temp\\Logo{0}.JPG", Aplicacao.DBNumber(FGrade.SelectedRows(0).Cells("PVendaNr").FormattedValue))) Then

                Using MyCmd As New SqlCommand(String.Format("Select Logotipo from PVenda where PVendaNr={0}", Aplicacao.DBNumber(FGrade.SelectedRows(0).Cells("PVendaNr").FormattedValue)), ETL.[Global].SQLConnect)
                    Using rsG As SqlDataReader = MyCmd.ExecuteReader
                        While rsG.Read()
                            ' A blank Logotipo value writes no file, so the query runs again on
                            ' the next call.
                            If rsG("LogoTipo").ToString <> "" Then
                                Dim arrImage As Byte() = DirectCast(rsG("LogoTipo"), Byte())
                                Using mstream As New MemoryStream(arrImage)
                                    Dim img As Image = Drawing.Bitmap.FromStream(mstream)
                                    Dim bmp As New Drawing.Bitmap(img.Width, img.Height)
                                    Using gbmp As Drawing.Graphics = Drawing.Graphics.FromImage(bmp)
                                        ' The white fill under the drawn image flattens any
                                        ' transparency, since JPEG has no alpha channel.
                                        gbmp.Clear(Color.White)
                                        gbmp.DrawImage(img, 0, 0, img.Width, img.Height)
                                    End Using
                                    Dim jpgEncoder As Imaging.ImageCodecInfo = _
                            Imaging.ImageCodecInfo.GetImageDecoders().FirstOrDefault(Function(codec) codec.FormatID = Imaging.ImageFormat.Jpeg.Guid)
                                    Dim encoderParameters As New Imaging.EncoderParameters(1)
                                    ' The JPEG is saved at quality 75.
                                    encoderParameters.Param(0) = New Imaging.EncoderParameter( _
                             Imaging.Encoder.Quality, CType(75, Long))

                                    Dim imagePath As String = Application.StartupPath.ToString + "\\Temp\\Logo" & FGrade.SelectedRows(0).Cells("PVendaNr").Value & ".JPG"
                                    bmp.Save(imagePath, jpgEncoder, encoderParameters)
                                    bmp.Dispose()
                                    img.Dispose()

                                End Using
                            End If
                        End While
                    End Using
                End Using
            End If
            ACBoleto.Config.Impressao.DirLogo = Application.StartupPath.ToString + "\Recursos\Boletos"

            ' Bancos.InitPastaBoleto builds the remittance folder from the bank number and
            ' account; Cmd then holds that path and is used again as the output folder in the
            ' "cnab" branch.
            Cmd = Bancos.InitPastaBoleto(PastaBoleto, dtConta.Rows(0)("Banco.Numero"), dtConta.Rows(0)("Conta.Conta"))
            ACBoleto.Config.Diretorio.DirArqRemessa = Cmd

            ACBoleto.SetDiretorioArquivo(PastaBoleto, "")

            Cursor.Current = Cursors.WaitCursor
            ' cmdReceber.Tag must hold valid XML, or XElement.Parse throws here, outside the Try.
            cElem = XElement.Parse(cmdReceber.Tag)
            Dim dgr = lstDGV.OfType(Of DataGridViewRow).ToList()
            Dim Rows = (From Row As DataGridViewRow In dgr Select Row)
            Dim lastRow As Integer = FGrade.SelectedRows(0).Index
            Dim lastfilter As String = dtPesquisa.DefaultView.RowFilter
            Dim lastHeader As String = Controls("HGrade").Text
            ' Bancos.ACInitBoleto turns the selected grid rows, the account row and the parsed
            ' settings into the list of titles that every branch below uses.
            Dim lstBoletos = Bancos.ACInitBoleto(ACBoleto, Rows, dtConta.Rows(0), cElem, 1)

            If mProc >= 0 Then
                Dim xAppTemp As String = Application.StartupPath & "\Temp\"
                Try
                    Select Case acao
                        Case "imprimir"
                            'Momento da impressão / preparação e impressão
                            ACBoleto.LimparLista()
                            ' All titles are sent to the printer in one batch.
                            ACBoleto.IncluirTitulos(lstBoletos.ToArray)
                            ACBoleto.Imprimir("")
                        Case "email"
                            'Momento do envio de e-mail
                            Dim csql As String = "Select NomeCurto,SMTP,SMTPAutent,SMTPTLS,PortaSMTP,EMail,PWDEmail From PVenda Where PVendaNr=" & Aplicacao.DBNumber(FGrade.CurrentRow.Cells("PVendaNr").Value)
                            Dim dtPGrade As New DataTable
                            Using dadapter As New SqlDataAdapter(csql, ETL.[Global].SQLConnect)
                                dadapter.Fill(dtPGrade)
                            End Using
                            ' Each test means "field is blank". SMTP server, port and sender
                            ' address are checked in that order. The first blank one aborts with
                            ' the list cleared.
                            If dtPGrade.Rows(0)("SMTP").ToString = "" Then
                                MessageBox.Show("Empresa sem SMTP cadastrado." & vbCr & vbCr & "Não será possível enviar e-mail(s).", Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                                ACBoleto.LimparLista()
                                Exit Sub
                            ElseIf dtPGrade.Rows(0)("PortaSMTP").ToString = "" Then
                                MessageBox.Show("Empresa sem Porta SMTP cadastrada." & vbCr & vbCr & "Não será possível enviar e-mail(s).", Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                                ACBoleto.LimparLista()
                                Exit Sub
                            ElseIf dtPGrade.Rows(0)("EMail").ToString = "" Then
                                MessageBox.Show("Empresa sem e-mail de envio cadastrado." & vbCr & vbCr & "Não será possível enviar e-mail(s).", Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                                ACBoleto.LimparLista()
                                Exit Sub
                            Else
                                ' Only reached when SMTP server, port and sender address are all
                                ' filled in; each field is copied as text into the e-mail
                                ' settings.
                                With ACBoleto.Config.Email
                                    .Nome = dtPGrade.Rows(0)("NomeCurto").ToString
                                    .Servidor = dtPGrade.Rows(0)("SMTP").ToString
                                    .Porta = dtPGrade.Rows(0)("PortaSMTP").ToString
                                    .SSL = dtPGrade.Rows(0)("SMTPAutent").ToString
                                    .TLS = dtPGrade.Rows(0)("SMTPTLS").ToString
                                    .Conta = dtPGrade.Rows(0)("EMail").ToString
                                    .Usuario = dtPGrade.Rows(0)("Email").ToString
                                    .IsHTML = True
                                    .Confirmacao = True
                                    .Priority = ACBrLib.Core.Mail.MessPriority.MP_high
                                    Owner.Controls("CallFunctions").Text = Handle.ToInt32
                                    ' The stored password is decoded by AUTIOSQL.DeCodpwds before
                                    ' it is handed to the component.
                                    .Senha = AUTIOSQL.DeCodpwds(dtPGrade.Rows(0)("PWDEmail").ToString)
                                End With
                            End If
                            dtPGrade.Dispose()
                            Dim LayEMail As String = Application.StartupPath + "\HTML\HBoleto.html"
                            If Not System.IO.File.Exists(LayEMail) Then
                                MessageBox.Show("Não foi possível localizar layout de e-mail." & vbCr & vbCr & "Verifique se o arquivo " + LayEMail + " existe e se você possui acesso ao mesmo.", Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                                ACBoleto.LimparLista()
                                Exit Sub
                            End If
                            ' A file that exists but is empty also stops the send, with the list
                            ' cleared.
                            Dim LayModelo As String = System.IO.File.ReadAllText(LayEMail)
                            If LayModelo = "" Then
                                MessageBox.Show("Não foi possível ler layout de e-mail." & vbCr & vbCr & "Verifique se o arquivo " + LayEMail + " existe e se você possui acesso ao mesmo.", Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                                ACBoleto.LimparLista()
                                Exit Sub
                            End If
                            Dim cBody As String

                            ' Each title gets its own copy of the template, so the placeholders
                            ' are filled again for every payer.
                            For Each bRow As ACBrLib.Boleto.Titulo In lstBoletos
                                cBody = LayModelo
                                cBody = cBody.Replace("@Empresa", dtPGrade.Rows(0)("NomeCurto").ToString)
                                ' For example, a title due on the 10th for 150.5 puts its due date
                                ' in @Vencimento and FormatCurrency(150.5, 2), in the machine's
                                ' currency format, in @ValorDocumento.
                                cBody = cBody.Replace("@Vencimento", bRow.Vencimento)
                                cBody = cBody.Replace("@ValorDocumento", FormatCurrency(bRow.ValorDocumento, 2))
                                cBody = cBody.Replace("@NumeroDocumento", bRow.NumeroDocumento)
                                ' @nCodigoSeg takes the title's Mensagem(1) item.
                                cBody = cBody.Replace("@nCodigoSeg", bRow.Mensagem(1))
                                ' The list is reloaded with this one title so that
                                ' RetornaLinhaDigitavel(0) returns its own line.
                                ACBoleto.LimparLista()
                                ACBoleto.IncluirTitulos(New ACBrLib.Boleto.Titulo() {bRow})
                                cBody = cBody.Replace("@LinhaDigitavel", ACBoleto.RetornaLinhaDigitavel(0))

                                ' The message goes to the payer's e-mail address on the title,
                                ' with an empty last argument.
                                ACBoleto.EnviarEmail(bRow.Sacado.Email, "Boleto disponível para pagamento", cBody, "")
                            Next

                            ' The confirmation shows once, after the loop ends; an exception while
                            ' sending stops the loop and goes to the Catch.
                            MsgBox("E-Mail(s) enviado(s)!", MsgBoxStyle.Information, EPC.User)
                        Case "cnab"
                            ' The UPDATE raises the account's remittance counter and OUTPUT
                            ' returns the new value; a null counter becomes 0 first, so the first
                            ' file is number 1.
                            Dim csql As String = "/**/" & vbCr & "UPDate BancoConta Set Remessa=Isnull(Remessa, 0) + 1" & vbCr &
                        " OUTPUT INSERTED.Remessa" & vbCr &
                        " Where BancoContaNr=" & Aplicacao.DBNumber(Controls("BancoContaNrb").Text)
                            ' The counter is committed before the file is written, so an error in
                            ' GerarRemessa still leaves that number used.
                            Using MyCmd As SqlTransaction = ETL.[Global].SQLConnect.BeginTransaction()
                                Dim dRemessa As Double = CDbl(AUTIOSQL.EXECSQL(csql, MyCmd, 0))
                                ' Only a positive returned counter commits; zero or less rolls
                                ' back and writes no file.
                                If dRemessa > 0 Then
                                    MyCmd.Commit()
                                    ACBoleto.LimparLista()
                                    For Each ctf As ACBrLib.Boleto.Titulo In lstBoletos
                                        ACBoleto.IncluirTitulos(New ACBrLib.Boleto.Titulo() {ctf})
                                    Next
                                    ' The counter is padded to eight digits, e.g. 42 gives
                                    ' 00000042.txt in the folder held by Cmd.
                                    Dim cNomeFile As String = dRemessa.ToString("00000000") & ".txt"
                                    Dim cNum As String = dRemessa.ToString("00000000")
                                    ACBoleto.GerarRemessa(Cmd, CInt(dRemessa), cNomeFile)
                                    ACBoleto.LimparLista()
                                    MessageBox.Show("CNAB gerado com sucesso." & vbCr & vbCr & "Arquivo: " & Cmd & "\" & cNum & ".txt", Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                                Else
                                    MyCmd.Rollback()
                                    ' Shows Mula.Var when it holds text, otherwise a fixed
                                    ' message.
                                    MessageBox.Show(IIf(Mula.Var = "", "Não foi possível atualizar Remessa.", Mula.Var), Text & " - Banco Conta", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End If
                            End Using
                    End Select
                Catch ex As Exception
                    ' The message box covers only the "email" and "cnab" branches, but every error
                    ' is logged with acao.
                    Select Case acao
                        Case "email"
                            MsgBox("Ocorreu um erro no envio de e-mail." & vbCr & ex.Message, MsgBoxStyle.Information, "Boletos")
                        Case "cnab"
                            MsgBox("Ocorreu um erro na geração do CNAB." & vbCr & ex.Message, MsgBoxStyle.Information, "Boletos")
                    End Select
                    DGCodes.AGESaveLog("Cobranca-boleto", acao, ex.Message)
                End Try
            End If
            ' The e-mail aborts above leave the method early and clear the list themselves.
            ACBoleto.LimparLista()
            Cursor.Current = Cursors.Default
        End If
    End Sub

    Private Sub cmdFiltro_Click(sender As Object, e As EventArgs) Handles cmdFiltro.Click
        FilterTable()
    End Sub

    Private Sub cmdOrder_Click(sender As Object, e As EventArgs) Handles cmdOrder.Click
        SortTable(" DESC")
    End Sub

    Private Sub cmdOrderUp_Click(sender As Object, e As EventArgs) Handles cmdOrderUp.Click
        SortTable()
    End Sub
    ''' <summary>
    ''' Printing runs only when the search table exists and has rows.
    ''' </summary>
    Private Sub cmdPrint_Click(sender As Object, e As EventArgs) Handles cmdPrint.Click
        If Not dtPesquisa Is Nothing Then
            If dtPesquisa.Rows.Count > 0 Then
                PrintGrade()
            End If
        End If
    End Sub

    Private Sub cmdExportar_Click(sender As Object, e As EventArgs) Handles cmdExportar.Click
        If Not dtPesquisa Is Nothing Then
            If dtPesquisa.Rows.Count > 0 Then
                ' When clsPesquisa.excelparam is set it drives the export, with rowtotal and the
                ' header text; otherwise the whole grid is exported together with dgHeader.
                If Not clsPesquisa.excelparam Is Nothing AndAlso clsPesquisa.excelparam <> "" Then
                    AGEDocs.ExpExcel(clsPesquisa.excelparam, FGrade, clsPesquisa.rowtotal.ToString, Controls("HGrade").Text, pathExcel, Nothing)
                Else
                    AGEDocs.ExpExcelFull(FGrade, Controls("HGrade").Text, pathExcel, 0, dgHeader)
                End If
                cmdExportar.Focus()
                ' Mula.Var is cleared after either export path.
                Mula.Var = ""
            End If
        End If
    End Sub

    Private Sub cmdAReceber_Click(sender As Object, e As EventArgs) Handles cmdAReceber.Click

        Cursor.Current = Cursors.WaitCursor
        ' Reloads the search with argument "1" behind a wait cursor.
        getPesquisa("1")
        Cursor.Current = Cursors.Default

    End Sub

    ''' <summary>
    ''' Direcao is "" for ascending (cmdOrderUp) or " DESC" (cmdOrder). Asking again for the sort
    ''' already in place clears it. The pressed button keeps the caption in its XML Tag, and the
    ''' other button's tooltip is cleared.
    ''' </summary>
    Private Sub SortTable(Optional Direcao As String = "")
        If Not dtPesquisa Is Nothing Then
            If dtPesquisa.Rows.Count > 0 Then
                Dim dgOrder As DataGridView = FGrade

                Dim cmdPrior As AGEForms.AGEButton
                Dim cmdNext As AGEForms.AGEButton

                If Direcao = "" Then
                    cmdPrior = cmdOrderUp
                    cmdNext = cmdOrder
                Else
                    cmdPrior = cmdOrder
                    cmdNext = cmdOrderUp
                End If
                Dim cElem As XElement = XElement.Parse(cmdPrior.Tag)

                Dim CurRow As Integer = dgOrder.CurrentCell.RowIndex
                Dim CurCol As Integer = dgOrder.CurrentCell.ColumnIndex

                ' The sort string is the column name plus Direcao, e.g. "Valor DESC".
                If Not dtPesquisa.DefaultView.Sort = dgOrder.Columns(CurCol).Name & Direcao Then
                    dtPesquisa.DefaultView.Sort = dgOrder.Columns(CurCol).Name & Direcao
                    ' Assigning CurrentCell again after the view is re-sorted keeps the focus in
                    ' the same column, and dgHeader is scrolled to match.
                    dgOrder.CurrentCell = FGrade(CurCol, dgOrder.CurrentCell.RowIndex)
                    dgHeader.HorizontalScrollingOffset = dgOrder.HorizontalScrollingOffset

                    ' clsPesquisa.xorder is compared with a leading comma: if it equals ",valor"
                    ' and column Valor is sorted, the caption is only the header text; otherwise
                    ' the default order is appended after a comma.
                    If "," & dgOrder.Columns(dgOrder.CurrentCell.ColumnIndex).Name.ToLower() = clsPesquisa.xorder.ToString.ToLower Then
                        cElem.@caption = dgOrder.Columns(dgOrder.CurrentCell.ColumnIndex).HeaderText.Replace(vbCr, "")
                    Else
                        cElem.@caption = String.Format("{0},{1}", dgOrder.Columns(dgOrder.CurrentCell.ColumnIndex).HeaderText.Replace(vbCr, ""), clsPesquisa.xorder.ToString)
                    End If
                    ' Removes the trailing comma left when xorder is empty, e.g. "Valor," becomes
                    ' "Valor".
                    cElem.@caption = cElem.@caption.TrimEnd(","c)

                Else
                    dtPesquisa.DefaultView.Sort = ""
                    ' The caption returns to "Ordem" when the sort is cleared.
                    cElem.@caption = "Ordem"
                    dgOrder.CurrentCell = FGrade(CurCol, dgOrder.CurrentCell.RowIndex)
                    dgHeader.HorizontalScrollingOffset = dgOrder.HorizontalScrollingOffset
                End If
                cmdPrior.Tag = cElem.ToString
                TTForm.SetToolTip(cmdPrior, cElem.@caption)
                TTForm.SetToolTip(cmdNext, "")
                dgOrder.Focus()
                dgOrder = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Acts as a toggle. With no row filter in place it filters the view on the current cell's
    ''' value, using the operator typed in the Operador control. Otherwise it removes the filter and
    ''' returns to the row saved in cmdFiltro's Tag. Column totals in dgHeader are then recomputed
    ''' or cleared.
    ''' </summary>
    Private Sub FilterTable()
        Dim dgOrder As DataGridView = FGrade
        If dgOrder.DataSource IsNot Nothing Then
            Dim cElem As XElement = XElement.Parse(cmdFiltro.Tag)
            Dim cFilter As String = ""
            Dim cMsg As String = ""
            Dim CurRow As Integer = 0
            Dim CurCol As Integer = -1

            ' CurCol stays -1 when the grid has no current cell, which later sends the focus to
            ' the first displayed cell.
            If dgOrder.CurrentCell IsNot Nothing Then
                CurCol = dgOrder.CurrentCell.ColumnIndex
            End If
            If dtPesquisa.DefaultView.RowFilter = "" Then

                cMsg = dgOrder.Columns(dgOrder.CurrentCell.ColumnIndex).HeaderText.Replace(vbCr, "") _
                            & Controls("Operador").Text _
                            & DirectCast(dgOrder.Rows(dgOrder.CurrentCell.RowIndex).Cells(dgOrder.CurrentCell.ColumnIndex), DataGridViewCell).FormattedValue

                ' Boolean values appear in the header as Sim or Não.
                Controls("HGrade").Text = clsPesquisa.header & " - " & cMsg.Replace("True", "Sim").Replace("False", "Não")
                ' A null cell in a text column matches both empty strings and nulls, or neither for
                ' "<>". Other column types test Is Null, or Not Is Null for "<>" and "≠".
                If IsDBNull(DirectCast(dgOrder.Rows(dgOrder.CurrentCell.RowIndex).Cells(dgOrder.CurrentCell.ColumnIndex), DataGridViewCell).Value) Then
                    Select Case dgOrder.Columns(dgOrder.CurrentCell.ColumnIndex).ValueType
                        Case GetType(String)
                            ' With "=", a null text cell gives e.g. "Nome='' or Nome Is Null";
                            ' with "<>" it gives "Nome<>'' and Not Nome Is Null".
                            cFilter = dgOrder.CurrentCell.OwningColumn.Name _
                                        & Controls("Operador").Text _
                                        & If(Controls("Operador").Text = "<>", "'' and Not ", "'' or ") _
                                        & dgOrder.CurrentCell.OwningColumn.Name & " Is Null"

                            ' This header text keeps True and False unchanged and ends with
                            ' "Vazio".
                            Controls("HGrade").Text = clsPesquisa.header & " - " & cMsg & "Vazio"

                        Case Else
                            cMsg = dgOrder.Columns(dgOrder.CurrentCell.ColumnIndex).HeaderText.Replace(vbCr, "") _
                            & Controls("Operador").Text _
                            & "Vazio"

                            Select Case Controls("Operador").Text
                                Case "<>", "≠"
                                    cFilter = "Not " & dgOrder.CurrentCell.OwningColumn.Name & " Is Null"
                                Case Else
                                    cFilter = dgOrder.CurrentCell.OwningColumn.Name & " Is Null"
                            End Select

                            Controls("HGrade").Text = clsPesquisa.header & " - " & cMsg.Replace("True", "Sim").Replace("False", "Não")
                    End Select
                Else
                    Select Case dgOrder.Columns(dgOrder.CurrentCell.ColumnIndex).ValueType
                        Case GetType(Decimal), GetType(Double), GetType(Integer)
                            ' Numeric columns compare through Convert to System.Decimal on both
                            ' sides; the right side is the formatted cell value as passed through
                            ' Aplicacao.DBNumber.
                            cFilter = "Convert(" & dgOrder.CurrentCell.OwningColumn.Name & ",System.Decimal)" & Controls("Operador").Text & "Convert(" & Aplicacao.DBNumber(dgOrder.CurrentCell.FormattedValue) & ",System.Decimal)"
                        Case Else
                            ' Other types compare as quoted text, with single quotes doubled, so
                            ' O'Neil becomes 'O''Neil'.
                            cFilter = dgOrder.CurrentCell.OwningColumn.Name & Controls("Operador").Text & "'" & dgOrder.CurrentCell.Value.ToString().Replace("'", "''") & "'"
                    End Select
                    cFilter = cFilter
                End If
                ' The "≠" symbol is turned into "<>", since DataView expressions have no "≠".
                cFilter = cFilter.Replace("≠", "<>")
                cElem.@caption = "Filtro.: " & dgOrder.Columns(CurCol).HeaderText.Replace(vbCr, "")
                ' The current row index is saved in the Tag so that clearing the filter can return
                ' to it; e.g. filtering from row 7 stores "7".
                cElem.@defaultvalue = FGrade.CurrentRow.Index
                dtPesquisa.DefaultView.RowFilter = cFilter
            Else
                dtPesquisa.DefaultView.RowFilter = ""
                Controls("HGrade").Text = clsPesquisa.header
                ' Val gives 0 when no index was saved.
                CurRow = Val(cElem.@defaultvalue)
                cElem.@caption = "Filtro"
            End If
            If FGrade.Rows.Count > 0 Then
                If Not String.IsNullOrEmpty(clsPesquisa.colresize) Then
                    ResizeCol()
                End If

                If dgOrder.CurrentCell IsNot Nothing Then
                    If CurCol = -1 Then
                        ' With no recorded column, focus goes to the first displayed cell;
                        ' otherwise to the saved column at CurRow, which is 0 right after
                        ' filtering.
                        dgOrder.CurrentCell = MeGrid.Grid.FirstDisplayedCellOf(FGrade)
                    Else
                        dgOrder.CurrentCell = FGrade(CurCol, CurRow)
                    End If
                    dgOrder.CurrentCell.Selected = True
                End If

            End If
            ' Totals are recomputed over dtPesquisa only when clsPesquisa.rowtotal is positive and
            ' rows remain; otherwise dgHeader is cleared.
            If clsPesquisa.rowtotal > 0 And FGrade.Rows.Count > 0 Then
                Dim getCols = clsDGV.SelectCols(FGrade, "notify", {"1", "2", "3"})
                clsDGV.SumDGVDataSource(dtPesquisa, getCols, dgHeader.Rows(0), "notify")
            Else
                DGCodes.ClearDGV(dgHeader, 0, 0, 0, 0, -1)
            End If
            dgHeader.HorizontalScrollingOffset = FGrade.HorizontalScrollingOffset
            ' The changed caption and saved row are written back so the next click sees them.
            cmdFiltro.Tag = cElem.ToString
        End If
        dgOrder.Focus()
        dgOrder = Nothing
    End Sub

    ''' <summary>
    ''' The report to run is read from the current row of FBrowse's fgBrowse grid. "CB-Recibo.rdl"
    ''' needs exactly one selected document and receives that row. Any other report gets its name,
    ''' parameters and this form's header text joined by tab characters. The function always returns
    ''' True.
    ''' </summary>
    Private Function ProcReport(sender As Control, elem As XElement) As Boolean
        With My.Forms.FBrowse.fgBrowse
            Select Case .CurrentRow.Cells("Report").FormattedValue
                Case "CB-Recibo.rdl"
                    If FGrade.SelectedRows.Count = 1 Then
                        Tag = "grid"
                        ' Unlike the other branch, the receipt argument has only the name and the
                        ' parameters; the selected row is passed to MontarReport instead.
                        Mula.argReport = String.Format("{0}{1}{2}", .CurrentRow.Cells("Report").FormattedValue, Chr(9), .CurrentRow.Cells("Params").FormattedValue)
                        Cursor = Cursors.WaitCursor
                        My.Forms.FReport.MontarReport(Controls, FGrade.SelectedRows(0), "", 1, "")
                    Else
                        MessageBox.Show("Para impressão de Recibo, selecione um Documento por vez", Text, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    End If
                Case Else
                    Tag = ""
                    Mula.argReport = .CurrentRow.Cells("report").FormattedValue & Chr(9) & .CurrentRow.Cells("params").FormattedValue & Chr(9) & Controls("HGrade").Text
                    Cursor = Cursors.WaitCursor
                    My.Forms.FReport.MontarReport(Controls, Nothing, "", 1, "")
            End Select
        End With
        ' Clearing the argument and disposing FReport happen in both branches, including when the
        ' receipt is refused for a multiple selection.
        Mula.argReport = ""
        My.Forms.FReport.Dispose()
        Cursor = Cursors.Default
        Return True
    End Function

#End Region

End Class
