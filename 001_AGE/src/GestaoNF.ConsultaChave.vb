' Part of the GestaoNF form: it queries the tax authority for the selected order's invoice key
' through ACBrLib and applies the result to the database. ConsultaChave drives the flow: it opens
' the library with NFeConfig, then either creates receivables through DesdobraParcelas or reverses
' them, then updates PedidoVenda, stores the returned events with QueryInsEvento's guarded insert,
' and refreshes the search. The grid's current row (FGrade.CurrentRow) is shared state, and both
' ConsultaChave and DesdobraParcelas read Serie and PedidoNr from it. The remaining helpers handle
' the comparison-operator picker, printing, sorting and hiding result panels.
Imports System.Data.SqlClient
Imports FragsCheck
Imports ACBrLib.Core
Imports ACBrLib.NFe
Imports System.Xml.Serialization
Imports System.Xml
Imports System.Drawing.Printing
Imports System.Reflection
Imports System.ComponentModel
Imports LandeDor.AGEComponents
Imports AGE.AGEPrintView
Imports System.Xml.Linq
Imports System.Runtime.InteropServices
Imports AGE.AGEPrinter
Imports System.Net.Mail
Imports Frags.Button
Imports FragsComps
Imports AGECompress.StringCompressor
Imports AGE.Financeira
Imports System.Runtime
Imports System.Diagnostics.Eventing
Imports System.Text
Imports AGE.DANFE


