' Handles the document and freight parts of the Devolucao form. A transport choice redistributes
' freight, recalculates the items and the order total, and then picks where focus goes next.
' EscDoc decides which document text boxes are enabled and required (nullvalue "0"). InsertDocRow
' checks those required boxes before PopGridAfterInsert copies the panel into fgDocs.
' PrepareQryDocInsert reads fgDocs back into the panel to build the PedidoDocRef insert.
' RemoveDocRow undoes the insert state once the grid is empty, and FormClosed releases the form's
' tables and resources.
Imports System.Data.SqlClient
Partial Public Class Devolucao
    Inherits System.Windows.Forms.Form

#Region "Grid header section"

    Private Function EscTransporte(sender As System.Windows.Forms.TextBox, dgr As DataGridViewRow) As Boolean

        ' The tag is parsed here, edited, and written back to the text box, so the Browse focus
        ' target stored in it depends on the freight result below.
        Dim XETag As New XElement(XElement.Parse(sender.Tag))

        OGrid.Funcs.DGRowControls(dgr, Me.Controls)

        Call ClearRelationTransporte()

        ' When RatearFrete(1) returns True, items are recalculated (if any exist) and focus goes
        ' to Seguro. Otherwise nothing is recalculated and focus goes to DescontoNC.
        Dim rateio As Boolean = RatearFrete(1)

        If rateio Then
            If dtItens.Rows.Count > 0 Then
                Call RecalItens()
                OGrid.Funcs.SumRowsCols(Me.FGrade, dtItens, Me.nRowItens - 1)
            End If
            XETag.Element("Browse").SetAttributeValue("focusfound", "Seguro")
        Else
            XETag.Element("Browse").SetAttributeValue("focusfound", "DescontoNC")
        End If

        sender.Tag = XETag.ToString

        ' The order total is recalculated on both branches.
        Me.CalcValorPedido()

        Return True

    End Function

#End Region

