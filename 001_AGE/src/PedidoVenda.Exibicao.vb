' Partial code of the sales order form that drives its side panels, browse dialogs, document grid,
' attachments and report printing. Panel handlers open a panel through ShowControlForm, switch
' input modes by setting clsPerson.ModoInsert (2 in ShowRetorno, 1 in ShowSaldo) and hand the next
' focus target back through the button's GoFocus handle. A red border on the triggering button
' marks a mode as already entered, so a second click does not repeat its setup. Formatting,
' relations, defaults and browse results travel as XML attributes kept in control and column Tag
' strings, which these methods parse and rewrite.
Imports VB = Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.ServiceModel
Imports MeGrid



Partial Public Class PedidoVenda

    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Set by GetPedido to a zero handle, the incoming handle converted to text, and the literal
    ''' "Response".
    ''' </summary>
    Private dialogForms As (Hwnd As IntPtr, Txt As String, Retorno As String)

#Region "Rotinas de exclusao"

    ''' <summary>
    ''' Opens the sender's panel and picks where focus goes next; returns True when a target was
    ''' found, False otherwise.
    ''' </summary>
    Private Function ShowEntrega(sender As Galdenix.Button) As Boolean

        ' Focus is moved to the caption label before the panel opens, taking it away from whatever
        ' input held it.
        Me.Controls("lbCaption").Focus()

        Dim HwndX = Me.ShowControlForm(sender)
        Dim PControl As Panel = Control.FromHandle(HwndX)

        Dim RS = True

        With Me.Controls("dkRetorno")
            .BringToFront()
            ' The dkRetorno panel is shown only while the form is in mode 2, the mode ShowRetorno
            ' sets.
            .Visible = Me.clsPerson.ModoInsert = 2
            .Enabled = RS
            ' The sort runs before the filter, so FirstOrDefault yields the eligible TextBox with
            ' the lowest TabIndex, or Nothing when none is visible, enabled and a tab stop.
            Dim FocCtrl As TextBox = (From C As Control In PControl.Controls("BEntrega").Controls.OfType(Of TextBox)()
                                      Order By C.TabIndex
                                      Where C.TabStop And C.Visible And C.Enabled).FirstOrDefault
            RS = Not IsNothing(FocCtrl)
            If RS Then
                sender.GoFocus = FocCtrl.Handle
            ElseIf .Enabled Then
                ' With no TextBox to focus, the first child of dkRetorno becomes the focus target
                ' instead.
                sender.GoFocus = .Controls.OfType(Of Control).FirstOrDefault().Handle
                RS = True
            Else
                RS = False
            End If
        End With

        Return RS

    End Function

    ''' <summary>
    ''' Enters return mode: loads the cmdRetorno data, opens the delivery panel and, on first entry,
    ''' resets the header and seeds the document grid from dtPedido. Any failure after the load
    ''' calls CancelInput(True).
    ''' </summary>
    Private Function ShowRetorno(sender As Galdenix.Button) As Boolean

        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Controls("lbCaption").Focus()
        Dim RS = OForm.Funcs.ReadTable(Controls("cmdRetorno"))

        ' A failed read only restores the cursor and returns, before any panel or mode change.
        If Not RS Then
            Cursor.Current = System.Windows.Forms.Cursors.Default
            Return RS
        End If

        Dim HwndX = ShowControlForm(sender)

        With Controls("dkEntrega")
            .Visible = True
            With .Controls("BEntrega")
                .Visible = True
            End With
        End With

        Dim PControl As Panel = Control.FromHandle(HwndX)
        Dim xRC As XElement = New XElement(XElement.Parse(Controls("dkEntrega").Controls("BEntrega").Controls("RCEP").Tag))
        ' Only controls of the opened panel whose relation attribute equals the one in RCEP's Tag
        ' are cleared.
        OForm.Controls.ClearControls(OForm.Controls.SelectCtrls(PControl.Controls.OfType(Of Control)(), "relation", False, xRC.@relation))


        RS = True
        ' A red border means return mode was already set up by an earlier click, so only the panel
        ' is reshown.
        If sender.BorderColor <> Color.Red Then
            clsPerson.ModoInsert = 2
            ' Controls whose relation matches "plano" with ".fp." are emptied and locked while in
            ' return mode.
            For Each Ctr As Control In OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control)(), "relation", False, "plano", ".fp.")
                Ctr.Text = "" : Ctr.Enabled = False
            Next
            With Controls
                For Each xField In {"EmitidoEm", "PrevisaoEntrega", "CPFiscal", "Notas"}
                    .Item(xField).Text = "" : .Item(xField).Enabled = True
                Next
                .Item("EmitidoEm").Text = Now.ToShortDateString
                ' PrePrevisaoEntrega fills the forecast date, which is then reformatted as a Date
                ' using the format and unformat attributes of its Tag.
                Me.PrePrevisaoEntrega(.Item("PrevisaoEntrega"))

                Dim xPVE As XElement = New XElement(XElement.Parse(.Item("PrevisaoEntrega").Tag))
                .Item("PrevisaoEntrega").Text = FragsComps.KeyBoard.FormataDados(.Item("PrevisaoEntrega").Text, xPVE.@format, "Date", xPVE.@unformat)

                .Item("MovimentoNr").Text = 2
                .Item("FinalidadeNr").Text = 4

                Noticia.SetError(.Item("PedidoNr"), "")
                .Item("PedidoNr").Enabled = False

                .Item("ComprovanteStatus").Text = -1

                ' Snapshot of the five profile and generation flags from the first dtEventos row;
                ' GetEventos may overwrite them, and they are put back only when Operacao reports
                ' no error.
                Dim drEv As DataRow = dtEventos.NewRow
                For Each col As String In {"CDPerfil", "GeraFatura", "GeraEstoque", "GeraComissao", "GeraFrete"}
                    drEv.Item(col) = dtEventos.Rows(0).Item(col)
                Next

                Me.GetEventos(.Item("Operacao"))

                ' An error text registered on Operacao by GetEventos aborts the mode switch and is
                ' shown to the user.
                If Noticia.GetError(.Item("Operacao")) <> "" Then

                    MessageBox.Show(Noticia.GetError(.Item("Operacao")), Text,
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
                    RS = False
                Else
                    For Each col As String In {"CDPerfil", "GeraFatura", "GeraEstoque", "GeraComissao", "GeraFrete"}
                        dtEventos.Rows(0).Item(col) = drEv.Item(col)
                    Next

                    If Me.GetItens(0) Then

                        ' Serie takes the defaultvalue attribute from its own Tag.
                        .Item("Serie").Text = XElement.Parse(.Item("Serie").Tag).Attribute("defaultvalue").Value
                        sender.BorderColor = Color.Red

                        fgDocs.EnterLeave = False
                        ' The grid is reduced to exactly one row, which receives the referenced
                        ' document's data.
                        fgDocs.Rows.Clear() : fgDocs.Rows.Add()
                        With .Item("dkDocs").Controls("Body")
                            For Each col As String In {"Doc", "DocChave", "DocSerie", "DocNumero", "DocData", "DocTipo"}
                                Dim Cell = .Controls.Item(col)
                                ' AliasIns gives the dtPedido column bound to each body control,
                                ' so each cell is filled from the matching order column.
                                fgDocs.Rows.Item(0).Cells(col).Value = dtPedido.Rows(0).Item(OForm.XETag.AliasIns(Cell))
                            Next
                        End With
                        With fgDocs.Rows(0)
                            .Cells("DocModelo").Value = dtPedido.Rows(0).Item("ComprovanteModelo").ToString
                            ' A key of exactly 44 characters sets DocNFe to 1; any other length,
                            ' such as an empty key, sets 0.
                            If .Cells("DocChave").Value.ToString.Length = 44 Then
                                .Cells("DocNFe").Value = 1
                            Else
                                .Cells("DocNFe").Value = 0
                            End If
                        End With
                    Else
                        RS = False
                    End If
                End If
            End With
        End If
        If Not RS Then Me.CancelInput(True)

        Cursor.Current = System.Windows.Forms.Cursors.Default

        Return RS

    End Function

    Private Function StatusNFe() As Boolean

        ' Formats ComprovanteStatus as a three-digit number (status 5 becomes "005") and tests
        ' whether AGENFe.CreateInStatus contains it.
        Return AGENFe.CreateInStatus.Contains(String.Format("{0:000}", CDec(OForm.XETag.Text(Me.Controls.Item("ComprovanteStatus")))))

    End Function

    ''' <summary>
    ''' When the field is empty, fills it with the current time in the Tag's format, with the
    ''' unformat characters removed; always returns True.
    ''' </summary>
    Private Function EnterEmitidoem(sender As Control) As Boolean

        If sender.Text = "" Then
            Dim xATT As XElement = New XElement(XElement.Parse(sender.Tag))
            sender.Text = Now.ToString(xATT.Attribute("format").Value).Replace(xATT.Attribute("unformat").Value, "")
        End If

        Return True

    End Function

    ''' <summary>
    ''' Deletes a referenced document row through Pedidos.DeleteDocRef; skipped in mode 2 and when
    ''' StatusNFe is True.
    ''' </summary>
    Private Sub RemoveDocRow(dgr As DataGridViewRow)

        If True = (Me.clsPerson.ModoInsert = 2) Then Exit Sub

        If True = Not StatusNFe() Then

            If MsgBox("Confirma a exclusão do Documento?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, Me.Text) = MsgBoxResult.No Then Exit Sub

            Dim panDocs As Panel = dgr.DataGridView.Parent.Controls.Item("Body")
            With panDocs
                ' Each cell's formatted value is copied into the body control whose name equals
                ' the column name, so the delete works from the same controls used for input.
                For Each xCellDgr As DataGridViewCell In dgr.Cells
                    .Controls.Item(xCellDgr.OwningColumn.Name).Text = xCellDgr.FormattedValue()
                Next
            End With

            ' Only body controls whose insert attribute holds ".dc-" are passed as the document
            ' key.
            Dim Documento = OForm.Controls.SelectCtrls(panDocs.Controls.OfType(Of Control)(), "insert", False, ".dc-")

            Dim RS = Pedidos.DeleteDocRef(Documento)

            ' The result tuple holds an affected count, a user message and a log detail; the grid
            ' row is removed only when the count is above zero.
            If RS.Item1 > 0 Then
                dgr.DataGridView.Rows.Remove(dgr)
            Else
                If RS.Item2 <> "" Then MessageBox.Show(RS.Item2, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                If RS.Item3 <> "" Then DGCodes.AGESaveLog(String.Format("{0}-RemoveDocRow", Me.Name), RS.Item2, RS.Item3)
            End If

            ' The body controls are cleared whether or not the delete succeeded.
            OForm.Controls.ClearControls(panDocs.Controls.OfType(Of Control)())

            panDocs.Controls.Item("Doc").Focus()

        End If

    End Sub

    ''' <summary>
    ''' Discards a pending cell edit and moves the current cell to the first displayed one; grids
    ''' not in edit mode are left untouched.
    ''' </summary>
    Private Sub ResetCell(obGrid As Grid)

        If Not obGrid.CurrentCell Is Nothing Then
            If obGrid.CurrentCell.IsInEditMode Then
                obGrid.EnterLeave = False
                obGrid.CancelEdit() : obGrid.EndEdit()
                obGrid.CurrentCell = obGrid.FirstDisplayedCell
            End If
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Prepares the active control for leaving the form: a TextBox loses its validation handlers
    ''' and is returned, a grid editor has its edit cancelled, and Nothing is returned in all other
    ''' cases.
    ''' </summary>
    Private Function CheckExitForm() As Control
        If Me.ActiveControl Is Nothing Then
            Return Nothing
        End If

        Select Case ActiveControl.GetType
            Case GetType(TextBox)
                RemoveHandler Me.ActiveControl.Validating, AddressOf OForm.Funcs.TextValidating
                RemoveHandler Me.ActiveControl.Validated, AddressOf OForm.Funcs.TextValidated
                Return Me.ActiveControl
            Case GetType(DataGridViewTextBoxEditingControl)
                Dim grTxt As Grid = CType(CType(Me.ActiveControl, DataGridViewTextBoxEditingControl).EditingControlDataGridView, MeGrid.Grid)
                ResetCell(grTxt)
            Case Else

        End Select

        Return Nothing

    End Function

    ''' <summary>
    ''' Looks up a project resource by name and returns it as an Image.
    ''' </summary>
    Private Function GetResource(R As String) As Image
        Return My.Resources.ResourceManager.GetObject(R)
    End Function


    ''' <summary>
    ''' The attachments dialog opens only for a numbered order that has a loaded row; otherwise
    ''' focus stays on the current control.
    ''' </summary>
    Private Sub ShowAnexos()

        If Me.Controls.Item("PedidoNr").Text <> "" And Me.dtPedido.Rows.Count > 0 Then
            Anexos.ShowDialog(Me)
            Anexos.Dispose()
            Me.Controls.Item("PedidoNr").Focus()
        Else
            Me.ActiveControl.Focus()
        End If

    End Sub

    ''' <summary>
    ''' Copies the Browse and Get elements from ResponseAnexo's Tag into the Tag of the attachments
    ''' dialog's Form control and passes it the series and the formatted order number as keys.
    ''' </summary>
    Private Sub RequestAnexo()

        Anexos.Controls("lbCaption").Text = Me.Text

        Dim xATT0 As XElement = XElement.Parse(Me.Controls("ResponseAnexo").Tag.ToString)
        Dim xATT As XElement = XElement.Parse(Anexos.Controls("Form").Tag.ToString)

        xATT.Add({New XElement(xATT0.Element("Browse")), New XElement(xATT0.Element("Get"))})
        Anexos.Controls("Form").Tag = xATT.ToString
        Anexos.Controls("Form").Text = Me.Name

        Anexos.Controls("ChaveSerie").Text = Me.Controls("Serie").Text

        Dim xnPED As XElement = XElement.Parse(Me.Controls("PedidoNr").Tag.ToString)
        Anexos.Controls("ChaveNr").Text = FragsComps.KeyBoard.FormataDados(Me.Controls("PedidoNr").Text, xnPED.Attribute("format").Value, xnPED.Attribute("kbtype").Value, xnPED.Attribute("unformat").Value)

    End Sub

    ''' <summary>
    ''' Hides the button's grandparent panel and dkRetorno, then focuses the first visible control
    ''' named in bindfocus; with "A,B" and A hidden, B gets the focus.
    ''' </summary>
    Private Function EntregaClose(sender As Galdenix.Button) As Boolean

        With sender.Parent.Parent
            .Visible = False
            Me.Controls("dkRetorno").Visible = False

            Dim bindFoc() As String = OForm.XETag.Attribute(sender, "bindfocus").Split(",")
            Dim ctrFoc As String = (From C As String In bindFoc
                                    Where Me.Controls.Find(C, True).FirstOrDefault.Visible).FirstOrDefault

            Dim Ctr As Control = Me.Controls.Find(ctrFoc, True).FirstOrDefault
            sender.GoFocus = Ctr.Handle

        End With

        Return True

    End Function

    ''' <summary>
    ''' Enters balance mode: keeps a reference to the current order row in drSaldo, locks the header
    ''' and reopens only the ".sd." controls for input.
    ''' </summary>
    Private Function ShowSaldo(sender As Galdenix.Button) As Boolean

        Me.Controls("lbCaption").Focus()

        drSaldo = Me.dtPedido.Rows(0)

        clsPerson.ModoInsert = 1
        clsPerson.PedidoSaldo = False


        With Me.Controls.OfType(Of Control).ToList()
            ' Only direct child TextBox and Label controls are disabled here.
            Dim PedCtrls = From Ctr In .OrderBy(Function(Ctr) Ctr.TabIndex)
                Where TypeOf Ctr Is TextBox Or TypeOf Ctr Is Label

            For Each Ctr In PedCtrls
                Ctr.Enabled = False
            Next

            Me.Controls.Item("DPPedidoNr").Enabled = False

            Dim PedSalCtrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, ".sd.")
            For Each Ctr In PedSalCtrls
                Ctr.Enabled = True
            Next

            Me.ShowControlForm(sender)

            ' The QtdeEmb column defaults to "0,00" and keeps focus on itself, and its relation
            ' attribute is copied to QTPedidoEmb, which is then shown in bold.
            Dim xQtdeEmb As XElement = XElement.Parse(FGrade.Columns.Item("QtdeEmb").HeaderCell.Tag)
            With xQtdeEmb
                .@defaultvalue = "0,00"
                .@focusfound = "QtdeEmb"
                .SetAttributeValue("focusfound", "QtdeEmb")
                FGrade.Columns("QtdeEmb").HeaderCell.Tag = .ToString
                With New XElement(XElement.Parse(FGrade.Columns("QTPedidoEmb").HeaderCell.Tag))
                    .@relation = xQtdeEmb.@relation
                    FGrade.Columns("QTPedidoEmb").HeaderCell.Tag = .ToString
                End With
                FGrade.Columns("QTPedidoEmb").Visible = True
                FGrade.Columns("QTPedidoEmb").HeaderCell.Style.Font = New Font(FGrade.Font, FontStyle.Bold)

            End With
            With Me.Controls

                .Item("EmitidoEm").Text = Now.ToShortDateString

                .Item("PrevisaoEntrega").Text = ""

                Me.PrePrevisaoEntrega(.Item("PrevisaoEntrega"))
                Dim xPVE As XElement = New XElement(XElement.Parse(.Item("PrevisaoEntrega").Tag))
                .Item("PrevisaoEntrega").Text = FragsComps.KeyBoard.FormataDados(.Item("PrevisaoEntrega").Text, xPVE.@format, "Date", xPVE.@unformat)

            End With

            sender.BorderColor = Color.Red
            sender.Invalidate()

            clsPerson.ModoInsert = 1

            ' The view bar and grid columns are rebuilt from cmdComercial and its relation
            ' attribute.
            SetbrVisoes(Me.Controls.Item("cmdComercial"))
            DGVVFCols(OForm.XETag.Attribute(Me.Controls.Item("cmdComercial"), "relation"))

            ShowSaldo = True

        End With

    End Function

    ''' <summary>
    ''' Opens a modal browse styled from GridStyle's Tag; the result is True only when the choice
    ''' attribute of the sender's Browse element reads "true" after the dialog closes.
    ''' </summary>
    Private Function ShowBrowse(sender As Control) As Boolean

        Dim xGStyle As XElement = New XElement(XElement.Parse(Me.Controls("GridStyle").Tag))

        Dim ETLBrowse1 As New ETL.ETLBrowse
        With ETLBrowse1
            .ShowInTaskbar = False
            .ShowBrowse(sender, xGStyle, Nothing)
            .Dispose()
        End With

        Dim xTAG As XElement = New XElement(XElement.Parse(sender.Tag.ToString))

        Return xTAG.Element("Browse").Attribute("choice").Value = "true"

    End Function


    ''' <summary>
    ''' Unlike ShowBrowse, the choice is read from the form's own Tag rather than from the sender.
    ''' </summary>
    Private Function ShowCellBrowse(sender As DataGridViewTextBoxEditingControl) As Boolean

        Dim xGStyle As XElement = New XElement(XElement.Parse(Me.Controls("GridStyle").Tag))

        OGrid.Funcs.ShowBrowse(sender, xGStyle, Nothing)

        Dim xTAG As XElement = New XElement(XElement.Parse(Me.Tag.ToString))

        Return xTAG.Attribute("choice").Value = "true"

    End Function

    ''' <summary>
    ''' Browses over rows fetched by GetTable in "Browse" mode; returns False when dtItens is empty
    ''' or no row is fetched, otherwise reports the choice attribute of the form's Tag.
    ''' </summary>
    Private Function ShowDTBrowse(sender As Control) As Boolean

        If True = (dtItens.Rows.Count = 0) Then Return False

        Dim dtList As New DataTable
        GetTable(sender, dtList, "Browse")

        Dim RS As Boolean = dtList.Rows.Count > 0

        If RS Then
            Dim xGStyle As XElement = New XElement(XElement.Parse(Me.Controls("GridStyle").Tag))
            Dim ETLBrowse1 As New ETL.ETLBrowse
            With ETLBrowse1
                .ShowInTaskbar = False
                .ShowBrowse(sender, xGStyle, dtList)
                .Dispose()
            End With
            Dim xTAG As XElement = New XElement(XElement.Parse(Me.Tag.ToString))
            RS = xTAG.Attribute("choice").Value = "true"

        End If

        dtList.Clear() : dtList.Dispose()

        Return RS

    End Function

    ''' <summary>
    ''' Prints the report in the given row; an order without a number is first saved through
    ''' UPDateForm(False), and a failed save stops the print.
    ''' </summary>
    Private Function EscReport(sender As Control, dgr As DataGridViewRow) As Boolean

        If Me.Controls.Item("PedidoNr").Text = "" Then

            Dim RS = UPDateForm(False)
            If Not RS Then Return RS
        End If

        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        ' The report name and its parameters are joined with a tab into the shared argReport and
        ' cleared right after MontarReport.
        AGEDeclares.Mula.argReport = String.Format("{0}{1}{2}", dgr.Cells.Item("Report").FormattedValue, vbTab, dgr.Cells.Item("Params").FormattedValue)

        FReport.MontarReport(Controls, dgr, "", 1, "")

        AGEDeclares.Mula.argReport = ""

        FReport.Dispose()

        Cursor.Current = System.Windows.Forms.Cursors.Default

        Return True

    End Function

    ''' <summary>
    ''' Shows, read-only, the rows of the query named by the query and number attributes of the
    ''' sender's Browse element; no choice is read back.
    ''' </summary>
    Private Sub VerCobranca(sender As Control)

        Dim xGStyle As XElement = New XElement(XElement.Parse(Me.Controls("GridStyle").Tag))

        Dim xATT As XElement = New XElement(XElement.Parse(sender.Tag.ToString).Element("Browse"))

        Dim QRTB = DBSQL.Funcs.GetQuery(Me.Name, xATT.@query, xATT.@number)
        ' An empty query text leaves without running anything; element 1 holds the parameter text
        ' turned into SqlParameters.
        If QRTB(0) = "" Then Exit Sub

        Dim dRows As New List(Of DataRow)
        Dim sSelect As List(Of SqlParameter) = New List(Of SqlParameter)
        sSelect = StringDataRowParameters(QRTB(1), dRows)

        Dim dtList As New DataTable

        Using sdAP As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(QRTB(0), ETL.Global.SQLConnect)
            sdAP.SelectCommand.Parameters.AddRange(sSelect.ToArray)
            sdAP.Fill(dtList)

        End Using

        If dtList Is Nothing OrElse dtList.Rows.Count = 0 Then Exit Sub

        Dim ETLBrowse1 As New ETL.ETLBrowse
        With ETLBrowse1
            .ShowInTaskbar = False
            .ShowBrowse(sender, xGStyle, dtList)
            .Dispose()
        End With


    End Sub

    Private Sub EscCobranca(dgr As DataGridViewRow)

    End Sub

    Public Sub BackDoor(Arg As String, Argx() As String, Optional dr As DataRow = Nothing)


    End Sub

    ''' <summary>
    ''' Fills dialogForms, reads the order named in PedidoNr, clears the number when the read fails,
    ''' and positions this form relative to the given window.
    ''' </summary>
    Private Sub GetPedido(Hwnd As IntPtr)

        dialogForms.Hwnd = IntPtr.Zero
        dialogForms.Txt = Hwnd
        dialogForms.Retorno = "Response"

        Dim RS = OForm.Funcs.ReadTable(Me.Controls.Item("PedidoNr"))
        If Not RS Then Me.Controls.Item("PedidoNr").Text = ""

        AGEControls.PositionForm(Hwnd, Me.Handle)

    End Sub

    ''' <summary>
    ''' Public entry point that returns CreatePedido's (count, message, detail) tuple unchanged.
    ''' </summary>
    Public Function CriarPedido(Hwnd As IntPtr, Itens As DataGridView, qtdeCol As String) As (Integer, String, String)

        Dim RS As (Integer, String, String) = (0, "", "")

        RS = CreatePedido(Hwnd, Itens, qtdeCol)

        Return RS

    End Function


End Class
