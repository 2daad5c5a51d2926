' Handles the document-reference, item, freight and delivery-address parts of a return form.
' InsDocRef rewrites an order's referenced documents inside a transaction supplied by the caller:
' it deletes the existing rows, then inserts one row per filled grid line, copying each line into
' hidden panel controls so the shared parameter builder can read it. GetItens loads the items grid
' from a query chosen by invoice status. For records that are not invoiced, it also recalculates
' each row, spreads freight through RatearFrete and totals the order. The other handlers respond
' to delivery-panel, browse and report controls, and after each popup closes they read the user's
' choice back from the form's Tag XML.
Imports System.Data.SqlClient
Imports Galdenix
Imports Frags.Forms
Imports Frags.Controls
Imports Microsoft.VisualBasic.ApplicationServices
Imports ETL
Imports ETL.Validate

Partial Public Class Devolucao
    Inherits System.Windows.Forms.Form

#Region "Insert"
    ''' <summary>
    ''' Returns (affected count, user message, exception text). A count of 0 with a message means
    ''' failure. Exceptions are caught here and not rethrown, so the caller must check the result
    ''' and roll back Trans itself.
    ''' </summary>
    Private Function InsDocRef(ByVal Trans As SqlClient.SqlTransaction) As (Integer, String, String)
        Dim iResult As (nResult As Integer, ErrMsg As String, eError As String) = (0, "", "")

        ' The handles of the controls picked by the .dr/:dr and .dc markers serve twice: as the
        ' column list for the INSERT and as the parameter source for each row.
        Dim ControlsHandle = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, ".dr", ":dr").Select(Function(X) X.Handle)
        Dim DocCtrlHandle = OForm.Controls.SelectCtrls(CType(Controls("dkDocs").Controls("Body"), Panel).Controls.OfType(Of Control), "insert", False, ".dc").Select(Function(X) X.Handle)
        Dim InsStr = AGEControls.QryInsert("PedidoDocRef", ControlsHandle.Concat(DocCtrlHandle))
        ' Only Serie is bound as a parameter; the three numeric keys are formatted into the text.
        ' This line runs before the Try, so a value CDec cannot convert throws straight to the
        ' caller.
        Dim DelStr = String.Format("Delete From PedidoDocRef Where MovimentoNr={0} And PVendaNr={1}
 And Serie=@Serie And PedidoNr={2}", CDec(Controls("MovimentoNr").Text), CDec(Controls("PVendaNr").Text),
     DBNumber(Controls("PedidoNr").Text))

        Try

            Using cmd As New SqlClient.SqlCommand
                cmd.CommandText = DelStr
                cmd.Connection = SQLConnect
                cmd.Transaction = Trans
                cmd.Parameters.AddWithValue("@Serie", Controls("Serie").Text)
                ' The delete count is overwritten by the inserts that follow, so deleting zero
                ' rows is not treated as an error.
                iResult.nResult = cmd.ExecuteNonQuery()
            End Using

            Using cmd As New SqlClient.SqlCommand
                cmd.CommandText = InsStr
                cmd.Connection = SQLConnect
                cmd.Transaction = Trans
                ' The first line whose Doc cell is empty ends the loop, so any lines after a blank
                ' one are not saved.
                For R As Integer = 0 To fgDocs.RowCount - 1
                    Dim dgv = fgDocs.Rows(R)
                    If dgv.Cells("Doc").FormattedValue = "" Then Exit For
                    For Each dgc As DataGridViewCell In dgv.Cells
                        ' Each cell goes into the panel control named like its column, because
                        ' HandlesParameters reads its values from those controls and not from the
                        ' grid.
                        CType(Controls("dkDocs").Controls("Body"), Panel).Controls(dgc.OwningColumn.Name).Text = dgc.FormattedValue
                    Next
                    Dim SqlParameters As New List(Of SqlClient.SqlParameter)
                    DBSQL.Funcs.HandlesParameters(ControlsHandle.Concat(DocCtrlHandle), SqlParameters)
                    ' Relies on the builder producing @PedidoNr; its value is replaced with the
                    ' numeric order number.
                    Dim P = SqlParameters.FirstOrDefault(Function(X) X.ParameterName = "@PedidoNr")
                    P.Value = CDec(Controls("PedidoNr").Text)
                    cmd.Parameters.AddRange(SqlParameters.ToArray)
                    iResult.nResult = cmd.ExecuteNonQuery()
                    ' A row that inserts nothing becomes a DataException that names the document's
                    ' series and number, so the user sees which line failed.
                    If iResult.nResult = 0 Then
                        Throw New AGEClass.DataException($"Não foi possível inserir Documento {CType(Controls("dkDocs").Controls("Body"), Panel).Controls("DocSerie").Text} - {CType(Controls("dkDocs").Controls("Body"), Panel).Controls("DocNumero").Text}")
                    End If
                    ' The command is reused for every row, so its parameters are cleared to keep
                    ' the previous row's values from carrying over.
                    cmd.Parameters.Clear()
                    SqlParameters.Clear()
                    dgv = Nothing
                Next
            End Using

        Catch ex As AGEClass.DataException
            iResult.nResult = 0
            iResult.ErrMsg = ex.Message
        Catch ex As Exception
            ' Unexpected errors get a generic user message, and the raw exception text is kept
            ' separately in eError.
            iResult.nResult = 0
            iResult.ErrMsg = "Não foi possível Inserir Documento(s)"
            iResult.eError = ex.Message
        End Try
        ' Runs after both success and failure, blanking the panel's scratch controls so no row
        ' values linger.
        For Each Y As Control In CType(Controls("dkDocs").Controls("Body"), Panel).Controls
            Y.Text = ""
        Next

        Return iResult
    End Function
#End Region

#Region "Itens"
    ''' <summary>
    ''' Returns False only when no query text is resolved; an empty result still resets the grid and
    ''' returns True. With First = 0, the first rows of dtRemet and dtAdqui are the parameter
    ''' sources; any other value passes none.
    ''' </summary>
    Private Function GetItens(Optional First As Integer = 0) As Boolean
        ' The status is padded to three digits before the lookup, for example 5 becomes "005"; a
        ' non-numeric status makes CDec throw.
        Dim IsFaturados = AGENFe.CreateInStatus.Contains(String.Format("{0:000}", CDec(Controls("ComprovanteStatus").Text)))
        Dim SQL As String = ""

        ' Invoiced returns use "GetFaturado" and all others use "Get".
        If Not IsFaturados Then
            SQL = "Get"
        ElseIf IsFaturados Then
            SQL = "GetFaturado"
        End If

        ' The cmdComercial Tag holds XML whose child element names the query and its number. In
        ' GetQuery's result, element 0 is the SQL text and element 1 the parameter list.
        Dim strSQL = XElement.Parse(Controls("cmdComercial").Tag).Element(SQL)
        Dim SQLStr = DBSQL.Funcs.GetQuery(Name, strSQL.@query, strSQL.@number)

        If SQLStr(0) = "" Then
            Return False
        End If
        dtItens.Rows.Clear()
        FGrade.Rows.Clear()
        ColQtde = FGrade.Columns("Qtde").Index
        Dim dr As New List(Of DataRow)
        Dim Pr As New List(Of SqlClient.SqlParameter)
        If First = 0 Then
            dr.AddRange({dtRemet.Rows(0), dtAdqui.Rows(0)})
        End If
        Pr = StringDataRowParameters(SQLStr(1), dr)
        Using dba As New SqlDataAdapter(SQLStr(0), SQLConnect)
            dba.SelectCommand.Parameters.AddRange(Pr.ToArray)
            dba.Fill(dtItens)
        End Using
        Dim blEmpty = (dtItens.Rows.Count = 0)
        ' The grid is sized to the loaded rows plus ItensRows before any values are written, and
        ' the column setup runs even when the result is empty.
        ResetGridItens((dtItens.Rows.Count + ItensRows))
        DGVVFCols(OForm.XETag.Attribute(Controls("cmdComercial"), "relation"))
        If blEmpty Then
            Return True
        End If

        With FGrade
            ' Item rows start at grid row nRowItens and follow dtItens order. Every grid column
            ' name must exist in dtItens, or drw(Cell.Name) throws.
            Dim nRow As Integer = nRowItens
            If IsFaturados = False Then
                Me.Controls("DIFALDestino").Text = clsPerson.DIFALDestino
            End If
            For Each drw As DataRow In dtItens.Rows
                For Each Cell As DataGridViewColumn In .Columns
                    .Rows(nRow).Cells(Cell.Name).Value = drw(Cell.Name)
                Next
                If IsFaturados = False Then
                    CalcRowItem(drw, .Rows(nRow))
                End If
                nRow += 1
            Next
            OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
            If IsFaturados = False Then
                ' RatearFrete(0) returns False when freight, insurance and extras sum to zero,
                ' which skips RecalItens.
                If RatearFrete(0) Then
                    RecalItens()
                End If

            End If
            CalcValorPedido()

        End With

        Return True
    End Function