#Region "Lista docs "

    Private Function EscDoc(sender As System.Windows.Forms.Control) As Boolean

        Dim XETag As New XElement(XElement.Parse(sender.Tag.ToString))
        Dim dkDocs As System.Windows.Forms.Control = Me.Controls.Item("dkDocs").Controls("Body")
        Dim sType As String

        ' A DocNFe text of 1 selects the ".nfe." set with focus on DocChave. Any other value
        ' selects ".nf." with focus on DocSerie.
        If dkDocs.Controls("DocNFe").Text = 1 Then
            XETag.SetAttributeValue("focusfound", dkDocs.Controls("DocChave").Handle)
            sType = ".nfe."
        Else
            XETag.SetAttributeValue("focusfound", dkDocs.Controls("DocSerie").Handle)
            sType = ".nf."
        End If

        ' First pass: every text box whose notify exactly equals one of four values is blanked,
        ' disabled and marked optional (nullvalue "1"). The second pass uses Contains, so with
        ' sType ".nfe." a box with notify ".nf.nfe." is re-enabled and made required, while a
        ' ".nf." box stays off.
        Dim list = dkDocs.Controls.OfType(Of System.Windows.Forms.TextBox).Where(Function(item) {".nf.", ".nfe.", ".nf:", ".nf.nfe."}.Contains(OForm.XETag.Attribute(item, "notify"))).ToList()

        For Each f In list
            f.Text = ""
            f.Enabled = False
            OForm.XETag.SetAttribute(f, "nullvalue", "1")
        Next
        list.Clear()

        list = dkDocs.Controls.OfType(Of System.Windows.Forms.TextBox)().Where(
            Function(item) OForm.XETag.Attribute(item, "notify").Contains(sType)
        ).ToList()

        For Each f In list
            f.Enabled = True
            OForm.XETag.SetAttribute(f, "nullvalue", "0")
        Next

        dkDocs = Nothing
        sender.Tag = XETag.ToString

        Return True

    End Function

    Private Function PrepareQryDocInsert(Pars As List(Of SqlParameter)) As String

        Dim dkDocs As Panel = Me.Controls.Item("dkDocs").Controls("Body")

        ' Only row 0 of fgDocs is copied into the panel controls named after its columns, so the
        ' parameter step below reads that row's values.
        For Each Col As DataGridViewCell In Me.fgDocs.Rows(0).Cells
            dkDocs.Controls(Col.OwningColumn.Name).Text = Col.FormattedValue
        Next
        ' Handles of form-level ".dr" controls and panel ".dc" controls are concatenated in the
        ' same order for both the parameter list and the insert column list.
        Dim hPVPar As IEnumerable(Of IntPtr) = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of System.Windows.Forms.Control), "insert", False, ".dr").Select(Function(X) X.Handle)

        dkDocs = Me.Controls.Item("dkDocs").Controls("Body")
        Dim hPedidoDoc As IEnumerable(Of IntPtr) = OForm.Controls.SelectCtrls(dkDocs.Controls.OfType(Of System.Windows.Forms.Control), "insert", False, ".dc").Select(Function(X) X.Handle)

        Call DBSQL.Funcs.HandlesParameters(hPVPar.Concat(hPedidoDoc), Pars)

        Return AGEControls.QryInsert("PedidoDocRef", hPVPar.Concat(hPedidoDoc))

    End Function

    Private Sub ActiveDocControls(ativa As Boolean)
        ' Only direct children of the form are searched, so ".dv." controls nested inside panels
        ' are not toggled.
        For Each ctl In Me.Controls.OfType(Of System.Windows.Forms.Control).Where(Function(C) OForm.XETag.Attribute(C, "notify").Contains(".dv.")).ToList
            ctl.Enabled = ativa
        Next
    End Sub

    Private Function IInsertDocRow(sender As Galdenix.Button) As Boolean
        Dim bIns As Boolean = InsertDocRow(sender)
        If bIns Then
            Call ActiveDocControls(False)
            ' After a successful insert, the character at index 1 of OnClick is removed.
            ' RemoveDocRow restores the full value from the button's defaultvalue once the grid
            ' empties.
            sender.OnClick = sender.OnClick.Remove(1, 1)
            Me.Controls.Item("cmdAgrupa").Enabled = True
        End If
        Return bIns
    End Function

    Private Function InsertDocRow(sender As Galdenix.Button) As Boolean
        Call SetUSer()
        ' The first empty text box marked nullvalue "0" blocks the insert; its caption is shown
        ' and it receives focus.
        Dim TBox As System.Windows.Forms.TextBox = sender.Parent.Controls.OfType(Of System.Windows.Forms.TextBox).Where(Function(C) OForm.XETag.Attribute(C, "nullvalue") = "0" And C.Text = "").FirstOrDefault
        If TBox Is Nothing Then
            Call PopGridAfterInsert()
            Return True
        Else
            Call MessageBox.Show(String.Format("Necessário informar {0}", OForm.XETag.Caption(TBox)), Me.Text)
            Call AGEControls.SetFocusFound(TBox)
            Return False
        End If

    End Function

    Private Sub PopGridAfterInsert()

        Me.fgDocs.EnterLeave = False

        Dim dkDocs As System.Windows.Forms.Control = Me.Controls.Item("dkDocs").Controls("Body")

        ' A grid row whose DocSerie, DocNumero and DocTipo all match the panel is overwritten
        ' instead of duplicated. With no match, a new last row is appended.
        Dim gr = fgDocs.Rows.Cast(Of Object)().Select(Function(r) DirectCast(r, DataGridViewRow)).Where(Function(r) r.Cells("DocSerie").FormattedValue = dkDocs.Controls("DocSerie").Text And r.Cells("DocNumero").FormattedValue = dkDocs.Controls("DocNumero").Text And r.Cells("DocTipo").FormattedValue = dkDocs.Controls("DocTipo").Text).FirstOrDefault()
        Dim LCtrls = dkDocs.Controls.Cast(Of Object).Select(Function(C) DirectCast(C, System.Windows.Forms.Control)).Where(Function(C) OForm.XETag.Attribute(C, "relation").Contains(".dc."))

        If gr Is Nothing Then
            fgDocs.Rows.Add()
            gr = fgDocs.Rows(fgDocs.Rows.Count - 1)
        End If

        ' Each panel control with ".dc." in its relation fills the cell of the same name and is
        ' then cleared for the next entry.
        For Each x In LCtrls
            gr.Cells(x.Name).Value = x.Text
            x.Text = ""
        Next

    End Sub

    Private Sub RemoveDocRow(dgr As DataGridViewRow)

        ' Removal goes ahead only when StatusNFe() returns False.
        If Not StatusNFe() Then

            ' The warning counts every item row, for example "3 produto(s)", because all items are
            ' cleared below, not only those tied to this document.
            Dim dRow As Integer = dtItens.Rows.Count()
            Dim dMsg As String = ""

            If dRow > 0 Then
                dMsg = $"{Chr(13)}{Chr(13)}{dRow} produto(s) será(ão) removido(s) da grade itens"
            End If

            If MsgBox($"Confirma a remoção do Documento?{dMsg}", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, Me.Text) = MsgBoxResult.No Then
                Exit Sub
            End If

            Dim dkDocs As Panel = dgr.DataGridView.Parent.Controls("Body")

            dgr.DataGridView.Rows.Remove(dgr)

            dtItens.Rows.Clear()
            Call ResetGridItens(ItensRows)

            ' When the last document is removed, ".dv." controls come back only if PedidoNr is
            ' empty. The insert button and cmdAgrupa return to their initial state.
            If fgDocs.Rows.Count = 0 Then
                If Me.Controls("PedidoNr").Text = "" Then
                    Call ActiveDocControls(True)
                End If
                DirectCast(dkDocs.Controls.Item("DocIns"), Galdenix.Button).OnClick = OForm.XETag.Attribute(dkDocs.Controls("DocIns"), "defaultvalue")
                Me.Controls.Item("cmdAgrupa").Enabled = False
                dkDocs.Enabled = True
            End If
            dkDocs.Controls("Doc").Focus()

        End If

    End Sub

