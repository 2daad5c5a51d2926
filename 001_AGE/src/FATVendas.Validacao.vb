' Validates the orders listed in the grid before billing and gives each unnumbered order a fiscal
' document number and key. ValidarClick drives the flow: it checks the form state and reloads the
' document series into dtComprovante. When the company rule is on, it runs the credit and overdue
' checks. It then calls NFeGerar, which writes the numbers to PedidoVenda, and on success
' ExitValidar locks the form. Every step assumes row i of dtPedido is shown as row i of dg, and
' uses row 0 of dtComprovante and dtEmpresa. A red ForeColor on a row's PedidoNr cell is the
' shared failure marker that NFeGerar counts at the end.
Imports ACBrLib.Core.NFe
Imports ACBrLib.NFe
Imports DBSQL.Funcs
Imports ETL.Global
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Partial Public Class FATVendas
    Inherits System.Windows.Forms.Form

    Private Function NFeGerar(ehNFe As Integer) As Boolean
        Dim Tudook As Boolean = False

        ' The first true case wins: with no connection the function returns False at once, and for
        ' an NF-e it initialises the parameters and returns False if their first item is False.
        Select Case True
            Case Not CheckConnect()
                Return Tudook
            Case ehNFe = 1
                Me.parametros = InitACBrNFe()
                If ehNFe = 1 And Not Me.parametros.Item1 Then Return Tudook
        End Select

        Dim ContadorX, Cont As String
        Dim RowIndex As Integer
        Dim dra As DataRow()
        ContadorX = "" : RowIndex = 0
        ' Only orders still without a document number are processed, so running validation again
        ' skips orders numbered in an earlier pass.
        dra = dtPedido.Select("ComprovanteNr Is Null")
        For Each dr In dra
            ' The DataTable row index is used as the grid row index, which holds only while dg
            ' rows and dtPedido rows stay in the same order.
            RowIndex = dtPedido.Rows.IndexOf(dr)
            With dg.Rows(RowIndex)
                .Cells("PedidoNr").Style.ForeColor = ColorCell
                ' Re-reads the order's current state from PedidoVenda, so changes made elsewhere
                ' after the grid was loaded are caught before a number is given.
                Cont = "Select ComprovanteTP,ComprovanteSerie,ComprovanteNr,ComprovanteStatus,Atualizado From PedidoVenda (UPDLOCK) Where Serie=@Serie And PedidoNr = " + DBNumber(dr.Item("PedidoNr"))
                Using Cmd As New SqlCommand
                    With Cmd
                        .CommandText = Cont
                        .Connection = SQLConnect
                        .Parameters.AddWithValue("@Serie", dr("Serie").ToString)
                        Using Read As SqlDataReader = .ExecuteReader(CommandBehavior.Default)
                            If Read.HasRows Then
                                Dim dta As New DataTable
                                dta.Load(Read, LoadOption.OverwriteChanges)
                                Select Case True
                                    ' Atualizado is compared as text; any difference means the
                                    ' order was changed since loading, and the row is rejected
                                    ' without taking a number.
                                    Case dta.Rows(0).Item("Atualizado").ToString <> dr.Item("Atualizado").ToString
                                        dr("ComprovanteStatusX") = "Rejeitado" : dr("MsgStatus") = "Data atualização do Pedido não confere com Pedido na Grade."
                                        dg.Rows(RowIndex).Cells("PedidoNr").Style.ForeColor = System.Drawing.Color.Red
                                        dg.Rows(RowIndex).Cells("Alerta").ToolTipText = dr("ComprovanteStatusX") : dg.Rows(RowIndex).Cells("Alerta").Value = True
                                    ' A null or empty ComprovanteNr in the database is the only
                                    ' case that generates a new number.
                                    Case IsDBNull(dta.Rows(0).Item("ComprovanteNr")) Or (dta.Rows(0).Item("ComprovanteNr").ToString = "")
                                        Dim ContadorX2, Qry As String, ContadorVal As Object
                                        ContadorX2 = "" : Qry = ""
                                        ContadorVal = dr("MovimentoNr")
                                        ' MovimentoNr 1 or 3 uses the ContadorS counter with the
                                        ' Series series; any other value uses ContadorE with
                                        ' Seriee. For example, MovimentoNr 2 takes ContadorE. Both
                                        ' series were loaded by ValidarClick.
                                        Select Case ContadorVal = 1 OrElse ContadorVal = 3
                                            Case True
                                                ContadorX = dtComprovante.Rows(0)("ContadorS")
                                                Qry = dtComprovante.Rows(0)("Series")
                                            Case Else
                                                ContadorX = dtComprovante.Rows(0)("ContadorE")
                                                Qry = dtComprovante.Rows(0)("Seriee")
                                        End Select
                                        ' The counter call and the PedidoVenda update share one
                                        ' transaction, so a rollback after a failed update also
                                        ' undoes the counter work done through sqlTrans.
                                        Using sqlTrans As SqlTransaction = SQLConnect.BeginTransaction()
                                            ContadorX = Contadores(CDbl(Controls("PVendaNr").Text), ContadorX, Val(Qry), 1, sqlTrans)
                                            ' A non-numeric result from Contadores means no number
                                            ' was obtained. Exit Select leaves the per-order
                                            ' Select, and the Using block disposes the transaction
                                            ' after the rollback.
                                            If Not IsNumeric(ContadorX) Then
                                                sqlTrans.Rollback()
                                                dr("ComprovanteStatusX") = "Rejeitado" : dr("MsgStatus") = "Não foi possível Gerar Número NF."
                                                dg.Rows(RowIndex).Cells("PedidoNr").Style.ForeColor = System.Drawing.Color.Red
                                                dg.Rows(RowIndex).Cells("Alerta").ToolTipText = dr("ComprovanteStatusX") : dg.Rows(RowIndex).Cells("Alerta").Value = True
                                                Exit Select
                                            End If

                                            ' The new values are written to the DataTable row
                                            ' first, because the key built next reads
                                            ' ComprovanteSerie and ComprovanteNr from that row.
                                            dr("ComprovanteTP") = dtComprovante.Rows(0)("ComprovanteTP") : dr("ComprovanteSerie") = Qry : dr("ComprovanteNr") = CDec(ContadorX) : dr("ComprovanteStatus") = AGENFe.Retorno.Faturamento_Pendente
                                            If ehNFe = 1 Then
                                                ' For an NF-e the key comes from GerarChave with
                                                ' model 55, the issuer's cUFR and CNPJ, the order's
                                                ' cNF, the series, the number and the NFEmissao
                                                ' date.
                                                dr("ComprovanteChave") = ACNFe.GerarChave(dtEmpresa.Rows(0)("cUFR"), dr("cNF"), 55, dr("ComprovanteSerie"), dr("ComprovanteNr"), 1, CDate(Me.Controls("NFEmissao").Text), dtEmpresa.Rows(0)("CNPJ"))
                                            Else
                                                ' Non-NF-e documents get a key joined by dashes. For
                                                ' example, type 1, series 2 and number 345 give
                                                ' "1-2-345".
                                                dr("ComprovanteChave") = dr("ComprovanteTP").ToString & "-" & dr("ComprovanteSerie").ToString & "-" & dr("ComprovanteNr").ToString
                                            End If
                                            ' The "ComprovanteNr Is Null" condition makes the
                                            ' update touch no rows if another session has already
                                            ' numbered this order, and that zero count is handled
                                            ' below.
                                            ContadorX2 = "UPDate PedidoVenda Set ComprovanteTP=" & dr("ComprovanteTP") & ",ComprovanteSerie=@ComprovanteSerie," &
                                              "ComprovanteNr=" & ContadorX & ",ComprovanteChave=@ComprovanteChave,ComprovanteStatus=" & AGENFe.Retorno.Faturamento_Pendente & " Where Serie=@Serie And PedidoNr = " & DBNumber(dr.Item("PedidoNr")) & " And ComprovanteNr Is Null"

                                            Using Cmd2 As New SqlCommand
                                                With Cmd2
                                                    .CommandText = ContadorX2
                                                    .Connection = SQLConnect
                                                    .Transaction = sqlTrans
                                                    .Parameters.AddWithValue("@ComprovanteSerie", Qry)
                                                    .Parameters.AddWithValue("@ComprovanteChave", dr("ComprovanteChave").ToString)
                                                    .Parameters.AddWithValue("@Serie", dr("Serie").ToString)
                                                    Dim IRows = .ExecuteNonQuery
                                                    ' Commit happens only when the guarded update
                                                    ' changed at least one row.
                                                    Select Case IRows > 0
                                                        Case True
                                                            sqlTrans.Commit()
                                                            ' The status text is the AGENFe.Retorno member whose
                                                            ' value is 1, with underscores turned into spaces.
                                                            dr("ComprovanteStatusX") = [Enum].Parse(GetType(AGENFe.Retorno), CStr(1)).ToString.Replace("_", " ") : dr("MsgStatus") = dr("ComprovanteStatusX")
                                                            dg.Rows(RowIndex).Cells("PedidoNr").ToolTipText = dr("ComprovanteStatusX")
                                                        Case Else
                                                            ' After the rollback, the number and key are cleared
                                                            ' in the DataTable row so the grid does not show
                                                            ' values that were never saved. The statement is
                                                            ' logged for later checking.
                                                            sqlTrans.Rollback()
                                                            dr("ComprovanteStatusX") = "Rejeitado" : dr("MsgStatus") = "Não foi possível atualizar Pedido de Venda."
                                                            dr("ComprovanteNr") = DBNull.Value : dr("ComprovanteChave") = DBNull.Value
                                                            dg.Rows(RowIndex).Cells("PedidoNr").Style.ForeColor = System.Drawing.Color.Red
                                                            dg.Rows(RowIndex).Cells("Alerta").ToolTipText = dr("ComprovanteStatusX") : dg.Rows(RowIndex).Cells("Alerta").Value = True
                                                            DGCodes.AGESaveLog("FATVendas-NFeGerar", String.Format("Não foi possível atualizar Pedido de Venda: {0}", dg.Rows(RowIndex).Cells("PedidoNr").Value), ContadorX2)
                                                    End Select
                                                End With
                                            End Using
                                        End Using
                                    ' The order already has a number in the database. Its stored
                                    ' values are copied into the grid row, and the row is still
                                    ' marked red, so NFeGerar reports failure.
                                    Case Else
                                        dr("ComprovanteTP") = dta.Rows(0).Item("ComprovanteTP") : dr("ComprovanteSerie") = dta.Rows(0).Item("ComprovanteSerie") : dr("ComprovanteNr") = dta.Rows(0).Item("ComprovanteNr") : dr("ComprovanteStatus") = dta.Rows(0).Item("ComprovanteStatus")
                                        dg.Rows(RowIndex).Cells("PedidoNr").Style.ForeColor = System.Drawing.Color.Red
                                        dg.Rows(RowIndex).Cells("Alerta").ToolTipText = "NF Nº existente - Gerada por outro usuário." : dg.Rows(RowIndex).Cells("Alerta").Value = True
                                End Select
                            Else
                                ' No row came back on the re-read, which the message treats as a
                                ' likely deletion; the row is rejected.
                                dr("ComprovanteStatusX") = "Rejeitado" : dr("MsgStatus") = "Não encontrado Pedido na releitura." & Chr(13) & "Possível exclusão."
                                dg.Rows(RowIndex).Cells("PedidoNr").Style.ForeColor = System.Drawing.Color.Red
                                dg.Rows(RowIndex).Cells("Alerta").ToolTipText = dr("ComprovanteStatusX") : dg.Rows(RowIndex).Cells("Alerta").Value = True
                            End If
                        End Using
                    End With
                End Using
            End With
        Next
        ' Counts red PedidoNr cells across the whole grid rather than only the rows processed
        ' above, so any row still marked red makes the result False.
        Dim Qtd = dg.Rows.OfType(Of DataGridViewRow).Where(Function(Row As DataGridViewRow) Row.Cells("PedidoNr").Style.ForeColor = System.Drawing.Color.Red).Count


        Return Qtd = 0
    End Function

    ''' <summary>
    ''' Returns False if any client's open orders would exceed the credit limit, and marks every
    ''' grid row of such clients in red.
    ''' </summary>
    Private Function TemLimiteCredito() As Boolean
        Dim Tudook As Boolean = True
        Dim listClix As New List(Of (Id As String, Valor As Decimal))

        ' Página 4 - Crédito Financeiro conforme parâmetro, sempre sobre o pedido rw(5)=1
        Dim CondicaoOR As New List(Of (campo As String, Valor As Object)) From {
                    ("GeraFatura", 1), ("ControlaCredito", 1), ("LiberadoRegras", 0)
                }
        ' Sums ValorNF per distinct ColaboradorNr over the rows that match the three field
        ' conditions in CondicaoOR.
        listClix = AGETables.PopTables.SomaColunaDistinta(dtPedido, "ColaboradorNr", "ValorNF", CondicaoOR)
        For Each Item In listClix
            ' The limit is read from the first order row of that client, so all rows of one client
            ' are expected to carry the same LimiteCredito.
            Dim limiteCred As Decimal = dtPedido.Rows.Cast(Of DataRow).Where(Function(dr) dr("ColaboradorNr") = Item.Id).Select(Function(dr) dr("LimiteCredito")).FirstOrDefault
            Dim utilizado As Decimal = Financeira.Credito.GetCliCredUtilizado(CInt(CDec(Item.Id)))
            ' Free credit is the limit minus the credit already used minus this batch's total. For
            ' example, 1000 - 700 - 400 = -100 fails.
            Dim ValorLivre = limiteCred - utilizado - Item.Valor
            If ValorLivre < 0 Then
                Tudook = False
                ' Flags all rows of the client, including rows that were left out of the sum.
                Dim drx = dtPedido.Rows.Cast(Of DataRow).Where(Function(dr) dr("ColaboradorNr") = Item.Id).ToList
                For Each dr In drx
                    Dim RowIndex = dtPedido.Rows.IndexOf(dr)
                    dg.Rows(RowIndex).Cells("PedidoNr").Style.ForeColor = Color.Red : dg.Rows(RowIndex).Cells("Alerta").ToolTipText = "Cliente com limite de crédito excedido." : dg.Rows(RowIndex).Cells("Alerta").Value = True
                Next
            End If
        Next

        Return Tudook
    End Function

    ''' <summary>
    ''' Flags every billing order not released by the rules whose client has overdue titles. A null
    ''' TitulosAtrasados counts as none.
    ''' </summary>
    Private Function TemPendenciaFin() As Boolean
        Dim Tudook As Boolean = True
        Dim RowIndex As Integer = 0
        ' The loop does not stop at the first hit, so every affected row is marked before
        ' returning.
        For Each dr In dtPedido.Select("GeraFatura=1 and Liberadoregras=0")
            If Not IsDBNull(dr("TitulosAtrasados")) AndAlso dr("TitulosAtrasados") > 0 Then
                Tudook = False : RowIndex = dtPedido.Rows.IndexOf(dr) : dg.Rows(RowIndex).Cells("PedidoNr").Style.ForeColor = Color.Red : dg.Rows(RowIndex).Cells("Alerta").Value = True : dg.Rows(RowIndex).Cells("Alerta").ToolTipText = "Cliente com pendência financeira."
            End If
        Next

        Return Tudook
    End Function

    ''' <summary>
    ''' Runs the whole validation for the button and returns True only when numbering, and NF-e
    ''' validation where it applies, succeed and the form has been locked.
    ''' </summary>
    Private Function ValidarClick(Sender As Galdenix.Button) As Boolean
        With Sender : .Focus()
            ' With no document type chosen, focus returns to the document field.
            If dtComprovante Is Nothing Then
                Me.Controls("Comprovantex").Focus()
                Return False
            End If

            If dtPedido Is Nothing OrElse dtPedido.Rows.Count = 0 Then
                MsgBox("Necessário Informar ao menos 1 Pedido.", MsgBoxStyle.Information, "Faturamento") : Me.Controls("Comprovantex").Focus()
                Return False
            End If

            If dtPedido.Columns("Atualizado") Is Nothing Then
                MessageBox.Show("Coluna 'Atualizado' não definida no Pedido.", "Dicionário de Dados", MessageBoxButtons.OK) : Return False
            End If

            ' Loads the current series of both counters for this PVendaNr into dtComprovante.
            ' NFeGerar reads them as Seriee and Series.
            Dim Cont = "Select Doc,Serie From Contadores Where Doc in ('" & dtComprovante.Rows(0).Item("ContadorE").ToString & "','" & dtComprovante.Rows(0).Item("ContadorS").ToString & "') and PVendaNr=" & DBNumber(Me.Controls("PVendaNr").Text)
            Dim dt = RetDataTable(Cont, Nothing, Nothing, 1, False, False)
            For Each dr As DataRow In dt.Rows
                If dtComprovante.Rows(0).Item("ContadorE") = dr.Item("Doc") Then dtComprovante.Rows(0).Item("Seriee") = dr.Item("Serie")
                If dtComprovante.Rows(0).Item("ContadorS") = dr.Item("Doc") Then dtComprovante.Rows(0).Item("Series") = dr.Item("Serie")
            Next
            dt = Nothing

            ' Credit checks run only when RegraFinanceiraF is 1. Select Case stops at the first
            ' failure, so the overdue check is skipped when credit fails.
            If CInt(dtEmpresa.Rows(0).Item("RegraFinanceiraF")) = 1 Then
                Select Case True
                    Case Not TemLimiteCredito()
                        MessageBox.Show("Existe(m) Cliente(s) com limite de crédito excedido.", "Faturamento", MessageBoxButtons.OK) : Return False
                    Case Not TemPendenciaFin()
                        MessageBox.Show("Existe(m) Cliente(s) com pendência financeira.", "Faturamento", MessageBoxButtons.OK) : Return False
                End Select
            End If

            Dim Ini, Fim As Integer
            Ini = Me.Controls("Comprovantex").TabIndex : Fim = Me.Controls("NFHoraSaida").TabIndex
            ' Copies the environment chosen on the form into dtEmpresa before any generation reads
            ' it.
            dtEmpresa.Rows(0).Item("NFeAmbiente") = Me.Controls("NFeAmbiente").Text
            Dim retval As Boolean = False
            Select Case True
                ' If VDNullValue fails, the Select is left and the function returns False.
                Case Not VDNullValue("insert", "pedido")
                    Exit Select
                Case dtComprovante.Rows(0).Item("ContadorE").ToString = "" And dtComprovante.Rows(0).Item("Contadors").ToString = ""
                    MsgBox("Não definida a 'Série' do Documento Fiscal.", MsgBoxStyle.Information, "Faturamento") : Me.Controls("Comprovantex").Focus()
                ' In this single-line If, ExitValidar and retval = True run only when NFeGerar
                ' succeeds and then ValidaNFe also succeeds.
                Case dtComprovante.Rows(0).Item("EhNFe") = 1
                    Me.Cursor = Cursors.WaitCursor
                    If NFeGerar(dtComprovante.Rows(0).Item("EhNFe")) Then If ValidaNFe() Then ExitValidar(Ini, Fim, "nfe.") : retval = True
                    Me.Cursor = Cursors.Default
                Case Else
                    Me.Cursor = Cursors.WaitCursor
                    If NFeGerar(dtComprovante.Rows(0).Item("EhNFe")) Then ExitValidar(Ini, Fim, "nf") : retval = True
                    Me.Cursor = Cursors.Default
            End Select
            If retval = True Then
                ' Picks the next visible, enabled button after the sender in tab order and hands
                ' its handle to GoFocus.
                Dim DContr = Me.Controls.OfType(Of Galdenix.Button).OrderBy(Function(C As Galdenix.Button) C.TabIndex).Where(Function(C As Galdenix.Button) C.TabIndex > .TabIndex AndAlso C.Visible AndAlso C.Enabled).FirstOrDefault
                .GoFocus = DContr.Handle
            End If
            Return retval
        End With
    End Function

    ''' <summary>
    ''' Locks the form after a successful validation. Ini and Fim are tab indexes, and controls
    ''' whose tab index falls in that range are disabled.
    ''' </summary>
    Private Sub ExitValidar(Ini As Integer, Fim As Integer, Relation As String)
        ' The "nfe." relation enables the DANFE and billing buttons and jumps past the
        ' relation-based disabling. Any other relation disables the buttons that SelectCtrls picks
        ' for "relation" with "nfe." and then enables billing.
        Dim RelationCmds As IEnumerable(Of Control)
        ' Validate and edit are disabled in every case.
        Dim Ctrls = New List(Of Control) From {Me.Controls("cmdValidar"), Me.Controls("cmdEditar")}
        For Each FindCtrls In Ctrls
            FindCtrls.Enabled = False
        Next
        Select Case Relation
            Case "nfe."
                Me.Controls("cmdPDANFE").Enabled = True
                Me.Controls("cmdFaturar").Enabled = True
                GoTo ExitX
        End Select

        RelationCmds = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Galdenix.Button), "relation", False, {"nfe."})
        For Each ctrl In RelationCmds
            ctrl.Enabled = False
        Next
        Me.Controls("cmdFaturar").Enabled = True

ExitX:
        ' Disables every tagged control whose TabIndex lies from Ini to Fim inclusive.
        RelationCmds = Me.Controls.OfType(Of Control).ToList.Where(Function(ctrl) ctrl.Tag IsNot Nothing AndAlso Not IsDBNull(ctrl.Tag) AndAlso ctrl.TabIndex >= Ini AndAlso ctrl.TabIndex <= Fim)
        For Each ctrl In RelationCmds
            ctrl.Enabled = False
        Next

        For Each ctrl In CtrlsGrade
            ctrl.Enabled = False
        Next
        ' Selects the first row and raises the row-enter handler for row 0 so the views that
        ' depend on it refresh. This needs at least one row, which ValidarClick has already
        ' required.
        dg.ClearSelection() : dg.Rows(0).Selected = True
        FGrade_RowEnter(dg, New DataGridViewCellEventArgs(0, 0))
        dg.FirstDisplayedScrollingRowIndex = 0
    End Sub
End Class
