' Partial form logic for a purchase order's header fields: it validates dates, fills controls from
' lookup results, switches which controls are usable, and generates an inbound fiscal note. Lookup
' rows reach the screen through OForm.Funcs.DROfControls, and copies are kept in form-level tables
' (dtAdqui, dtRemet, dtPlano) for later use. Control Tag strings carry XML whose attributes
' (format, unformat, notify, insert, Get) drive formatting, queries and inserts, and several
' methods parse, edit and write those tags back. GetTable and StringDataRowParameters work as a
' pair: one resolves a named query, the other binds its parameters from controls, rows or DBNull.
Imports System.Data.SqlClient

Partial Public Class PedidoCompra
    Inherits Form

#Region "Comercial"

    ''' <summary>
    ''' When boNoticia is False and clsPerson.PedidoSaldo is set, the form is locked down: every
    ''' control from Operacao's TabIndex onward is disabled, except PedidoNr's tab position, grids
    ''' and panels. Then only controls tagged ".sd." and the command buttons are re-enabled. In
    ''' every other case only cmdSaldo is touched.
    ''' </summary>
    Private Sub StatusSaldo(boNoticia As Boolean)
        If Not boNoticia And clsPerson.PedidoSaldo Then

            Dim TbCtrl = (From c As Control In Controls.OfType(Of Control)()
                          Where c.TabIndex >= Controls("Operacao").TabIndex And
                                c.TabIndex <> Controls("PedidoNr").TabIndex And
                                TypeOf c IsNot DataGridView And TypeOf c IsNot Panel).ToList

            For Each Ctrl As Control In TbCtrl
                Ctrl.Enabled = False
            Next

            ' Runs after the blanket disable so that controls whose notify attribute contains
            ' ".sd." end up enabled, even if the first pass turned them off.
            Dim TbNotifySaldo = (From C As Control In Controls.OfType(Of Control)()
                                 Where OForm.XETag.Attribute(C, "notify").Contains(".sd.")).ToList
            For Each Ctrl As Control In TbNotifySaldo
                Ctrl.Enabled = True
            Next

            Dim TbTabCtrls = {"cmdComercial",
                              "cmdTributario",
                              "cmdDocs",
                              "cmdRecebedor",
                              "cmdReport",
                              "cmdSaldo",
                              "cmdEmail"}

            For Each TabName As String In TbTabCtrls
                Me.Controls(TabName).Enabled = True
            Next

            ' cmdSaldo is in the list above only to be switched straight back off, so it stays
            ' unavailable while already in balance mode.
            Me.Controls("cmdSaldo").Enabled = False

        Else

            ' cmdSaldo is enabled only when all of these hold: balance mode is off, no notice is
            ' pending, a pedido row exists, its MovimentoNr is 0, and the access row grants
            ' cmdSaldo = 1.
            Dim Enabled As Boolean = (Not boNoticia And Not clsPerson.PedidoSaldo) AndAlso dtPedido.Rows.Count > 0 AndAlso
            dtPedido.Rows(0)("MovimentoNr") = 0 And drAcesso("cmdSaldo") = 1

            Me.Controls("cmdSaldo").Enabled = Enabled
        End If

    End Sub
    Private Sub StatusRecebedor(boNoticia As Boolean)
        ' The BEntrega block is enabled exactly when boNoticia is False.
        Me.Controls("dkEntrega").Controls("BEntrega").Enabled = If(True = boNoticia, False, True)
    End Sub

    ''' <summary>
    ''' Keeps a copy of the lookup result in dtAdqui, then fills tagged controls from its first row.
    ''' Top-level controls come first, then those nested in dkEntrega/BEntrega, each group ordered
    ''' by TabIndex. The routine always returns True.
    ''' </summary>
    Private Function PosPVendaNr(sender As TextBox, dt As DataTable) As Boolean
        PosPVendaNr = True
        dtAdqui = dt.Copy

        Dim TbSrcOrdered = (From Ctr As Control In Me.Controls.OfType(Of Control).ToList
                            Where Ctr.Tag <> Nothing).OrderBy(Function(Ctr) Ctr.TabIndex)

        Dim TbAdqui = (From Ctr As Control In Me.Controls("dkEntrega").Controls("BEntrega").Controls.OfType(Of Control).ToList
                       Where Ctr.Tag <> Nothing).OrderBy(Function(Ctr) Ctr.TabIndex)

        OForm.Funcs.DROfControls(TbSrcOrdered.Concat(TbAdqui), dt.Rows(0))

        ' An empty PedidoStatusE is given -2 before GetEvento runs.
        If Me.Controls("PedidoStatusE").Text = "" Then : Me.Controls("PedidoStatusE").Text = -2 : End If
        GetEvento(sender)
    End Function

#End Region

    Private Function SetTips(sender As Control, Tip As String) As Boolean
        TTipForm.SetToolTip(sender, Tip)
        SetTips = True
    End Function
    Private Function ClearSenderTip(sender As TextBox) As Boolean
        ClearRelation(sender)
        TTipForm.SetToolTip(sender, "")
        ClearSenderTip = True
    End Function

#Region "Recebedor"
    ''' <summary>
    ''' dtRemet is a copy of the lookup table, so its columns keep the source's AllowDBNull
    ''' settings. Relaxing them here lets these plan fields be left null without a constraint error.
    ''' </summary>
    Private Sub RemetPlanoNulls()
        Dim TbFields = {"Plano", "FormaPagtoNr", "Descricao", "Qtde", "Unidade", "Ocorrencias", "ParcelaP", "UnidadePP"}
        For Each Field In TbFields
            dtRemet.Columns(Field).AllowDBNull = True
        Next
    End Sub

    ''' <summary>
    ''' Tooltips are cleared first, so an early exit on a suspended record leaves them blank. The
    ''' order is: fill controls, copy the result into dtRemet, run GetEvento, load dtPlano, then
    ''' VDPagadoria.
    ''' </summary>
    Private Function PosColaboradorNr(sender As TextBox, dt As DataTable) As Boolean

        TTipForm.SetToolTip(Me.Controls("Colaborador"), "")
        TTipForm.SetToolTip(Me.Controls("CDC"), "")

        PosColaboradorNr = False

        Dim xLoad = XElement.Parse(sender.Tag.ToString())

        ' A Suspenso value of 1 rejects the selection and returns False.
        If True = (dt.Rows(0)("Suspenso") = 1) Then
            ShowNoticia(sender, "Fornecedor suspenso.")
            Exit Function
        End If

        Dim TbSrcCtrls = (From Ctr As Control In Me.Controls.OfType(Of Control)().ToList
                          Where Ctr.Tag <> Nothing).OrderBy(Function(Ctr) Ctr.TabIndex)

        OForm.Funcs.DROfControls(TbSrcCtrls, dt.Rows(0))

        ClearRelationTransporte()
        dtRemet = dt.Copy
        RemetPlanoNulls()

        GetEvento(sender)

        GetTable(Me.Controls("Plano"), dtPlano)

        If dtPlano.Rows.Count > 0 Then
            ' Only plan columns whose name matches a control on the form are filled, and only from
            ' the first plan row.
            Dim DefControls = (From T In dtPlano.Columns.Cast(Of Object)
                               Where Not Me.Controls(T.ColumnName) Is Nothing Select
                               Me.Controls(T.ColumnName)).Cast(Of Control).ToList

            OForm.Funcs.DROfControls(DefControls, dtPlano.Rows(0))
        End If

        VDPagadoria()

        TTipForm.SetToolTip(Me.Controls("Colaborador"), Me.Controls("CNPJCPF").Text)
        TTipForm.SetToolTip(Me.Controls("CDC"), dt.Rows(0)("DSCDC").ToString())

        ' Suspensoe = 1 only shows a warning on CompradorNr; the function still returns True.
        If (dt.Rows(0)("Suspensoe") = 1) Then
            ShowNoticia(Me.Controls("CompradorNr"), "Comprador suspenso.")
        End If

        PosColaboradorNr = True
    End Function