#End Region

    Private Function EntregaClose(sender As Galdenix.Button) As Boolean

        Call OForm.Controls.BindPropBool(sender)

        Dim s As String = OForm.XETag.Attribute(sender, "bindfocus")

        ' bindfocus holds comma-separated control names, searched recursively. The first visible
        ' one becomes the button's focus target.
        Dim GoFocus As String = s.Split(",").Where(Function(C As String) Me.Controls.Find(C, True).FirstOrDefault.Visible).FirstOrDefault

        sender.GoFocus = Me.Controls.Find(GoFocus, True).FirstOrDefault.Handle

        Return True

    End Function

    Private Function MeClose(sender As Galdenix.Button) As Boolean

        ' Any exception from CheckExitForm is discarded, and Close still runs in Finally.
        Try

            Call CheckExitForm()

        Catch ex As Exception

        Finally

            Call Me.Close()

        End Try

        Return True

    End Function

    Private Sub Devolucao_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        ' Clears the form's registered query, images, clipboard and data tables, and resets the
        ' menu buttons before disposing the form and calling ExitForm.
        Call OForm.Funcs.DelFormquery(Me.Name.ToString)
        Me.BackgroundImage = Nothing

        For Each obj As Panel In Me.Controls.OfType(Of Panel)

            obj.BackgroundImage = Nothing

        Next

        My.Computer.Clipboard.Clear()

        TTipForm = Nothing
        Noticia.Clear()

        dtPedido.Dispose()
        dtItens.Dispose()
        dtEventos.Dispose()
        dtAdqui.Dispose()
        dtRemet.Dispose()

        clsAcesso = Nothing
        clsPerson = Nothing

        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        Me.Dispose()

        Call OForm.Funcs.ExitForm()

    End Sub

End Class
