' Records invoice events and splits a sales order's payment terms into installments for a
' receivable. InsNFEvento copies the matching columns of an invoice row into a cached NFEventos
' template row, stamps audit fields, and inserts it in a transaction unless the same event already
' exists. DesdobraParcelas and GerarParcelas share the cached dtTitulos table. Each sets the first
' due date when it is missing or too early, lets Parcelas.BoomParcelas fill dtTitulos from the
' order row, then drops the three helper columns it added. DesdobraParcelas then writes one
' Receber header and its RCTitulos installments under a single transaction, and all SQL runs on
' the shared ETL.Global.SQLConnect connection.
Imports System.Data.SqlClient
Imports AGE.Financeira

Partial Public Class FATVendas
    Inherits System.Windows.Forms.Form

    Private Function InsNFEvento(row As DataRow, Evento As String, Lote As String) As Boolean
        ' The template query is used for its column schema only; later calls reuse the cached
        ' columns, so the insert's column and parameter lists always follow dtEventos exactly.
        If dtEventos.Columns.Count = 0 Then
            Dim lparam As New List(Of SqlParameter)
            dtEventos = DBSQL.Funcs.DTReturn(lparam, "Select TOP 1 * From NFEventos Where PVendaNr=-1", Nothing)
        End If
        ' Clearing removes rows left by the schema query or an earlier call. The new row is never
        ' added to the table; it is only read to build parameters.
        dtEventos.Rows.Clear()
        Dim rowI = dtEventos.NewRow
        For Each Col As DataColumn In dtEventos.Columns
            ' Only columns present in both tables are copied; the other template columns stay null
            ' unless set below.
            If row.Table.Columns.Contains(Col.ColumnName) Then rowI(Col.ColumnName) = row(Col.ColumnName)
        Next
        rowI("Evento") = Evento
        rowI("Lote") = Lote
        ' Stored as text with millisecond precision in day/month/year order.
        rowI("Cadastrado") = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        rowI("UserCad") = EPC.UserNr
        rowI("Atualizado") = DBNull.Value
        rowI("UserAlt") = DBNull.Value
        rowI("Data") = Now.ToShortDateString
        ' Colons are stripped from the short time, so "14:35" becomes "1435" under a culture whose
        ' short time is HH:mm.
        rowI("Hora") = Now.ToShortTimeString().Replace(":", "")
        ' The current date and time are used only when the source row has no protocol, and that
        ' value then takes part in the duplicate check below.
        If IsDBNull(row("ComprovanteProtocolo")) Then rowI("ComprovanteProtocolo") = Now.ToShortDateString & " " & Now.ToShortTimeString
        rowI("ComprovanteCStatus") = row("ComprovanteStatus")
        ' The status message is kept as event text only for a rejected status.
        If row("ComprovanteStatus") = AGENFe.Retorno.Rejeitado Then rowI("Texto") = row("MsgStatus")

        Dim cols As String = ""
        Dim pars As String = ""
        Dim sqlparams As New List(Of SqlParameter)
        For Each Col As DataColumn In dtEventos.Columns
            cols &= Col.ColumnName & ","
            pars &= "@" & Col.ColumnName & ","
            sqlparams.Add(New SqlParameter("@" & Col.ColumnName, rowI(Col)))
        Next
        cols = cols.TrimEnd(",")
        pars = pars.TrimEnd(",")
        Dim sSQL As String
        ' The insert is skipped when NFEventos already holds a row with the same order, document
        ' type, series, number, protocol and event.
        Dim lchk = "If Not Exists(Select 1 From NFEventos Where PVendaNr=@PVendaNr And ComprovanteTP=@ComprovanteTP And ComprovanteSerie=@ComprovanteSerie And ComprovanteNr=@ComprovanteNr And ComprovanteProtocolo=@ComprovanteProtocolo And Evento=@Evento) " & vbCr

        sSQL = lchk & "Insert Into NFEventos (" & cols & ") Values(" & pars & ")"
        Dim ret As Integer = 0
        Using tran = ETL.Global.SQLConnect.BeginTransaction()
            Dim cmd As New SqlCommand
            cmd.CommandText = sSQL
            cmd.Connection = ETL.Global.SQLConnect
            cmd.Transaction = tran
            Using cmd
                cmd.Parameters.AddRange(sqlparams.ToArray)
                ret = cmd.ExecuteNonQuery()
                ' A zero row count rolls the transaction back and logs the access key together
                ' with the SQL text.
                If ret = 0 Then
                    tran.Rollback()
                    Call AGESaveLog("FatVendas-InsNFEvento", String.Format("Chave de Acesso:{0}", row("ComprovanteChave")), sSQL)
                Else
                    tran.Commit()
                End If
            End Using
        End Using
        Return True
    End Function
    Private Sub DesdobraParcelas(PVRow As DataRow)
        Dim lparam As New List(Of SqlParameter)
        ' Each template is loaded once, and every column is made nullable so rows can be filled
        ' partially without constraint errors.
        If dtReceber.Columns.Count = 0 Then
            dtReceber = DBSQL.Funcs.DTReturn(lparam, "Select * From Receber Where ReceberNr=0", Nothing)
            For Each Col As DataColumn In dtReceber.Columns
                Col.AllowDBNull = True
            Next
        End If
        If dtTitulos.Columns.Count = 0 Then
            dtTitulos = DBSQL.Funcs.DTReturn(lparam, "Select * From RCTitulos Where ReceberNr=-1 And Parcela=-1", Nothing)
            For Each Col As DataColumn In dtTitulos.Columns
                Col.AllowDBNull = True
            Next
        End If
        ' These decimal columns exist only for BoomParcelas. They are removed again after it runs,
        ' so the RCTitulos insert lists only real table columns.
        For Each Column As String In ("VLReceber,Saldo,ValorReajustado").Split(",")
            If Not dtTitulos.Columns.Contains(Column) Then
                dtTitulos.Columns.Add(Column, GetType(Decimal))
                dtTitulos.Columns(Column).AllowDBNull = True
            End If
        Next
        dtReceber.Rows.Clear()
        dtTitulos.Rows.Clear()
        ' The first due date is recomputed from the emission date when it is missing or earlier
        ' than the document date.
        If IsDBNull(PVRow("DTPrimeira")) OrElse PVRow("DTPrimeira") < PVRow("ComprovanteDT") Then
            Dim Par As New Parcelas
            PVRow("DTPrimeira") = Par.DiaPrimeira(Me.Controls("NFEmissao").Text, PVRow("UnidadePP"), PVRow("ParcelaP"))
        End If
        ' A missing entry value is treated as zero before the installments are split.
        If IsDBNull(PVRow("VLEntrada")) Then PVRow("VLEntrada") = 0
        Dim Parc As New Parcelas
        Parc.BoomParcelas(dtTitulos, PVRow, PVRow)

        For Each Column As String In ("VLReceber,Saldo,ValorReajustado").Split(",")
            If dtTitulos.Columns.Contains(Column) Then dtTitulos.Columns.Remove(dtTitulos.Columns(Column))
        Next
        With dtReceber
            Dim rowI = dtReceber.NewRow
            Aplicacao.dtrowTodtrow(PVRow, rowI, False)
            rowI("Cancelado") = 0
            rowI("PedidoSerie") = PVRow("Serie")
            rowI("PedidoNr") = PVRow("PedidoNr")
            rowI("ColaboradorNr") = PVRow("PagadorNr")
            rowI("ProjetoNr") = PVRow("ProjetoNr")
            rowI("ComprovanteVL") = PVRow("vFinanceiro")
            rowI("VMercadoria") = PVRow("VMercadoria")
            rowI("Cadastrado") = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
            rowI("UserCad") = EPC.UserNr
            rowI("Recorrente") = 0
            Dim Referencia As String = "PV: " & PVRow("Serie") & " " & PVRow("PedidoNr") & " - " & PVRow("NomeCurto")
            ' Long short names are cut to fit 50 characters; for example, a 60-character reference
            ' keeps its first 50.
            If Referencia.Length > 50 Then Referencia = Referencia.Substring(0, 50)
            rowI("Referencia") = Referencia

            Dim cols As String = ""
            Dim pars As String = ""
            For Each Col As DataColumn In dtReceber.Columns
                cols &= Col.ColumnName & ","
                pars &= "@" & Col.ColumnName & ","
            Next
            cols = cols.TrimEnd(",")
            pars = pars.TrimEnd(",")
            ' Both insert statements are built from the schemas after the helper columns are gone,
            ' so that removal must come first.
            Dim sSQL As String = "Insert Into Receber (" & cols & ") Values(" & pars & ")"

            Dim colst = ""
            Dim parst = ""
            For Each Col As DataColumn In dtTitulos.Columns
                colst &= Col.ColumnName & ","
                parst &= "@" & Col.ColumnName & ","
            Next
            colst = colst.TrimEnd(",")
            parst = parst.TrimEnd(",")
            Dim sSQLT = "Insert Into RCTitulos (" & colst & ") Values(" & parst & ")"

            Dim ret As Integer = 0
            Using tran = ETL.Global.SQLConnect.BeginTransaction()
                ' The new receivable number comes from a counter inside the same transaction. A
                ' non-numeric result rolls back, logs the order and leaves the method with nothing
                ' written.
                Dim NewId As String = AUTIOSQL.Contadores(0, "Receber", 0, 1, tran)
                If Not IsNumeric(NewId) Then
                    tran.Rollback()
                    AGESaveLog("FATVendas-DesdobraParcela", "Não foi possível contar Receber - Pedido: " & PVRow("PedidoNr"), "")
                    Exit Sub
                End If
                rowI("ReceberNr") = NewId
                Dim sqlparams As New List(Of SqlParameter)
                For Each Col As DataColumn In dtReceber.Columns
                    sqlparams.Add(New SqlParameter("@" & Col.ColumnName, rowI(Col)))
                Next
                Dim cmd As New SqlCommand
                cmd.CommandText = sSQL
                cmd.Connection = ETL.Global.SQLConnect
                cmd.Transaction = tran
                Using cmd
                    cmd.Parameters.AddRange(sqlparams.ToArray)
                    ret = cmd.ExecuteNonQuery()
                    ' Installments are written only after the header row succeeds. If dtTitulos
                    ' has no rows, ret keeps the header's count and the header alone is committed.
                    If ret > 0 Then
                        For Each rowP As DataRow In dtTitulos.Rows
                            rowP("ReceberNr") = NewId
                            ' This reads the first row of dtEmpresa and dtComprovante, so both
                            ' tables must hold at least one row.
                            rowP("BancoContaNr") = dtEmpresa.Rows(0)("BancoContaNr")
                            rowP("Cadastrado") = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
                            rowP("UserCad") = EPC.UserNr
                            rowP("Abatimento") = 0.0
                            rowP("OutrosAcrescimos") = 0.0
                            rowP("TituloTp") = dtComprovante.Rows(0)("TituloTp")

                            sqlparams = New List(Of SqlParameter)
                            For Each Col As DataColumn In dtTitulos.Columns
                                sqlparams.Add(New SqlParameter("@" & Col.ColumnName, rowP(Col)))
                            Next
                            Dim cmdT As New SqlCommand
                            cmdT.CommandText = sSQLT
                            cmdT.Connection = ETL.Global.SQLConnect
                            cmdT.Transaction = tran
                            Using cmdT
                                cmdT.Parameters.AddRange(sqlparams.ToArray)
                                ret = cmdT.ExecuteNonQuery()
                            End Using
                            ' The first installment that writes no row is logged and stops the
                            ' loop. The zero count then rolls back the header and any installments
                            ' already written.
                            If ret = 0 Then
                                AGESaveLog("FATVendas-DesdobraParcela", "Não foi possível gravar Título a Receber: " & NewId & " - " & rowP("Parcela").ToString, sSQLT)
                                Exit For
                            End If
                        Next
                        If ret > 0 Then
                            tran.Commit()
                        Else
                            tran.Rollback()
                        End If
                    Else
                        tran.Rollback()
                        Call AGESaveLog("FATVendas-DesdobraParcela", "Não foi possível gravar Comprovante a Receber: " & NewId, sSQL)
                    End If
                End Using
            End Using
        End With
    End Sub
    ''' <summary>
    ''' Runs the same installment split as DesdobraParcelas but writes nothing. It leaves the
    ''' computed rows in dtTitulos for other code to read.
    ''' </summary>
    Private Sub GerarParcelas(PVRow As DataRow)
        ' When the connection check fails, the method returns without touching dtTitulos.
        If Not DBSQL.Funcs.CheckConnect() Then Exit Sub

        If dtTitulos.Columns.Count = 0 Then
            Dim sSQL As String = "Select * From RCTitulos Where ReceberNr=-1 And Parcela=-1"
            ' Unlike DesdobraParcelas, this load keeps the database's nullability rules on the
            ' columns.
            Using da As New SqlDataAdapter(sSQL, ETL.Global.SQLConnect)
                da.Fill(dtTitulos)
            End Using
        End If

        For Each Column As String In ("VLReceber,Saldo,ValorReajustado").Split(",")
            If Not dtTitulos.Columns.Contains(Column) Then
                dtTitulos.Columns.Add(Column, GetType(Decimal))
                dtTitulos.Columns(Column).AllowDBNull = True
            End If
        Next
        dtTitulos.Rows.Clear()
        ' The order gets its document date (ComprovanteDT) only when invoiced: the emission date.
        If IsDBNull(PVRow("DTPrimeira")) OrElse PVRow("DTPrimeira") < CDate(Me.Controls("NFEmissao").Text) Then
            Dim Par As New Parcelas
            ' The emission date is taken as text from the NFEmissao control and passed with the
            ' order's period unit and interval.
            PVRow("DTPrimeira") = Par.DiaPrimeira(Me.Controls("NFEmissao").Text, PVRow("UnidadePP"), PVRow("ParcelaP"))
        End If
        If IsDBNull(PVRow("VLEntrada")) Then PVRow("VLEntrada") = 0
        Dim Parc As New Parcelas
        Parc.BoomParcelas(dtTitulos, PVRow, PVRow)

        ' Removing the helper columns also discards their computed values, so only real RCTitulos
        ' columns remain in the rows.
        For Each Column As String In ("VLReceber,Saldo,ValorReajustado").Split(",")
            If dtTitulos.Columns.Contains(Column) Then dtTitulos.Columns.Remove(dtTitulos.Columns(Column))
        Next
    End Sub
End Class