#End Region

#Region "Transportadora"

#End Region

#Region "Itens"

    Private Function enterEmitidoem(sender As Control) As Boolean
        enterEmitidoem = True
        If sender.Text = "" Then
            Dim xLoad = XElement.Parse(CType(sender.Tag, String))
            ' An empty field gets the current time, formatted with the tag's format attribute,
            ' with every occurrence of the unformat text removed.
            sender.Text = Now.ToString(xLoad.Attribute("format").Value).Replace(xLoad.Attribute("unformat").Value, "")
        End If
    End Function
    ''' <summary>
    ''' Leaves dtPlano holding exactly one row, taken from the grid's current row. If dtPlano has no
    ''' columns yet, its schema is cloned from the grid's DataTable first; otherwise its old rows
    ''' are cleared.
    ''' </summary>
    Private Function EscPlano(sender As Control, dgr As DataGridViewRow) As Boolean
        OGrid.Funcs.DGRowControls(dgr, Me.Controls)
        Dim dg As DataGridView = dgr.DataGridView

        If dtPlano.Columns.Count > 0 Then
            dtPlano.Rows.Clear()
        Else
            dtPlano = CType(dg.DataSource, DataTable).Clone()
        End If

        Dim row As DataRow = DirectCast(dg.CurrentRow.DataBoundItem, DataRowView).Row
        dtPlano.Rows.Add(row.ItemArray)

        dg = Nothing

        EscPlano = True
    End Function
    Private Function PosPlano(sender As TextBox, dt As DataTable) As Boolean
        PosPlano = True
        dtPlano = dt.Copy

    End Function
    ''' <summary>
    ''' The first-installment date is checked only when EmitidoEm is filled. It is rejected when
    ''' earlier than the order date and accepted when equal to it.
    ''' </summary>
    Private Function PosDTPrimeira(sender As TextBox) As Boolean
        PosDTPrimeira = True
        If Me.Controls("EmitidoEm").Text <> "" Then
            If CDate(sender.Text) < CDate(Me.Controls("EmitidoEm").Text) Then
                ShowNoticia(sender, "Data 1ª Parcela, deve ser maior/igual Data Pedido.") : Return False
            End If
        Else
            Noticia.SetError(sender, "")
        End If
    End Function
    Private Function PosEmitidoEm(sender As TextBox) As Boolean
        Noticia.SetError(sender, "")

        ' In insert mode (ModoInsert = 1), the date may not precede EmitidoEm on drSaldo.
        If clsPerson.ModoInsert = 1 Then
            If CDate(sender.Text) < drSaldo("EmitidoEm") Then
                ShowNoticia(sender, "Emissão do pedido não pode ser menor que Emissão Pedido Gerador(" & drSaldo("EmitidoEm").ToShortDateString & ").")
                Return False
            End If
        End If

        ' Comparing against CDate(Now.ToShortDateString) drops the time of day, so any time on
        ' today's date passes.
        PosEmitidoEm = CDate(sender.Text) <= CDate(Now.ToShortDateString)
        If Not PosEmitidoEm Then
            ShowNoticia(sender, "Emissão do pedido não pode ser maior que hoje(" & Now.ToShortDateString & ").") : Return False
        ElseIf Me.Controls("PrevisaoEntrega").Text <> "" Then
            PosEmitidoEm = CDate(sender.Text) <= CDate(Me.Controls("PrevisaoEntrega").Text)
            If Not PosEmitidoEm Then
                ShowNoticia(sender, "Emissão do pedido não pode ser maior que previsão de Entrega.") : Return False
            End If
        End If
    End Function
    ''' <summary>
    ''' When EmitidoEm is set and this field is empty, defaults it to EmitidoEm plus
    ''' clsPerson.DiasEntrega days (day 10 with DiasEntrega 5 gives day 15). The value is stripped
    ''' of the unformat text and also stored in the tag's "tag" attribute.
    ''' </summary>
    Private Function PrePrevisaoEntrega(sender As TextBox) As Boolean
        PrePrevisaoEntrega = True
        If Me.Controls("EmitidoEm").Text <> "" And sender.Text = "" Then
            Dim xLoad = XElement.Parse(CType(sender.Tag, String))
            sender.Text = Aplicacao.ClearString(DateAdd(DateInterval.Day, clsPerson.DiasEntrega, CDate(Me.Controls("EmitidoEm").Text)), xLoad.Attribute("unformat").Value)
            xLoad.@tag = sender.Text
            sender.Tag = xLoad.ToString
        End If
    End Function
    Private Function PosPrevisaoEntrega(sender As TextBox) As Boolean
        Noticia.SetError(sender, "")
        PosPrevisaoEntrega = True

        If Me.Controls("EmitidoEm").Text <> "" Then
            ' DateDiff counts whole days from emission to forecast, so the same day (0) passes.
            PosPrevisaoEntrega = (DateDiff("d", CDate(Me.Controls("EmitidoEm").Text), CDate(sender.Text)) >= 0)
            If Not PosPrevisaoEntrega Then
                ShowNoticia(sender, "Previsão deve ser maior ou igual Emissão.") : Return False
            Else
                ' Pairs item rows with grid rows in order, starting at FGrade row nRowItens, and
                ' recomputes each row's lead time against the new forecast.
                Dim Idx = nRowItens
                For Each dr As Data.DataRow In dtItens.Rows
                    VDLeadTime(FGrade.Rows(Idx), dr) : Idx += 1
                Next
            End If
        End If

    End Function
