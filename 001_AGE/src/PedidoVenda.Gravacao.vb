' Saves a sales order as one PedidoVenda header row plus its PedidoVItem item rows, all inside a
' transaction the caller passes in; none of these methods commit or roll it back. A new order goes
' through InsertForm: it gets a number from a counter command, inserts the header built by
' InitInsert, then InsItens inserts the items. An edit goes through EditForm: it updates the
' header built by InitEdit, then UpInsItens updates or inserts each item and deletes item numbers
' left over from before. Header values come from tagged form controls, the first row of the
' dgdados grid, the first row of dtEventos, and sometimes a grouped Especie/Marca/Volume. Items
' are renumbered 1, 2, 3… and rows with zero quantity are skipped.
Imports System.Data.SqlClient
Imports AGE.DGCodes

Imports AGEErros

Partial Public Class PedidoVenda
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Fills Pars with the SET values and WPars with the WHERE key values, and returns the whole
    ''' UPDATE text; EditForm passes both lists to one command.
    ''' </summary>
    Private Function InitEdit(Pars As List(Of SqlParameter), WPars As List(Of SqlParameter)) As String
        Dim grade As MeGrid.Grid = Me.Controls("dgdados")
        Dim TextUPD = "UPDate PedidoVenda Set "
        Dim TextWhere = " Where "

        ' Each selected control becomes a parameter named after the control, while AliasIns gives
        ' the column it writes to.
        Dim xCtrls = OForm.XETag.ControlsEntry(Me.Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Label", "Check"}, "insert", {"P.", "u+"},
                        "[")
        CtrlsParameters(xCtrls, Pars, False)
        Dim xCtrlWhere = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of TextBox),
                        "insert", False, {"P-"})
        CtrlsParameters(xCtrlWhere, WPars, False)
        ' Each key control's name is used as both the column and the parameter; the " And " left
        ' after the last key is closed by the status condition below, so that condition must stay
        ' last.
        For Each xCtrl In xCtrlWhere
            TextWhere += xCtrl.Name & "=@" & xCtrl.Name & " And "
        Next
        ' Orders whose ComprovanteStatus, padded to three digits (status 5 becomes '005'), is in
        ' the CreateInStatus list are not matched, so the UPDATE affects 0 rows and EditForm
        ' reports failure.
        TextWhere += "Not Format(ComprovanteStatus,'000') In(" & CreateInStatus() & ")"

        '//SQL da parte de XML
        For Each xCtrl In xCtrls
            TextUPD += OForm.XETag.AliasIns(xCtrl) & "=@" & xCtrl.Name & ","
        Next

        '//SQL da parte da grade
        Dim xCols = OGrid.Funcs.SelectCols(grade, "insert", {"PV."})
        ' Header-level grid values are always read from grid row 0.
        For Each xCol In xCols
            Dim xAliasIns = OGrid.XECol.AliasIns(grade.Columns(xCol.Name))
            Pars.Add(New SqlClient.SqlParameter("@" & xCol.Name, OGrid.XECol.DBCellValue(grade.Rows(0).Cells(xCol.Name))))
            TextUPD += xAliasIns & "=@" & xCol.Name & ","
        Next

        '//Eventos
        For Each Evento In {"CDPerfil", "GeraFatura", "GeraEstoque", "GeraComissao", "GeraFrete", "FATLinha", "DestNatOP", "NatOp"}
            ' The eight event fields are copied from dtEventos row 0, so dtEventos must hold at
            ' least one row or Rows(0) throws.
            Pars.Add(New SqlClient.SqlParameter("@" & Evento, dtEventos.Rows(0)(Evento)))
            TextUPD += Evento & "=@" & Evento & ","
        Next

        '//Agrupa campos
        If Not Me.Controls("MovimentoNr").Text = 2 And Val(Me.Controls("Romaneio").Text) = 0 Then
            Dim PopTable As New PopTables
            Dim Especies = PopTable.AgrupaColuna(dtItens, "Especie", "/", 50)
            Dim Marcas = PopTable.AgrupaColuna(dtItens, "Marca", "/", 60)
            '//Especie-Marca-Volume
            TextUPD += "Especie=@xEspecie,Marca=@xMarca,"
            ' If(..., "") turns a Nothing result from AgrupaColuna into an empty string, so the
            ' parameter always has a value.
            Pars.Add(New SqlClient.SqlParameter("@xEspecie", If(Especies, "")))
            Pars.Add(New SqlClient.SqlParameter("@xMarca", If(Marcas, "")))
            TextUPD &= "VolumeNr=@xVolumeNr,"
            ' VolumeNr is "1-" plus the displayed Volume of row 0 exactly as shown (Volume 3 gives
            ' "1-3"); InitInsert instead passes the value through FormatNumber.
            Pars.Add(New SqlClient.SqlParameter("@xVolumeNr", $"1-{grade.Rows(0).Cells("Volume").FormattedValue}"))
        End If


        ' The trailing comma is removed before the WHERE text is added.
        Return TextUPD.TrimEnd(",") & TextWhere
    End Function

    ''' <summary>
    ''' Serie is copied from dtPedido into its control before InitEdit reads the controls, so any
    ''' parameter taken from that control carries the stored series.
    ''' </summary>
    Private Function EditForm(Trans As SqlTransaction) As (Exito As Boolean, Texto As String)
        Me.Controls("Serie").Text = dtPedido.Rows(0)("Serie").ToString
        Dim Sucesso As (Exito As Integer, Texto As String) = (0, "")
        Dim Pars As New List(Of SqlParameter)
        Dim WPars As New List(Of SqlParameter)

        Dim Txt As String = InitEdit(Pars, WPars)
        Dim TextVal As String = ""
        Dim Exito As Integer = 0
        Try
            Using cmd = New SqlCommand With {.CommandText = Txt, .Connection = SQLConnect, .Transaction = Trans}
                cmd.Parameters.AddRange(Pars.Concat(WPars).ToArray)
                ' ExecuteNonQuery returns the number of rows affected; 0 means the keys or the
                ' status filter matched nothing, and the items are then left untouched.
                Sucesso.Exito = cmd.ExecuteNonQuery
                If Sucesso.Exito = 0 Then
                    Sucesso.Texto = "Não foi possível Editar Pedido."
                Else
                    '//UPDate items
                    Sucesso = UpInsItens(Trans)
                End If
            End Using

        Catch ex As Exception
            ' Any exception becomes a failure with its message; the transaction stays open for the
            ' caller to handle.
            Sucesso.Exito = 0
            Sucesso.Texto = "Não foi possível Editar Pedido." & vbCr & ex.Message
        End Try
        ' A positive row count becomes True.
        Return (Sucesso.Exito > 0, Sucesso.Texto)
    End Function

    Private Function UpInsItens(Trans As SqlTransaction) As (Exito As Integer, Texto As String)
        Dim Sucesso As (Exito As Integer, Texto As String) = (0, "")
        Dim TextUPD = "UPDate PedidoVItem Set "
        Dim TextWhere = " Where Serie=@Serie And PedidoNr=@PedidoNr And Item=@Item"
        ' The same key condition is used twice: once in the existence test and once in the WHERE
        ' of the UPDATE.
        Dim TextUp = "if Exists(Select 1 From PedidoVItem " & TextWhere & ") "
        Dim TextInsCpos As String = " else Insert Into PedidoVItem(Serie,PedidoNr,"
        Dim TextInsVals As String = ") Values(@Serie,@PedidoNr,"

        '//SQL da parte do insert
        Dim xCtrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of TextBox),
                        "insert", False, {"P-"})
        Dim Pars As New List(Of SqlClient.SqlParameter)
        CtrlsParameters(xCtrls, Pars, False)
        Dim xCols = OGrid.Funcs.SelectCols(Me.FGrade, "insert", {"PI."})
        '//Ctrls
        For Each xCtrl In xCtrls
            ' Key controls also appear in the SET list, so the UPDATE writes the key columns back
            ' with their own values.
            TextUPD += xCtrl.Name & "=@" & xCtrl.Name & ","
        Next
        '//Cols
        For Each xCol As DataGridViewColumn In xCols
            Dim xAliasIns = OGrid.XECol.AliasIns(xCol)
            TextUPD += xAliasIns & "=@" & xCol.Name & ","
            TextInsCpos += xAliasIns & ","
            TextInsVals += "@" & xCol.Name & ","
        Next
        TextUPD = TextUPD.TrimEnd(",") & TextWhere
        ' Only the trailing comma is removed, because both strings start with a non-comma
        ' character.
        TextInsCpos = TextInsCpos.Trim(","c)
        TextInsVals = TextInsVals.Trim(","c) & ")"

        ' Baixa is the next item number to assign. Total is the grid row index: it starts at
        ' nRowItens-1 and is increased before use, so dtItens row k maps to grid row nRowItens+k
        ' (with nRowItens=1 and three items, rows 1, 2 and 3).
        Dim Baixa As Integer = 1
        Dim Ultima As String = ""
        Dim Total As Integer = nRowItens - 1
        Dim ColunaQtde = FGrade.Columns(ColQtde).Name.ToString
        Dim xPars As New List(Of SqlParameter)

        Try
            Using cmd = New SqlCommand With {.CommandText = TextUp & TextUPD & TextInsCpos & TextInsVals, .Connection = SQLConnect, .Transaction = Trans}
                For Each dr As DataRow In dtItens.Rows '//Toda a Grade
                    Total += 1
                    Ultima = "gravar"
                    ' Zero-quantity rows use no item number: quantities 2, 0, 5 are saved as items
                    ' 1 and 2.
                    If FGrade.Rows(Total).Cells(ColunaQtde).Value = 0 Then Continue For

                    '//Assegura o Item
                    FGrade.Rows(Total).Cells("Item").Value = Baixa
                    ' If the header has a customer order, a row with none inherits it with
                    ' nItemPed set to the item number, and a row with its own keeps it, getting
                    ' nItemPed only when that is 0; otherwise both cells are set to DBNull and
                    ' saved as NULL.
                    If Me.Controls("PedidoCliente").Text <> "" Then
                        If FGrade.Rows(Total).Cells("PedidoCliente").FormattedValue = "" Then
                            FGrade.Rows(Total).Cells("PedidoCliente").Value = Me.Controls("PedidoCliente").Text
                            FGrade.Rows(Total).Cells("nItemPed").Value = Baixa
                        Else
                            If OGrid.XECol.CellValue(FGrade.Rows(Total).Cells("nItemPed")) = 0 Then
                                '//nPedido não vem da NFe pois não tem referência
                                FGrade.Rows(Total).Cells("nItemPed").Value = Baixa
                            End If
                        End If
                    Else
                        FGrade.Rows(Total).Cells("PedidoCliente").Value = DBNull.Value
                        FGrade.Rows(Total).Cells("nItemPed").Value = DBNull.Value
                    End If
                    '//Assegura o Item

                    '//Alimenta Parâmetros
                    For Each xCol In xCols
                        ' The column parameters are rebuilt from the current grid row each time.
                        xPars.Add(New SqlClient.SqlParameter("@" & xCol.Name, OGrid.XECol.DBCellValue(FGrade.Rows(Total).Cells(xCol.Name))))
                    Next
                    '//Alimenta Parâmetros

                    cmd.Parameters.AddRange(Pars.Concat(xPars).ToArray)
                    ' Math.Abs turns a -1 result (given when no row count is reported) into a
                    ' success value; 0 stops the loop with an error message.
                    Sucesso.Exito = Math.Abs(cmd.ExecuteNonQuery)
                    If Sucesso.Exito = 0 Then
                        '//Houve erro, Indica-o
                        Sucesso.Texto = "Não foi possível gravar Produto: " & dr("Produto").ToString
                        Exit For
                    Else
                        '//Limpando
                        cmd.Parameters.Clear()
                        ' Parameters are cleared only after a successful row, so the next row
                        ' starts with a fresh set.
                        xPars.Clear()
                        Baixa += 1
                        '//Limpando
                    End If
                Next
                ' Skipped when nothing was written, including when dtItens is empty or every
                ' quantity is 0; the method then returns Exito 0.
                If Sucesso.Exito > 0 Then
                    Ultima = "excluir"
                    ' Deletes the item numbers left over from a longer earlier version of the
                    ' order: if 5 items existed and 3 are now written, Baixa is 4, so items 4 and
                    ' 5 are removed.
                    Dim txtDELS As String = "Delete From PedidoVItem Where Serie=@Serie And PedidoNr=@PedidoNr And Item>=" & Baixa
                    Using cmdDELS = New SqlCommand With {.CommandText = txtDELS, .Connection = SQLConnect, .Transaction = Trans}
                        Dim rw As Integer
                        ' Only the control parameters are needed here, since the DELETE references
                        ' just @Serie and @PedidoNr.
                        cmdDELS.Parameters.AddRange(Pars.ToArray)
                        rw = cmdDELS.ExecuteNonQuery
                    End Using
                End If
            End Using

        Catch ex As Exception
            Sucesso.Exito = 0
            ' Ultima shows which phase failed, and Total still points at the grid row being
            ' written.
            If Ultima = "gravar" Then
                Sucesso.Texto = "Não foi possível gravar Produto: " & FGrade.Rows(Total).Cells("Produto").FormattedValue & vbCr & ex.Message
            Else
                Sucesso.Texto = "Não foi possível excluir Item." & Baixa & vbCr & ex.Message
            End If
            ' The failure is logged and returned with Exito 0, so the caller can abandon the
            ' transaction.
            AGESaveLog(Me.Text & " - UPInsItens", Sucesso.Texto, "")
        End Try
        Return Sucesso
    End Function

    ''' <summary>
    ''' Returns the column list and the VALUES list separately; InsertForm joins them. Unlike the
    ''' edit, the control filter also includes the "P-" key controls.
    ''' </summary>
    Private Function InitInsert(Pars As List(Of SqlParameter)) As String()
        Dim TextInsCpos As String = "Insert Into PedidoVenda("
        Dim TextInsVals As String = ") Values("
        Dim xCtrls = OForm.XETag.ControlsEntry(Me.Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Label", "Check"}, "insert", {"P.", "P-", "u-"},
                        "[")
        CtrlsParameters(xCtrls, Pars, False)

        '//SQL da parte de XML
        For Each xCtrl In xCtrls
            TextInsCpos += OForm.XETag.AliasIns(xCtrl) & ","
            TextInsVals += "@" & xCtrl.Name & ","
        Next

        '//SQL da parte da grade
        Dim grade As MeGrid.Grid = Me.Controls("dgdados")
        Dim xCols = OGrid.Funcs.SelectCols(grade, "insert", {"PV."})
        For Each xCol In xCols
            Dim xAliasIns = OGrid.XECol.AliasIns(grade.Columns(xCol.Name))
            ' Grid values again come only from row 0.
            Pars.Add(New SqlClient.SqlParameter("@" & xCol.Name, OGrid.XECol.DBCellValue(grade.Rows(0).Cells(xCol.Name))))
            TextInsCpos += xAliasIns & ","
            TextInsVals += "@" & xCol.Name & ","
        Next

        '//Eventos
        For Each Evento In {"CDPerfil", "GeraFatura", "GeraEstoque", "GeraComissao", "GeraFrete", "FATLinha", "DestNatOP", "NatOp"}
            Pars.Add(New SqlClient.SqlParameter("@" & Evento, dtEventos.Rows(0)(Evento)))
            TextInsCpos += Evento & ","
            TextInsVals += "@" & Evento & ","
        Next

        '//Agrupa campos
        If Not Me.Controls("MovimentoNr").Text = 2 And Val(Me.Controls("Romaneio").Text) = 0 Then
            Dim PopTable As New PopTables
            Dim Especies = PopTable.AgrupaColuna(dtItens, "Especie", "/", 50)
            Dim Marcas = PopTable.AgrupaColuna(dtItens, "Marca", "/", 60)
            '//Especie-Marca-Volume
            TextInsCpos += "Especie,"
            TextInsVals += "@xEspecie,"
            Pars.Add(New SqlClient.SqlParameter("@xEspecie", If(Especies, "")))
            TextInsCpos += "Marca,"
            TextInsVals += "@xMarca,"
            Pars.Add(New SqlClient.SqlParameter("@xMarca", If(Marcas, "")))
            TextInsCpos += "VolumeNr,"
            TextInsVals += "@xVolumeNr,"
            ' FormatNumber with 0 decimals rounds the Volume shown, so 3 gives "1-3".
            Pars.Add(New SqlClient.SqlParameter("@xVolumeNr", "1" & "-" & FormatNumber(grade.Rows(0).Cells("Volume").FormattedValue, 0)))
        ElseIf Me.Controls("MovimentoNr").Text = 2 Then
            '//Se for Comanda, o Agrupa Campos vai ser no último item, na transferência.
            TextInsCpos += "Especie,"
            TextInsVals += "@xEspecie,"
            Pars.Add(New SqlClient.SqlParameter("@xEspecie", dtPedido.Rows(0)("Especie").ToString))
            TextInsCpos += "Marca,"
            TextInsVals += "@xMarca,"
            Pars.Add(New SqlClient.SqlParameter("@xMarca", dtPedido.Rows(0)("Marca").ToString))
            TextInsCpos += "VolumeNr,"
            TextInsVals += "@xVolumeNr,"
            Pars.Add(New SqlClient.SqlParameter("@xVolumeNr", dtPedido.Rows(0)("Volume").ToString))
        End If

        ' In ModoInsert 2, NFESerie and NFENr are filled from dtPedido's Serie and PedidoNr.
        If clsPerson.ModoInsert = 2 Then
            TextInsCpos += "NFESerie,NFENr,"
            TextInsVals += "@NFESerie,@NFENr,"
            Pars.Add(New SqlClient.SqlParameter("@NFESerie", dtPedido.Rows(0)("Serie")))
            Pars.Add(New SqlClient.SqlParameter("@NFENr", dtPedido.Rows(0)("PedidoNr")))
        End If

        TextInsCpos = TextInsCpos.TrimEnd(",")
        ' Only the VALUES part is closed with ")"; the ") Values(" that starts the second string
        ' closes the column list.
        TextInsVals = TextInsVals.Trim(","c) & ")"

        Return {TextInsCpos, TextInsVals}
    End Function

    ''' <summary>
    ''' Needs a transaction that also covers the counter step, so the new number and the inserted
    ''' rows succeed or fail together.
    ''' </summary>
    Private Function InsertForm(Trans As SqlTransaction) As (Exito As Boolean, Texto As String)
        Cursor.Current = Cursors.WaitCursor
        Dim Sucesso As (Exito As Integer, Texto As String) = (0, "")
        Dim Ultima As String = ""
        Dim xPar As Integer = 0

        '//Contagem da tabela
        Dim Pars As New List(Of SqlClient.SqlParameter)
        ' The command text and parameters come from CreateParamContadores; the value left in
        ' @Contador after execution becomes the new PedidoNr.
        Dim txtSeek As String = CreateParamContadores({"@PVendaNr", "@Serie", "@Doc", "@Contar", "@Contador"},
                                                      {0, Me.Controls("Serie").Text, "PedidoVenda", 1, 0},
                                                      Pars)
        Try
            Using cmd = New SqlCommand With {.CommandText = txtSeek, .Connection = SQLConnect, .Transaction = Trans}
                cmd.Parameters.AddRange(Pars.ToArray)
                cmd.ExecuteNonQuery()
                Me.Controls("PedidoNr").Text = cmd.Parameters("@Contador").Value.ToString
                ' An empty number, or an exception below, sets Texto, which makes the method
                ' return early with Exito 0 (False).
                If Me.Controls("PedidoNr").Text = "" Then Sucesso.Texto = "Falha na contagem de Pedido de Venda."
            End Using
        Catch ex As Exception
            Sucesso.Texto = "Não foi possível Contar Pedido de Venda." & vbCr & ex.Message
        End Try
        '//Contagem

        If Sucesso.Texto <> "" Then
            Return (Sucesso.Exito, Sucesso.Texto)
        End If

        ' PedidoStatus is copied into ComprovanteStatus before InitInsert reads the controls, so
        ' it is saved with the header.
        Me.Controls("ComprovanteStatus").Text = Me.Controls("PedidoStatus").Text
        Dim Pars2 As New List(Of SqlClient.SqlParameter)
        Dim InsertText() As String = InitInsert(Pars2)
        Try
            Using cmd = New SqlCommand With {.CommandText = InsertText(0) & InsertText(1), .Connection = SQLConnect, .Transaction = Trans}
                cmd.Parameters.AddRange(Pars2.ToArray)
                Sucesso.Exito = cmd.ExecuteNonQuery
                If Sucesso.Exito = 0 Then
                    Sucesso.Texto = "Não foi possível Inserir Pedido."
                Else
                    '//Insert items
                    Sucesso = InsItens(Trans)
                    ' On success, the message is replaced by one that reports the new order
                    ' number.
                    If Sucesso.Exito > 0 Then
                        Sucesso.Texto = "Pedido inserido com o número " & Me.Controls("PedidoNr").Text
                    End If
                End If
            End Using
        Catch ex As Exception
            Sucesso.Exito = 0
            Sucesso.Texto = "Não foi possível Inserir Pedido." & vbCr & ex.Message
        End Try

        Return (Sucesso.Exito > 0, Sucesso.Texto)
    End Function

    ''' <summary>
    ''' Inserts each item with a nonzero quantity as a plain INSERT. Controls here are chosen from
    ''' all control types, not only TextBoxes. Columns are chosen from dgDados but values are read
    ''' from FGrade by name, so those columns must exist in FGrade.
    ''' </summary>
    Private Function InsItens(Trans As SqlTransaction) As (Exito As Integer, Texto As String)
        Dim Sucesso As (Exito As Integer, Texto As String) = (0, "")
        Dim TextInsCpos As String = "Insert Into PedidoVItem(Serie,PedidoNr,"
        Dim TextInsVals As String = ") Values(@Serie,@PedidoNr,"
        '//SQL da parte do insert
        Dim xCtrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control),
                        "insert", False, {"P-"})
        Dim Pars As New List(Of SqlClient.SqlParameter)
        CtrlsParameters(xCtrls, Pars, False)
        Dim xCols = OGrid.Funcs.SelectCols(CType(Me.Controls("dgDados"), DataGridView), "insert", {"PI."})
        For Each xCol As DataGridViewColumn In xCols
            Dim xAliasIns = OGrid.XECol.AliasIns(xCol)
            TextInsCpos += xAliasIns & ","
            TextInsVals += "@" & xCol.Name & ","
        Next
        TextInsCpos = TextInsCpos.Trim(","c)
        TextInsVals = TextInsVals.Trim(","c) & ")"

        Dim Baixa As Integer = 1
        Dim Ultima As String = ""
        ' Uses the same row mapping and item numbering as UpInsItens.
        Dim Total As Integer = nRowItens - 1
        Dim ColunaQtde = FGrade.Columns(ColQtde).Name.ToString
        Dim xPars As New List(Of SqlParameter)

        Try
            Using cmd = New SqlCommand With {.CommandText = TextInsCpos & TextInsVals, .Connection = SQLConnect, .Transaction = Trans}
                For Each dr As DataRow In dtItens.Rows '//Toda a Grade
                    Total += 1
                    If FGrade.Rows(Total).Cells(ColunaQtde).Value = 0 Then Continue For

                    '//Assegura o Item
                    FGrade.Rows(Total).Cells("Item").Value = Baixa
                    ' Unlike UpInsItens, when the header has no customer order the row's cells are
                    ' left as they are.
                    If Me.Controls("PedidoCliente").Text <> "" Then
                        If FGrade.Rows(Total).Cells("PedidoCliente").FormattedValue = "" Then
                            FGrade.Rows(Total).Cells("PedidoCliente").Value = Me.Controls("PedidoCliente").Text
                            FGrade.Rows(Total).Cells("nItemPed").Value = Baixa
                        Else
                            If OGrid.XECol.CellValue(FGrade.Rows(Total).Cells("nItemPed")) = 0 Then
                                '//nPedido não vem da NFe pois não tem referência
                                FGrade.Rows(Total).Cells("nItemPed").Value = Baixa
                            End If
                        End If
                    End If
                    '//Assegura o Item

                    '//Alimenta Parâmetros
                    For Each xCol In xCols
                        xPars.Add(New SqlClient.SqlParameter("@" & xCol.Name, OGrid.XECol.DBCellValue(FGrade.Rows(Total).Cells(xCol.Name))))
                    Next
                    '//Alimenta Parâmetros

                    cmd.Parameters.AddRange(Pars.Concat(xPars).ToArray)
                    ' A count of 0 stops the loop; rows already inserted remain in the
                    ' transaction.
                    Sucesso.Exito = cmd.ExecuteNonQuery
                    If Sucesso.Exito = 0 Then
                        '//Houve erro, Indica-o
                        Sucesso.Texto = "Não foi possível Inserir Produto: " & FGrade.Rows(Total).Cells("Produto").FormattedValue
                        Exit For
                    Else
                        '//Limpando
                        cmd.Parameters.Clear()
                        xPars.Clear()
                        Baixa += 1
                        '//Limpando
                    End If
                Next
            End Using
        Catch ex As Exception
            Sucesso.Exito = 0
            ' Total points at the row that raised the exception, so the message names that
            ' product.
            Sucesso.Texto = "Não foi possível Inserir Produto: " & FGrade.Rows(Total).Cells("Produto").FormattedValue + vbCr + ex.Message
            AGESaveLog(Me.Text & " - InsItens", Sucesso.Texto, "")
        End Try
        Return Sucesso
    End Function

End Class 'PedidoVenda
