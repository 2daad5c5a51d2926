' Handles the "saldo" (remaining balance) flow of a purchase order form, along with the form's
' lookup, report and e-mail handlers. ShowSaldo snapshots the current order into drSaldo and puts
' the form into a restricted insert mode. InsertSaldo then saves a new order numbered as a
' fractional step of the original, inserts its items and calls EditSaldo, which rewrites the
' original order with the remaining quantities. All of these steps run in the caller's
' transaction. The other handlers pass state through XML held in control Tags (relation, chamador,
' choice, unformat) and through the shared Mula.argReport string.
Imports Galdenix
Imports FragsCheck
Imports FragsComps.KeyBoard
Imports FenvaRa
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml.Linq

Partial Public Class PedidoCompra
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns success plus a message. If any step fails, PedidoNr and ComprovanteStatus are put
    ''' back to their earlier values so the form still shows the original order. Committing or
    ''' rolling back Trans is left to the caller.
    ''' </summary>
    Private Function InsertSaldo(Trans As SqlClient.SqlTransaction) As (Boolean, String)
        Dim result As (Integer, String) = (0, "")
        Dim sAnt As String = Me.Controls("PedidoNr").Text
        Dim sFill As String = ""
        Try
            ' Parameters come from the controls selected with the "insert" key and the "pv-"
            ' prefix, and they must supply @Serie and @PedidoNr for the query below.
            Dim Linhas = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {"pv-"})
            Dim params As New List(Of SqlParameter)
            DBSQL.Funcs.CtrlsParameters(Linhas, params, False)
            ' The next number is the highest one in the range PedidoNr to PedidoNr+.99 plus .01.
            ' For example, if 150 and 150.02 exist, the new order gets 150.03. If nothing in the
            ' range matches, MAX is NULL and the code reaches the error message.
            Dim sProximo As String = "Select MAX(PedidoNr) + .01 From PedidoCompra " &
                                             "Where Serie=@Serie And PedidoNr between @PedidoNr And @PedidoNr+.99"
            Using cmd As New SqlCommand() With {.CommandText = sProximo, .Connection = ETL.[Global].SQLConnect, .Transaction = Trans}
                cmd.Parameters.AddRange(params.ToArray)
                Me.Controls("PedidoNr").Text = CStr(cmd.ExecuteScalar)
                If Me.Controls("PedidoNr").Text = "" Then
                    result.Item2 = "Não foi possível Contar Pedido de Saldo."
                End If
            End Using
            params.Clear()
        Catch ex As Exception
            result.Item2 = "Não foi possível Contar Pedido de Saldo." & vbCr & ex.Message
        End Try
        ' Stops before ComprovanteStatus is touched, so nothing needs restoring on this path.
        If result.Item2 <> "" Then Return result

        Dim nComprovante As Integer = -1
        ' nAnt keeps the old status so it can be restored on failure. The new order is inserted
        ' with status -1.
        Dim nAnt As Integer = CInt(CDec(Me.Controls("ComprovanteStatus").Text))
        Me.Controls("ComprovanteStatus").Text = nComprovante
        Dim paramInsert As New List(Of SqlParameter)
        Dim sCmdSQL() As String = InitInsert(paramInsert, "PedidoCompra")
        ' sFill keeps the new number for messages, because EditSaldo writes the original number
        ' back into PedidoNr.
        sFill = Me.Controls("PedidoNr").Text
        Try
            Using cmd As New SqlCommand With {.CommandText = sCmdSQL(0) & sCmdSQL(1), .Connection = ETL.[Global].SQLConnect, .Transaction = Trans}
                cmd.Parameters.AddRange(paramInsert.ToArray)
                ' Each later step replaces result with its own count, so Item1 > 0 at the end
                ' means the header insert, InsItens and EditSaldo all succeeded.
                result.Item1 = cmd.ExecuteNonQuery
                If result.Item1 = 0 Then
                    result.Item2 = "Não foi possível Inserir Pedido."
                Else
                    result = InsItens(Trans, "PedidoCItem")
                End If
                If result.Item1 > 0 Then
                    result = EditSaldo(Trans)
                    ' On success PedidoNr already shows the original order again, because
                    ' EditSaldo set it, while the message names the new number.
                    If result.Item1 > 0 Then result.Item2 = "Pedido Inserido: " & sFill Else Me.Controls("PedidoNr").Text = sAnt
                Else
                    result.Item1 = 0
                    result.Item2 = "Não foi possível Inserir Saldo: " & sFill
                    Me.Controls("PedidoNr").Text = sAnt
                End If
            End Using
        Catch ex As Exception
            result.Item1 = 0
            result.Item2 = "Não foi possível inserir Pedido: " & sFill & vbCr & ex.Message
            Me.Controls("PedidoNr").Text = sAnt
        End Try
        ' Gives the original order its status back after any failure.
        If result.Item1 = 0 Then Me.Controls("ComprovanteStatus").Text = nAnt
        Return (result.Item1 > 0, result.Item2)
    End Function

    ''' <summary>
    ''' Turns the form back into the original order so it can be updated. It restores the number,
    ''' the header values and the dates from drSaldo, reduces each item to its open quantity, and
    ''' recalculates totals before running the UPDATE built by InitEdit and then UpInsItens.
    ''' </summary>
    Private Function EditSaldo(Trans As SqlClient.SqlTransaction) As (Integer, String)
        Dim result As (Integer, String) = (0, "")
        Dim sNr As String = Me.Controls("PedidoNr").Text
        Me.Controls("PedidoNr").Text = dtPedido.Rows(0).Item("PedidoNr").ToString
        For Each sCtr As String In {"Seguro", "Acrescimos", "Frete"}
            Me.Controls(sCtr).Text = CStr(drSaldo(sCtr))
        Next
        For Each drItm As DataRow In dtItens.Rows
            ' Open quantity is ordered minus the quantity just written with the new order. For
            ' example, QTPedido 10 with Qtde 4 leaves 6 on the original order.
            drItm.Item("Qtde") = drItm.Item("QTPedido") - drItm.Item("Qtde")
            For Each sCampo As String In {"vfSeguro", "vfAcrescimos", "vfFrete"}
                drItm.Item(sCampo) = 0.0
            Next
            ' Grid rows sit one position after their dtItens rows, hence the +1 offset.
            FGrade.Rows(dtItens.Rows.IndexOf(drItm) + 1).Cells("Qtde").Value = drItm.Item("Qtde")
            CalcLinha(drItm, FGrade.Rows(dtItens.Rows.IndexOf(drItm) + 1), 0D)
        Next
        OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
        ' Totals are summed first. When RatearFrete(1) returns True, the freight has been spread
        ' again, so the items are recalculated and the totals summed a second time.
        If RatearFrete(1) Then
            RecalItens()
            OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
        End If
        CalcValorPedido()

        Me.Controls("EmitidoEm").Text = CDate(drSaldo("EmitidoEm")).ToString("dd/MM/yyyy")
        Me.Controls("PrevisaoEntrega").Text = CDate(drSaldo("PrevisaoEntrega")).ToString("dd/MM/yyyy")

        Dim paramUpdate As New List(Of SqlParameter)
        Dim paramWhere As New List(Of SqlParameter)

        Dim sCmdSQL As String = InitEdit(paramUpdate, paramWhere)

        Dim sFill As String = ""
        Dim nVisao As Integer = 0
        Try
            Using cmd As New SqlCommand() With {.CommandText = sCmdSQL, .Connection = ETL.[Global].SQLConnect, .Transaction = Trans}
                ' Update parameters come before the WHERE parameters, the same way InitEdit built
                ' them.
                cmd.Parameters.AddRange(paramUpdate.Concat(paramWhere).ToArray)

                result.Item1 = cmd.ExecuteNonQuery
                If result.Item1 = 0 Then
                    result.Item2 = "Não foi possível Editar Pedido."
                Else
                    result = UpInsItens(Trans)
                End If

            End Using
        Catch ex As Exception
            result.Item1 = 0
            result.Item2 = "Não foi possível Editar Pedido." & vbCr & ex.Message
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Clears every control in the sender's panel that shares the sender's "relation" attribute. It
    ''' also empties the sender's "tag" attribute and clears the panel's CEP field unless the sender
    ''' is that field.
    ''' </summary>
    Private Function ClearEntrega(sender As TextBox) As Boolean
        Dim xe As New XElement(XElement.Parse(sender.Tag))
        Dim sRelated As String = xe.@relation
        Dim lPanel As Panel = DirectCast(sender.Parent, Panel)
        Dim Linhas = From Ctrl As Control In OForm.Controls.SelectCtrls(lPanel.Controls.OfType(Of Control), "relation", False, {sRelated})
        OForm.Controls.ClearControls(Linhas)
        xe.@tag = ""
        sender.Tag = xe.ToString
        ' The first letter of the control name picks the address group. For example, a control
        ' named "EEndereco" points to "ECEP".
        Dim nPrefix As String = sender.Name.First
        If Not sender.Name.Contains(nPrefix & "CEP") Then
            lPanel.Controls(nPrefix & "CEP").Text = ""
        End If
        Return True
    End Function

    ''' <summary>
    ''' Runs when a row is chosen in a lookup grid. The grid's "chamador" attribute holds the window
    ''' handle of the control that opened the lookup.
    ''' </summary>
    Private Function EscEntrega(sender As Control, dgr As DataGridViewRow) As Boolean
        Dim xcoren As New XElement(XElement.Parse(dgr.DataGridView.Tag))
        Dim cSender As Control = Control.FromHandle(CType(CLng(xcoren.@chamador), IntPtr))
        Dim xe As New XElement(XElement.Parse(cSender.Tag))
        Dim lPanel As Panel = DirectCast(cSender.Parent, Panel)

        Dim Linhas = From Ctrl As Control In OForm.Controls.SelectCtrls(lPanel.Controls.OfType(Of Control), "relation", False, {xe.@relation})
        OForm.Controls.ClearControls(Linhas)

        ' After the related controls are cleared, they are filled from the chosen row. Focus then
        ' moves to the next tab stop after the calling control.
        OGrid.Funcs.DGRowControls(dgr, Me.Controls)

        lPanel.SelectNextControl(cSender, True, True, False, True)
        Return True
    End Function

    ''' <summary>
    ''' Fills an address group from the first row of dt. Every column name must match a control in
    ''' the sender's panel, and dt must have at least one row.
    ''' </summary>
    Private Function PosEntrega(sender As TextBox, dt As DataTable) As Boolean
        ClearRelation(sender)
        Dim lPanel As Panel = DirectCast(sender.Parent, Panel)
        Dim nPrefix As String = sender.Name.First
        If Not sender.Name.Contains($"{nPrefix}CEP") Then
            lPanel.Controls(nPrefix & "CEP").Text = ""
        End If
        Dim lCtrls As New List(Of Control)
        For Each dcf As DataColumn In dt.Columns
            lCtrls.Add(lPanel.Controls(dcf.ColumnName))
        Next
        OForm.Funcs.DROfControls(lCtrls.AsEnumerable, dt.Rows(0))
        Return True
    End Function
    Private Sub TrueCNPJ(sender As TextBox)
        Noticia.SetError(sender, "")
    End Sub
    ''' <summary>
    ''' Validates a CNPJ after removing each character listed in the tag's "unformat" attribute.
    ''' With unformat ".-/", the text "12.345/6-7" is checked as "1234567".
    ''' </summary>
    Private Function PosCNPJ(sender As TextBox) As Boolean
        Dim xe As New XElement(XElement.Parse(sender.Tag.ToString()))
        Dim sReplace As String = sender.Text
        For Each sOne As Char In xe.@unformat
            sReplace = sReplace.Replace(sOne, "")
        Next
        ' Assigning to the function name sets the return value, which also decides whether the
        ' error icon is shown or cleared.
        PosCNPJ = CheckCgc(sReplace, 0)
        If Not PosCNPJ Then
            ShowNoticia(sender, "CNPJ Incorreto.")
        Else
            Noticia.SetError(sender, "")
        End If

    End Function

    ''' <summary>
    ''' Opens the receiver panel and finds the text box in its "BEntrega" container with the lowest
    ''' TabIndex that is a tab stop, visible and enabled. The result is False when no such box
    ''' exists.
    ''' </summary>
    Private Function ShowRecebedor(sender As Galdenix.Button) As Boolean
        Me.Controls("lbCaption").Focus()
        Dim pAdress As Panel = DirectCast(Control.FromHandle(ShowControlForm(sender)), Panel)

        ShowRecebedor = True

        Dim mtFirst As TextBox = pAdress.Controls.Item("BEntrega").Controls.OfType(Of TextBox)().
            Select(Function(C) CType(C, Control)).
            OrderBy(Function(C) C.TabIndex).
            Where(Function(C) C.TabStop And C.Visible And C.Enabled).
            FirstOrDefault
        ShowRecebedor = Not IsNothing(mtFirst)
        If ShowRecebedor Then
            ' The target box's window handle is passed to the button as text through GoFocus.
            sender.GoFocus = CStr(CInt(mtFirst.Handle))
        Else
            ShowRecebedor = False
        End If
    End Function

    Private Function ShowDTBrowse(sender As Control) As Boolean
        ' Returns False when there are no items.
        If dtItens.Rows.Count = 0 Then Return False
        Dim dtBrowse As New DataTable

        ' GetTable fills dtBrowse with the "Browse" data for this sender.
        GetTable(sender, dtBrowse, "Browse")

        ShowDTBrowse = dtBrowse.Rows.Count > 0
        If ShowDTBrowse Then

            Dim xg As New XElement(XElement.Parse(CType(Me.Controls("GridStyle"), Label).Tag))

            Dim Browse As New ETL.ETLBrowse With {.ShowInTaskbar = False}
            Browse.ShowBrowse(sender, xg, dtBrowse)
            Browse.Dispose()

            ' para controlar Itens adicionados
            Dim XE As New XElement(XElement.Parse(Me.Tag.ToString))
            ' The browse window reports the user's pick through the "choice" attribute on this
            ' form's Tag.
            ShowDTBrowse = XE.Attribute("choice").Value = "true"
        End If
        dtBrowse.Clear()
        dtBrowse.Dispose()
    End Function

    ''' <summary>
    ''' Prints the report chosen in the grid row. Drafts (status -2) are blocked, and an unsaved
    ''' order is saved first through UPDateForm.
    ''' </summary>
    Private Function EscReport(sender As Control, dgr As DataGridViewRow) As Boolean
        If (CInt(Me.Controls("ComprovanteStatus").Text) = -2) Then
            MessageBox.Show($"Opção não disponível para Pedido com status 'Rascunho'{vbCr}{vbCr}Solicite liberação pelo responsável. ", "E-mail", MessageBoxButtons.OK)
            Return False
        End If
        If Me.Controls("PedidoNr").Text = "" Then
            If Not UPDateForm(False) Then Return False
        End If
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        ' argReport carries the report name and its parameters, separated by a tab, to
        ' MontarReport. It is cleared right after the call.
        Mula.argReport = $"{dgr.Cells("Report").FormattedValue}{vbTab}{dgr.Cells("Params").FormattedValue}"
        FReport.MontarReport(Me.Controls, dgr, "", 1, "")
        Mula.argReport = ""
        FReport.Dispose()

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

        Return True
    End Function

    ''' <summary>
    ''' Prepares the form for entering a balance order. drSaldo keeps the current first order row,
    ''' which EditSaldo later uses to restore header values and dates.
    ''' </summary>
    Private Function ShowSaldo(sender As Galdenix.Button) As Boolean
        Me.Controls("lbCaption").Focus()
        drSaldo = dtPedido.Rows(0)

        clsPerson.ModoInsert = 1
        clsPerson.PedidoSaldo = False
        ' Every text box and label is disabled, and then only the controls selected with the "sd."
        ' prefix are enabled again.
        For Each cLoop In (From Ctr As Control In Me.Controls.OfType(Of Control)() Order By Ctr.TabIndex Where TypeOf (Ctr) Is TextBox Or TypeOf (Ctr) Is Label).AsEnumerable
            cLoop.Enabled = False
        Next
        For Each cLoop In OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {"sd."})
            cLoop.Enabled = True
        Next
        CheckTransporte()

        ShowControlForm(sender)
        With Me.Controls("dkDocs").Controls("Body")
            .Enabled = False
            For Each cCtr As Control In .Controls
                cCtr.Text = ""
            Next
        End With
        fgDocs.Rows.Clear()
        ' The packaging quantity column defaults to "0,00", and its relation is copied to the
        ' ordered-packaging column so both columns link to the same controls.
        Dim xeQt As XElement = XElement.Parse(FGrade.Columns("QtdeEmb").HeaderCell.Tag)
        xeQt.@defaultvalue = "0,00"
        xeQt.@focusfound = "QtdeEmb"
        xeQt.SetAttributeValue("focusfound", "QtdeEmb")
        FGrade.Columns("QtdeEmb").HeaderCell.Tag = xeQt.ToString

        Dim xeQv As New XElement(XElement.Parse(FGrade.Columns("QTPedidoEmb").HeaderCell.Tag))
        xeQv.@relation = xeQt.@relation
        FGrade.Columns("QTPedidoEmb").HeaderCell.Tag = xeQv.ToString
        FGrade.Columns("QTPedidoEmb").Visible = True
        Me.Controls("EmitidoEm").Text = Now.ToShortDateString
        Me.Controls("PrevisaoEntrega").Text = ""
        ' The delivery forecast is recalculated from today's issue date and then formatted with
        ' the format and unformat attributes from its tag.
        PrePrevisaoEntrega(Me.Controls("PrevisaoEntrega"))
        Dim xe As New XElement(XElement.Parse(Me.Controls("PrevisaoEntrega").Tag))
        Me.Controls("PrevisaoEntrega").Text = FormataDados(Me.Controls("PrevisaoEntrega").Text, xe.@format, "Date", xe.@unformat)
        Me.Controls("VLEntrada").Text = ""
        Me.Controls("DTPrimeira").Text = ""

        sender.BackColor = Color.Red
        clsPerson.ModoInsert = 1
        SetbrVisoes(Me.Controls("cmdComercial"))
        DGVVFCols(OForm.XETag.Attribute(Me.Controls("cmdComercial"), "relation"))
        Return True
    End Function

    ''' <summary>
    ''' Loads personal parameters 1005, 5700 and 6400. Non-numeric text becomes 0 through TryParse,
    ''' and when no row is returned the current values are kept.
    ''' </summary>
    Private Sub GetParametros()
        Dim Parametros As New QSQL.Personal
        Dim drPar As DataRow = Parametros.NPersonal("1005,5700,6400")
        If drPar IsNot Nothing Then
            Integer.TryParse(drPar.Item("1005").ToString, clsPerson.DiasEntrega)
            Integer.TryParse(drPar.Item("5700").ToString, clsPerson.FormaRateio)
            Integer.TryParse(drPar.Item("6400").ToString, clsPerson.DIFALDestino)
        End If
    End Sub