#End Region

#Region "Common"
    ''' <summary>
    ''' Qry is a comma list of parameter names. Names that match a control found anywhere in the
    ''' form are bound through CtrlsParameters. Each remaining name takes its value from the first
    ''' row that has a column of that name, and names still left become DBNull. With
    ''' "PedidoNr,Filial", a PedidoNr control and no rows, Filial is sent as DBNull.
    ''' </summary>
    Private Function StringDataRowParameters(Qry As String, Rows As List(Of DataRow)) As List(Of SqlParameter)
        Dim Ctrls As New List(Of Control)
        Dim Names = Qry.Split(",")

        For Each Name As String In Names
            Dim C = Me.Controls.Find(Name, True).FirstOrDefault
            ' Reassigning Names inside the loop does not change the iteration, because For Each
            ' reads the original array once; the shrunken Names is what the later loops see.
            If C IsNot Nothing Then : Ctrls.Add(C) : Names = Names.Where(Function(X) X <> Name).ToArray : End If
        Next

        Dim SqlP As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(Ctrls, SqlP, False)

        For Each R As DataRow In Rows
            For Each Name As String In Names
                If R.Table.Columns.Contains(Name) Then
                    SqlP.Add(New SqlParameter("@" & Name, R(Name)))
                    Names = Names.Where(Function(X) X <> Name).ToArray
                End If
            Next
        Next

        For Each Name As String In Names
            SqlP.Add(New SqlParameter("@" & Name, DBNull.Value))
        Next

        Return SqlP
    End Function
    ''' <summary>
    ''' Empties dt before anything else, so when no query is found (QNum(0) empty) the caller sees
    ''' an empty table, not stale rows. eGet chooses which child element of the sender's Tag names
    ''' the query.
    ''' </summary>
    Private Sub GetTable(sender As Control, dt As DataTable, Optional eGet As String = "Get")
        dt.Rows.Clear()

        Dim Get_ = XElement.Parse(CType(sender.Tag, String)).Element(eGet)
        Dim QNum = DBSQL.Funcs.GetQuery(Me.Name, Get_.@query, Get_.@number)

        If QNum(0) = "" Then : Exit Sub : End If
        ' No rows are passed, so each parameter name not matched to a control is bound as DBNull.
        Dim parms = StringDataRowParameters(QNum(1), New List(Of DataRow))
        ' When the parameter spec is "Form", the :Form: token in the SQL text is replaced by the
        ' form's name in quotes.
        If QNum(1) = "Form" Then : QNum(0) = QNum(0).Replace(":Form:", "'" & Me.Name & "'") : End If

        Using da As New SqlDataAdapter(QNum(0), ETL.Global.SQLConnect)
            da.SelectCommand.Parameters.AddRange(parms.ToArray())
            da.Fill(dt)
        End Using

    End Sub
#End Region

    Private Function StatusNFe() As Boolean
        ' The status code from ComprovanteStatus is zero-padded to three digits (1 becomes "001")
        ' before being searched for in InStatus's text.
        Return Me.Controls("InStatus").Text.Contains(String.Format("{0:000}", CDec(OForm.XETag.Text(Me.Controls("ComprovanteStatus")))))
    End Function

    ''' <summary>
    ''' Only runs if the user confirms. Insert tags on CompradorNr, Status, VFiscal and the VIBPTAX
    ''' header are rewritten temporarily so that InsertEntrada inserts them differently, and the
    ''' Finally block restores them whatever the outcome. Declining returns False.
    ''' </summary>
    Private Function ShowNFEntrada(sender As Galdenix.Button) As Boolean
        Dim Result As (Boolean, String) = (False, "")

        If MessageBox.Show("Confirma a geração da NF de Entrada?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then

            Dim CNPJCPF = XElement.Parse(CType(Me.Controls("CompradorNr").Tag, String))
            CNPJCPF.SetAttributeValue("aliasins", "VendedorNr")
            Me.Controls("CompradorNr").Tag = CNPJCPF.ToString

            For Each TName As String In {"Status", "VFiscal"}
                Dim nTag = XElement.Parse(CType(Me.Controls(TName).Tag, String))
                nTag.SetAttributeValue("insert", Replace(nTag.@insert, "pv+", "+++"))
                Me.Controls(TName).Tag = nTag.ToString
            Next

            For Each TName As String In {"VIBPTAX"}
                Dim nTag = XElement.Parse(CType(FGrade.Columns(TName).HeaderCell.Tag, String))
                nTag.SetAttributeValue("insert", Replace(nTag.@insert, "pv.", "..."))
                FGrade.Columns(TName).HeaderCell.Tag = nTag.ToString
            Next

            ' The insert runs in one transaction on the shared connection. It is committed only
            ' when InsertEntrada reports success; an exception leaves it uncommitted when the
            ' Using block disposes it.
            Using xTrans = ETL.Global.SQLConnect.BeginTransaction()
                Try
                    Result = InsertEntrada(xTrans)
                    If Result.Item1 Then
                        xTrans.Commit()
                    Else
                        xTrans.Rollback()
                    End If
                Catch ex As Exception
                    Result.Item1 = False
                    ' The exception text is appended to any message already returned, so both
                    ' reach the message box below.
                    Result.Item2 = Result.Item2 + vbCr + ex.Message
                Finally
                    CNPJCPF.Attribute("aliasins").Remove()
                    Me.Controls("CompradorNr").Tag = CNPJCPF.ToString

                    For Each TName As String In {"Status", "VFiscal"}
                        Dim nTag = XElement.Parse(CType(Me.Controls(TName).Tag, String))
                        nTag.SetAttributeValue("insert", Replace(nTag.@insert, "+++", "pv+"))
                        Me.Controls(TName).Tag = nTag.ToString
                    Next

                    For Each TName As String In {"VIBPTAX"}
                        Dim nTag = XElement.Parse(CType(FGrade.Columns(TName).HeaderCell.Tag, String))
                        nTag.SetAttributeValue("insert", Replace(nTag.@insert, "...", "pv."))
                        FGrade.Columns(TName).HeaderCell.Tag = nTag.ToString
                    Next
                End Try
            End Using

            If Result.Item2 <> "" Then : MessageBox.Show(Result.Item2, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information) : End If
            ' The input is cancelled after each confirmed attempt, whether it succeeded or failed.
            CancelInput(True)

            Return Result.Item1
        Else
            Return Result.Item1
        End If


    End Function
End Class
