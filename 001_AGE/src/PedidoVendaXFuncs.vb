' Supports a sales order form: it saves a balance order and a return order inside a SQL
' transaction supplied by the caller, and resets the form, its grid, focus and error notices. None
' of these methods commits or rolls back the transaction. InsertSaldo gets the next decimal number
' for the order, inserts the header and items through InitInsert and InsItens, then calls
' EditSaldo to rewrite the original order from dtPedido and drSaldo. InsertRetorno takes a number
' from a counter, inserts the order, copies its lots, adds a referenced document and links the
' original order to it. Form control texts carry the data between steps, so they are set before
' the query builders are called.
Imports AGECom
Imports ACBrLib.MDFe

Partial Public Class PedidoVenda
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Returns (True, message) only when the balance header, its items and the rewrite of the
    ''' original order all report affected rows. Any failure returns False with a message and puts
    ''' the form back as it was typed.
    ''' </summary>
    Private Function InsertSaldo(Trans As SqlClient.SqlTransaction) As (wReturn As Boolean, Msg As String)
        Dim Ret As (Inst As Integer, Msg As String) = (0, "")

        ' The typed number is kept so that it can be put back into the control when a later step
        ' fails.
        Dim wPedidoNr As String = Controls("PedidoNr").Text
        Dim Msg As String = ""
        ' The count's @Serie and @PedidoNr parameters come from the form controls marked for
        ' "insert", with the "P-" filter passed to SelectCtrls.
        Dim iCtls = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {"P-"})
        Dim MyParms As New List(Of SqlClient.SqlParameter)
        DBSQL.Funcs.CtrlsParameters(iCtls, MyParms, False)
        Try
            ' Balance orders take decimal suffixes of the base number. With 1500 and 1500.01
            ' stored, MAX is 1500.01, so the result is 1500.02. Typing 1500.02 also searches from
            ' FLOOR 1500. Once 1500.99 exists, HAVING drops the row and the result is empty.
            Dim sqlQry As String = "Select MAX(PedidoNr) + .01 From PedidoVenda Where Serie=@Serie And PedidoNr between FLOOR(@PedidoNr) And FLOOR(@PedidoNr)+.99 Having MAX(PedidoNr) < FLOOR(@PedidoNr)+.99"

            Dim Cmd = New SqlClient.SqlCommand With {
            .CommandText = sqlQry,
            .Connection = ETL.[Global].SQLConnect,
            .Transaction = Trans
        }
            Using _Cmd = Cmd
                _Cmd.Parameters.AddRange(MyParms.ToArray)
                ' When HAVING removes the row, ExecuteScalar returns Nothing, which leaves the
                ' Text empty and triggers the message below.
                Controls("PedidoNr").Text = _Cmd.ExecuteScalar
                If Controls("PedidoNr").Text = "" Then
                    Ret.Msg = "Não foi possível Contar Pedido de Saldo."
                End If
            End Using
            MyParms.Clear()
        Catch ex As Exception
            Ret.Msg = "Não foi possível Contar Pedido de Saldo." & vbCr & ex.Message
        End Try
        If Ret.Msg <> "" Then
            ' Ret.Inst is still 0 here, so a failed count always returns False.
            Return (Ret.Inst <> 0, Ret.Msg)
        End If


        Controls("ComprovanteStatus").Text = Controls("PedidoStatus").Text

        MyParms = New List(Of SqlClient.SqlParameter)
        ' InitInsert runs after PedidoNr holds the new number, and its two query parts run as one
        ' command.
        Dim Qrys = InitInsert(MyParms)
        ' Keeps the new number for the messages, because EditSaldo later overwrites the PedidoNr
        ' control with the original number.
        Msg = Controls("PedidoNr").Text
        Try
            Dim Cmd = New SqlClient.SqlCommand With {
            .CommandText = Qrys(0) & Qrys(1),
            .Connection = ETL.[Global].SQLConnect,
            .Transaction = Trans
        }

            Using _Cmd = Cmd
                _Cmd.Parameters.AddRange(MyParms.ToArray)
                Ret.Inst = _Cmd.ExecuteNonQuery()
                If Ret.Inst = 0 Then
                    Ret.Msg = "Não foi possível Inserir Pedido."
                Else
                    ' InsItens replaces both the row count and the message, so a failed item
                    ' insert shows up as Inst 0 at the check below.
                    Ret = InsItens(Trans)
                End If
                If Ret.Inst > 0 Then
                    ' EditSaldo rewrites the header, the items and the grid for the original order;
                    ' on a rollback they are put back as typed, so that a retry saves the same balance.
                    Dim SaldoCtrls = {"Serie", "Seguro", "Acrescimos", "Frete", "VLEntrada", "EmitidoEm", "PrevisaoEntrega"}
                    Dim SaldoTexts = SaldoCtrls.Select(Function(Ctrl) Controls(Ctrl).Text).ToArray
                    ' A separate copy is taken because EditSaldo changes Qtde in place. The
                    ' restore loop copies row values back by position.
                    Dim SaldoItens As DataTable = dtItens.Copy
                    Ret = EditSaldo(Trans)
                    If Ret.Inst > 0 Then
                        Ret.Msg = "Pedido Inserido: " & Msg
                    Else
                        Controls("PedidoNr").Text = wPedidoNr   'Recria Contador se rollback
                        For i = 0 To SaldoCtrls.Length - 1
                            Controls(SaldoCtrls(i)).Text = SaldoTexts(i)
                        Next
                        For i = 0 To dtItens.Rows.Count - 1
                            dtItens.Rows(i).ItemArray = SaldoItens.Rows(i).ItemArray
                            ' UpRow redraws each restored row at grid position nRowItens + i
                            ' before the totals are summed again.
                            UpRow(dtItens.Rows(i), FGrade.Rows(nRowItens + i))
                        Next
                        OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
                        CalcValorPedido()
                    End If
                Else
                    ' Forced to 0 so the function returns False, and the message is replaced with
                    ' one that names the new number.
                    Ret.Inst = 0
                    Ret.Msg = "Não foi possível Inserir Saldo: " & Msg
                    Controls("PedidoNr").Text = wPedidoNr   'Recria Contador se rollback
                End If
            End Using

        Catch ex As Exception
            Ret.Inst = 0
            Ret.Msg = "Não foi possível inserir Pedido " & Msg
            ' Only the generic message is logged and returned; the exception text is dropped.
            DGCodes.AGESaveLog(Text & " - InsertSaldo", Ret.Msg, "")
        End Try
        Cursor.Current = Cursors.Default
        Return (Ret.Inst > 0, Ret.Msg)
    End Function
    ''' <summary>
    ''' Turns the form back into the original order and updates it in the database: the header comes
    ''' from dtPedido and drSaldo, and the item quantities keep only what was not moved. Returns the
    ''' affected count with a message. A count of 0 means failure.
    ''' </summary>
    Private Function EditSaldo(Trans As SqlClient.SqlTransaction) As (Inst As Integer, Msg As String)
        Dim Ret As (Inst As Integer, Msg As String) = (0, "")

        ' Takes the original order's identity from dtPedido row 0, not from the balance number
        ' shown on the form.
        Controls("Serie").Text = dtPedido.Rows(0)("Serie").ToString
        Controls("PedidoNr").Text = dtPedido.Rows(0)("PedidoNr").ToString
        For Each Ctrl In {"Seguro", "Acrescimos", "Frete", "VLEntrada"}
            ' Restores the original order's insurance, extras, freight and down payment from the
            ' saved drSaldo row.
            Controls(Ctrl).Text = drSaldo(Ctrl).ToString
        Next
        For Each Item As DataRow In dtItens.Rows
            ' The item is written back to the original order with the part that was not moved, in
            ' units and in packages. For example, QTPedido 10 and Qtde 4 store Qtde 6.
            Item("Qtde") = Item("QTPedido") - Item("Qtde")
            ' Applies the same subtraction to packages. For example, QTPedidoEmb 5 and QtdeEmb 2
            ' store 3.
            Item("QtdeEmb") = Item("QTPedidoEmb") - Item("QtdeEmb")
            For Each Ctrl In {"vfSeguro", "vfAcrescimos", "vfFrete"}
                ' Clears the per-item shares of insurance, extras and freight. RatearFrete can
                ' then spread them again.
                Item(Ctrl) = 0.0
            Next
            ' The grid row is the data row's index plus one. The new quantity is written to the
            ' grid before CalcLinha recomputes the line.
            FGrade.Rows(dtItens.Rows.IndexOf(Item) + 1).Cells("Qtde").Value = Item("Qtde")
            CalcLinha(Item, FGrade.Rows(dtItens.Rows.IndexOf(Item) + 1), 0)
        Next
        OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
        ' When RatearFrete(1) returns True, the items are recalculated and the totals are summed a
        ' second time so they reflect the new split.
        If RatearFrete(1) Then
            RecalItens()
            OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
        End If
        CalcValorPedido()

        ' Dates from drSaldo are written in day/month/year form before InitEdit builds its query.
        Controls("EmitidoEm").Text = CDate(drSaldo("EmitidoEm")).ToString("dd/MM/yyyy")
        Controls("PrevisaoEntrega").Text = CDate(drSaldo("PrevisaoEntrega")).ToString("dd/MM/yyyy")

        Dim MyParms1 As New List(Of SqlClient.SqlParameter)
        Dim MyParms2 As New List(Of SqlClient.SqlParameter)
        Dim Qry = InitEdit(MyParms1, MyParms2)
        Try
            Dim Cmd = New SqlClient.SqlCommand With {
            .CommandText = Qry,
            .Connection = ETL.[Global].SQLConnect,
            .Transaction = Trans
        }

            Using _Cmd = Cmd
                ' Both parameter lists come from InitEdit and are concatenated in order into the
                ' one command.
                _Cmd.Parameters.AddRange(MyParms1.Concat(MyParms2).ToArray)
                Ret.Inst = _Cmd.ExecuteNonQuery()
                If Ret.Inst = 0 Then
                    Ret.Msg = "Não foi possível Editar Pedido."
                Else
                    ' The item update's result becomes the result of the whole edit.
                    Ret = UpInsItens(Trans)
                End If
            End Using

        Catch ex As Exception
            Ret.Inst = 0
            Ret.Msg = "Não foi possível Editar Pedido." & vbCr & ex.Message
            DGCodes.AGESaveLog(Text & " - EditSaldo", Ret.Msg, "")
        End Try
        Return Ret
    End Function

    ''' <summary>
    ''' Creates a return order copied from the loaded order. The steps run in this order: take a
    ''' number, insert the header and items, copy the lots, insert the referenced document, then set
    ''' NFESerie and NFENr on the original order. Each step runs only if the one before it
    ''' succeeded.
    ''' </summary>
    Private Function InsertRetorno(Trans As SqlClient.SqlTransaction) As (wReturn As Boolean, Msg As String)
        Cursor.Current = Cursors.WaitCursor
        Dim Ret As (Inst As Integer, Msg As String) = (0, "")

        Dim Msg As String = ""
        Dim iCtls = 0

        Dim MyParms As New List(Of SqlClient.SqlParameter)
        ' Builds the counter command with PVendaNr 0, the current series, document "PedidoVenda"
        ' and Contar 1. The new number is read back from @Contador after execution.
        Dim Qry = DBSQL.Funcs.CreateParamContadores({"@PVendaNr", "@Serie", "@Doc", "@Contar", "@Contador"}, {0, Controls("Serie").Text, "PedidoVenda", 1, 0}, MyParms)
        Try
            Dim Cmd = New SqlClient.SqlCommand With {
            .CommandText = Qry,
            .Connection = ETL.[Global].SQLConnect,
            .Transaction = Trans
        }
            Using _Cmd = Cmd
                _Cmd.Parameters.AddRange(MyParms.ToArray)
                _Cmd.ExecuteNonQuery()
                Controls("PedidoNr").Text = _Cmd.Parameters("@Contador").Value.ToString()
                If Controls("PedidoNr").Text = "" Then
                    Ret.Msg = "Falha na contagem de Pedido de Venda."
                End If
            End Using
        Catch ex As Exception
            Ret.Msg = "Não foi possível Contar Pedido de Venda." & vbCr & ex.Message
            DGCodes.AGESaveLog(Text & " - InsertRetorno", Ret.Msg, "")
        End Try
        If Ret.Msg <> "" Then
            ' Inst is still 0 here, so a failed count returns False before anything is inserted.
            Return (Ret.Inst <> 0, Ret.Msg)
        End If

        ' The ComprovanteTP tag is XML. Its "insert" attribute is set to "P." for these inserts
        ' and cleared again on every exit path below.
        Dim xTag As New Xml.Linq.XElement(Xml.Linq.XElement.Parse(Controls("ComprovanteTP").Tag.ToString))
        xTag.SetAttributeValue("insert", "P.")
        Controls("ComprovanteTP").Tag = xTag.ToString

        ' The return order is inserted with status -1 instead of the order's own status.
        Controls("ComprovanteStatus").Text = CStr(-1)

        ' Invoice generation is switched off in the first row of both tables before InitInsert
        ' builds the insert.
        dtPedido.Rows(0)("GeraFatura") = 0
        dtEventos.Rows(0)("GeraFatura") = 0

        MyParms = New List(Of SqlClient.SqlParameter)
        Dim Qrys = InitInsert(MyParms)
        Try
            Dim Cmd = New SqlClient.SqlCommand With {
            .CommandText = Qrys(0) & Qrys(1),
            .Connection = ETL.[Global].SQLConnect,
            .Transaction = Trans
        }

            Using _Cmd = Cmd
                _Cmd.Parameters.AddRange(MyParms.ToArray)
                Ret.Inst = _Cmd.ExecuteNonQuery()
                If Ret.Inst = 0 Then
                    Ret.Msg = "Não foi possível Inserir Pedido de Retorno."
                Else
                    Ret = InsItens(Trans)
                End If
            End Using

        Catch ex As Exception
            Ret.Inst = 0
            Ret.Msg = "Não foi possível Inserir Pedido de Retorno." & vbCr & ex.Message
            DGCodes.AGESaveLog(Text & " - InsertRetorno", Ret.Msg, "")
        End Try

        ' Later steps run only when the header and item inserts both reported rows.
        If Ret.Inst > 0 Then
            ' Copies the original order's lots into the new return order under MovimentoNr 2. The
            ' numbers are placed into the SQL text through Aplicacao.DBNumber, and both series go
            ' in as parameters. The row count is not checked, so an order with no lots still
            ' continues. An error here goes straight to the caller, after the tag is reset.
            Dim SqlCmd = "Insert Into PedidoLote(PVendaNr, MovimentoNr, Serie, PedidoNr, Item, nLote, Qtde) " + "Select PVendaNr,2 MovimentoNr,@Serie Serie," + Aplicacao.DBNumber(Controls("PedidoNr").Text) & " PedidoNr,Item,nLote,Qtde From PedidoLote " + "Where PVendaNr=" & Aplicacao.DBNumber(dtPedido.Rows(0)("PVendaNr")) & " And Serie=@WSerie" & " And PedidoNr=" & Aplicacao.DBNumber(dtPedido.Rows(0)("PedidoNr"))

            Dim Cmd As New SqlClient.SqlCommand With {
            .CommandText = SqlCmd,
            .Connection = ETL.[Global].SQLConnect,
            .Transaction = Trans
        }
            Try
                Using _Cmd = Cmd
                    _Cmd.Parameters.AddWithValue("@Serie", Controls("Serie").Text)
                    _Cmd.Parameters.AddWithValue("@WSerie", dtPedido.Rows(0)("Serie"))
                    _Cmd.ExecuteNonQuery()
                End Using
            Catch
                xTag.SetAttributeValue("insert", "")
                Controls("ComprovanteTP").Tag = xTag.ToString
                Throw
            End Try

            MyParms = New List(Of SqlClient.SqlParameter)
            ' Builds the referenced-document insert. Its row count decides whether the original
            ' order is updated.
            Dim Qrys1 = PrepareQryDocInsert(MyParms)
            Try
                Cmd = New SqlClient.SqlCommand With {
            .CommandText = Qrys1,
            .Connection = ETL.[Global].SQLConnect,
            .Transaction = Trans
        }

                Using _Cmd = Cmd
                    _Cmd.Parameters.AddRange(MyParms.ToArray)
                    Ret.Inst = _Cmd.ExecuteNonQuery()
                    If Ret.Inst = 0 Then
                        Ret.Msg = "Não foi possível Inserir o Documento Referenciado."
                    End If
                End Using

            Catch ex As Exception
                Ret.Inst = 0
                Ret.Msg = "Não foi possível Inserir o Documento Referenciado." & vbCr & ex.Message
                DGCodes.AGESaveLog(Text & " - InsertRetorno", Ret.Msg, "")
            End Try
            If Ret.Inst > 0 Then

                ' @WSerie and @WPedidoNr identify the original order. CtrlsParameters then adds
                ' @Serie and @PedidoNr from the controls, which now hold the return order's
                ' number, so the original order records that number in NFESerie and NFENr.
                Dim MyParms1 As New List(Of SqlClient.SqlParameter) From {
                    New SqlClient.SqlParameter("@WSerie", dtPedido.Rows(0)("Serie")),
                    New SqlClient.SqlParameter("@WPedidoNr", dtPedido.Rows(0)("PedidoNr"))}
                DBSQL.Funcs.CtrlsParameters({Controls("Serie"), Controls("PedidoNr")}, MyParms1, False)
                Dim Qrys2 = "UPDate PedidoVenda Set NFESerie=@Serie,NFENr=@PedidoNr Where Serie=@WSerie And PedidoNr=@WPedidoNr"

                Try
                    Dim Cmd1 = New SqlClient.SqlCommand With {
                        .CommandText = Qrys2,
                        .Connection = ETL.[Global].SQLConnect,
                        .Transaction = Trans}

                    Using _Cmd = Cmd1
                        _Cmd.Parameters.AddRange(MyParms1.ToArray)
                        Ret.Inst = _Cmd.ExecuteNonQuery()
                    End Using

                    If Ret.Inst > 0 Then
                        ' The success message repeats the series and number that the user must
                        ' enter when invoicing the incoming note.
                        Ret.Msg = "Pedido de retorno gerado com sucesso." & vbCr &
                                  "Não esqueça de Faturar NF de Entrada." & vbCr &
                                  "No Faturamento informe Serie-Pedido: " & Controls("Serie").Text & "-" & Controls("PedidoNr").Text
                    Else
                        Ret.Msg = "Não foi possível atualizar Pedido de Venda."
                    End If

                Catch ex As Exception
                    Ret.Inst = 0
                    Ret.Msg = "Não foi possível atualizar Pedido de Venda." & vbCr & ex.Message
                    DGCodes.AGESaveLog(Text & " - InsertRetorno", Ret.Msg, "")
                End Try

            End If
        End If

        ' Reached on success and on handled failures alike, so the tag does not keep "P." after
        ' this call.
        xTag.SetAttributeValue("insert", "")
        Controls("ComprovanteTP").Tag = xTag.ToString
        Return (Ret.Inst > 0, Ret.Msg)
    End Function

    ''' <summary>
    ''' Empties the items table and rebuilds both grids to their starting layout.
    ''' </summary>
    Private Sub ResetGrade()
        dtItens.Rows.Clear()
        With FGrade
            ' EnterLeave is switched off while rows are cleared and added, and switched on again
            ' once the layout is set.
            .EnterLeave = False
            .Rows.Clear()
            ' The item grid starts with ItensRows empty rows. Row 0 and the Codigo column stay
            ' fixed while scrolling.
            .Rows.Add(ItensRows)
            .Rows(0).Frozen = True
            .Columns("Codigo").Frozen = True
            .Rows(0).DividerHeight = 2
            ' Removes the defaultvalue and focusfound attributes from the QtdeEmb header tag, and
            ' the relation attribute from the QTPedidoEmb header tag.
            Dim cCol = XElement.Parse(.Columns("QtdeEmb").HeaderCell.Tag)
            cCol.SetAttributeValue("defaultvalue", "")
            cCol.SetAttributeValue("focusfound", "")
            .Columns("QtdeEmb").HeaderCell.Tag = cCol.ToString
            Dim cColEmb = XElement.Parse(.Columns("QTPedidoEmb").HeaderCell.Tag)
            cColEmb.SetAttributeValue("relation", "")
            .Columns("QTPedidoEmb").HeaderCell.Tag = cColEmb.ToString
            .EnterLeave = True
        End With
        With fgDocs
            .EnterLeave = False
            .Rows.Clear()
            .EnterLeave = True
        End With
    End Sub
    ''' <summary>
    ''' Resets the grids, the panel fields, the key "P-" search fields, the defaults and the order
    ''' tables. Always returns True.
    ''' </summary>
    Private Function ClearPedido(sender As TextBox) As Boolean
        Dim dtf As TextBox = sender
        ResetGrade()
        ' Only the direct children of each top-level panel are cleared here.
        For Each ctrl As Panel In Controls.OfType(Of Panel)
            OForm.Controls.ClearControls(ctrl.Controls.OfType(Of Control))
        Next
        ' The order, balance, series, document, name and note search fields sit on the form
        ' itself, so they are picked by name and cleared in tab order.
        Dim ctrls = From C As Control In Controls.Cast(Of Object)
                    Where (C.Name = "P-PedidoNr") Or (C.Name = "P-SaldoNr") Or (C.Name = "P-Serie") Or (C.Name = "P-cnpjPed") Or (C.Name = "P-cpfPed") Or (C.Name = "P-NomePed") Or (C.Name = "P-NotaEntrada")
                    Order By C.TabIndex
        OForm.Controls.ClearControls(ctrls)

        OForm.ext.LoadMoment(Me, False)
        InitPadroes()
        InitDefault()

        ' The order tables are emptied after the defaults, so nothing loaded remains for the next
        ' order.
        ClearTablesPedido()
        DGVVFCols(OForm.XETag.Attribute(Controls("cmdComercial"), "relation"))
        SetbrVisoes(Controls("cmdComercial"))
        Return True
    End Function
    Private Sub ClearTablesPedido()
        dtPedido.Rows.Clear()
        dtEventos.Rows.Clear()
        dtRemet.Rows.Clear()
        dtAdqui.Rows.Clear()
    End Sub
    Public Sub LimparPedido(foco As Boolean)                       'Tratamento Button Cancelar
        CancelInput(foco)
    End Sub
    ''' <summary>
    ''' Returns the form to an empty new order. It clears the balance and insert modes, restores the
    ''' default series and, when foco is True, puts focus on Operacao.
    ''' </summary>
    Private Sub CancelInput(foco As Boolean)                        'Cancel, Novo e Inicializar
        Cursor.Current = Cursors.Default
        dialogForms.Hwnd = IntPtr.Zero

        ' The control returned here is captured before the reset, and its validation handlers are
        ' attached again at the end.
        Dim LastCtrl As Control = CheckExitForm()                        'Verifica em um controle Sair do controle no validated e voltar no Enter
        ResetGrade()
        Noticia.Clear()
        OForm.ext.LoadMoment(Me, True)
        ClearTablesPedido()

        clsPerson.PedidoSaldo = False
        clsPerson.ModoInsert = 0

        InitPadroes()
        InitDefault()

        Controls("Serie").Text = OForm.XETag.Attribute(Controls("Serie"), "defaultvalue")

        DGVVFCols(OForm.XETag.Attribute(Controls("cmdComercial"), "relation"))
        SetbrVisoes(Controls("cmdComercial"))
        ' Runs after InitPadroes made the border transparent. The balance button then takes the
        ' commercial button's border color.
        CType(Controls("cmdSaldo"), Galdenix.Button).BorderColor = CType(Controls("cmdComercial"), Galdenix.Button).BorderColor
        CType(Controls("cmdSaldo"), Control).Invalidate()

        If foco Then
            Controls("Operacao").Focus()
        End If
        If LastCtrl IsNot Nothing Then
            RestoreTextValidating(LastCtrl)
        End If
    End Sub
    ''' <summary>
    ''' Removing Leave before adding it keeps that handler attached once, even if it was already
    ''' attached.
    ''' </summary>
    Private Sub RestoreTextValidating(sender As TextBox)        'Cancel, Novo e Inicializar
        RemoveHandler sender.Leave, AddressOf OForm.Funcs.TextLeave
        AddHandler sender.Leave, AddressOf OForm.Funcs.TextLeave
        AddHandler sender.Validating, AddressOf OForm.Funcs.TextValidating
        AddHandler sender.Validated, AddressOf OForm.Funcs.TextValidated
    End Sub
    ''' <summary>
    ''' Gives focus to a control, or to a fallback named in its tag, after first opening the
    ''' delivery or return panel that holds it.
    ''' </summary>
    Private Sub FocusControl(sender As Control)
        'Muda o foco em propriedades async:=true nos remotequeris e async := false ''localqueries
        Select Case sender.Parent.Name.ToLower
            Case "dkentrega"
                ShowEntrega(CType(Controls("cmdRecebedor"), Galdenix.Button))
            Case "dkretorno"
                ShowRetorno(CType(Controls("cmdRetorno"), Galdenix.Button))
            Case Else
        End Select
        ' This is an exact type test, so controls derived from TextBox take the second case.
        Dim IsTxt As Boolean = sender.GetType Is GetType(TextBox)
        Select Case True
            ' AndAlso binds more loosely than And, so the cast to TextBox is reached only when
            ' IsTxt, Visible and Enabled are all True.
            Case IsTxt And sender.Visible And sender.Enabled AndAlso Not CType(sender, TextBox).ReadOnly
                sender.Focus()
            Case Not IsTxt And sender.Visible And sender.Enabled
                sender.Focus()
            Case Else
                ' The "focusfound" attribute names a sibling in the same parent. That sibling gets
                ' focus only if it is visible and enabled.
                Dim v = OForm.XETag.Attribute(sender, "focusfound")
                If v <> "" Then
                    Dim cFocus = sender.Parent.Controls(v)
                    If cFocus.Visible And cFocus.Enabled Then
                        cFocus.Focus()
                    End If
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Finds the first TextBox or Label, chosen by its "nullvalue" tag attribute, that has an error
    ''' notice. Returns True if one exists. With showmsg it shows the notice and focuses a text box.
    ''' </summary>
    Private Function ExistNoticia(Optional showmsg As Boolean = True) As Boolean
        Dim Nctrl = OForm.XETag.ControlsEntry(Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Label"}, "nullvalue", {"0", "1"}, "[").
            Where(Function(X As Control) Noticia.GetError(X) <> "").
            FirstOrDefault
        If Nctrl IsNot Nothing Then
            If showmsg Then
                MessageBox.Show(Noticia.GetError(Nctrl), OForm.XETag.Caption(Nctrl), MessageBoxButtons.OK, MessageBoxIcon.Information)
                If TypeOf Nctrl Is TextBox Then
                    FocusControl(Nctrl)
                End If
            End If
            Return True
        End If
        Return False
    End Function
    Private Sub ShowNoticia(sender As Object, msg As Object)
        ' The defaults ",3,2" are appended after the tag's "error" value. An empty value gives
        ' alignment 3 and padding 2. A value of "1,5" gives "1,5,3,2", so alignment 1 and padding
        ' 5 are used.
        Dim v = OForm.XETag.Attribute(sender, "error") + ",3,2"

        Dim n As String() = v.TrimStart(",").Split(",")
        Noticia.SetIconAlignment(sender, Convert.ToInt32(n(0)))
        Noticia.SetIconPadding(sender, Convert.ToInt32(n(1)))
        Noticia.SetError(sender, msg)
    End Sub
    Private Sub ClearNoticia(sender As Control)
        Noticia.SetError(sender, "")
    End Sub
    Private Sub InitPadroes()
        ' Clearing drSaldo leaves no balance data behind for EditSaldo to reuse.
        drSaldo = Nothing
        Controls("DPedidoStatus").Text = ""
        For Each C In {"DPedidoStatus", "Colaborador", "CDC", "VFiscal", "Projeto"}
            TTipForm.SetToolTip(Controls(C), "")
        Next
        CType(Controls("cmdRetorno"), Galdenix.Button).BorderColor = Color.Transparent
        CType(Controls("cmdSaldo"), Galdenix.Button).BorderColor = Color.Transparent
    End Sub
    Private Sub InitDefault()
        Noticia.Clear()

        Controls("lbCaption").Text = "Saída - Pedido"
        ' Zero is formatted with curDec.Total decimal places; for example, with 2 places it shows
        ' "0.00" or "0,00", depending on the culture.
        Controls("DescontoNC").Text = FormatNumber(0.0, curDec.Total, TriState.UseDefault, TriState.False)
        Controls("VDescontoNC").Text = FormatNumber(0.0, curDec.Total, TriState.UseDefault, TriState.False)
        Controls("VFiscal").Text = FormatNumber(0.0, curDec.Total, TriState.UseDefault, TriState.False)
        Controls("DIFALDestino").Text = clsPerson.DIFALDestino
        Controls("InStatus").Text = AGENFe.CreateInStatus()
        Controls("ChaveStatus").Text = AGENFe.StatusFaturado()
        ' MovimentoNr and FinalidadeNr take the default text stored in their tags.
        Controls("MovimentoNr").Text = OForm.XETag.Text(Controls("MovimentoNr"))
        Controls("FinalidadeNr").Text = OForm.XETag.Text(Controls("FinalidadeNr"))
        TTipForm.SetToolTip(Controls("lkColaborador"), "Título(s) Aberto(s)")
        VDVendedor(CType(Controls("vendedor"), TextBox))

        ' These are the same mode flags that CancelInput resets, so every path through InitDefault
        ' starts in plain insert mode.
        clsPerson.ModoInsert = 0
        clsPerson.SobTabela = False
        clsPerson.PedidoSaldo = False
    End Sub
    Private Sub CheckTransporte()
        ' The "notify" controls selected with ".en." are enabled only when Transporte is not "9"
        ' and PedidoNr has no error. Transporte "0" with a clean number enables them; Transporte
        ' "9", or any error on PedidoNr, disables them.
        Dim V As Boolean = Noticia.GetError(Controls("PedidoNr")) <> ""
        Dim E As Boolean = Controls("Transporte").Text <> "9" And Not V
        Dim xCol = ".en."
        For Each C In OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "notify", False, {xCol})
            C.Enabled = E
        Next
    End Sub
End Class