#Region "Report/Mail"
    ''' <summary>
    ''' E-mails the order as a PDF with an HTML body. Without an order number it moves focus to
    ''' VFiscal and returns False. Otherwise it returns True whether or not the message was sent.
    ''' </summary>
    Private Function ShowEMail(sender As Galdenix.Button) As Boolean
        If (CInt(Me.Controls("ComprovanteStatus").Text) = -2) Then
            MessageBox.Show($"Opção não disponível para Pedido com status 'Rascunho'{vbCr}{vbCr}Solicite liberação pelo responsável. ", "E-mail", MessageBoxButtons.OK)
            Return False
        End If

        Dim xCtrl As Control = sender
        ' Puts the mouse pointer just below the button's centre. For an 80x24 button that is point
        ' (40, 25) inside the button.
        System.Windows.Forms.Cursor.Position = xCtrl.PointToScreen(New Point(xCtrl.Width / 2, xCtrl.Height + 1))

        If Me.Controls("PedidoNr").Text <> "" Then

            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

            Dim dtReport As New DataTable
            GetTable(sender, dtReport, "Browse")

            ShowEMail = dtReport.Rows.Count > 0
            If ShowEMail Then
                Try
                    Dim sHTML As String = System.IO.File.ReadAllText(Application.StartupPath.ToString & "\\HTML\\" & OForm.XETag.Attribute(sender, "file"))

                    ' Each "@Name" placeholder in the template is replaced by the text of the
                    ' control with that name, for example "@PedidoNr" by the order number.
                    For Each sNomeCol As String In {"Serie", "PedidoNr", "PVenda", "Comprador", "EmitidoEm", "PrevisaoEntrega", "VFiscal"}
                        sHTML = sHTML.Replace("@" & sNomeCol, Me.Controls(sNomeCol).Text)
                    Next

                    Mula.argReport = dtReport.Rows(0).Item("Report") & vbTab & dtReport.Rows(0).Item("Params")
                    ' The report file is named PC_<Serie>_<PedidoNr>. The attachment path below
                    ' expects that same name as a .pdf in the Temp folder.
                    FReport.MontarReport(Me.Controls, Nothing, "", 0, "PC_" & Me.Controls("Serie").Text & "_" & Me.Controls("PedidoNr").Text)
                    Mula.argReport = ""
                    FReport.Dispose()

                    Dim sAnexo As String = Application.StartupPath & "\Temp\PC_" & Me.Controls("Serie").Text & "_" & Me.Controls("PedidoNr").Text & ".pdf"

                    Dim sSubject As String = Me.Controls("PVenda").Text & " - Pedido de Compra " & Me.Controls("Serie").Text & " - " & Aplicacao.DBNumber(Me.Controls("PedidoNr").Text)
                    ' A non-zero result counts as sent, and only then is the temporary PDF
                    ' deleted.
                    If Infra.SendEmail(CInt(Me.Controls("PVendaNr").Text), Me.Controls("EmailC").Text, sSubject, sHTML, sAnexo) <> 0 Then
                        MessageBox.Show("Pedido enviado para " & Me.Controls("EmailC").Text, "E-mail", MessageBoxButtons.OK)
                        If File.Exists(sAnexo) Then
                            File.Delete(sAnexo)
                        End If

                    End If
                Catch ex As Exception
                    MessageBox.Show(ex.Message)

                End Try
            End If

            dtReport.Clear()
            dtReport.Dispose()

            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
            ShowEMail = True
        Else
            Me.Controls("VFiscal").Focus()
            ShowEMail = False
        End If
    End Function

