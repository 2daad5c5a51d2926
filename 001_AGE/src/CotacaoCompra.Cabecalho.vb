' Handles the header of a purchase quotation form. Handlers that receive a looked-up DataTable
' load a quotation, company, supplier or plan into the form's controls and into the cached tables
' dtPedido, dtAdqui, dtRemet and dtPlano, then re-check the operation's events; those events
' enable or blank the billing fields. Date handlers keep the issue date, first instalment and
' delivery forecast in order and recheck item lead times. Grid handlers keep dtItens in step with
' the grid and recompute totals. StringMatch supplies the regex test that the form uses to pick
' controls by their Tag.
Imports System.Data.SqlClient
Imports AGE.Aplicacao
Imports AGE.BasesGlobal
Imports AGE.Negocios
Imports AGE.My.Resources

Partial Public Class CotacaoCompra
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Refuses the checkbox when the row has no product: the value is reset to False and False is
    ''' returned. Otherwise the edited value is stored in IndTot of the dtItens row at the current
    ''' grid index minus nRowItens, because the grid rows before nRowItens have no item row. For
    ''' example, with nRowItens = 1, grid row 3 maps to item 2.
    ''' </summary>
    Private Function PosIndTot(ByVal sender As DataGridViewCell _
    , ByVal dgr As DataGridViewRow) As Boolean
        If dgr.Cells("ProdutoNr").FormattedValue = "" Then
            sender.Value = False
            FGrade.RefreshEdit()
            Return False
        End If
        Dim IndRow As Integer = FGrade.CurrentRow.Index
        dtItens.AsEnumerable.ElementAtOrDefault(IndRow - nRowItens)("IndTot") = sender.EditedFormattedValue
        ' Totals are recomputed only after the flag is stored, so they see the new value.
        SumMercadoria()
        CalcValorPedido()
        Return True
    End Function

    ''' <summary>
    ''' True when every control that SelectCtrls picks for "insert" with "ev." has text. If no
    ''' control is picked, All yields True.
    ''' </summary>
    Private Function GetEventoPronto() As Boolean
        Dim AllPreenchidos = From X In OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", _
        False, "ev.")
        Return AllPreenchidos.All(Function(X) X.Text <> "")
    End Function
    ''' <summary>
    ''' Re-runs the event check and refreshes the items: mode 1 when the company field sent it, mode
    ''' 2 for any other sender. The event result is ignored and True is always returned.
    ''' </summary>
    Private Function GetEvento(ByVal sender As TextBox) As Boolean
        GetEventos(sender)
        Select Case sender.Name.ToLower
            Case "pvendanr"
                RefreshItens(1)
            Case Else
                RefreshItens(2)
        End Select
        Return True
    End Function
    ''' <summary>
    ''' Returns False while CotacaoNr carries a notice, and True without any lookup while some event
    ''' key field is still empty. Once all are filled, the events are fetched by OperacaoNr: a found
    ''' row applies billing status, and no row shows a notice and returns False.
    ''' </summary>
    Private Function GetEventos(ByVal sender As TextBox) As Boolean
        If Noticia.GetError(Me.Controls("CotacaoNr")) <> "" Then Return False
        SetGrupo()
        Dim EventoPronto = GetEventoPronto()
        If Not EventoPronto Then Return True
        GetTable(Me.Controls("OperacaoNr"), dtEventos, "Get")
        If dtEventos.Rows.Count > 0 Then
            StatusPagamentos()
        Else
            ' MovimentoNr "0" reads as Entrada; any other value reads as Devolução.
            Dim strMovimento = "Movimento: " & IIf(Me.Controls("MovimentoNr").Text = "0", "Entrada", "Devolução")
            ShowNoticia(Me.Controls("Operacao"), strMovimento & vbCr &
                        "Operação.....: " & Me.Controls("Operacao").Text & " - Uso: " & Me.Controls("Uso").Text & vbCr &
                        "Não definido em Operação Eventos")
            EventoPronto = False
        End If
        Return EventoPronto
    End Function
    ''' <summary>
    ''' The relation attributes in the Plano and FormaPagto tags select the billing controls.
    ''' GeraFatura = 1 in the first event row enables them. Otherwise they are disabled and blanked,
    ''' and Plano and FormaPagtoNr get nullvalue "1" so they may stay empty. dtEventos must hold at
    ''' least one row.
    ''' </summary>
    Private Sub StatusPagamentos()
        Dim attPlano = XElement.Parse(CStr(Me.Controls("Plano").Tag)).Attribute("relation").Value.ToString
        Dim attFormaPagto = XElement.Parse(CStr(Me.Controls("FormaPagto").Tag)).Attribute("relation").Value.ToString

        Dim CtrlFaturas = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "relation", False, attPlano, attFormaPagto)
        Dim GeraFatura As Boolean = (dtEventos.Rows(0).Item("GeraFatura") = 1)
        For Each T As Control In CtrlFaturas
            T.Enabled = GeraFatura
            T.Text = IIf(Not GeraFatura, "", T.Text)
        Next
        OForm.XETag.SetAttribute(Me.Controls("Plano"), "nullvalue", IIf(Not GeraFatura, "1", "0"))
        OForm.XETag.SetAttribute(Me.Controls("FormaPagtoNr"), "nullvalue", IIf(Not GeraFatura, "1", "0"))
        Noticia.SetError(Me.Controls("Operacao"), "")
    End Sub
    ''' <summary>
    ''' Points the Qtde header's focusfound attribute at PrecoVendido; the tag holds XML text, so it
    ''' is parsed and written back as a string.
    ''' </summary>
    Private Sub InitGradeRows(ByVal nRows As Integer)
        With FGrade
            Dim XEFocusFound = XElement.Parse(.Columns("Qtde").HeaderCell.Tag)
            XEFocusFound.@focusfound = "PrecoVendido"
            .Columns("Qtde").HeaderCell.Tag = XEFocusFound.ToString
            .Columns("Qtde").HeaderText = "Qtde"
        End With
    End Sub

    ''' <summary>
    ''' Loads an existing quotation. It clears notices, every panel's controls and the document
    ''' grid, then fills the header controls and the page-1 delivery controls in tab order from the
    ''' first row. Next it seeds dtAdqui, dtRemet and dtPlano with one row each from the quotation,
    ''' so later look-ups see what a fresh selection would give. Finally it checks events and loads
    ''' items; if the item load fails, the order is cleared and False is returned.
    ''' </summary>
    Private Function PosCotacaoNr(ByVal sender As TextBox, ByVal dt As DataTable) As Boolean

        Noticia.Clear()
        OForm.ext.LoadMoment(Me, True)
        For Each P As Panel In Me.Controls.OfType(Of Panel)
            OForm.Controls.ClearControls(P.Controls.OfType(Of Control))
        Next
        fgDocs.Rows.Clear()

        Dim Val As Boolean = True
        With dt
            Dim Cotacao As Decimal = CDec(.Rows(0)("CotacaoNr"))

            Dim CtrlCab = Me.Controls.OfType(Of Control)().ToList.Where(Function(Ctr) CBool(CStr(Ctr.Tag).IsMatch("#{tab=TabComercialCab}"))).OrderBy(Function(Ctr)
                                                                                                                                                         Return Ctr.TabIndex
                                                                                                                                                     End Function)

            Dim CtrlEnter = Me.Controls("dkEntrega").Controls("BEntrega").Controls.OfType(Of Control).ToList.Where(Function(Ctr)
                                                                                                                       Return CBool(CStr(Ctr.Tag).IsMatch("#{Page=1}"))
                                                                                                                   End Function).OrderBy(Function(Ctr)
                                                                                                                                             Return Ctr.TabIndex
                                                                                                                                         End Function)
            OForm.Funcs.DROfControls(CtrlCab.Concat(CtrlEnter), .Rows(0))
            Try
                dtPedido = New DataTable
                ' Copied before dt is disposed on the next line, so dtPedido keeps the rows.
                dtPedido = dt.Copy
                dt.Dispose()
                ' The schema is fetched only while the table has no columns; afterwards only its
                ' rows are replaced.
                If dtAdqui.Columns.Count = 0 Then GetTable(Me.Controls("PVendaNr"), dtAdqui, "Get")
                dtAdqui.Rows.Clear()
                Dim drAdqui As DataRow = dtAdqui.NewRow
                dtrowTodtrow(dtPedido.Rows(0), drAdqui, False)
                dtAdqui.Rows.Add(drAdqui)
                If dtRemet.Columns.Count = 0 Then
                    GetTable(Me.Controls("ColaboradorNr"), dtRemet, "Get")
                    ' Runs only right after the schema is first loaded; the relaxed AllowDBNull
                    ' settings stay on the columns across later Rows.Clear calls.
                    RemetPlanoNulls()
                End If
                dtRemet.Rows.Clear()
                Dim drRemet As DataRow = dtRemet.NewRow
                dtrowTodtrow(dtPedido.Rows(0), drRemet, False)
                dtRemet.Rows.Add(drRemet)
                Me.Controls("FEndereco").Text = dtRemet.Rows(0)("FEndereco").ToString
                ' A plan row is kept only while a plan is shown; otherwise dtPlano is emptied but
                ' keeps its schema.
                If Me.Controls("Plano").Text <> "" Then
                    If dtPlano.Columns.Count = 0 Then GetTable(Me.Controls("Plano"), dtPlano, "Get")
                    dtPlano.Rows.Clear()
                    Dim drPlano As DataRow = dtPlano.NewRow
                    dtrowTodtrow(dtPedido.Rows(0), drPlano, False)
                    dtPlano.Rows.Add(drPlano)
                Else
                    dtPlano.Rows.Clear()
                End If
            Catch ex As Exception
                MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                Return False
            End Try
            GetEventos(Me.Controls("CotacaoNr"))

            ' Grid enter/leave handling stays off during the item load and is turned back on only
            ' when the load succeeds.
            FGrade.EnterLeave = False
            If GetItens(0) Then
                InitGradeRows(0)
                ' Only movement "0" gets tooltips; "2" and other values add none.
                Select Case (Me.Controls("MovimentoNr").Text)
                    Case "0"
                        SetToolTips()
                    Case "2"
                End Select
                TTipForm.SetToolTip(Me.Controls("Colaborador"), Me.Controls("CNPJCPF").Text)
                TTipForm.SetToolTip(Me.Controls("CDC"), dtPedido.Rows(0)("DSCDC").ToString)
                TTipForm.SetToolTip(Me.Controls("Projeto"), dtPedido.Rows(0)("DSProjeto").ToString)
                Val = True
                FGrade.EnterLeave = True
            Else
                ClearPedido(sender)
                Val = False
            End If
        End With
        Return Val
    End Function

    ''' <summary>
    ''' An empty field does nothing. The header controls are enabled only when CotacaoNr has no
    ''' notice, while the commercial, tax and report buttons are enabled either way. ModoInsert
    ''' becomes 2 when dtPedido holds rows and 0 otherwise. The grid's current cell then moves to
    ''' the first displayed column on row 1 or later, never row 0: current row 0 becomes 1, and row
    ''' 4 stays 4.
    ''' </summary>
    Private Sub TrueCotacaoNr(ByVal sender As TextBox)
        If sender.Text = "" Then Return
        Dim hasNoticia = (Noticia.GetError(sender) <> "")
        Dim CtrlEnablesCotacao = Me.Controls.OfType(Of Control).Where(Function(x As Control)
                                                                          Return CStr(x.Tag).IsMatch("{tab=TabComercialCab}")
                                                                      End Function).ToList
        For Each Ctrl As Control In CtrlEnablesCotacao
            Ctrl.Enabled = Not hasNoticia
        Next
        For Each Bname As String In {"cmdComercial", "cmdTributario"}
            Me.Controls(Bname).Enabled = True
        Next
        Me.Controls("cmdReport").Enabled = True
        CheckTransporte()
        If Not hasNoticia Then
            StatusPagamentos()
        End If

        SetbrVisoes(Me.Controls("cmdComercial"))
        CType(Me.Controls("ContribuinteICMS"), Galdenix.Check).Enabled = False

        Dim CanDelete As Boolean = False
        clsPerson.ModoInsert = 0
        If dtPedido.Rows.Count = 0 Then
        Else
            clsPerson.ModoInsert = 2 '-Insert
        End If
        With FGrade
            Dim LCurrentCell = .CurrentCell
            If LCurrentCell Is Nothing Then
                .CurrentCell = .Item(.FirstDisplayedCell.ColumnIndex, 1)
            Else
                Dim Line As Integer = IIf(LCurrentCell.RowIndex = 0, 1, LCurrentCell.RowIndex)
                .CurrentCell = .Item(.FirstDisplayedCell.ColumnIndex, Line)
            End If
        End With
    End Sub
    ''' <summary>
    ''' Enables the controls tagged with notify ".en." only when Transporte is not "9" and CotacaoNr
    ''' has no notice; otherwise they are disabled.
    ''' </summary>
    Private Sub CheckTransporte()
        Dim hasNoticia = (Noticia.GetError(Me.Controls("CotacaoNr")) <> "")
        Dim isEnableNoticia = (Me.Controls("Transporte").Text <> "9" And Not hasNoticia)
        Dim AttNotify = ".en."

        Dim CtrlTransportadora = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "notify", False, AttNotify)
        For Each T As Control In CtrlTransportadora
            T.Enabled = isEnableNoticia
        Next
    End Sub
    Private Function SetTips(ByVal sender As Control, ByVal Tip As String) As Boolean
        TTipForm.SetToolTip(sender, Tip)
        Return True
    End Function
    ''' <summary>
    ''' Clears the field's relation and its tooltip.
    ''' </summary>
    Private Function ClearSenderTip(ByVal sender As TextBox) As Boolean
        ClearRelation(sender)
        TTipForm.SetToolTip(sender, "")
        Return True
    End Function

    ''' <summary>
    ''' Lets these dtRemet columns hold DBNull, so a supplier row without plan or payment data can
    ''' be added. Each listed column must exist in dtRemet.
    ''' </summary>
    Private Sub RemetPlanoNulls()
        For Each C As String In {"Plano", "FormaPagtoNr", _
                           "Descricao", "Qtde", "Unidade", _
                           "Ocorrencias", "ParcelaP", "UnidadePP"}
            dtRemet.Columns(C).AllowDBNull = True
        Next
    End Sub
    ''' <summary>
    ''' The company of a new quotation is its acquirer (dtAdqui), which the item look-ups and taxes
    ''' read; its columns fill the same-named fields, the delivery panel's too.
    ''' </summary>
    Private Function PosPVendaNr(ByVal sender As TextBox, ByVal dt As DataTable) As Boolean
        ' A copy, so dtAdqui does not share rows with the caller's table; only controls with a
        ' Tag, including those in the delivery panel, are filled.
        dtAdqui = dt.Copy
        Dim CtrlAdqui = Me.Controls.OfType(Of Control).Concat(Me.Controls("dkEntrega").Controls("BEntrega").Controls.OfType(Of Control)).Where(Function(Ctr) Ctr.Tag IsNot Nothing)
        OForm.Funcs.DROfControls(CtrlAdqui, dt.Rows(0))
        GetEvento(sender)
        Return True
    End Function
    ''' <summary>
    ''' Clears the tooltips first. A supplier with Suspenso = 1 gets a notice and False, and the
    ''' fields are left as they were. Otherwise the TabRemetente controls are filled, the transport
    ''' relation is cleared, a copy goes to dtRemet and the events are re-checked. Then the
    ''' supplier's plan is fetched, and every control named like a dtPlano column is filled. A buyer
    ''' with Suspensoe = 1 gets a notice on CompradorNr, but True is still returned.
    ''' </summary>
    Private Function PosColaboradorNr(ByVal sender As TextBox, ByVal dt As DataTable) As Boolean

        TTipForm.SetToolTip(Me.Controls("Colaborador"), "")
        TTipForm.SetToolTip(Me.Controls("CDC"), "")
        Dim Val As Boolean = False
        With dt
            Dim XEL As XElement = New XElement(XElement.Parse(sender.Tag.ToString))
            If .Rows(0)("Suspenso") = 1 Then
                ShowNoticia(sender, "Fornecedor suspenso.")
            Else

                Dim CtrlColab = Me.Controls.OfType(Of Control).ToList.Where(Function(Ctr) CBool(CStr(Ctr.Tag).IsMatch("#{tab=TabRemetente}"))).OrderBy(Function(Ctr)
                                                                                                                                                            Return Ctr.TabIndex
                                                                                                                                                        End Function)
                OForm.Funcs.DROfControls(CtrlColab, .Rows(0))
                ClearRelationTransporte()
                dtRemet = .Copy
                RemetPlanoNulls()
                GetEvento(sender)

                GetTable(Me.Controls("Plano"), dtPlano, "Get")
                If dtPlano.Rows.Count > 0 Then

                    ' Columns with no same-named control are skipped.
                    Dim CtrlComl = (From T In dtPlano.Columns
                                    Where Me.Controls(T.ColumnName) IsNot Nothing
                                    Select Me.Controls(T.ColumnName)).Cast(Of Control).ToList
                    OForm.Funcs.DROfControls(CtrlComl, dtPlano.Rows(0))

                End If
                TTipForm.SetToolTip(Me.Controls("Colaborador"), Me.Controls("CNPJCPF").Text)

                TTipForm.SetToolTip(Me.Controls("CDC"), dt.Rows(0)("DSCDC").ToString)


                If .Rows(0)("Suspensoe") = 1 Then
                    ShowNoticia(Me.Controls("CompradorNr"), "Comprador suspenso.")
                End If
                Val = True
            End If
        End With
        Return Val
    End Function

    ''' <summary>
    ''' An empty field receives the current time, formatted with the Tag's format and with the Tag's
    ''' unformat characters removed.
    ''' </summary>
    Private Function enterEmitidoem(ByVal sender As Control) As Boolean
        If sender.Text = "" Then
            Dim XEL As XElement = New XElement(XElement.Parse(CStr(sender.Tag)))
            sender.Text = Now.ToString(XEL.Attribute("format").Value).Replace(XEL.Attribute("unformat").Value, "")
        End If
        Return True
    End Function
    ''' <summary>
    ''' Copies the chosen grid row into the controls and makes dtPlano hold just that row. On first
    ''' use, dtPlano clones the schema of the grid's DataTable.
    ''' </summary>
    Private Function EscPlano(ByVal sender As Control, ByVal dgr As DataGridViewRow) As Boolean
        OGrid.Funcs.DGRowControls(dgr, Me.Controls)
        With dgr.DataGridView
            If dtPlano.Columns.Count > 0 Then
                dtPlano.Rows.Clear()
            Else
                dtPlano = CType(.DataSource, DataTable).Clone
            End If
            Dim drPadrao As DataRow = CType(.CurrentRow.DataBoundItem, DataRowView).Row
            dtPlano.Rows.Add(drPadrao.ItemArray)
        End With
        Return True
    End Function
    Private Function PosPlano(ByVal sender As TextBox, ByVal dt As DataTable) As Boolean
        dtPlano = dt.Copy
        Return True
    End Function
    ''' <summary>
    ''' A first instalment before the issue date is refused; the same day passes. With no issue
    ''' date, the field's notice is cleared.
    ''' </summary>
    Private Function PosDTPrimeira(ByVal sender As TextBox) As Boolean
        Dim Val As Boolean = True
        If Me.Controls("EmitidoEm").Text <> "" Then
            If CDate(sender.Text) < CDate(Me.Controls("EmitidoEm").Text) Then
                ShowNoticia(sender, "Data 1ª Parcela, deve ser maior/igual Data Pedido.")
                Val = False
            End If
        Else
            Noticia.SetError(sender, "")
        End If
        Return Val
    End Function
    Private Function PosEmitidoEm(ByVal sender As TextBox) As Boolean

        Noticia.SetError(sender, "")
        ' Today is taken from the short date string, so the time of day is ignored and today
        ' itself passes. A later issue date is refused, and so is one after the delivery forecast.
        Dim Val As Boolean = (CDate(sender.Text) <= CDate(Now.ToShortDateString))
        If Val = False Then
            ShowNoticia(sender, "Emissão do pedido não pode ser maior que hoje(" & Now.ToShortDateString & ").")
        Else
            If Me.Controls("PrevisaoEntrega").Text <> "" Then
                If CDate(sender.Text) > CDate(Me.Controls("PrevisaoEntrega").Text) Then
                    ShowNoticia(sender, "Emissão do pedido não pode ser maior que previsão de Entrega.")
                    Val = False
                End If
            End If
        End If
        Return Val
    End Function
    ''' <summary>
    ''' Fills an empty forecast only when an issue date exists: issue date plus
    ''' clsPerson.DiasEntrega days, so issued on the 10th with 5 days gives the 15th. The value is
    ''' also stored in the Tag's tag attribute.
    ''' </summary>
    Private Function PrePrevisaoEntrega(ByVal sender As TextBox) As Boolean
        If Me.Controls("EmitidoEm").Text <> "" And sender.Text = "" Then
            Dim XEL As XElement = New XElement(XElement.Parse(CStr(sender.Tag)))
            sender.Text = Aplicacao.ClearString(Microsoft.VisualBasic.DateAdd(Microsoft.VisualBasic.DateInterval.Day, clsPerson.DiasEntrega, CDate(Me.Controls("EmitidoEm").Text)), XEL.Attribute("unformat").Value)
            XEL.@tag = sender.Text
            sender.Tag = XEL.ToString
        End If
        Return True
    End Function
    Private Function PosPrevisaoEntrega(ByVal sender As TextBox) As Boolean
        Noticia.SetError(sender, "")
        Dim Val As Boolean = True
        If Me.Controls("EmitidoEm").Text <> "" Then
            ' A whole-day difference of zero or more passes, so delivery on the issue date is
            ' accepted.
            Val = (DateDiff("d", CDate(Me.Controls("EmitidoEm").Text), CDate(sender.Text)) >= 0)
            If Val = False Then
                ShowNoticia(sender, "Previsão deve ser maior ou igual Emissão.")
            Else
                ' Every item's lead time is rechecked against the new forecast. Grid row nRowItens
                ' + i is paired with dtItens row i, so both must share the same order.
                Dim RowLose As Integer = nRowItens
                For Each dr As DataRow In dtItens.Rows
                    VDLeadTime(FGrade.Rows(RowLose), dr)
                    RowLose += 1
                Next
            End If
        End If
        Return Val
    End Function
    ''' <summary>
    ''' Qry is a comma-separated list of names, which are not trimmed. Names found as a control
    ''' anywhere in the form become parameters through CtrlsParameters. Each remaining name takes
    ''' its value from the first given row whose table has that column, and any name still left
    ''' becomes DBNull. For "A,B,C" with control A and a row holding column B: A comes from the
    ''' control, B from the row and C is null.
    ''' </summary>
    Private Function StringDataRowParameters(ByVal Qry As String, ByVal Rows As List(Of DataRow)) As List(Of SqlParameter)
        Dim CurCtrls As New List(Of Control)
        Dim Fields = Qry.Split(","c)
        Dim CurCtrl As Control
        For Each PrmName As String In Fields
            CurCtrl = Me.Controls.Find(PrmName, True).FirstOrDefault
            If CurCtrl IsNot Nothing Then
                CurCtrls.Add(CurCtrl)
                ' For Each reads the array once, so narrowing Fields here affects only the later
                ' loops; each name is used once.
                Fields = Fields.Where(Function(Fld) Fld <> PrmName).ToArray
            End If
        Next
        Dim Params As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(CurCtrls, Params, False)
        For Each dr As DataRow In Rows
            For Each PrmName As String In Fields
                If dr.Table.Columns.Contains(PrmName) Then
                    Params.Add(New SqlParameter("@" & PrmName, dr(PrmName)))
                    Fields = Fields.Where(Function(Fld) Fld <> PrmName).ToArray
                End If
            Next
        Next
        For Each PrmName As String In Fields
            Params.Add(New SqlParameter("@" & PrmName, DBNull.Value))
        Next
        Return Params
    End Function
End Class

Module StringMatch
    ''' <summary>True when the text matches the regular expression (used to pick controls by their Tag;
    ''' a control without Tag, as Mono's ErrorProvider icon window beside a field, matches nothing).</summary>
    <Runtime.CompilerServices.Extension()>
    Public Function IsMatch(ByVal s As String, ByVal pattern As String) As Boolean
        Return Text.RegularExpressions.Regex.IsMatch(If(s, ""), pattern)
    End Function
End Module