#End Region

#Region "Carteira"
    ''' <summary>
    ''' Resets the form for a fresh entry: it clears stale errors and the .cf. fields, stamps
    ''' today's date, formats the computed delivery forecast, re-enables the plano/.fp. controls and
    ''' empties dtDocs.
    ''' </summary>
    Private Sub CarteiraFaturado()
        Me.Controls("DIFALDestino").Text = clsPerson.DIFALDestino
        Noticia.SetError(Me.Controls("PedidoNr"), "")
        Noticia.SetError(Me.Controls("PrevisaoEntrega"), "")

        Dim Ctrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, ".cf.")
        OForm.Controls.ClearControls(Ctrls)
        Me.Controls("EmitidoEm").Text = Now.ToShortDateString
        PrePrevisaoEntrega(Me.Controls("PrevisaoEntrega"))
        Me.Controls("PrevisaoEntrega").Text = OForm.XETag.Formated(Me.Controls("PrevisaoEntrega"), True, Nothing)

        Dim Enabled = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "relation", False, "plano", ".fp.")
        For Each c As Control In Enabled
            c.Enabled = True
        Next
        dtDocs.Rows.Clear()
    End Sub


    ''' <summary>
    ''' Chamador 1 forces apportionment. Any other value apportions only when Frete + Seguro +
    ''' Acrescimos is above zero; for example 0 + 0 + 0 returns False and leaves the grid untouched.
    ''' With no items it returns True at once.
    ''' </summary>
    Private Function RatearFrete(Chamador As Integer) As Boolean
        Dim nFrete As Decimal = 0
        Dim nSeguro As Decimal = 0
        Dim nXouter As Decimal = 0
        If dtItens.Rows.Count = 0 Then
            Return True
        End If
        ' Text that cannot be parsed counts as 0.
        Decimal.TryParse(Me.Controls("Frete").Text, nFrete)
        Decimal.TryParse(Me.Controls("Seguro").Text, nSeguro)
        Decimal.TryParse(Me.Controls("Acrescimos").Text, nXouter)
        Dim Rateio As Boolean = False
        Select Case Chamador
            Case 1
                Rateio = True
            Case Else
                Rateio = (nFrete + nSeguro + nXouter) > 0
        End Select
        If Not Rateio Then
            Return False
        End If
        Dim TotMerc As Decimal = 0
        Dim TotPesoBr As Decimal = 0
        ' Only rows with Qtde above zero are summed. When no row qualifies, Compute yields DBNull,
        ' whose empty text fails TryParse and leaves the total at 0.
        Decimal.TryParse(dtItens.Compute("Sum([vMercadoria])", "Qtde>0").ToString, TotMerc)
        Decimal.TryParse(dtItens.Compute("Sum([GPesoBruto])", "Qtde>0").ToString, TotPesoBr)
        Dim DescCombo As String = ""
        ' Frete.Rateio receives these values by position: freight, insurance, extras, merchandise,
        ' weight. Keep that order when editing.
        Dim TotRateio() As Decimal = {nFrete, nSeguro, nXouter, TotMerc, TotPesoBr}
        Dim Ratear As New Frete.Rateio
        ' A failure is flagged on the first item row's Codigo cell, with a colour and a tooltip.
        If Not Ratear.Ratear(dtItens, TotRateio, clsPerson.FormaRateio) Then
            FGrade.Rows(nRowItens).Cells("Codigo").Style.ForeColor = ColorStop
            FGrade.Rows(nRowItens).Cells("Codigo").ToolTipText = "Não foi possível ratear Frete."
            Return False
        End If
        Dim nRow As Integer = nRowItens

        ' Grid rows are matched to dtItens by position from nRowItens, the same alignment GetItens
        ' set up.
        For Each drw As DataRow In dtItens.Rows
            For Each Y As String In {"vfFrete", "vfSeguro", "vfAcrescimos"}
                FGrade.Rows(nRow).Cells(Y).Value = drw(Y)
            Next
            nRow += 1
        Next
        Return True
    End Function