#End Region
    ''' <summary>
    ''' Opens a browse window with no preset data. The user's pick is read back from the form's
    ''' "choice" attribute.
    ''' </summary>
    Private Function ShowBrowse(sender As Control) As Boolean
        Dim xg As New XElement(XElement.Parse(CType(Me.Controls("GridStyle"), Label).Tag))

        Dim Browse As New ETL.ETLBrowse With {.ShowInTaskbar = False}
        Browse.ShowBrowse(sender, xg, Nothing)
        Browse.Dispose()

        ' para controlar Itens adicionados
        Dim XE As New XElement(XElement.Parse(Me.Tag.ToString))
        ShowBrowse = XE.Attribute("choice").Value = "true"
    End Function

    ''' <summary>
    ''' Opens a browse for a grid cell being edited. The grid style and the "choice" result are
    ''' handled the same way as in ShowBrowse.
    ''' </summary>
    Private Function ShowCellBrowse(sender As DataGridViewTextBoxEditingControl) As Boolean
        Dim xg As New XElement(XElement.Parse(CType(Me.Controls("GridStyle"), Label).Tag))

        OGrid.Funcs.ShowBrowse(sender, xg, Nothing)

        ' para controlar Itens adicionados
        Dim XE As New XElement(XElement.Parse(Me.Tag.ToString))
        ShowCellBrowse = XE.Attribute("choice").Value = "true"
    End Function

End Class
