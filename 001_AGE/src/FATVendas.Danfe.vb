' Manages the order grid of the invoicing form: checking order rows, previewing and printing the
' DANFE through ACNFe, emailing each NF-e, printing boletos, removing orders, and saving edits
' back to PedidoVenda. The methods share the form's dtPedido and DTItens tables, the ACNFe and
' ACNotaFiscal objects, and controls looked up by name whose Tag holds XML attributes (nullvalue,
' caption, focusfound, insert). Deleting an order with the Delete key works only while cmdDanfe is
' disabled. After a deletion, the "fat." relation buttons are disabled and only cmdValidar is left
' enabled.
Imports System.ComponentModel
Imports ACBrLib.Boleto
Imports ACBrLib.NFe
Imports System.IO
Imports FragsCheck
Imports ACBrLib.Core
Imports System.Math

Partial Public Class FATVendas
   Inherits System.Windows.Forms.Form

   ''' <summary>
   ''' Acts only on rows with FinalidadeNr 1 and GeraFatura 1; any other row returns True untouched.
   ''' ColaboradorNr and CDPerfil are copied into the controls of the same name so GetTable can load
   ''' the profile with "Get". The four account columns are then filled from the profile's first
   ''' row. Returns False when no profile row comes back or an exception is logged.
   ''' </summary>
   Private Function VDContas(rwPedido As DataRow) As Boolean
      Dim Result As Boolean = True
      If rwPedido("FinalidadeNr") = 1 And rwPedido("GeraFatura") = 1 Then
         Try
            Dim DTCDPerfil As New DataTable
            For Each Nome As String In {"ColaboradorNr", "CDPerfil"}
               Controls(Nome).Text = rwPedido(Nome)
            Next
            GetTable(Controls("CDPerfil"), DTCDPerfil, New List(Of DataRow)({rwPedido}), "Get")
            If DTCDPerfil.Rows.Count > 0 Then
               For Each Tag As String In {"CTTransacaoNr", "CTJuroMultaNr", "CTDescontoNr", "CTTaxaNr"}
                  ' The columns may be read-only, and assigning to a read-only column throws; that
                  ' would be caught below and make the method return False.
                  rwPedido.Table.Columns(Tag).ReadOnly = False
                  rwPedido(Tag) = DTCDPerfil.Rows(0)(Tag)
               Next
               DTCDPerfil = Nothing
            Else
               Result = False
            End If
         Catch ex As Exception
            Call DGCodes.AGESaveLog("FATVendas-VDContas", ex.Message, "")
            Result = False
         End Try
      End If
      Return Result
   End Function

   ''' <summary>
   ''' Picks, by lowest TabIndex, the TextBox whose Text equals value and whose nullvalue attribute
   ''' equals tag. It shows its caption as a required-field message and returns True only when no
   ''' such box exists. Because And does not short-circuit, every TextBox on the form has its Tag
   ''' parsed as XML.
   ''' </summary>
   Private Function VDNullValue(tag As String, value As String) As Boolean
      Dim LastControl = (From Ctr As TextBox In Controls.OfType(Of TextBox)()
                               Where Ctr.Text = value And XElement.Parse(Ctr.Tag).@nullvalue = tag).OrderBy(Function(Ctr As TextBox) Ctr.TabIndex).FirstOrDefault
      If LastControl IsNot Nothing Then
         Dim xTag = XElement.Parse(LastControl.Tag)
         Dim Message As String = "Necessário informar " & xTag.@caption.ToString

         MessageBox.Show(Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
         ' A hidden or disabled box cannot take focus, so focus moves to the control named in
         ' focusfound, if that attribute is set.
         If Not LastControl.Enabled Or Not LastControl.Visible Then
            If xTag.@focusfound <> "" Then Controls(xTag.@focusfound).Focus()
         Else
            LastControl.Focus()
         End If
      End If
      Return (LastControl Is Nothing)
   End Function

   ''' <summary>
   ''' The DANFE layout comes from the ImpressaoDANFE cell of the given grid row, using its
   ''' displayed value. Returns True on both branches.
   ''' </summary>
   Private Function PrintPreDanfe(ByVal Sender As Galdenix.Button, ByVal dgr As DataGridViewRow) As Boolean
      Cursor.Current = Cursors.WaitCursor

      If ACNFe IsNot Nothing Then
         ACNFe.Config.DANFe.TipoDANFE = dgr.Cells("ImpressaoDANFE").FormattedValue
         Call ACNFe.Imprimir(Preview:=True)
      Else
         MsgBox("Não existe nenhum documento para ser pré-visualizado.", vbOKOnly + vbInformation, "Faturamento")
      End If

      Cursor.Current = Cursors.Default
      Return True
   End Function

   ''' <summary>
   ''' Same as PrintPreDanfe, but sends the DANFE straight to the printer instead of showing a
   ''' preview.
   ''' </summary>
   Private Function PrintDanfe(ByVal Sender As Galdenix.Button, ByVal dgr As DataGridViewRow) As Boolean
      Cursor.Current = Cursors.WaitCursor

      If ACNFe IsNot Nothing Then
         ACNFe.Config.DANFe.TipoDANFE = dgr.Cells("ImpressaoDANFE").FormattedValue
         Call ACNFe.Imprimir(Preview:=False)
      Else
         MsgBox("Não existe nenhum documento para ser Impresso.", vbOKOnly + vbInformation, "Faturamento")
      End If

      Cursor.Current = Cursors.Default
      Return True
   End Function

   ''' <summary>
   ''' The Delete key removes the current order and every DTItens row with the same Serie and
   ''' PedidoNr. The Serie value is quoted inside the filter text and PedidoNr is formatted by
   ''' DBNumber.
   ''' </summary>
   Private Sub FGrade_KeyDown(sender As System.Object, e As System.Windows.Forms.KeyEventArgs)
      If Controls("cmdDanfe").Enabled Then Exit Sub
      If dtPedido.Rows.Count = 0 Then Exit Sub

      With dg
         AGEDeclares.Mula.Sucesso = False
         Select Case e.KeyCode
            Case Keys.Delete
               Dim rwActive As DataGridViewCell = .CurrentCell
               Dim ColIdx = rwActive.ColumnIndex
               Dim rwPedido = .Rows(rwActive.RowIndex).DataBoundItem.Row

               DTItens.Select("Serie='" & rwPedido("Serie") & "' And PedidoNr=" & Aplicacao.DBNumber(rwPedido("PedidoNr"))).ToList(
                            ).ForEach(Sub(x As DataRow) DTItens.Rows.Remove(x))
               dtPedido.Rows.Remove(rwPedido)

               Call ResizeCol()
               ' Any ACNotaFiscal built before the deletion is discarded.
               If ACNotaFiscal IsNot Nothing Then
                  ACNotaFiscal = Nothing
               End If

               ' Removing the last order resets the whole input; otherwise the relation buttons
               ' are locked and focus returns to the same column on the row that is now current.
               If dtPedido.Rows.Count = 0 Then
                  Call CancelInput()
               Else
                  Dim CtrlGrupo = OForm.Controls.SelectCtrls(Controls.OfType(Of Galdenix.Button)(), "relation", False, {"fat."})
                  For Each clx As Galdenix.Button In CtrlGrupo
                     clx.Enabled = Not True
                  Next
                  Controls("cmdValidar").Enabled = True

                  .CurrentCell = .Item(ColIdx, .CurrentRow.Index)
                  .CurrentCell.Selected = True
               End If
         End Select
      End With
   End Sub

   ''' <summary>
   ''' Checks run in a fixed order: carteira, banco, conta bancária, point of sale, then at least
   ''' one order. The first failure decides the result. An empty PvendaNr returns False without any
   ''' message.
   ''' </summary>
   Private Function VDBoleto() As Boolean
      Dim Result As Boolean = False

      If Controls("CarteiraNr").Text = "" Then
         MessageBox.Show("Necessário informar Carteira.", "Faturamento - Boleto", MessageBoxButtons.OK, MessageBoxIcon.Warning)
      ElseIf Controls("BancoNrb").Text = "" Then
         MessageBox.Show("Necessário informar Banco.", "Faturamento - Boleto", MessageBoxButtons.OK, MessageBoxIcon.Warning)
      ElseIf Controls("ContaBancariab").Text = "" Then
         MessageBox.Show("Necessário informar Conta Bancária.", "Faturamento - Boleto", MessageBoxButtons.OK, MessageBoxIcon.Warning)
      ElseIf Controls("PvendaNr").Text = "" Then
         Exit Function
      ElseIf dtPedido.Rows.Count = 0 Then
         MessageBox.Show("Necessário informar ao menos uma Nota Fiscal.", "Faturamento - Boleto", MessageBoxButtons.OK, MessageBoxIcon.Warning)
      Else
         Result = True
      End If

      Return Result
   End Function

   Private Function BoletoClick(ByVal Sender As Galdenix.Button) As Boolean
      Dim Result As Boolean = False

      ' Focus goes to BancoNrb whichever check failed.
      If Not VDBoleto() Then
         Controls("BancoNrb").Focus()
      ElseIf MsgBox("Confirma impressão do(s) boleto(s)?", vbYesNo + vbQuestion + vbDefaultButton2, "BOLETOS") = vbYes Then
         Call ACExecuteBoleto("imprimir")
         Result = True
      End If
      Return Result
   End Function

   ''' <summary>
   ''' Reads the SMTP settings of the current point of sale, requires a server, port and sender
   ''' address, and loads the HNF.html template. It then sends one email per order row that has
   ''' addresses. Only the first PVenda row is used.
   ''' </summary>
   Private Function EDANFE(ByVal Sender As Galdenix.Button) As Boolean
      Cursor.Current = Cursors.WaitCursor

      Dim Result As Boolean = False
      Dim strSQL As String = "Select NomeCurto,SMTPDFe,SMTPAutentDFe,PortaSMTPDFe,EMailDFe,PWDEmailDFe From PVenda Where PVendaNr=" & Aplicacao.DBNumber(Controls("PVendaNr").Text)
      Dim dt As New DataTable
      Using da As New SqlClient.SqlDataAdapter(strSQL, ETL.Global.SQLConnect)
         da.Fill(dt)
      End Using

      If dt.Rows.Count = 0 Then
         MessageBox.Show("Não foi possível obter dados de configuração do e-mail", "Faturamento", MessageBoxButtons.OK)

      ElseIf dt.Rows(0)("SMTPDFe").ToString = "" Then
         MessageBox.Show("Empresa sem SMTP cadastrado." & vbCr & vbCr & "Não será possível enviar e-mail(s).", Text, MessageBoxButtons.OK, MessageBoxIcon.None)

      ElseIf dt.Rows(0)("PortaSMTPDFE").ToString = "" Then
         MessageBox.Show("Empresa sem Porta SMTP cadastrada." & vbCr & vbCr & "Não será possível enviar e-mail(s).", Text, MessageBoxButtons.OK, MessageBoxIcon.None)

      ElseIf dt.Rows(0)("EMailDFe").ToString = "" Then
         MessageBox.Show("Empresa sem e-mail de envio cadastrado." & vbCr & vbCr & "Não será possível enviar e-mail(s).", Text, MessageBoxButtons.OK, MessageBoxIcon.None)
      Else
         'INICIAR PROCESSO DE ENVIO DE E-MAIL
         With ACNFe.Config.Email
            .Nome = dt.Rows(0)("NomeCurto").ToString
            .Servidor = dt.Rows(0)("SMTPDFe").ToString
            .Porta = dt.Rows(0)("PortaSMTPDFe").ToString
            ' SSL is set from the SMTPAutentDFe column text.
            .SSL = dt.Rows(0)("SMTPAutentDFe").ToString
            .Conta = dt.Rows(0)("EMailDFe").ToString
            .IsHTML = True
            .Confirmacao = True
            .Priority = AGEDeclares.ACBoleto.Config.Email.Priority.Normal
            .Codificacao = AGEDeclares.ACBoleto.Config.Email.Codificacao.UTF8
         End With


         AGEDeclares.Mula.var = ""
         ' The owner form must have a control named CallFunctions, which receives this form's
         ' window handle.
         Owner.Controls("CallFunctions").Text = Handle
         ' The stored password is decoded with DeCodpwds and then shared with the ACBoleto email
         ' config.
         ACNFe.Config.Email.Senha = AUTIOSQL.DeCodpwds(dt.Rows(0)("PWDEmailDFe").ToString)
         AGEDeclares.ACBoleto.Config.Email.Senha = ACNFe.Config.Email.Senha
         AGEDeclares.ACBoleto.Config.Email.IsHTML = True
         AGEDeclares.Mula.var = ""
         dt.Dispose()

         Dim arq As String = Application.StartupPath & "\HTML\HNF.html"
         If Not File.Exists(arq) Then
            MessageBox.Show("Não foi possível localizar layout de e-mail." & vbCr & vbCr & "Verifique se o arquivo " & arq & " existe e se você possui acesso ao mesmo.",
                      Text, MessageBoxButtons.OK, MessageBoxIcon.None)
         Else
            Dim LayoutEmail As String = File.ReadAllText(arq)

            ' A template file that exists but is empty is treated as unreadable.
            If LayoutEmail = "" Then
               MessageBox.Show("Não foi possível ler layout de e-mail." & vbCr & vbCr & "Verifique se o arquivo " & arq & " existe e se você possui acesso ao mesmo.",
                      Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            Else
               Dim qtdEnviados As Integer = 0
               Dim Corpo, Assunto As String

               For Each dr As DataRow In dtPedido.Rows
                  ' Orders with null EMails are skipped and not counted. For example, with three
                  ' orders of which one has null EMails, the message reads "2 E-Mail(s)
                  ' enviado(s)".
                  If Not IsDBNull(dr("EMails")) Then

                     Corpo = LayoutEmail
                     ' Placeholders are plain text replacements. @PVenda comes from the first row
                     ' of dtEmpresa and @NFEmissao from the form control; the rest come from the
                     ' order row.
                     Corpo = Corpo.Replace("@PVenda", dtEmpresa.Rows(0)("PVenda"))
                     Corpo = Corpo.Replace("@NFEmissao", Controls("NFEmissao").Text)
                     Corpo = Corpo.Replace("@ComprovanteSerie", dr("ComprovanteSerie"))
                     Corpo = Corpo.Replace("@ComprovanteNr", dr("ComprovanteNr"))
                     Corpo = Corpo.Replace("@ValorNF", FormatNumber(dr("ValorNF"), 2))
                     Corpo = Corpo.Replace("@ComprovanteChave", dr("ComprovanteChave"))

                     ' For example, NatOp "Venda", serie 1 and number 123 give "Nota Fiscal
                     ' Eletrônica - Venda: 1 - 123".
                     Assunto = "Nota Fiscal Eletrônica - " & dr("NatOp") & ": " & dr("ComprovanteSerie") & " - " & dr("ComprovanteNr")

                     ACNFe.EnviarEmail(dr("Emails"), dr("ComprovanteChave"), True, Assunto, Corpo)

                     ' The count rises once EnviarEmail returns; an exception from it leaves this
                     ' method without the summary message.
                     qtdEnviados += 1
                  End If
               Next

               MsgBox(qtdEnviados & " E-Mail(s) enviado(s).", vbOKOnly + vbInformation, AGEDeclares.EPC.User)
               Result = True
            End If
         End If
      End If
      Cursor.Current = Cursors.Default
      Return Result
   End Function

   ''' <summary>
   ''' Having a DataError handler keeps the DataGridView from showing its default error dialog.
   ''' </summary>
   Private Sub FGrade_DataError(sender As System.Object, e As System.Windows.Forms.DataGridViewDataErrorEventArgs)
      e.Cancel = False
   End Sub

   ''' <summary>
   ''' Returns False only at the three guards. Past them it returns True, whether the save
   ''' succeeded, failed or stopped on an empty required box.
   ''' </summary>
   Private Function EditarClick(ByVal Sender As Galdenix.Button) As Boolean
      If Not DBSQL.Funcs.CheckConnect() Then Return False
      If dtPedido.Rows.Count = 0 Then Return False
      If dg.CurrentRow Is Nothing OrElse Not dg.CurrentRow.Selected Then Return False

      ' The first empty grid TextBox with nullvalue 0, by TabIndex, gets focus instead of saving.
      ' Every grid TextBox needs a nullvalue attribute, because And evaluates .Value even when
      ' Text is not empty.
      Dim CtrlNull As Control = CtrlsGrade.OfType(Of TextBox)().OrderBy(Function(C As TextBox) C.TabIndex).Where(
                      Function(X As TextBox) X.Text = "" And XElement.Parse(X.Tag).Attribute("nullvalue").Value = 0).FirstOrDefault

      If CtrlNull Is Nothing Then

         Dim rw As DataRow = dg.Rows(dg.CurrentRow.Index).DataBoundItem.Row
         OForm.Funcs.OfControlsDR(CtrlsGrade, rw)

         rw("UserAlt") = AGEDeclares.EPC.UserNr
         ' Atualizado is stored as text in the fixed "dd/MM/yyyy HH:mm:ss.fff" format.
         rw("Atualizado") = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")

         ' Each control tagged insert="ed." supplies the column name, the parameter name and the
         ' row column. For controls A and B the text becomes "UPDate PedidoVenda Set
         ' A=@A,B=@B,UserAlt=@UserAlt,Atualizado=@Atualizado" plus the key filter.
         Dim Ctrls As List(Of Control) = CtrlsGrade.OfType(Of Control).OrderBy(Function(C As Control) C.TabIndex).Where(Function(X) XElement.Parse(X.Tag).Attribute("insert").Value = "ed.").ToList
         Dim params As New List(Of SqlClient.SqlParameter)

         Dim strSQL As String = "UPDate PedidoVenda Set "

         For Each X In Ctrls
            params.Add(New SqlClient.SqlParameter("@" & X.Name, rw(X.Name)))
            strSQL &= X.Name & "=@" & X.Name & ","
         Next

         strSQL &= "UserAlt=@UserAlt,Atualizado=@Atualizado,"
         params.Add(New SqlClient.SqlParameter("@UserAlt", rw("UserAlt")))
         params.Add(New SqlClient.SqlParameter("@Atualizado", rw("Atualizado")))

         params.Add(New SqlClient.SqlParameter("@Serie", rw("Serie")))
         params.Add(New SqlClient.SqlParameter("@PedidoNr", rw("PedidoNr")))

         ' TrimEnd drops the comma left after the last assignment before the Where clause is
         ' added.
         strSQL = strSQL.TrimEnd(",") & " Where Serie=@Serie And PedidoNr=@PedidoNr"
         Dim ri As Integer = 0
         Dim msg As String = ""

         Using trans = ETL.Global.SQLConnect.BeginTransaction

            Using cmd As New SqlClient.SqlCommand With {.CommandText = strSQL, .Connection = ETL.Global.SQLConnect, .Transaction = trans}
               Try
                  cmd.Parameters.AddRange(params.ToArray)
                  ri = cmd.ExecuteNonQuery

                  If ri = 0 Then
                     msg = "Não foi possível Inserir Pedido."
                  End If
               Catch ex As SqlClient.SqlException
                  msg = "Não foi possível Inserir Pedido." & Environment.NewLine & ex.Message
                  ri = 0
               End Try

               ' The DataRow follows the database outcome. RejectChanges undoes both the control
               ' values and the UserAlt/Atualizado stamps when nothing was updated.
               If ri > 0 Then
                  trans.Commit()
                  rw.AcceptChanges()
               Else
                  trans.Rollback()
                  rw.RejectChanges()
                  DGCodes.AGESaveLog("FATVendas-EditarClick", "Não foi possível Pedido", strSQL)
               End If
            End Using
         End Using

         If msg <> "" Then
            MessageBox.Show(msg, Text, MessageBoxButtons.OK, MessageBoxIcon.None)
         End If

         dg.Focus()
      Else
         CtrlNull.Focus()
      End If

      Return True
   End Function

   ''' <summary>
   ''' Runs only with a debugger attached. It copies every DTItens row to the clipboard, one line
   ''' each, as "Column=value - " pairs.
   ''' </summary>
   Private Sub FGrade_DoubleClick(sender As System.Object, e As System.EventArgs)
      If Debugger.IsAttached Then
         Dim dtx As DataTable = DTItens
         ' dtx is the same object as DTItens, so this sort stays on DTItens.DefaultView after the
         ' method ends.
         dtx.DefaultView.Sort = "LinhaNrx,PrecoVendido,CFOP,CSTIPI,CSTICMS,CSTPIS,CSTCOFINS,IPICodigo ASC"

         Dim x As String = ""
         For Each dr As DataRowView In dtx.DefaultView
            Dim t As String = ""
            For Each C As String In "LinhaNrx,PrecoVendido,CFOP,CSTIPI,CSTICMS,CSTPIS,CSTCOFINS,IPICodigo".Split(",")
               t &= C & "=" & dr(C).ToString & " - "
            Next
            x &= t & vbCr
         Next

         Clipboard.Clear()
         Clipboard.SetText(x)
      End If
   End Sub
End Class
