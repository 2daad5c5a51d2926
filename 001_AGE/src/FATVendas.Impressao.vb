Imports ACBrLib.NFe
Imports System.Xml.Serialization
Imports ACBrLib.MDFe
Imports System.Data.SqlClient
Imports ACBrLib.Boleto
Imports ACBrLib.Core.DFe
Imports System.Runtime.CompilerServices

Partial Public Class FATVendas
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Cancels the receivable tied to an order in two lookups. The order's voucher type, series and
    ''' number are read from PedidoVenda, and those values then locate the ReceberNr. Each step that
    ''' finds nothing writes a log entry and stops without changing any data.
    ''' </summary>
    Private Sub DeleteReceber(rowPedido As DataRow)
        Dim PVIndex = "PVendaNr,NFESerie,NFeNr"
        Dim PVQuery = "Select ComprovanteTP,ComprovanteSerie,ComprovanteNr From PedidoVenda Where PVendaNr=@PVendaNr And Serie=@NFeSerie And PedidoNr=@NFeNr"
        Dim PVParams = StringDataRowParameters(PVIndex, {rowPedido}.ToList, False)
        Dim PVTable = New DataTable
        Using DA = New SqlDataAdapter(PVQuery, ETL.Global.SQLConnect)
            DA.SelectCommand.Parameters.AddRange(PVParams.ToArray)
            DA.Fill(PVTable)
        End Using
        If PVTable.Rows.Count > 0 Then
            Dim RCIndex = "PVendaNr,ComprovanteTP,ComprovanteSerie,ComprovanteNr"
            Dim RCQuery = "Select ReceberNr From Receber Where PVendaNr=@PVendaNr And ComprovanteTP=@ComprovanteTP And ComprovanteSerie=@ComprovanteSerie And ComprovanteNr=@ComprovanteNr"
            ' The second lookup takes its parameter values from the first PedidoVenda row found,
            ' so only that row's voucher is followed.
            Dim RCParams = StringDataRowParameters(RCIndex, {PVTable.Rows(0)}.ToList, False)
            Dim RCTable = New DataTable
            Using DA = New SqlDataAdapter(RCQuery, ETL.Global.SQLConnect)
                DA.SelectCommand.Parameters.AddRange(RCParams.ToArray)
                DA.Fill(RCTable)
            End Using
            If RCTable.Rows.Count > 0 Then
                ' The update marks the receivable as cancelled and adds a note to Referencia. SQL
                ' Server's concat treats a null Referencia as empty text, so Referencia "ABC" with
                ' Serie 1 and PedidoNr 55 becomes "ABC - Retorno 1 55".
                Dim UPDAT = "Update Receber Set Cancelado=1,Referencia=concat(Referencia,' - Retorno ',@Serie,' ',@PedidoNr) Where ReceberNr=@ReceberNr"
                Using cT = ETL.Global.SQLConnect.BeginTransaction
                    Using Cmd As New SqlCommand With {
            .CommandText = UPDAT,
            .Connection = ETL.Global.SQLConnect,
            .Transaction = cT}
                        Cmd.Parameters.AddWithValue("@Serie", rowPedido("Serie").ToString)
                        Cmd.Parameters.AddWithValue("@PedidoNr", rowPedido("PedidoNr").ToString)
                        ' Only the first ReceberNr returned is cancelled, even if the query
                        ' matched several rows.
                        Cmd.Parameters.AddWithValue("@ReceberNr", RCTable.Rows(0)(0))
                        Dim rowCount = Cmd.ExecuteNonQuery
                        ' The transaction is committed only when the update changed at least one
                        ' row. Otherwise it is rolled back and the attempt is logged with the
                        ' update text.
                        If rowCount > 0 Then
                            cT.Commit()
                        Else
                            cT.Rollback()
                            DGCodes.AGESaveLog("FATVendas-DeleteReceber", "Não foi possivel cancelar Receber", UPDAT)
                        End If
                    End Using
                End Using
            Else
                DGCodes.AGESaveLog("FATVendas-DeleteReceber", "Não encontrado ReceberNr.", RCQuery)
            End If
        Else
            DGCodes.AGESaveLog("FATVendas-DeleteReceber", "Não encontrada Chave de Retorno.", PVQuery)
        End If
    End Sub

    ''' <summary>
    ''' Prepares the focused control so that closing the form triggers no field logic. A TextBox
    ''' loses its Leave and validation handlers. A grid cell that is still being edited has its edit
    ''' cancelled before EndEdit, so the pending value is dropped rather than committed.
    ''' </summary>
    Private Sub CheckExitForm()
        If ActiveControl Is Nothing Then
            Exit Sub
        End If
        'Se este form não tiver Grid
        If Controls("dgDados") Is Nothing Then
            Exit Sub
        End If
        Select Case ActiveControl.GetType
            Case GetType(TextBox)
                RemoveHandler ActiveControl.Leave, AddressOf OForm.Funcs.TextLeave
                RemoveHandler ActiveControl.Validating, AddressOf OForm.Funcs.TextValidating
                RemoveHandler ActiveControl.Validated, AddressOf OForm.Funcs.TextValidated
            Case GetType(DataGridViewTextBoxEditingControl)
                DirectCast(ActiveControl, DataGridViewTextBoxEditingControl).EditingControlDataGridView.CancelEdit()
                DirectCast(ActiveControl, DataGridViewTextBoxEditingControl).EditingControlDataGridView.EndEdit()
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' CheckExitForm must run before Close, so the focused field's handlers are removed before
    ''' focus leaves it. Pending notices are cleared as well.
    ''' </summary>
    Private Function MeClose(sender As Galdenix.Button) As Boolean
        CheckExitForm()
        Noticia.Clear()
        Me.Close()
        Return True
    End Function

    ''' <summary>
    ''' Loads the sender's Browse query. The picker opens only when rows came back. The result is
    ''' True only if there were rows and, after the picker closes, the Browse element in the
    ''' sender's Tag has choice="true".
    ''' </summary>
    Private Function ShowDTBrowse(sender As Control) As Boolean
        Dim DT = New DataTable
        GetTable(sender, DT, New List(Of DataRow), "Browse")

        Dim boolReturn = DT.Rows.Count > 0
        If boolReturn Then
            Dim GridXE = New XElement(XElement.Parse(Controls("GridStyle").Tag))
            Dim FBrowse As New ETL.ETLBrowse
            FBrowse.ShowInTaskbar = False
            FBrowse.ShowBrowse(sender, GridXE, DT)
            FBrowse.Dispose()
            With New XElement(XElement.Parse(sender.Tag.ToString))
                boolReturn = .Element("Browse").Attribute("choice").Value = "true"
            End With
        End If
        DT.Clear()
        DT.Dispose()

        Return boolReturn
    End Function
    Private Sub ShowCertificado(sender As Galdenix.Button)
        My.Forms.FBrowse.BackDoor(sender, sender.Handle)
    End Sub

    ''' <summary>
    ''' The current order's Serie and PedidoNr are placed as defvalue in the Tags of those controls
    ''' while the report is built, then reset to empty so later actions do not inherit them.
    ''' </summary>
    Private Function EscReport(sender As Control, dgr As DataGridViewRow) As Boolean
        If dg.SelectedRows.Count = 0 Then Return False
        Cursor.Current = Cursors.WaitCursor
        Dim SerieXE = New XElement(XElement.Parse(Controls("Serie").Tag.ToString))
        SerieXE.SetAttributeValue("defvalue", dg.CurrentRow.Cells("Serie").FormattedValue)
        Controls("Serie").Tag = SerieXE.ToString
        Dim PedidoXE = New XElement(XElement.Parse(Controls("PedidoNr").Tag.ToString))
        PedidoXE.SetAttributeValue("defvalue", dg.CurrentRow.Cells("PedidoNr").FormattedValue)
        Controls("PedidoNr").Tag = PedidoXE.ToString
        ' The report name and its parameters are passed in one string separated by a tab, e.g.
        ' "R1", a tab, then "P1". The value is cleared again right after MontarReport.
        AGEDeclares.Mula.argReport = dgr.Cells("Report").FormattedValue & vbTab & dgr.Cells("Params").FormattedValue
        My.Forms.FReport.MontarReport(Controls, dgr, "", 1, "")
        AGEDeclares.Mula.argReport = ""
        My.Forms.FReport.Dispose()
        SerieXE.SetAttributeValue("defvalue", "")
        PedidoXE.SetAttributeValue("defvalue", "")
        Controls("Serie").Tag = SerieXE.ToString
        Controls("PedidoNr").Tag = PedidoXE.ToString
        Cursor.Current = Cursors.Default
        Return True
    End Function
    Private Function EscEtiqueta(sender As Control, dgr As DataGridViewRow) As Boolean
        If dg.SelectedRows.Count = 0 Then Return False

        ' The Query cell holds two values separated by a semicolon, passed to GetQuery as its
        ' second and third arguments. GetQuery returns the SQL text at index 0 and a
        ' comma-separated field list at index 1.
        Dim qqr = dgr.Cells("Query").FormattedValue.ToString.Split(";"c)
        Dim QQ = DBSQL.Funcs.GetQuery(Name, qqr(0), qqr(1))
        If QQ(0) = "" Then Return False
        QQ(0) = QQ(0).Replace("@EtiquetaNr", dgr.Cells("EtiquetaNr").Value)
        ' Each listed field name is swapped in as plain text. For example, a list "Serie,PedidoNr"
        ' replaces @Serie and @PedidoNr with the values of the first selected grid row.
        For Each w As String In QQ(1).Split(","c)
            QQ(0) = QQ(0).Replace($"@{w}", dg.SelectedRows(0).Cells(w).Value)
        Next
        ' dtEtiqueta carries a single row, the label number and the finished query, to the print
        ' dialog. CargaETQ reads it from there.
        dtEtiqueta = New DataTable
        dtEtiqueta.Columns.Add("EtiquetaNr", GetType(String))
        dtEtiqueta.Columns.Add("Query", GetType(String))
        dtEtiqueta.Rows.Add(dgr.Cells("EtiquetaNr").FormattedValue, QQ(0))
        My.Forms.PrintETQ.ShowDialog(Me)
        Return True
    End Function
    ''' <summary>
    ''' Reads row 0 of dtEtiqueta, so it depends on EscEtiqueta having filled that table before
    ''' PrintETQ loads.
    ''' </summary>
    Private Function CargaETQ(F As Form) As Boolean
        F.Controls("EtiquetaNr").Text = dtEtiqueta.Rows(0)("EtiquetaNr")
        F.Controls("Query").Text = dtEtiqueta.Rows(0)("Query")
        Return True
    End Function

    ''' <summary>
    ''' Prints bank slips for the grid rows that qualify. Steps: the ACBr slip list is emptied, the
    ''' output folder is checked for write access, the bank is set up from the first DTConta row,
    ''' titles are built from the filtered rows, and then they are printed.
    ''' </summary>
    Private Sub ACExecuteBoleto(acao As String)
        Dim BoletoPath = ""
        Cursor.Current = Cursors.WaitCursor

        ' Limpa a lista de Titulos
        AGEDeclares.ACBoleto.LimparLista()

        If Not OForm.Funcs.HasWritePermission(PastaBoleto & "CNABREM\") Then
            Exit Sub
        End If

        'Banco
        Financeira.Bancos.InitACBoleto(DTConta.Rows(0), AGEDeclares.ACBoleto)

        If AGEDeclares.ACBoleto Is Nothing Then
            Exit Sub
        End If

        ' Logos come from Recursos\Boletos under the application folder. The remittance folder is
        ' derived from the bank number and the account of the first DTConta row.
        AGEDeclares.ACBoleto.Config.Impressao.DirLogo = Application.StartupPath & "\Recursos\Boletos\"
        BoletoPath = Financeira.Bancos.InitPastaBoleto(PastaBoleto, DTConta.Rows(0)("Banco.Numero"), DTConta.Rows(0)("Conta.Conta"))

        AGEDeclares.ACBoleto.Config.Diretorio.DirArqRemessa = BoletoPath
        AGEDeclares.ACBoleto.SetDiretorioArquivo(PastaBoleto, "")

        'Panel ------------------------------------------------------------------------------------------
        Dim PnlXE = XElement.Parse(Controls("cmdReceber").Tag)
        ' A row qualifies when its FormaPagto is "boleto" in any letter case, GeraFatura is 1, and
        ' its status is Faturado or Faturado_Fora_Prazo.
        Dim dgrList = dg.Rows.OfType(Of DataGridViewRow).ToList.Where(Function(T) T.Cells("FormaPagto").FormattedValue.ToLower = "boleto" And T.Cells("GeraFatura").Value = 1 And (T.Cells("ComprovanteStatus").Value = AGENFe.Retorno.Faturado Or T.Cells("ComprovanteStatus").Value = AGENFe.Retorno.Faturado_Fora_Prazo)).Select(Function(Row) Row)
        Dim i As Integer
        If dgrList.Count = 0 Then
            MessageBox.Show($"Nenhum Boleto disponível para impressão{vbCr}Somente Status 'Faturado' e Forma Pagto 'Boleto', serão liberados para impressão", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            AGEDeclares.ACBoleto.LimparLista()
            Exit Sub
        End If
        ' The list is emptied again before the titles are included, so only the titles built here
        ' are printed.
        Dim ListBoletos As List(Of Titulo) = Financeira.Bancos.ACInitBoleto(AGEDeclares.ACBoleto, dgrList, DTConta.Rows(0), PnlXE, 1)
        If i >= 0 Then
            Dim MyTemp = Application.StartupPath & "\Temp\"
            Try
                AGEDeclares.ACBoleto.LimparLista()
                If ListBoletos.Count > 0 Then
                    AGEDeclares.ACBoleto.IncluirTitulos(ListBoletos.ToArray)
                    AGEDeclares.ACBoleto.Imprimir("")
                End If
            Catch ex As Exception
                MsgBox("Ocorreu um erro." & vbCr & ex.Message, MsgBoxStyle.Information, "Boletos")
                DGCodes.AGESaveLog("FATVendas-ACExecuteBoleto", "boleto", ex.Message)
            End Try
        End If
        AGEDeclares.ACBoleto.LimparLista()
        Cursor.Current = Cursors.Default
    End Sub

End Class
