' Saves a receivable document to the Receber table and its installments to RCTitulos, all inside
' one SQL transaction, and drives the installment grid FGrade. UPDateForm checks the form through
' VDUPDate and then picks one of three save paths: a new insert, a plain edit, or a plan
' replacement that deletes and re-inserts every installment. All three read grid rows from
' nRowItens down to the first row with an empty Parcela, and they report errors through Mula.var.
' cmdTrocaPlano sets ModoInsert to 1 so the next save replaces the plan, and cmdGerar rebuilds the
' installment rows. Other handlers switch grid column views, show abatement fields, and open the
' CRBaixa settlement dialog with a one-row dtTeclado.
Imports System.Reflection
Imports ETL.[Global]
Imports DBSQL.Funcs
Imports AGEDeclares.Mula
Imports AGE.AGETables
Imports AGE.AGEFileIO
Imports AGE.Financeira

Partial Public Class Receber
    Inherits System.Windows.Forms.Form


#Region "TRATA OBJETOS"

#Region "COMANDOS GRAVAR/CANCELAR/NOVO"
    ''' <summary>
    ''' Returns the save result, where greater than zero means success. Every early Exit Function
    ''' returns the default 0, so callers cannot tell a failed validation from a failed write.
    ''' </summary>
    Private Function UPDateForm() As Int32
        Dim nRetorno As Int32 = 0

        SetUSer()

        With Me
            ' A document whose "cancelado" value is not zero is never saved.
            If Not Val(.Controls("cancelado").Text) = 0 Then Exit Function


            If Not VDUPDate() Then Exit Function

            ' Row 0 is checked, and item rows start at nRowItens, so a zero Parcela here means no
            ' installments have been generated yet.
            If Val(FGrade.Rows.Item(0).Cells("Parcela").FormattedValue) = 0 Then
                MessageBox.Show("Necessário gerar parcelas!", .Text, MessageBoxButtons.OK)
                cmdGerar.Focus()
                Exit Function
            End If

            ' Checked only for a new document. Row 0's Valor and the document value are compared
            ' as formatted text, so equal amounts in different formats still fail.
            If .Controls("ReceberNr").Text = "" And Not FGrade.Rows(0).Cells("Valor").FormattedValue = .Controls("ComprovanteVl").Text Then
                MessageBox.Show("Total da coluna Valor Original deve ser igual ao valor do documento." _
                           + vbCr + vbCr + "Acerte o valor dos títulos antes de gravar!", .Text, MessageBoxButtons.OK)
                Exit Function
            End If

            ' Moves the active cell to row 0's Parcela before any SQL is built from the grid.
            nRowChange = 0 : clsCtrls.DGVActiveCell(FGrade, nRowChange, "Parcela")
            ' An empty ReceberNr means the document was never stored. Otherwise ModoInsert
            ' decides: 0 is a plain edit, and any other value (cmdTrocaPlano sets 1) replaces all
            ' installments.
            If .Controls("ReceberNr").Text = "" Then
                nRetorno = InserirForm(0)
            ElseIf ModoInsert = 0 Then
                nRetorno = EditarForm()
            Else
                nRetorno = EditarTrocaPlano()
            End If

            If nRetorno > 0 Then
                ' The flag passed is True only when no dialog caller is registered. When there is
                ' one, control goes back to it.
                CancelInput(dialogForms.Hwnd = IntPtr.Zero)
                If Not dialogForms.Hwnd = IntPtr.Zero Then ReturnCaller()
            End If

        End With

        Return nRetorno
    End Function

    ''' <summary>
    ''' Returns True only after three checks pass: the active control validates, no grid cell holds
    ''' an uncommitted edit, and no control tagged with nullvalue "0" is reported by TextNullValue.
    ''' On failure, focus goes to the offending place.
    ''' </summary>
    Private Function VDUPDate() As Boolean
        Dim fRetorno As Boolean = False

        With Me
            If Not clsCtrls.VDActiveCtrl(.ActiveControl) Then Exit Function

            If FGrade.IsCurrentCellDirty Then
                MessageBox.Show("Termine a edição da célula atual e solicite gravação.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                FGrade.EditingControl.Focus()
                Exit Function
            End If

            Dim cCtrls = clsForm.SelectTexts(.Controls, "nullvalue", {"0"})
            Dim cVDCtrl = clsCtrls.TextNullValue(cCtrls)
            If Not cVDCtrl Is Nothing Then
                ' A hidden or disabled control cannot take focus, so its Tag's focusfound
                ' attribute names the control to focus instead, falling back to its own name. The
                ' changed XElement is not written back to the Tag.
                If Not cVDCtrl.Visible Or Not cVDCtrl.Enabled Then
                    Dim xeVDCtrl As XElement = XElement.Parse(CStr(cVDCtrl.Tag))
                    If String.IsNullOrEmpty(xeVDCtrl.@focusfound) Then xeVDCtrl.@focusfound = cVDCtrl.Name
                    .Controls(xeVDCtrl.@focusfound).Focus()
                Else
                    cVDCtrl.Focus()
                End If
                Exit Function
            End If

            fRetorno = True
        End With

        Return fRetorno
    End Function


    ''' <summary>
    ''' Takes a new number from the counter, inserts the header and then each installment in one
    ''' transaction. Only a non-modal form commits here. A modal form passes the open transaction to
    ''' the owner's method named in xeCaller's afterupdate attribute, and that method's Boolean
    ''' result becomes the return value.
    ''' </summary>
    Private Function InserirForm(ByVal nCall As Int32) As Int32
        Dim nRetorno As Int32 = 0
        If CheckConnect() = False Then Exit Function


        Dim ctxt() As String = {"", ""}
        Dim cCtrls = clsForm.SelectCtrls(Me.Controls, "insert", {"R.", "RK"})

        Mula.var = ""
        Using SQLTrasact As SqlClient.SqlTransaction = SQLConnect.BeginTransaction

            ' The counter runs inside the transaction. Any non-numeric reply is treated as an
            ' error text and shown as is.
            Dim mNumber As String = Contadores(0, "Receber", 0, 1, SQLTrasact)
            If Not IsNumeric(mNumber) Then
                SQLTrasact.Rollback()
                MessageBox.Show(mNumber, "Contadores", MessageBoxButtons.OK)
                Exit Function
            End If
            ' The number is placed in the control before ControlsInsert builds the column and
            ' value lists, so the new number is part of the insert.
            Me.Controls("ReceberNr").Text = mNumber
            ctxt = clsForm.ControlsInsert(cCtrls, 2)

            Dim cSql As String = "Insert Into Receber(" + ctxt(0) + ") Values(" + ctxt(1) + ")"
            nRetorno = moInsertSql(cSql, SQLTrasact, Nothing)

            If nRetorno > 0 Then
                Dim cDGVs = clsDGV.SelectCols(FGrade, "insert", {"RT.", "RTK"})
                With FGrade
                    Dim i As Int32 = nRowItens
                    ' The loop stops at the first row with an empty Parcela. The first failed
                    ' insert ends it with nRetorno 0, and that triggers the rollback below.
                    Do While Not .Rows.Item(i).Cells("Parcela").FormattedValue = ""
                        ' Each installment row takes the header's number before its SQL is built,
                        ' which links it to the new Receber row.
                        .Rows.Item(i).Cells("ReceberNr").Value = mNumber
                        Dim xSql As String = "Insert Into RCTitulos " + clsDGV.CellSqlIns(.Rows.Item(i), cDGVs, 1)
                        nRetorno = moInsertSql(xSql, SQLTrasact, Nothing)
                        If nRetorno = 0 Then
                            If Mula.var = "" Then Mula.var = "Não foi possível gravar Título(s)."
                            Exit Do
                        End If
                        i += 1
                    Loop
                End With
            Else
                If Mula.var = "" Then Mula.var = "Não foi possível gravar Comprovante."
            End If

            If nRetorno = 0 Then
                SQLTrasact.Rollback()
                MessageBox.Show(Mula.var, Text, MessageBoxButtons.OK)
                ' Clearing the number makes the next save try a fresh insert again.
                Me.Controls("ReceberNr").Text = ""
                Mula.var = ""
            Else
                If Me.Modal = False Then
                    SQLTrasact.Commit()
                    MessageBox.Show("Conta a Receber Nº.: " + Me.Controls("ReceberNr").Text, Text, MessageBoxButtons.OK)
                Else
                    Try
                        ' The lookup ignores case and looks for non-public instance methods on the
                        ' owner. The owner's method receives this form's handle and the
                        ' uncommitted transaction.
                        Dim MetodInfo As MethodInfo = Owner.GetType.GetMethod(xeCaller.@afterupdate, BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.InvokeMethod)
                        If Not MetodInfo Is Nothing Then
                            Dim fRetorno As Boolean = MetodInfo.Invoke(Owner, {Me.Handle, SQLTrasact})
                            nRetorno = IIf(fRetorno = True, 1, 0)
                        Else
                            SQLTrasact.Rollback()
                            MessageBox.Show(String.Format("Método {0}, não encontrado", xeCaller.@afterupdate), Text, MessageBoxButtons.OK)
                            Me.Controls("ReceberNr").Text = ""
                            Mula.var = ""
                            nRetorno = 0
                        End If
                    Catch ex As Exception
                        ' A failure inside the caller's method returns 0 and shows its message. The
                        ' uncommitted transaction is rolled back when disposed.
                        MessageBox.Show(If(ex.InnerException, ex).Message, Text, MessageBoxButtons.OK)
                        Me.Controls("ReceberNr").Text = ""
                        Mula.var = ""
                        nRetorno = 0
                    End Try
                End If
            End If
        End Using

        Return nRetorno

    End Function

    ''' <summary>
    ''' Updates the header: "R." controls form the SET list and "RK" controls form the WHERE clause.
    ''' It then updates each installment row in the grid by its "RTK" key columns, committing only
    ''' if every statement reports success.
    ''' </summary>
    Private Function EditarForm() As Int32
        Dim nRetorno As Int32 = 0

        Dim cCtrls = clsForm.SelectCtrls(Me.Controls, "insert", {"R."})
        Dim aCtrls = clsForm.SelectCtrls(Me.Controls, "insert", {"RK"})

        Dim ctxt() As String = {"", ""}
        ctxt(0) = clsForm.ControlsUpdate(cCtrls, 2)
        ctxt(1) = clsForm.ControlsWhere(aCtrls, 0)

        Mula.var = ""
        Using SQLTrasact As SqlClient.SqlTransaction = SQLConnect.BeginTransaction

            Dim cSql As String = "UPDate Receber Set " + ctxt(0) + " where " + ctxt(1)
            nRetorno = moInsertSql(cSql, SQLTrasact, Nothing)
            If nRetorno > 0 Then
                Dim cCols = clsDGV.SelectCols(FGrade, "insert", {"RT."})
                Dim aCols = clsDGV.SelectCols(FGrade, "insert", {"RTK"})

                With FGrade
                    Dim i As Int32 = nRowItens
                    ' A zero result for any row, including an update that matched no row, stops
                    ' the loop and rolls back the header update too.
                    Do While Not .Rows.Item(i).Cells("Parcela").FormattedValue = ""
                        Dim cSqlRet = "UPDate RCTitulos Set " + clsDGV.CellsSqlUpd(.Rows.Item(i), cCols, 1)
                        Dim cSqlWhr = " Where " + clsDGV.CellsSqlWhere(.Rows.Item(i), aCols)
                        nRetorno = moInsertSql(cSqlRet + cSqlWhr, SQLTrasact, Nothing)
                        If nRetorno = 0 Then
                            If Mula.var = "" Then Mula.var = "Não foi possível editar Título(s)."
                            Exit Do
                        End If
                        i += 1
                    Loop
                End With
            Else
                If Mula.var = "" Then Mula.var = "Não foi possível editar Comprovante."
            End If

            If nRetorno = 0 Then
                SQLTrasact.Rollback()
                MessageBox.Show(Mula.var, Text, MessageBoxButtons.OK)
                Mula.var = ""
            Else
                SQLTrasact.Commit()
            End If
        End Using

        Return nRetorno

    End Function

    ''' <summary>
    ''' Updates the header, deletes every RCTitulos row for this ReceberNr, and inserts the grid
    ''' rows again. This lets a regenerated plan with a different number of installments replace the
    ''' old one.
    ''' </summary>
    Private Function EditarTrocaPlano() As Int32
        Dim nRetorno As Int32 = 0

        Dim cCtrls = clsForm.SelectCtrls(Me.Controls, "insert", {"R."})
        Dim aCtrls = clsForm.SelectCtrls(Me.Controls, "insert", {"RK"})

        Dim ctxt() As String = {"", ""}
        ctxt(0) = clsForm.ControlsUpdate(cCtrls, 1)
        ctxt(1) = clsForm.ControlsWhere(aCtrls, 0)

        Mula.var = ""
        Using SQLTrasact As SqlClient.SqlTransaction = SQLConnect.BeginTransaction

            Dim cSql As String = "UPDate Receber Set " + ctxt(0) + " where " + ctxt(1)
            nRetorno = moInsertSql(cSql, SQLTrasact, Nothing)
            If nRetorno > 0 Then
                Dim cSqlDel As String = "Delete From RCTitulos Where ReceberNr=" + Aplicacao.DBNumber(Me.Controls("ReceberNr").Text)
                ' The delete's return value is not checked. Only a non-empty Mula.var after it
                ' stops the rebuild and forces the rollback.
                moInsertSql(cSqlDel, SQLTrasact, Nothing)

                If Mula.var = "" Then
                    Dim cCols = clsDGV.SelectCols(FGrade, "insert", {"RT.", "RTK"})
                    With FGrade
                        Dim i As Int32 = nRowItens
                        Do While Not .Rows.Item(i).Cells("Parcela").FormattedValue = ""
                            .Rows.Item(i).Cells("ReceberNr").Value = Me.Controls("ReceberNr").Text
                            Dim xSql As String = "Insert Into RCTitulos " + clsDGV.CellSqlIns(.Rows.Item(i), cCols, 1)
                            nRetorno = moInsertSql(xSql, SQLTrasact, Nothing)
                            If nRetorno = 0 Then
                                If Mula.var = "" Then Mula.var = "Não foi possível gravar Título(s)."
                                Exit Do
                            End If
                            i += 1
                        Loop
                    End With
                Else
                    nRetorno = 0
                End If
            Else
                If Mula.var = "" Then Mula.var = "Não foi possível editar Comprovante."
            End If

            If nRetorno = 0 Then
                SQLTrasact.Rollback()
                MessageBox.Show(Mula.var, Text, MessageBoxButtons.OK)
                Mula.var = ""
            Else
                SQLTrasact.Commit()
            End If
        End Using

        Return nRetorno

    End Function

#End Region

#End Region

#Region "Trata Grid"

    ''' <summary>
    ''' The button's Tag relation picks the column widths. For "r", each column's header Tag
    ''' supplies notifybw as the width. For "a" or "m", the header Tag's width attribute is used,
    ''' and any other relation leaves widths unchanged.
    ''' </summary>
    Private Sub ButtonGrade(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim ButtonControl As Control = sender
        Dim elem As XElement = XElement.Parse(CStr(ButtonControl.Tag))

        Select Case elem.@relation
            Case "r"
                Dim cDGVs = clsDGV.SelectCols(FGrade, "notifybw", {elem.@relation})
                For Each cCol As DataGridViewColumn In cDGVs
                    Dim vElem As XElement = XElement.Parse(CStr(cCol.HeaderCell.Tag))
                    cCol.Width = Val(vElem.@notifybw)
                Next

            Case "a", "m"
                Dim cDGVs = clsDGV.SelectCols(FGrade, "notifybw", {elem.@relation})
                For Each cCol As DataGridViewColumn In cDGVs
                    Dim vElem As XElement = XElement.Parse(CStr(cCol.HeaderCell.Tag))
                    cCol.Width = Val(vElem.@width)
                Next

            Case Else

        End Select


        ' The button's notifybw attribute is a comma-separated list. Controls matching those
        ' entries are hidden.
        clsCtrls.VisibleControls(clsForm.SelectCtrls(Me.Controls, "notify", elem.@notifybw.Split(","c)), False)
        DGVVFCols(elem)

        ' The cell named by the button's focusfound attribute becomes active on row nRowChange.
        clsCtrls.DGVActiveCell(FGrade, nRowChange, elem.@focusfound) : SetbrVisoes(ButtonControl)

    End Sub

    Private Sub cmdComercial_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdComercial.Click
        ButtonGrade(cmdComercial, e)
    End Sub
    Private Sub cmdCobranca_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCobranca.Click
        ButtonGrade(cmdCobranca, e)
    End Sub
    Private Sub cmdRecebimento_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdRecebimento.Click
        ButtonGrade(cmdRecebimento, e)
    End Sub

    ''' <summary>
    ''' An unsaved document is inserted first, and settlement stops if that insert fails. The
    ''' selected row's "notify" columns and extra header fields then fill a single dtTeclado row
    ''' that CRBaixa reads while it is shown modally.
    ''' </summary>
    Private Sub cmdBaixarS_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdBaixarS.Click
        ' The row index is taken before the save, so it refers to the row the user selected.
        Dim nRow As Int32 = FGrade.CurrentRow.Index

        SetUSer()

        If Not VDUPDate() Then Exit Sub


        If Me.Controls("ReceberNr").Text = "" Then
            If InserirForm(1) = 0 Then Exit Sub
        Else
        End If

        Dim cTables As New InitTables()
        Dim cXele = XElement.Parse(CStr(cmdBaixarS.Tag))
        Dim cCols = clsDGV.SelectCols(FGrade, "notify", {cXele.@relation})

        dtTeclado = Nothing
        dtTeclado = cTables.DTColsInit(cCols, "")

        dtTeclado.Columns.Add("Favorecido", GetType(String))
        dtTeclado.Columns.Add("Historico", GetType(String))
        dtTeclado.Columns.Add("Emissao", GetType(DateTime))
        dtTeclado.Columns.Add("CallBy", GetType(String))
        dtTeclado.Columns.Add("PVendaNr", GetType(Int32))
        dtTeclado.Columns.Add("ProjetoNr", GetType(Int32))
        dtTeclado.Columns.Add("CDCNr", GetType(Int32))
        dtTeclado.Columns.Add("Tarifa", GetType(Double))


        Dim DRow As DataRow = dtTeclado.NewRow()
        clsDGV.CellsDataRow(FGrade.Rows(nRow), cCols, DRow)
        DRow.Item("Favorecido") = Me.Controls("PVenda").Text
        With FGrade.Rows(nRow)
            ' For example, TituloAP "NF", TituloNr "12", Referencia "Obra" and Complemento "1/3"
            ' give "NF 12 - Obra - 1/3".
            DRow.Item("Historico") = .Cells("TituloAP").FormattedValue & " " & .Cells("TituloNr").FormattedValue & " - " & Me.Controls("Referencia").Text & " - " & .Cells("Complemento").FormattedValue
        End With
        DRow.Item("PVendaNr") = CDec(Me.Controls("PVendaNr").Text)
        If Me.Controls("ProjetoNr").Text = "" Then
            ' An empty project number is stored as -1.
            DRow.Item("ProjetoNr") = -1
        Else
            DRow.Item("ProjetoNr") = CDec(Me.Controls("ProjetoNr").Text)
        End If

        DRow.Item("CDCNr") = CDec(Me.Controls("CDCNr").Text)
        DRow.Item("Tarifa") = 0
        DRow.Item("Emissao") = Me.Controls("ComprovanteDT").Text
        DRow.Item("Emissao") = Me.Controls("ComprovanteDT").Text
        DRow.Item("CallBy") = Me.Name
        ' The row is added as an ItemArray copy of the row built above.
        dtTeclado.Rows.Add(DRow.ItemArray)

        CRBaixa.ShowDialog(Me)
        CRBaixa.Dispose()

    End Sub


    ''' <summary>
    ''' Returns False and changes nothing when LabelImage fails. Otherwise it shows the abatement
    ''' fields and rewrites the sender's Tag with callfunction set to EAbatimento.
    ''' </summary>
    Private Function IAbatimento(ByVal sender As Object, ByVal elem As XElement) As Boolean
        Dim nRetorno = True
        Dim cISet As New ControlFile()
        If cISet.LabelImage(Me.Controls("dkAbater"), "RCAbatimento.png") Then
            EAbatimento(sender, elem)
            elem.@callfunction = "EAbatimento"
            sender.Tag = elem.ToString
        Else
            nRetorno = False
        End If
        Return nRetorno
    End Function

    ''' <summary>
    ''' The fields for the relation are cleared before they are shown, so earlier values never carry
    ''' over. It always returns True.
    ''' </summary>
    Private Function EAbatimento(ByVal sender As Object, ByVal elem As XElement) As Boolean
        clsCtrls.ClearCtrls(clsForm.SelectCtrls(Me.Controls, "notify", {elem.@relation}))
        clsCtrls.VisibleControls(clsForm.SelectCtrls(Me.Controls, "notify", {elem.@relation}), True)

        If elem.@focusfound <> "" Then
            Me.Controls(elem.@focusfound).Focus()
        End If

        Return True
    End Function

    ''' <summary>
    ''' Prepares a plan replacement. It clears the plan fields, resets the grid, and turns off
    ''' settle, abatement and replacement until new installments are generated. ModoInsert 1 routes
    ''' the next UPDateForm to EditarTrocaPlano.
    ''' </summary>
    Private Sub cmdTrocaPlano_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdTrocaPlano.Click
        ' Any pending cell edit is discarded rather than committed.
        If FGrade.IsCurrentCellDirty Then
            FGrade.CancelEdit()
        End If
        Dim elem = XElement.Parse(sender.Tag)
        clsCtrls.EnabledControls(clsForm.SelectCtrls(Me.Controls, "notify", {elem.@relation}), True)
        clsCtrls.ClearCtrls(clsForm.SelectCtrls(Me.Controls, "notify", {elem.@relation}))
        ' The company's receiving account and its fine and interest, which the new installments take.
        clsCtrls.TextGetCodigo(CType(Me.Controls("PVendaNr"), TextBox), XElement.Parse(Me.Controls("PVendaNr").Tag))

        InitGradeRows(302)
        Me.Controls(elem.@focusfound).Focus()
        cmdBaixarS.Enabled = False
        cmdabatimento.Enabled = False
        cmdTrocaPlano.Enabled = False
        cmdGerar.Enabled = True

        ModoInsert = 1

    End Sub
    ''' <summary>
    ''' Builds a plan row from the "Plano" relation controls and a header row from the "R" insert
    ''' controls. Parcelas.BoomParcelas expands them into installment rows in dtTitulos, and these
    ''' are copied onto the grid starting at nRowItens.
    ''' </summary>
    Private Sub cmdGerar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdGerar.Click
        If Not VDUPDate() Then Exit Sub


        clsCtrls.EnabledControls(clsForm.SelectControls(Me.Controls, "PVendaNr", "cmdGerar", "notify", "9"), False)

        ' The grid switches to the Comercial view, with nRowChange set to the first installment
        ' row.
        nRowChange = nRowItens : ButtonGrade(cmdComercial, New System.EventArgs())

#Region "GERAR PLANO"

        Dim cTables As New InitTables()

        Dim cXele = XElement.Parse(CStr(Me.Controls("Plano").Tag))
        Dim cCtrls = clsForm.SelectCtrls(Me.Controls, "relation", {cXele.@relation})
        ' The tables are created once and reused. NewRow only builds rows, so dtPlano and
        ' dtReceber stay empty.
        If dtPlano Is Nothing Then dtPlano = cTables.DTInit(cCtrls)

        Dim dRow As DataRow = dtPlano.NewRow()
        clsForm.OfCtrlsDR(cCtrls, dRow)

#End Region

#Region "GERAR RECEBER"
        Dim aCtrls = clsForm.SelectCtrls(Me.Controls, "insert", {"R"})
        If dtReceber Is Nothing Then dtReceber = cTables.DTInit(aCtrls)

        Dim ddRow As DataRow = dtReceber.NewRow()
        clsForm.OfCtrlsDR(aCtrls, ddRow)

#End Region

        Dim cDGVs = clsDGV.SelectCols(FGrade, "insert", {"RT"})
        If dtTitulos Is Nothing Then dtTitulos = cTables.DTColsInit(cDGVs, "")

        ' dtTitulos is cleared before expansion and again after copying, so it never keeps rows
        ' between calls.
        dtTitulos.Rows.Clear()
        Dim Parcelas As New Parcelas()
        Parcelas.BoomParcelas(dtTitulos, ddRow, dRow)

        Dim nRow As Int32 = nRowItens
        For Each dsRow As DataRow In dtTitulos.Rows
            ' Each grid row gets the header values first, then the installment values.
            dtrowTodgrow(ddRow, FGrade.Rows(nRow))
            dtrowTodgrow(dsRow, FGrade.Rows(nRow)) : nRow += 1
        Next
        dtTitulos.Rows.Clear()

        ' Totals are recalculated, and a row entry on the first installment row is raised by hand.
        SumRowsCols() : FGrade_RowEnter(FGrade, New System.Windows.Forms.DataGridViewCellEventArgs(FGrade.Columns("Parcela").Index, nRowItens))
        cmdTrocaPlano.Enabled = True
        ' The recurrence date column is visible only when Recorrente is checked.
        FGrade.Columns("DTRecorrencia").Visible = IIf(CType(Me.Controls("Recorrente"), CheckBox).Checked, True, False)

    End Sub

#End Region

End Class
