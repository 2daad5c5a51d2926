Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Imports LandeDor
Imports Newtonsoft.Json
Imports System.Security.Cryptography
Imports FragsComps
Imports FragsCheck
Imports ACBrLib.Core.PosPrinter
Partial Public Class Cobranca
    Inherits Form

    ''' <summary>
    ''' Posts a bank fee inside the caller's transaction: it inserts a Bancomv movement and then
    ''' adds vTarifa to BancoConta.Saldo using the WBC clause. It returns the update's row count, or
    ''' 0 when no operation number was obtained or the insert added no row. BaixarNTitulos calls it
    ''' only for a negative Tarifa and passes a clause that begins with " Where ".
    ''' </summary>
    Private Function LancarTarifa(Trans As SqlTransaction, DTVencimento As String, vTarifa As Decimal, WBC As String, F As Form) As Integer
        LancarTarifa = 0
        Dim Retorno As (nLanc As Integer, SMovBanco As String, SUpdtBanco As String) = (0, "", "")
        ' ContarOperacao reserves a new operation number within Trans. A zero number ends the
        ' function with 0 before any control is changed.
        Retorno = ContarOperacao(Trans, "OPBancariaNr")
        If Retorno.nLanc = 0 Then Exit Function
        Dim nLanc As String = CStr(Retorno.nLanc)
        ' Favorecido shows the bank name for the duration of the insert, so the TRF.-tagged
        ' columns record the bank as payee. The Finally block puts the original text back even
        ' when a command throws.
        Dim Beneficiario As String = F.Controls.Item("Favorecido").Text
        F.Controls.Item("Favorecido").Text = F.Controls.Item("Banco").Text
        Dim CtrlIns As IEnumerable(Of Control) = clsForm.SelectCtrls(F.Controls, "insert", {"TRF."})
        Dim cmpInsert() As String = clsForm.ControlsInsert(CtrlIns, 2)
        ' The added names pair with the values in order: OPOrigem 0, OPBancariaNr nLanc,
        ' Lancamento and Compensacao both the due date as yyyyMMdd, OPCompensacao nLanc, and
        ' PVendaNr from the form. The fee is therefore always posted as compensated.
        cmpInsert(0) &= ",OPOrigem,OPBancariaNr,Lancamento,Compensacao,OPCompensacao,PVendaNr"
        cmpInsert(1) &= ",0," & nLanc & ",'" & CDate(DTVencimento).ToString("yyyyMMdd") & "'"
        cmpInsert(1) &= ",'" & CDate(DTVencimento).ToString("yyyyMMdd") & "'," & nLanc
        cmpInsert(1) &= "," & DBNumber(F.Controls.Item("PVendaNr").Text)
        Dim InsertSQL As String = "Insert Into Bancomv (" & cmpInsert(0) & ") Values(" & cmpInsert(1) & ")"
        Dim Movimento As New SqlCommand With {
                .CommandText = InsertSQL,
                .Connection = ETL.Global.SQLConnect,
                .Transaction = Trans
                }
        Try
            ' The row count is reused. The balance update runs only when the insert added a row,
            ' and its own count becomes the result.
            Retorno.nLanc = Movimento.ExecuteNonQuery
            If Retorno.nLanc > 0 Then
                ' vTarifa is added as given, so a negative fee lowers Saldo. IsNull lets an empty
                ' balance start from zero.
                Dim UpdateSQL As String = "UPDate BancoConta Set Saldo=IsNull(Saldo,0) +" & DBNumber(vTarifa) & WBC
                Movimento.CommandText = UpdateSQL
                Retorno.nLanc = Movimento.ExecuteNonQuery
            End If
        Finally
            Movimento.Dispose()
            F.Controls.Item("Favorecido").Text = Beneficiario
        End Try
        LancarTarifa = Retorno.nLanc
    End Function
    ''' <summary>
    ''' Builds the catalog key from the filter state. Each filled text box or checked check box adds
    ''' its notify value to a sum. With nAcao 0 the result is "sum_Visao", plus "CS" when AgruparNr
    ''' is filled. Any other nAcao returns the comma-terminated names of the contributing controls
    ''' instead, which getPesquisa stores when no query exists for the key.
    ''' </summary>
    Private Function NumberQuery(ByVal Visao As String, Optional nAcao As Integer = 0) As String
        NumberQuery = ""
        Dim cNumero As Double = 0
        Dim sCheck As String = ""
        Dim sItens As String = ""
        ' Only controls with TabIndex above 0 are inspected, and each of them must carry an XML
        ' Tag with a notify attribute. Those with notify above 0 are taken in tab order.
        Dim Ctrls = From Ctr As Control In Me.Controls.OfType(Of Control)()
                    Where Ctr.TabIndex > 0
                    Where Val(XElement.Parse(Ctr.Tag).Attribute("notify").Value) > 0
                    Order By Ctr.TabIndex
        ' AgruparNr's own number goes into the sum but not into the name list. Example: filled
        ' controls with notify 1 and 4, AgruparNr 16 and Visao "A" give "21_ACS".
        If Me.Controls.Item("AgruparNr").Text <> "" Then
            cNumero += CDbl(Me.Controls.Item("AgruparNr").Text)
            sCheck = "CS"
        End If
        For Each Ctr In Ctrls
            Dim cFonte As XElement = XElement.Parse(Ctr.Tag)
            Select Case True
                Case TypeOf Ctr Is TextBox
                    If Ctr.Text <> "" Then
                        cNumero += CDbl(cFonte.@notify)
                        sItens &= Ctr.Name & ","
                    End If
                Case TypeOf Ctr Is CheckBox
                    Dim Ctck As CheckBox = Ctr
                    If Ctck.Checked Then
                        cNumero += CDbl(cFonte.@notify)
                        sItens &= Ctr.Name & ","
                    End If
            End Select
        Next
        NumberQuery = IIf(nAcao = 0, CStr(cNumero) & "_" & Visao & sCheck, sItens)
    End Function
    ''' <summary>
    ''' Returns the form to its no-result state: default header, tools and grade commands off, "bo"
    ''' controls off, an empty grid bound to a new table, and an empty nPesquisa so later steps see
    ''' no active search.
    ''' </summary>
    Private Sub ResetPesquisa()
        Me.Controls.Item("HGrade").Text = "Cobrança"
        TTForm.SetToolTip(Me.Controls.Item("HGrade"), "")
        cmdsGrade(False)
        clsCtrls.EnabledControls(clsForm.SelectCtrls(Me.Controls, "relation", {"bo"}), False)
        dgHeader.Rows.Clear()
        dtPesquisa = New DataTable
        FGrade.DataSource = dtPesquisa
        nPesquisa = ""
    End Sub
    Private Sub getPesquisa(ByVal Visao As String)
        If Not CheckBDConect() Then Exit Sub
        TTForm.SetToolTip(cmdOrder, "")
        TTForm.SetToolTip(cmdOrderUp, "")
        TTForm.SetToolTip(cmdFiltro, "")
        clsCtrls.VisibleControls(clsForm.SelectCtrls(Me.Controls, "relation", {"gr"}), True)
        Dim Continuar As Boolean
        Dim SqlQuery As String
        Dim Retorno As String = ""
        ' The key selects the catalog row. curVisao is kept so TrocarProjetos and TrocarCDCs can
        ' repeat the same search.
        nPesquisa = NumberQuery(Visao)
        curVisao = Visao
        dtPesquisa = New DataTable
        dtTeclado = New DataTable
        SqlQuery = clsQuery.QueryModel
        SqlQuery = Replace(Replace(SqlQuery, ":Consulta:", "Cobranca"), ":Numero:", nPesquisa)
        dtTeclado = clsGetTable.DTReturn(SqlQuery, Nothing, ETL.Global.SQLConnect, True, True, Continuar)
        ' A failed read or an empty Query means no search is defined for this key. User -1000 gets
        ' the key on the clipboard, while other users have the key and its control list saved
        ' through AGESavePesquisas.
        If Not Continuar OrElse dtTeclado.Rows.Item(0).Item("Query").ToString = "" Then
            If EPC.UserNr = -1000 Then
                MsgBox("Consulta (" & nPesquisa & ") não disponível.", MsgBoxStyle.Information, "Catálogo de " & "Consulta")
                Clipboard.Clear()
                Clipboard.SetText(nPesquisa)
            Else
                MsgBox("Consulta (" & nPesquisa & ") não disponível.", MsgBoxStyle.Information, "Catálogo de " & "Consulta")
                Dim sItens As String = NumberQuery(Visao, 1)
                AGESavePesquisas(Me.Name, nPesquisa, sItens)
            End If
            ResetPesquisa()
        Else
            clsPesquisa = Nothing
            ' JSONParam holds the search settings. Properties absent from the JSON stay null until
            ' InitclsPesquisa empties the string ones.
            clsPesquisa = JsonConvert.
                            DeserializeObject(Of AGEClass.AGEPCobranca)(dtTeclado.Rows.Item(0).Item("JSONParam").ToString,
                                New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore})
            InitclsPesquisa()
            If clsPesquisa.msg <> "" Then
                MsgBox(clsPesquisa.msg, MsgBoxStyle.Information, "Catálogo de Consulta")
                ResetPesquisa()
            Else
                Dim clsValue As New AGEForms.AGEValue
                Retorno = dtTeclado.Rows.Item(0).Item("Query").ToString
                ' Placeholders delimited by ":" are filled from the controls named in Componentes.
                ' :xorder: is then replaced, ignoring case, by the configured order clause.
                Retorno = clsValue.ReplaceCtrlString(Me.Controls, Retorno, dtTeclado.Rows.Item(0).Item("Componentes").ToString, 1, ":")
                Retorno = Replace(Retorno, ":xorder:", clsPesquisa.xorder, , , CompareMethod.Text)
                dtTeclado.Clear()
                dtTeclado = Nothing
                If EPC.UserNr = -1000 Then
                    TTForm.SetToolTip(Me.Controls.Item("HGrade"), clsPesquisa.layout & " - " & nPesquisa)
                    Clipboard.Clear()
                    Clipboard.SetText(clsPesquisa.layout & " - " & nPesquisa)
                End If
                ' Each [ControlName] token in the header template is replaced, ignoring case, by
                ' that control's current text.
                For Each ctrPesquisa As Control In Me.Controls
                    clsPesquisa.header = Replace(clsPesquisa.header, "[" & ctrPesquisa.Name & "]", ctrPesquisa.Text, , , CompareMethod.Text)
                Next
                Me.Controls.Item("HGrade").Text = clsPesquisa.header
                Dim NotifyTF As Boolean = False
                ' layout names the grid's XML configuration. Without it the search stops with the
                ' commands disabled, but the grid keeps its previous data source.
                xmlGrade = OpenXElement(clsPesquisa.layout)
                If xmlGrade Is Nothing Then
                    MessageBox.Show("Configuração não encontrada.", lbCaption.Text,
                                    MessageBoxButtons.OK, MessageBoxIcon.None)
                    Me.Controls.Item("PVendaNr").Focus()
                    cmdsGrade(False)
                    clsCtrls.EnabledControls(clsForm.SelectCtrls(Me.Controls, "relation", {"bo"}), False)
                    dgHeader.Rows.Clear()
                    nPesquisa = ""
                Else
                    ' The swap buttons stay off while the grid reloads. TFTrocas turns them back
                    ' on according to the new columns.
                    FalseTrocas()
                    dtPesquisa = New DataTable
                    dtPesquisa = clsGetTable.DTReturn(Retorno, Nothing, ETL.Global.SQLConnect, True, True, Continuar)
                    ' A false Continuar means the query gave no usable result. The message is
                    ' skipped while CRBaixa has a window handle.
                    If Not Continuar Then
                        If Not CRBaixa.IsHandleCreated Then
                            MessageBox.Show("Nenhum resultado encontrado!.", "Pesquisa " & "Cobrança",
                                        MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End If
                        Me.Controls.Item("Ate").Focus()
                        ResetPesquisa()
                    Else
                        ' Unbinding and clearing first drops the previous search's columns, so
                        ' FMTDataSource formats only the new set.
                        FGrade.DataSource = Nothing
                        FGrade.Rows.Clear()
                        FGrade.Columns.Clear()
                        FGrade.DataSource = dtPesquisa
                        clsDGV.FMTDataSource(FGrade, xmlGrade, 1, DataGridViewColumnSortMode.NotSortable, 0)
                        dgHeader.Rows.Clear()
                        dgHeader.Columns.Clear()
                        ' dgHeader receives clones of the grid columns, so its single totals row
                        ' lines up with FGrade column by column.
                        For Each col As DataGridViewColumn In FGrade.Columns
                            dgHeader.Columns.Add(col.Clone)
                        Next
                        clsDGV.FMTDataSource(dgHeader, xmlGrade, 1, DataGridViewColumnSortMode.NotSortable, 0)
                        dgHeader.Rows.Add(1)
                        clsCtrls.EnabledControls(clsForm.SelectCtrls(Me.Controls, "relation", {"tools"}), True)
                        cmdReceber.Enabled = Not dtPesquisa.Columns.Item("ReceberNr") Is Nothing
                        cmdReport.Enabled = clsPesquisa.report <> ""
                        cmdAcordo.Enabled = clsPesquisa.acordo
                        cmdProtestar.Enabled = clsPesquisa.protesto
                        cmdBaixarS.Enabled = clsPesquisa.baixa
                        clsCtrls.EnabledControls(clsForm.SelectCtrls(Me.Controls, "relation", {"bo"}), clsPesquisa.boleto)
                        If Not String.IsNullOrEmpty(clsPesquisa.fixedcol) Then
                            FGrade.Columns.Item(clsPesquisa.fixedcol).Frozen = True
                            dgHeader.Columns.Item(clsPesquisa.fixedcol).Frozen = True
                            If Not String.IsNullOrEmpty(clsPesquisa.fixedcaption) Then
                                dgHeader.Columns.Item(clsPesquisa.fixedcol).HeaderText = clsPesquisa.fixedcaption
                            End If
                        End If
                        ' changecols is a flat list of name and width-delta pairs. Example:
                        ' {"Valor","20"} widens Valor by 20 in both grids and writes the new width
                        ' into the header tag, so later reads of the tag see it.
                        If Not (clsPesquisa.changecols Is Nothing) AndAlso clsPesquisa.changecols.Count > 0 Then
                            Dim nChange As Integer = 0
                            For i As Integer = 0 To clsPesquisa.changecols.Count - 1 Step 2
                                nChange = CInt(clsPesquisa.changecols.Item(i + 1))
                                FGrade.Columns.Item(clsPesquisa.changecols.Item(i)).Width += nChange
                                dgHeader.Columns.Item(clsPesquisa.changecols.Item(i)).Width += nChange
                                Dim xHeader As XElement = XElement.Parse(FGrade.Columns.Item(clsPesquisa.changecols.Item(i)).HeaderCell.Tag)
                                xHeader.@width = FGrade.Columns.Item(clsPesquisa.changecols.Item(i)).Width
                                FGrade.Columns.Item(clsPesquisa.changecols.Item(i)).HeaderCell.Tag = xHeader.ToString
                                dgHeader.Columns.Item(clsPesquisa.changecols.Item(i)).Tag = xHeader.ToString
                            Next
                        End If
                        ' novisible is a comma-separated list of columns to hide in both grids.
                        ' Every name must exist in both.
                        If Not String.IsNullOrEmpty(clsPesquisa.novisible) Then
                            Dim aCols() As String = clsPesquisa.novisible.Split(",")
                            For i As Integer = 0 To aCols.Count - 1
                                FGrade.Columns.Item(aCols(i)).Visible = False
                                dgHeader.Columns.Item(aCols(i)).Visible = False
                            Next
                            aCols = Nothing
                        End If
                        TFTrocas()
                        ' Columns whose notify is 1, 2 or 3 are summed into dgHeader's only row.
                        If clsPesquisa.rowtotal > 0 And dtPesquisa.Rows.Count > 0 Then
                            Dim ColsTotal = clsDGV.SelectCols(FGrade, "notify", {"1", "2", "3"})
                            clsDGV.SumDGVDataSource(dtPesquisa, ColsTotal, dgHeader.Rows(0), "notify")
                        End If
                        FinalPesquisa()
                    End If
                End If
            End If
            ' After a reset nPesquisa is empty, so PesquisaNr is cleared as well.
            Me.Controls.Item("PesquisaNr").Text = nPesquisa
            Retorno = ""
        End If
    End Sub
    ''' <summary>
    ''' Uses reflection to set every public property of clsPesquisa that is null and typed String to
    ''' "". getPesquisa can then compare msg, report, header and the other strings with "" without a
    ''' null check. Other null properties keep their value.
    ''' </summary>
    Private Sub InitclsPesquisa()
        Dim tp As Type = clsPesquisa.GetType
        Dim pis() As System.Reflection.PropertyInfo = tp.GetProperties
        For Each pi As System.Reflection.PropertyInfo In pis
            Dim ObjProp As Object = pi.GetValue(clsPesquisa, Nothing)
            If ObjProp Is Nothing Then
                Select Case pi.PropertyType
                    Case Is = GetType(String)
                        pi.SetValue(clsPesquisa, "")
                    Case Is = GetType(Integer)
                        pi.SetValue(clsPesquisa, 0)
                    Case Else
                        Mula.var = ""
                End Select
            End If
        Next
    End Sub
    ''' <summary>
    ''' Switches the tools and grade controls together, while "boleto" controls are turned off
    ''' whatever TF is.
    ''' </summary>
    Private Sub cmdsGrade(ByVal TF As Boolean)
        clsCtrls.EnabledControls(clsForm.SelectCtrls(Me.Controls, "relation", {"tools", "grade"}), TF)
        clsCtrls.EnabledControls(clsForm.SelectCtrls(Me.Controls, "relation", {"boleto"}), False)
    End Sub
    ''' <summary>
    ''' Finishes a load. It applies colresize, focuses the grid and selects row 0 in column nCol, or
    ''' in the first visible column when nCol is -1. It then aligns dgHeader's scroll with the grid
    ''' and paints each layout column whose backcolor is not "Transparent". The grid needs at least
    ''' one visible column for First to succeed.
    ''' </summary>
    Private Sub FinalPesquisa(Optional nCol As Integer = -1)
        If Not String.IsNullOrEmpty(clsPesquisa.colresize) Then ResizeCol()
        Dim Col0 As DataGridViewColumn = MeGrid.Grid.VisibleColumnsOf(FGrade).First
        FGrade.Focus()
        If dtPesquisa.Rows.Count > 0 Then
            If nCol > -1 Then
                FGrade.CurrentCell = FGrade.Item(nCol, 0)
            Else
                FGrade.CurrentCell = FGrade.Item(Col0.Index, 0)
            End If
            FGrade.CurrentCell.Selected = True
        End If
        dgHeader.HorizontalScrollingOffset = FGrade.HorizontalScrollingOffset
        dgHeader.ClearSelection()
        Dim cols = From xCols As XElement In xmlGrade.Elements.OfType(Of XElement)()
                   Where xCols.@backcolor <> "Transparent"
        ' backcolor is read as an HTML color. Each datafield must name a column in both grids, and
        ' every grid row is painted, so the cost grows with the row count.
        If cols.Count > 0 Then
            For Each Col In cols
                dgHeader.Columns.Item(Col.@datafield).HeaderCell.Style.BackColor = Drawing.ColorTranslator.FromHtml(Col.@backcolor)
            Next
            For Each dgrHeader As DataGridViewRow In dgHeader.Rows
                For Each Col In cols
                    dgrHeader.Cells.Item(Col.@datafield).Style.BackColor = Drawing.ColorTranslator.FromHtml(Col.@backcolor)
                Next
            Next
            For Each dgrGrade As DataGridViewRow In FGrade.Rows
                For Each Col In cols
                    dgrGrade.Cells.Item(Col.@datafield).Style.BackColor = Drawing.ColorTranslator.FromHtml(Col.@backcolor)
                Next
            Next
        End If
    End Sub
    ''' <summary>
    ''' Fits the colresize column and the header strip to the grid's vertical scrollbar. The grid
    ''' must contain a VScrollBar control, because SingleOrDefault returns Nothing otherwise.
    ''' </summary>
    Private Sub ResizeCol()
        Dim nBarr As Integer
        Dim vScroll1 As VScrollBar = FGrade.Controls.OfType(Of VScrollBar).SingleOrDefault
        Dim hScroll1 As HScrollBar = FGrade.Controls.OfType(Of HScrollBar).SingleOrDefault
        Dim xCol As XElement = XElement.Parse(FGrade.Columns(clsPesquisa.colresize).HeaderCell.Tag)
        ' CInt(True) is -1, so a visible bar subtracts its width. Example: tag width 300 and a
        ' visible bar of 17 give 283, and a hidden bar leaves 300.
        FGrade.Columns(clsPesquisa.colresize).Width = CDec(xCol.@width) + vScroll1.Width * CInt(vScroll1.Visible)
        ' nBarr is the bar width when the bar is visible and 0 otherwise.
        nBarr = vScroll1.Width * Math.Abs(-(vScroll1.Visible))
        With dgHeader
            .Width = wHeader
            lbVBar.BringToFront()
            lbVbarx.BringToFront()
            ' The header is narrowed by nBarr from the full width wHeader so it ends above the
            ' scrollbar. lbVBar and lbVbarx then fill that gap at its right edge and show only
            ' while the bar does.
            .Width = wHeader - nBarr
            .Columns(clsPesquisa.colresize).Width = FGrade.Columns(clsPesquisa.colresize).Width
            lbVBar.Size = New Size(vScroll1.Width - 1, .Height - 1)
            lbVBar.Location = New Point(.Left + wHeader + 1 - vScroll1.Width, .Top + 0)
            lbVbarx.Size = New Size(1, lbVBar.Size.Height - 1)
            lbVbarx.Location = New Point(lbVBar.Location.X - 1, lbVBar.Location.Y)
            lbVBar.Visible = vScroll1.Visible
            lbVbarx.Visible = vScroll1.Visible
        End With
    End Sub

    ''' <summary>
    ''' Returns 1 when every selected row has an e-mail. It returns 0 at the first row without one,
    ''' after naming that row's Colaborador in a message. With no rows selected the result is 1.
    ''' </summary>
    Private Function VDEMail() As Integer
        VDEMail = 0
        Dim nMail As Boolean = True
        With FGrade
            VDEMail = 1
            For Each DrV As DataGridViewRow In .SelectedRows
                ' Convert.ToString turns Nothing and DBNull into "", so an empty cell counts as a
                ' missing e-mail.
                If Convert.ToString(DrV.Cells.Item("EMails").Value) = "" Then
                    MsgBox("Colaborador.: " & DrV.Cells.Item("Colaborador").Value & Chr(13) & "Não possui e-mail " & "cadastrado.", MsgBoxStyle.Information, "BOLETOS")
                    VDEMail = 0
                    Exit For
                End If
            Next
        End With
    End Function
End Class