Partial Public Class GestaoNF
    Inherits System.Windows.Forms.Form

    Private Function ConsultaChave(sender As Galdenix.Button) As Boolean
        Dim ACBrInit As Boolean
        Dim AcbrNFeLib As ACBrNFe
        AcbrNFeLib = NFeConfig(ACBrInit)
        ' If NFeConfig leaves ACBrInit False, the method stops before any query or database work
        ' and reports failure to the caller.
        If Not ACBrInit Then Return False
        ' Item1 works as a go/no-go flag and later holds the update's affected-row count. Item2
        ' collects the message shown at the end. It starts at 1, so the PedidoVenda update runs
        ' unless a branch below clears it.
        Dim RetPedido As (Integer, String) = (1, "")  'Retorno de Atualização do Pedido
        Dim BError As String = ""
        Dim DGR As DataGridViewRow = FGrade.CurrentRow
        Dim DRW As DataRow = CType(DGR.DataBoundItem, DataRowView).Row
        Dim Param As New List(Of SqlParameter)
        With Param
            .Add(New SqlParameter("@Serie", DGR.Cells("Serie").FormattedValue))
            ' Param holds @Serie/@PedidoNr. It is reused by the receivables check and the status
            ' update, so each command must clear it before the next one adds it.
            .Add(New SqlParameter("@PedidoNr", CDec(DGR.Cells("PedidoNr").FormattedValue)))
        End With
        Dim ParamPed As New List(Of SqlParameter)
        Dim RetAcbr As New ACBrLib.NFe.ConsultaNFeResposta
        Try
            RetAcbr = AcbrNFeLib.Consultar(DGR.Cells("ComprovanteChave").FormattedValue, True)
            ' A status of 656 only shows the returned reason. The library is released and nothing
            ' is written.
            If RetAcbr.CStat = 656 Then
                MessageBox.Show(RetAcbr.XMotivo, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                AcbrNFeLib.Close()
                AcbrNFeLib.Dispose()
                Return False
            End If
        Catch ex As Exception
            AcbrNFeLib.Close()
            AcbrNFeLib.Dispose()
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End Try
        ' The response is already held in RetAcbr, so the library can be released before the
        ' order is updated and the events are stored.
        AcbrNFeLib.Close()
        AcbrNFeLib.Dispose()
        Call AGEDFe.VDTBSefazmsg(RetAcbr.CStat.ToString, RetAcbr.XMotivo, 1)
        ParamPed.Add(New SqlParameter("@ComprovanteStatus", RetAcbr.CStat))
        ' Without a protocol number the column is set to NULL, so the update at the end still has
        ' a value for every parameter.
        If Not RetAcbr.NProt Is Nothing Then
            ParamPed.Add(New SqlParameter("@ComprovanteProtocolo", RetAcbr.NProt))
        Else
            ParamPed.Add(New SqlParameter("@ComprovanteProtocolo", DBNull.Value))
        End If
        Select Case RetAcbr.CStat
            Case 100, 150
                'Grava Lancamento Financeiro 
                If DRW.Item("GeraFatura") = 1 Then
                    'Checa Tipo Nota Processada
                    Dim Quest As String = "Select ReceberNr from receber where PedidoSerie=@Serie and PedidoNr=@PedidoNr"
                    ' If the order already has rows in receber, Item1 becomes 0 and
                    ' DesdobraParcelas is skipped, so re-querying the same key does not create
                    ' duplicate installments.
                    Using commandrecnr = New SqlCommand(Quest, ETL.Global.SQLConnect)
                        commandrecnr.Parameters.AddRange(Param.ToArray)
                        Dim resultrecnr As SqlDataReader = commandrecnr.ExecuteReader

                        If Not resultrecnr.HasRows Then
                            RetPedido.Item1 = 1
                        Else
                            RetPedido.Item1 = 0
                        End If
                        resultrecnr.Close()
                        ' Clearing releases the shared SqlParameter objects. An SqlParameter
                        ' cannot belong to two collections, so without this the AddRange at the
                        ' status update would throw.
                        commandrecnr.Parameters.Clear()

                    End Using

                    If RetPedido.Item1 > 0 Then
                        DesdobraParcelas()
                    End If
                    ' Item1 is forced back to 1, so the status update below always runs for these
                    ' two statuses, whether or not installments were generated.
                    RetPedido.Item1 = 1
                End If
            Case Else

                If DRW.Item("GeraFatura") = 1 Then
                    ' The reversal runs inside its own transaction. It commits only when
                    ' ReverteFinanceiro returns a positive Item1 and rolls back otherwise.
                    Using trans As SqlTransaction = ETL.Global.SQLConnect.BeginTransaction
                        RetPedido = ReverteFinanceiro(trans, DGR, ".rv.")
                        'Reversao Financeiro

                        Try
                            If RetPedido.Item1 > 0 Then
                                trans.Commit()
                            Else
                                trans.Rollback()
                            End If
                        Catch ex1 As Exception

                            RetPedido.Item1 = 0
                            RetPedido.Item2 &= vbCr & "Não foi possível concluir atualização"
                            BError = ex1.Message
                        End Try
                    End Using
                End If
                ' After a successful reversal, an order that already has a DTEmbarque value
                ' triggers a warning, but processing goes on.
                If RetPedido.Item1 > 0 And Not IsDBNull(DRW.Item("DTEmbarque")) Then
                    MessageBox.Show("Pedido já embarcado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
        End Select


        'Updates
        If RetPedido.Item1 > 0 Then
            Dim Updt As String = "UPDate PedidoVenda Set ComprovanteStatus=@ComprovanteStatus,ComprovanteProtocolo=@ComprovanteProtocolo Where Serie=@Serie And PedidoNr=@PedidoNr"
            Dim CommandChgStatus As New SqlCommand
            CommandChgStatus.CommandText = Updt
            CommandChgStatus.Connection = ETL.Global.SQLConnect
            Using command = CommandChgStatus
                command.Parameters.AddRange((Param.Concat(ParamPed)).ToArray)
                ' Item1 now holds the number of rows affected. Zero leads to the failure message
                ' and skips the search refresh at the end.
                RetPedido.Item1 = command.ExecuteNonQuery
                If RetPedido.Item1 > 0 Then
                    ' Enum.Parse accepts the numeric status as a string and returns a value even
                    ' when the enum does not define it; in that case the message shows the digits.
                    ' A defined name such as A_B is shown as "A B".
                    RetPedido.Item2 = "Pedido atualizado com o Status " & [Enum].Parse(GetType(AGENFe.Retorno), RetAcbr.CStat).ToString.Replace("_", " ")
                Else
                    RetPedido.Item2 = "Não foi possível atualizar status do Pedido para " & [Enum].Parse(GetType(AGENFe.Retorno), RetAcbr.CStat).ToString.Replace("_", " ")
                End If
            End Using
        End If

        If BError <> "" Then
            DGCodes.AGESaveLog(Me.Name & "-ConsultaChave", RetPedido.Item2, BError)

        Else

            ' The insert parameters come from two sources: the Dialog text boxes selected for
            ' "insert" (excluding "u-"), plus the grid values below. @Cadastrado and @UserCad are
            ' not added here, so they must come from those controls.
            Dim Query As String = QueryInsEvento()

            Dim ctrlParameters As List(Of SqlParameter) = New List(Of SqlParameter)
            Dim Ctrls As IEnumerable(Of Control) = Me.Controls("Dialog").Controls.OfType(Of TextBox)
            Ctrls = OForm.Controls.SelectCtrls(Ctrls, "insert", False, {"u-"})
            Call DBSQL.Funcs.CtrlsParameters(Ctrls, ctrlParameters, False)

            With DGR
                ctrlParameters.Add(New SqlParameter("@PVendaNr", Aplicacao.DBNumber(.Cells("PVendaNr").Value)))
                ctrlParameters.Add(New SqlParameter("@ComprovanteTP", .Cells("ComprovanteTP").Value))
                ctrlParameters.Add(New SqlParameter("@ComprovanteSerie", .Cells("ComprovanteSerie").Value))
                ctrlParameters.Add(New SqlParameter("@ComprovanteNr", Aplicacao.DBNumber(.Cells("ComprovanteNr").Value)))
                ' Each event row is stored with ComprovanteTEmissao fixed at 1.
                ctrlParameters.Add(New SqlParameter("@ComprovanteTEmissao", 1))

            End With
            ' The ACBr reply is INI text. Each section whose name contains ProcEventoNFe carries
            ' one event's XML under the key "xml".
            Dim Cnfg As ACBrIniFile = ACBrIniFile.Parse(RetAcbr.Resposta.ToString)
            Dim Sections = From S In Cnfg
                           Where S.Name.Contains("ProcEventoNFe")
                           Select S
            Dim Eventos As List(Of ACBrIniSection) = Sections.ToList
            ' All element lookups must be qualified with this namespace, or Element and
            ' Descendants return nothing.
            Dim xnfe As XNamespace = "http://www.portalfiscal.inf.br/nfe"

            Try
                Dim Command As New SqlCommand
                Command.CommandText = Query
                Command.Connection = ETL.Global.SQLConnect
                Using CommandSql = Command
                    For Each ev In Eventos
                        Dim ParamEvt As List(Of SqlParameter) = New List(Of SqlParameter)
                        Dim eventoAcbr = XElement.Parse(ev.Item("xml").ToString)
                        Dim ResEvento = (From iev In eventoAcbr.Descendants(xnfe + "evento").Descendants(xnfe + "infEvento")
                                         Select iev).FirstOrDefault
                        ' XEvento is the detEvento of the event that was sent. XRetEvento below is
                        ' the infEvento of the tax authority's return, and it supplies the
                        ' protocol, type, sequence, time and status.
                        Dim XEvento = (From iev In eventoAcbr.Descendants(xnfe + "evento").Descendants(xnfe + "infEvento").Descendants(xnfe + "detEvento")
                                       Select iev).FirstOrDefault

                        Dim ResRetEvento = From iev In eventoAcbr.Descendants(xnfe + "retEvento").Descendants(xnfe + "infEvento")
                                           Select iev
                        Dim XRetEvento = ResRetEvento.FirstOrDefault

                        With XRetEvento
                            ParamEvt.Add(New SqlParameter("@ComprovanteProtocolo", .Element(xnfe + "nProt").Value))
                            ParamEvt.Add(New SqlParameter("@Evento", .Element(xnfe + "tpEvento").Value))
                            ParamEvt.Add(New SqlParameter("@Lote", .Element(xnfe + "nSeqEvento").Value))
                            ParamEvt.Add(New SqlParameter("@Data", CDate(.Element(xnfe + "dhRegEvento").Value).ToShortDateString))
                            ' The registration time is reduced to four digits. For example, 14:05
                            ' gives "1405", while @Data holds only the short date.
                            ParamEvt.Add(New SqlParameter("@Hora", CDate(.Element(xnfe + "dhRegEvento").Value).ToString("HHmm")))
                            ParamEvt.Add(New SqlParameter("@ComprovanteCStatus", .Element(xnfe + "cStat").Value))
                            Dim texto As String = ""
                            ' Type 110110 takes its text from xCorrecao and 110111 from xJust. Any
                            ' other type is stored with empty text.
                            Select Case .Element(xnfe + "tpEvento").Value
                                Case 110110
                                    texto = XEvento.Element(xnfe + "xCorrecao").Value
                                Case 110111
                                    texto = XEvento.Element(xnfe + "xJust").Value
                                Case Else

                            End Select
                            ParamEvt.Add(New SqlParameter("@Texto", texto))
                            ' The whole event XML is stored compressed, not the parsed fields.
                            ParamEvt.Add(New SqlParameter("@XML", AGECompress.StringCompressor.CompressString(eventoAcbr.ToString)))
                        End With

                        CommandSql.Parameters.AddRange((ctrlParameters.Concat(ParamEvt)).ToArray)

                        CommandSql.ExecuteNonQuery()

                        ' Clearing detaches the shared ctrlParameters objects, so they can be
                        ' added again for the next event without the "already contained"
                        ' exception.
                        CommandSql.Parameters.Clear()
                        ParamEvt.Clear()
                    Next
                End Using
            Catch ex As Exception
                DGCodes.AGESaveLog(Me.Name & "-ConsultaChave", "InsertEventos", ex.Message)
            End Try

            ctrlParameters.Clear()
        End If


        MessageBox.Show(RetPedido.Item2, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        If RetPedido.Item1 > 0 Then
            ' The search is rerun only when the status update changed a row, so the grid shows the
            ' new status.
            Call GetPesquisa(Me.Controls("Dialog").Controls("cmdPesquisar"))
        End If
        Return True
    End Function
    Private Function QueryInsEvento() As String
        Dim InsEvento As String = "Insert Into NFEventos(PVendaNr,ComprovanteTP,ComprovanteSerie,ComprovanteNr,ComprovanteProtocolo," &
                                        "Evento,ComprovanteTEmissao,Lote,Data,Hora,ComprovanteCStatus,Texto,XML,Cadastrado,UserCad)" &
                                        " Values(@PVendaNr,@ComprovanteTP,@ComprovanteSerie,@ComprovanteNr,@ComprovanteProtocolo," &
                                        "@Evento,@ComprovanteTEmissao,@Lote,@Data,@Hora,@ComprovanteCStatus,@Texto,@XML,@Cadastrado,@UserCad)"

        Dim StrQuery As New Text.StringBuilder(1024)
        ' The insert runs only when no NFEventos row already matches the order, document type,
        ' series, number, protocol and event type. This makes repeated queries of the same key
        ' idempotent.
        StrQuery.AppendLine("if Not Exists(Select Evento From NFEventos Where PVendaNr=@PVendaNr And ComprovanteTP=@ComprovanteTP")
        StrQuery.AppendLine(" And ComprovanteSerie=@ComprovanteSerie And ComprovanteNr=@ComprovanteNr And ComprovanteProtocolo=@ComprovanteProtocolo")
        StrQuery.AppendLine(String.Format(" And Evento=@Evento) {0}", InsEvento))
        Return StrQuery.ToString
    End Function
    Private Function GetPedido() As String
        Dim Qr() As String = DBSQL.Funcs.GetQuery(Me.Name, Me.Name, "getPedido")
        Return Qr(0)
    End Function
    Private Sub DesdobraParcelas()
        Dim DTBParc As New DataTable("Titulos")
        ' Both key filters are -1, so the query serves to give the table RCTitulos' column layout.
        ' Any row it returns is removed by the Rows.Clear below.
        DTBParc = DBSQL.Funcs.DTReturn(New List(Of SqlParameter), "Select * From RCTitulos Where ReceberNr=-1 And Parcela=-1", Nothing)
        With DTBParc
            For Each DC As DataColumn In .Columns
                ' All columns are made nullable so the installment rows built below can leave
                ' fields empty.
                DC.AllowDBNull = True
            Next
            Dim Rs() As String = {"VLReceber", "Saldo", "ValorReajustado"}
            For Each rs1 As String In Rs
                If Not .Columns.Contains(rs1) Then
                    ' These decimal columns are added only for the installment calculation and are
                    ' removed again once GeraReceber returns.
                    .Columns.Add(rs1, GetType(System.Decimal))
                    .Columns(rs1).AllowDBNull = True
                End If
            Next
            .Rows.Clear()
            Dim DGR As DataGridViewRow = FGrade.CurrentRow
            Dim Param As New List(Of SqlParameter)
            With Param
                .Add(New SqlParameter("@Serie", DGR.Cells("Serie").FormattedValue))
                .Add(New SqlParameter("@PedidoNr", CDec(DGR.Cells("PedidoNr").FormattedValue)))
            End With
            Dim DTBPedido As New DataTable
            Dim Query As String = GetPedido() & " where PV.Serie=@Serie and PV.PedidoNr=@PedidoNr"

            Using adptr As New SqlDataAdapter(Query, ETL.Global.SQLConnect)
                adptr.SelectCommand.Parameters.AddRange(Param.ToArray)
                adptr.Fill(DTBPedido)
            End Using
            Dim Parcela As New Financeira.Parcelas
            ' When the first due date is missing or earlier than the document date, it is
            ' recomputed from ComprovanteDT, UnidadePP and ParcelaP. The order query must return
            ' at least one row, because Rows(0) is read directly.
            If IsDBNull(DTBPedido.Rows(0).Item("DTPrimeira")) OrElse DTBPedido.Rows(0).Item("DTPrimeira") < DTBPedido.Rows(0).Item("ComprovanteDT") Then
                DTBPedido.Rows(0).Item("DTPrimeira") = Parcela.DiaPrimeira(DTBPedido.Rows(0).Item("ComprovanteDT"), DTBPedido.Rows(0).Item("UnidadePP"), DTBPedido.Rows(0).Item("ParcelaP"))
            End If
            If IsDBNull(DTBPedido.Rows(0).Item("VLEntrada")) Then
                ' A NULL down payment is treated as 0 before the installments are split.
                DTBPedido.Rows(0).Item("VLEntrada") = 0
            End If
            Parcela.BoomParcelas(DTBParc, DTBPedido.Rows(0), (DTBPedido.Rows(0)))
            Dim RetPedido As (Integer, String, String) = (0, "", "")
            ' GeraReceber returns a message in Item2, shown if not empty, and error detail in
            ' Item3, which is logged together with Item2.
            RetPedido = Pedidos.GeraReceber(DTBPedido.Rows(0), DTBParc)

            Dim Rem1 As String() = {"VLReceber", "Saldo", "ValorReajustado"}
            For Each rem2 As String In Rem1
                If .Columns.Contains(rem2) Then
                    .Columns.Remove(.Columns(rem2))
                End If
            Next
            If RetPedido.Item2 <> "" Then
                MessageBox.Show(RetPedido.Item2, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            If RetPedido.Item3 <> "" Then
                DGCodes.AGESaveLog(Me.Text, RetPedido.Item2, RetPedido.Item3)
            End If
        End With
    End Sub
    Private Function EscCompare(sender As Control, dgr As DataGridViewRow) As Boolean

        ' The button's text comes from the grid cell whose column matches the button's Name, and
        ' its tip comes from Descricao.
        sender.Text = dgr.Cells(sender.Name).FormattedValue
        CType(sender, Galdenix.Button).TipLabel = dgr.Cells("Descricao").FormattedValue
        ' Descricao is built in ShowCompare by turning underscores into spaces. Removing the
        ' spaces here turns "A B" into "AB", so CompareQuery must have a property with that name.
        ' Otherwise GetProperty returns Nothing and GetValue throws.
        Dim Symbol As String = dgr.Cells("Descricao").FormattedValue.ToString.Replace(" ", "")
        Dim Operadores As New AGEClass.CompareQuery
        Dim ClassType As Type = Operadores.GetType
        Dim dv As Object = ClassType.GetProperty(Symbol).GetValue(Operadores, Nothing)
        Me.Controls("Operador").Text = dv

        Return True
    End Function
    Private Function ShowCompare(sender As Galdenix.Button) As Boolean
        Dim Browse As New AGEClass.CompareSymbol
        Dim DTBSymbol As New DataTable
        Dim Ln As Integer = 0
        DTBSymbol.Columns.Add("Compara", GetType(System.String))
        DTBSymbol.Columns.Add("Descricao", GetType(System.String))
        ' Only read/write properties are listed. Each row pairs the property's value with its
        ' name, underscores shown as spaces.
        For Each prop As PropertyInfo In Browse.GetType.GetProperties.Where(Function(pi) pi.CanRead AndAlso pi.CanWrite)
            Dim ret As Object = prop.GetValue(Browse, Nothing)
            DTBSymbol.Rows.Add()
            DTBSymbol.Rows(Ln).Item("Compara") = ret
            DTBSymbol.Rows(Ln).Item("Descricao") = prop.Name.Replace("_", " ")
            Ln += 1
        Next
        ' The browse grid's layout is XML kept in the Tag of the GridStyle label.
        Dim xe As New XElement(XElement.Parse(CType(Me.Controls("GridStyle"), Label).Tag))
        Using Bws As New ETL.ETLBrowse() With {.ShowInTaskbar = False}
            Bws.ShowBrowse(sender, xe, DTBSymbol)
        End Using
        DTBSymbol.Clear()
        DTBSymbol.Dispose()
        Dim X As New XElement(XElement.Parse(Me.Tag.ToString))
        ' The outcome is read from the form's Tag XML, not from the browse. The result is True
        ' only when its choice attribute is exactly "true".
        Return X.Attribute("choice").Value = "true"
    End Function

    Private Sub PrintGrade()
        Dim currentcell As DataGridViewCell = FGrade.FirstDisplayedCell
        ' An empty grid has no displayed cell, so printing is skipped.
        If currentcell Is Nothing Then Return
        Dim Grd As New AGEPrinter.AGEPrint With {
            .GridPrint = FGrade,
            .GridTotal = dgHeader,
            .RowTotal = 0,
            .HeaderText = Me.Text,
            .HPrint = Me.Controls("HGrade").Text,
            .ExitLoop = currentcell.OwningColumn.Name
        }
        Grd.InitPrint()

    End Sub
    Private Function OrderTable(sender As Galdenix.Button) As Boolean
        Dim df As String = OForm.XETag.Attribute(sender, "defaultvalue")
        Dim refr As String = OForm.XETag.Attribute(sender, "friend")
        ' SortTable receives the button's defaultvalue attribute and returns a marker that becomes
        ' the button's tooltip.
        Dim mrk As String = SortTable(df)
        TTForm.SetToolTip(sender, mrk)
        ' The tooltip of the paired "friend" button is cleared, so only the last sort button used
        ' shows the marker.
        TTForm.SetToolTip(sender.Parent.Controls(refr), "")
        Return True
    End Function
    Private Sub VisiblePanels(ByVal notify As String)
        Dim Pnls1 = From CtrlF1 As Panel In _
                       Me.Controls("Result").Controls.OfType(Of Panel)()
                    Select CtrlF1

        Dim RecCtrls1 As IEnumerable(Of Control) = _
                   OForm.Controls.SelectCtrls(Pnls1, "relation", False, {notify})
        For Each CtrlF2 As Panel In (From CtrlF As Control In RecCtrls1 _
                                    Where CtrlF.Visible)
            With CtrlF2
                ' Each visible matching panel has its child controls cleared before it is hidden,
                ' so reopening it starts empty.
                OForm.Controls.ClearControls(.Controls.OfType(Of Control))
                CtrlF2.Visible = False
            End With
        Next


    End Sub

End Class