#End Region

#Region "DocRef"
    ''' <summary>
    ''' The local dtDocs hides the member of the same name, so these rows land only in fgDocs.
    ''' </summary>
    Private Sub GetDocRef()
        Dim dtDocs As New DataTable
        fgDocs.EnterLeave = False
        fgDocs.Rows.Clear()
        Dim strSQL = XElement.Parse(Controls("cmdDocs").Tag).Element("Get")
        Dim SQLStr = DBSQL.Funcs.GetQuery(Name, strSQL.@query, strSQL.@number)

        If SQLStr(0) = "" Then
            Exit Sub
        End If
        ' An empty row list is passed, so unlike GetItens no data rows feed the parameters.
        Dim Pr = StringDataRowParameters(SQLStr(1), New List(Of DataRow))
        Using dba As New SqlDataAdapter(SQLStr(0), SQLConnect)
            dba.SelectCommand.Parameters.AddRange(Pr.ToArray)
            dba.Fill(dtDocs)
        End Using
        For Each dr As DataRow In dtDocs.Rows
            ' ItemArray is added by position, so the query's column order must match fgDocs'
            ' column order.
            fgDocs.Rows.Add(dr.ItemArray)
        Next
    End Sub
#End Region


#Region "Formulario"

    ''' <summary>
    ''' Clears the panel controls that share the sender's relation and blanks the tag attribute. It
    ''' also clears the CEP box named by the sender's first letter, unless the sender is that box:
    ''' sender ENumero clears ECEP, while ECEP itself is left alone.
    ''' </summary>
    Private Function ClearEntrega(sender As TextBox) As Boolean
        Dim XeControl As XElement = New XElement(XElement.Parse(sender.Tag))
        Dim Relation As String = XeControl.@relation
        Dim Entrega = CType(sender.Parent, Panel)
        Dim OutCtrl = OForm.Controls.SelectCtrls(Entrega.Controls.OfType(Of Control), "relation", False, Relation)
        OForm.Controls.ClearControls(OutCtrl)
        XeControl.@tag = ""
        ' The edited XML is a copy, so it has to be written back to the Tag.
        sender.Tag = XeControl.ToString()
        Dim f As String = sender.Name.First()
        If sender.Name.Contains(f + "CEP") = False Then
            Entrega.Controls(f + "CEP").Text = ""
        End If
        Return True
    End Function

    ''' <summary>
    ''' The grid's Tag XML holds, in chamador, the handle of the control that opened the browse.
    ''' That control's related fields are cleared, the chosen row is copied into same-named form
    ''' controls, and focus moves past the caller.
    ''' </summary>
    Private Function EscEntrega(sender As Control, dgr As DataGridViewRow) As Boolean
        Dim XeControl As XElement = New XElement(XElement.Parse(dgr.DataGridView.Tag))
        Dim Ctrl = Control.FromHandle(CLng(XeControl.@chamador))
        Dim XeParent As XElement = New XElement(XElement.Parse(Ctrl.Tag))
        Dim SendControl = CType(Ctrl.Parent, Panel)
        Dim OutCtrl = OForm.Controls.SelectCtrls(SendControl.Controls.OfType(Of Control), "relation", False, XeParent.@relation)

        OForm.Controls.ClearControls(OutCtrl)

        OGrid.Funcs.DGRowControls(dgr, Me.Controls)

        SendControl.SelectNextControl(Ctrl, True, True, False, True)

        Return True
    End Function

    ''' <summary>
    ''' Fills the sender's panel from the first row of dt, mapping each column to the panel control
    ''' of the same name. dt needs at least one row.
    ''' </summary>
    Private Function PosEntrega(sender As TextBox, dt As DataTable) As Boolean

        OForm.Funcs.ClearRelation(sender)

        Dim parent = CType(sender.Parent, Panel)
        Dim f As String = sender.Name.First()
        If sender.Name.Contains(f + "CEP") = False Then
            parent.Controls(f + "CEP").Text = ""
        End If
        Dim ctrl As New List(Of Control)
        For Each dc As DataColumn In dt.Columns
            ctrl.Add(parent.Controls(dc.ColumnName))
        Next

        OForm.Funcs.DROfControls(ctrl, dt.Rows(0))
        Return True
    End Function

    Private Function PosCNPJ(sender As TextBox) As Boolean
        Dim cPesq As String = sender.Text
        Dim lRet As Boolean

        ' Strips formatting before validation, so "11.222.333/0001-44" is checked as
        ' "11222333000144".
        For Each C As Char In ".-/ "
            cPesq = cPesq.Replace(C, "")
        Next

        lRet = CheckCgc(cPesq, 0)
        If lRet = False Then
            MessageBox.Show(String.Format("{0}, CNPJ Incorreto", sender.Text), Text, MessageBoxButtons.OK,
                        MessageBoxIcon.Information)
        End If
        Return lRet
    End Function


    ''' <summary>
    ''' enable is still True in the loop, so every panel control is enabled. The result reports
    ''' whether a visible, enabled TextBox, lowest TabIndex first, received focus.
    ''' </summary>
    Private Function ShowRecebedor(sender As Galdenix.Button) As Boolean
        Me.Controls("lbCaption").Focus()
        Dim Entrega As Panel = CType(Control.FromHandle(ShowControlForm(sender)), Panel)
        Dim TxtRecebedor As TextBox
        Dim enable As Boolean = True
        For Each c As Control In Entrega.Controls
            c.Enabled = enable
        Next
        Entrega.Controls("CloseEntrega").Enabled = True
        Dim Ctrl = Entrega.Controls.OfType(Of TextBox).Select(Function(C) CType(C, Control)).OrderBy(Function(C) C.TabIndex)
        TxtRecebedor = CType(Ctrl.Where(Function(C) C.Visible And C.Enabled).FirstOrDefault, TextBox)
        enable = (Not IsNothing(TxtRecebedor))
        If enable Then
            TxtRecebedor.Focus()
        End If
        Return enable
    End Function

    ''' <summary>
    ''' Returns False when there are no items. Otherwise it loads the Browse table and, only when
    ''' that table has rows, shows it and returns the user's choice.
    ''' </summary>
    Private Function ShowReport(sender As Galdenix.Button) As Boolean
        If dtItens.Rows.Count = 0 = True Then
            Return False
        End If
        Dim dt As New DataTable
        GetTable(sender, dt, "Browse")
        Dim Cancel As Boolean = dt.Rows.Count > 0
        If Cancel Then
            Dim XeBrowse = New XElement(XElement.Parse(CType(Controls("GridStyle"), Label).Tag))
            Dim BW As New ETL.ETLBrowse With {.ShowInTaskbar = False}
            BW.ShowBrowse(CType(sender, Control), XeBrowse, dt)
            BW.Dispose()
            Dim XE = New XElement(XElement.Parse(Me.Tag.ToString))
            ' The browse is expected to leave a choice attribute in Me.Tag; "true" means a row was
            ' picked.
            Cancel = XE.Attribute("choice").Value = "true"
        End If
        dt.Clear
        dt.Dispose

        Return Cancel
    End Function

    Private Function EscReport(sender As Control, dgr As DataGridViewRow) As Boolean

        ' An order without a number is saved before printing, keeping it on screen. The button
        ' turns red during the save, and printing is dropped if the save fails.
        If Controls("PedidoNr").Text = "" Then
            sender.BackColor = Color.Red
            Dim lUpdate = UPDateForm(False)
            sender.BackColor = Controls("cmdComercial").BackColor
            If lUpdate = False Then
                Return False
            End If
        End If
        Me.Cursor = Cursors.WaitCursor

        ' The report name and its parameters travel tab-separated through argReport, which is
        ' reset right afterwards so a later call does not reuse them.
        AGEDeclares.Mula.argReport = dgr.Cells("Report").FormattedValue & vbTab & dgr.Cells("Params").FormattedValue
        FReport.MontarReport(Controls, dgr, "", 1, "")
        AGEDeclares.Mula.argReport = ""
        FReport.Dispose()
        Me.Cursor = Cursors.Default

        Return True
    End Function

    Private Sub GetParametros()
        Dim Parameters As New QSQL.Personal
        ' A missing row leaves the three settings unchanged; a value that cannot be parsed sets
        ' that setting to 0.
        Dim dr = Parameters.NPersonal("1005,5700,6400")
        If dr IsNot Nothing Then
            Integer.TryParse(dr("1005").ToString, clsPerson.DiasEntrega)
            Integer.TryParse(dr("5700").ToString, clsPerson.FormaRateio)
            Integer.TryParse(dr("6400").ToString, clsPerson.DIFALDestino)
        End If
    End Sub

    ''' <summary>
    ''' Same choice protocol as ShowReport, but without a preloaded table.
    ''' </summary>
    Private Function ShowBrowse(sender As Control) As Boolean
        Dim XeBrowse = New XElement(XElement.Parse(CType(Controls("GridStyle"), Label).Tag))
        Dim BW As New ETL.ETLBrowse With {.ShowInTaskbar = False}
        BW.ShowBrowse(sender, XeBrowse, Nothing)
        BW.Dispose()
        Dim XE = New XElement(XElement.Parse(Me.Tag.ToString))
        Return XE.Attribute("choice").Value = "true"

    End Function

    ''' <summary>
    ''' In-cell variant that shows the browse through OGrid; the choice is read from Me.Tag in the
    ''' same way.
    ''' </summary>
    Private Function ShowCellBrowse(sender As DataGridViewTextBoxEditingControl) As Boolean
        Dim XeBrowse = New XElement(XElement.Parse(CType(Controls("GridStyle"), Label).Tag))
        OGrid.Funcs.ShowBrowse(sender, XeBrowse, Nothing)

        Dim XE = New XElement(XElement.Parse(Me.Tag.ToString))
        Return XE.Attribute("choice").Value = "true"
    End Function


    ''' <summary>
    ''' Unlinks every item that has a product from the customer order. AcceptChanges marks those
    ''' rows unchanged, so the unlinking does not show as a pending edit.
    ''' </summary>
    Private Function EPPedidoCliente(sender As TextBox) As Boolean
        OForm.Funcs.ClearRelation(CType(sender, Control))
        For Each drw As DataRow In dtItens.Rows
            If drw("ProdutoNr") Is DBNull.Value Then Continue For
            drw("PedidoCliente") = DBNull.Value
            drw("nItemPed") = DBNull.Value
            drw.AcceptChanges()
        Next

        Return True
    End Function


    Private Sub ClearRelationTransporte()
        Dim trCtrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "notify", False, "en")

        ' Transporte "9" clears and disables the controls notified by en; any other value only
        ' enables them.
        Dim End_R = Controls("Transporte").Text <> "9"
        If End_R = False Then
            OForm.Controls.ClearControls(trCtrls)
        End If
        For Each c As Control In trCtrls
            c.Enabled = End_R
        Next
    End Sub
#End Region

End Class
