' Runs the collection screen's grid behaviour, its checks before boletos are issued, its look-up
' callbacks and its hand-off to the Receber form. The look-up callbacks take a control and an
' XElement, read comma-separated control names from the element's argpos attribute, and return a
' Boolean. They read either the browse list's current row or the first row of dtTeclado. FGrade
' and dgHeader are kept side by side: their horizontal scroll is mirrored, and arrow keys move
' focus between them by column name. PosContaBancariab and PosCarteiraNr set dtConta, which
' VDBoleto then reads, and Me.Tag is set before Receber is opened.
Imports System.Xml.XPath
Imports System.Runtime.CompilerServices
Imports Microsoft.VisualBasic.CallType
Imports ACBrLib.Core.Boleto

Partial Public Class Cobranca
    Inherits System.Windows.Forms.Form


#Region "Subs & Functions"
    ''' <summary>
    ''' Returns True only when every check passes: the required columns exist, bank and account are
    ''' filled, all selected rows share one PVendaNr, the account has a boleto payment form, and no
    ''' selected title carries a boleto from another bank. Each Exit Function returns varA while it
    ''' still holds False.
    ''' </summary>
    Private Function VDBoleto() As Boolean
        Dim varA As Boolean = False

        ' A missing column makes the function return False without showing any message.
        If Not clsDGV.ExistColumn(FGrade.Columns, New String() {"PVendaNr", "FormaPagtoNr", "ReceberNr", "Parcela"}) Then
            Return varA
        End If

        ' Counts the distinct PVendaNr values among the selected rows; rows with 10, 10 and 12
        ' give 2, which the check further down rejects.
        Dim EmpresasQTD = (From r As DataGridViewRow In FGrade.SelectedRows Select r.Cells("PVendaNr").Value Distinct).Count()

        With Me.Controls

            If (True = (.Item("BancoNrb").Text = "")) Then
                MessageBox.Show("Necessário informar Banco.", "Cobrança - Boleto")
                Exit Function
            End If

            If (True = (.Item("ContaBancariab").Text = "")) Then
                MessageBox.Show("Necessário informar Conta Bancária.", "Cobrança - Boleto")
                Exit Function
            End If

            If (True = (FGrade.Columns("PVendaNr") Is Nothing)) Then
                MessageBox.Show("Necessário informar Empresa.", "Cobrança - Boleto")
                Exit Function
            End If

            If (True = (EmpresasQTD > 1)) Then
                MessageBox.Show("Para emissão de boletos, todos os títulos selecionados devem pertencer a mesma empresa.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Function
            End If

            ' Needs dtConta to hold at least one row, which means PosContaBancariab or
            ' PosCarteiraNr must have run first.
            If (True = (dtConta.Rows(0).Item("BOFormaPagtoNr") = -1)) Then
                MessageBox.Show("Forma de Pagamento Boleto não localizada.", "Cobrança - Boleto")
                Exit Function
            End If

            ' Counts the selected rows whose payment form differs from the account's boleto form.
            ' This count only triggers a warning further down.
            Dim Fnot = (From r As DataGridViewRow In FGrade.SelectedRows Where Not (r.Cells("FormaPagtoNr").Value = dtConta.Rows(0).Item("BOFormaPagtoNr"))).Count()
            ' Counts rows that already have a nosso número but show a different bank than the one
            ' typed in BancoNrb. Rows with an empty NossoNum are never counted.
            Dim Bnot = (From r As DataGridViewRow In FGrade.SelectedRows Where (Not (r.Cells("BancoNr").FormattedValue = .Item("BancoNrb").Text) And Not (r.Cells("NossoNum").FormattedValue = ""))).Count()

            varA = (Bnot = 0)
            If Not varA Then
                ' The message text is plural when more than one title is affected and singular
                ' when exactly one is.
                If (Bnot > 1) Then
                    MessageBox.Show("Existem " & Bnot & " títulos com boleto emitido por outro banco." & vbCr & vbCr _
                        & "Será necessário efetuar o cancelamento desses boletos antes de uma nova emissão.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show("Existe " & Bnot & " título com boleto emitido por outro banco." & vbCr & vbCr _
                        & "Será necessário efetuar o cancelamento desse boleto antes de uma nova emissão.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                Exit Function
            End If

            If Fnot > 0 Then
                ' Answering Yes keeps the True result, so issuing goes ahead despite the
                ' mismatched payment forms.
                If (MessageBox.Show("Existe(m) " & Fnot & " título(s) selecionado(s) com Forma de Pagamento diferente de 'Boleto'!" & vbCr _
                                & vbCr _
                                & "Deseja continuar?", "Gerar Boleto", MessageBoxButtons.YesNo, MessageBoxIcon.Question) _
                                = DialogResult.No) Then
                    varA = False
                End If
            End If
        End With

        Return varA

    End Function

    ''' <summary>
    ''' Returns the form to its starting state: clears the entry controls, disables the
    ''' boleto-related ones, drops the search data and grid rows, restores the grid caption,
    ''' rebuilds the grid, refills the user, and focuses PvendaNr.
    ''' </summary>
    Private Sub CancelInput()
        Dim varCtrls = clsForm.SelectControls(Controls, Controls("PvendaNr").TabIndex, Controls.Count - 1, "notify", "n")
        clsCtrls.ClearCtrls(varCtrls)
        clsCtrls.MCControls(varCtrls)
        clsCtrls.EnabledControls(clsForm.SelectCtrls(Controls, "relation", New String() {"bo"}), False)
        dtPesquisa = Nothing
        ' DataSource must be released before Rows.Clear, because clearing rows on a data-bound
        ' DataGridView throws.
        FGrade.DataSource = Nothing
        FGrade.Rows.Clear()
        dgHeader.Rows.Clear()
        ' HGrade's Tag must hold XML with a caption attribute, which holds the grid's original
        ' caption.
        Dim telem = XElement.Parse(Controls("HGrade").Tag)
        Controls("HGrade").Text = telem.@caption
        InitGrade(3)

        TTForm.SetToolTip(cmdOrder, "")
        TTForm.SetToolTip(cmdOrderUp, "")

        Controls("UsuarioNr").Text = EPC.UserNr
        Controls("PvendaNr").Focus()
    End Sub

    Private Sub ClearArrayCtrls(aControls As Array)
        ' Each element is a control name, looked up through the Controls collection by key.
        For Each c In aControls
            Controls(c).Text = ""
        Next
    End Sub

    ''' <summary>
    ''' Makes the checkboxes named in argpos behave like a radio group. Checking the sender unchecks
    ''' every listed box, and unchecking the sender checks the first listed box, so one period
    ''' option stays selected. Always returns True.
    ''' </summary>
    Private Function PosPeriodo(sender As CheckBox, elem As XElement) As Boolean
        Dim varA As Boolean = True
        Dim varControls As String() = elem.@argpos.Split(",")

        If sender.Checked Then

            For Each varCtrl As String In varControls
                DirectCast(Controls(varCtrl), CheckBox).Checked = Not sender.Checked
            Next

        Else

            DirectCast(Controls(varControls(0)), CheckBox).Checked = True

        End If

        Return varA
    End Function

    ''' <summary>
    ''' Clears the text of every control named in argpos and returns False.
    ''' </summary>
    Private Function PosxConta(sender As TextBox, elem As XElement) As Boolean
        Dim varA As Boolean = False

        ClearArrayCtrls(elem.@argpos.Split(",").ToArray)

        Return varA
    End Function

    Private Function PosOperador(sender As Control, Elem As XElement) As Boolean
        Dim varA As Boolean = True

        TTForm.SetToolTip(sender, FBrowse.fgBrowse.CurrentRow.Cells("Descricao").FormattedValue)

        Return varA
    End Function

    ''' <summary>
    ''' Adds up vlreceber over the selected rows, shows the total in vlReceber, and returns it. Two
    ''' rows of 100.50 and 49.50 give 150 under the "#,##0.00" mask. cmdAcordo goes ahead only when
    ''' the result is above zero.
    ''' </summary>
    Private Function popvlReceber() As Double
        Dim varA As Double = 0
        vlReceber.Text = ""

        With FGrade
            For Each r As DataGridViewRow In .SelectedRows
                varA += r.Cells("vlreceber").Value
            Next
        End With

        vlReceber.Text = FormataDados(varA, "#,##0.00", "double", 0)

        Return varA
    End Function

    ''' <summary>
    ''' The Esc variant takes the description from the browse list's current row, the Get variant
    ''' from the first row of dtTeclado, and the GetX variant clears the tooltip and returns False.
    ''' The Projeto trio below follows the same pattern.
    ''' </summary>
    Private Function EscCDC(sender As TextBox, elem As XElement) As Boolean
        Dim varA As Boolean = True

        TTForm.SetToolTip(Controls("CDC"), FBrowse.fgBrowse.CurrentRow.Cells("DSCDC").FormattedValue)

        Return varA
    End Function

    Private Function GetCDC(sender As TextBox, elem As XElement) As Boolean
        Dim varA As Boolean = True

        TTForm.SetToolTip(Controls("CDC"), dtTeclado.Rows(0).Item("DSCDC").ToString)

        Return varA
    End Function

    Private Function GetXCDC(sender As TextBox, elem As XElement) As Boolean
        Dim varA As Boolean = False

        TTForm.SetToolTip(Controls("CDC"), "")

        Return varA
    End Function

    Private Function EscPJ(sender As TextBox, elem As XElement) As Boolean
        Dim varA As Boolean = True

        TTForm.SetToolTip(Controls("Projeto"), FBrowse.fgBrowse.CurrentRow.Cells("DSProjeto").FormattedValue)

        Return varA
    End Function

    Private Function GetPJ(sender As TextBox, elem As XElement) As Boolean
        Dim varA As Boolean = True

        TTForm.SetToolTip(Controls("Projeto"), dtTeclado.Rows(0).Item("DSProjeto").ToString)

        Return varA
    End Function

    Private Function GetXPJ(sender As TextBox, elem As XElement) As Boolean
        Dim varA As Boolean = False

        TTForm.SetToolTip(Controls("Projeto"), "")

        Return varA
    End Function

    ''' <summary>
    ''' The browse row's ID names a control. That control is shown and cleared, while the controls
    ''' listed in its own Tag's argpos are hidden and cleared, so only the chosen field stays
    ''' visible.
    ''' </summary>
    Private Function PosCampo(sender As TextBox, elem As XElement) As Boolean
        Dim varA As Boolean = True
        Dim varPosID = FBrowse.fgBrowse.CurrentRow.Cells("ID").FormattedValue
        Dim varID = XElement.Parse(CType(Controls.Item(varPosID), TextBox).Tag)
        Dim varControls As String() = varID.@argpos.Split(",")

        Controls.Item(varPosID).Visible = True
        Controls.Item(varPosID).Text = ""

        For Each varCtrl As String In varControls
            Me.Controls.Item(varCtrl).Visible = False
            Me.Controls.Item(varCtrl).Text = ""
        Next

        Return varA
    End Function

#End Region

#Region "Events"

    Private Sub FGrade_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles FGrade.DataError
        ' Handling DataError stops DataGridView from showing its default error dialog for cell
        ' format and parse failures.
        e.Cancel = False
    End Sub

    Private Sub FGrade_RowEnter(sender As Object, e As DataGridViewCellEventArgs) Handles FGrade.RowEnter
        ' Records the index of the last row entered, for use elsewhere in the class.
        nRowChange = e.RowIndex
    End Sub

    Private Sub FGrade_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles FGrade.PreviewKeyDown

        Select Case e.KeyCode
            Case Keys.Up

                With FGrade
                    If Not .CurrentRow Is Nothing Then
                        ' On the first row, Up moves focus to row 0 of dgHeader in the column with
                        ' the same name. This requires dgHeader to have a column named like each
                        ' FGrade column.
                        If (.CurrentRow.Index = 0) Then
                            dgHeader.CurrentCell = Nothing
                            Dim ColName = FGrade.Columns(FGrade.CurrentCell.ColumnIndex).Name
                            Dim ColIndex = dgHeader.Columns(ColName).Index
                            dgHeader.CurrentCell = dgHeader.Item(ColIndex, 0)
                            dgHeader.Focus()
                        End If
                    End If
                End With
        End Select

    End Sub

    Private Sub FGrade_Scroll(sender As Object, e As ScrollEventArgs) Handles FGrade.Scroll
        ' Only horizontal scrolling is mirrored, which keeps both grids' columns aligned while
        ' their rows scroll on their own.
        If e.ScrollOrientation = ScrollOrientation.VerticalScroll Then
            Exit Sub
        End If

        dgHeader.HorizontalScrollingOffset = e.NewValue

    End Sub

    Private Sub dgHeader_LostFocus(sender As Object, e As EventArgs) Handles dgHeader.LostFocus
        dgHeader.ClearSelection()
    End Sub

    Private Sub dgHeader_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles dgHeader.PreviewKeyDown
        Select Case e.KeyCode

            Case Keys.Down
                With dgHeader
                    ' Down from dgHeader's last row moves to FGrade's first row in the same-named
                    ' column, but only when FGrade has rows.
                    If (Not .CurrentRow Is Nothing And FGrade.Rows.Count > 0) Then
                        If .CurrentRow.Index = .Rows.Count - 1 Then
                            Dim ColName = dgHeader.Columns(dgHeader.CurrentCell.ColumnIndex).Name
                            Dim ColIndex = FGrade.Columns(ColName).Index
                            FGrade.CurrentCell = FGrade.Item(ColIndex, 0)
                            FGrade.Focus()
                        End If
                    End If
                End With
        End Select
    End Sub

    Private Sub dgHeader_Scroll(sender As Object, e As ScrollEventArgs) Handles dgHeader.Scroll
        If e.ScrollOrientation = ScrollOrientation.VerticalScroll Then
            Exit Sub
        End If
        FGrade.HorizontalScrollingOffset = e.NewValue
    End Sub

#End Region

#Region "Subs & Functions"

    ''' <summary>
    ''' The browse row's AgruparNr value names a control, and that control's Tag notify attribute
    ''' becomes the AgruparNr text. varA is never set, so the function returns False.
    ''' </summary>
    Private Function PosAgrupar(sender As Control, elem As XElement) As Boolean
        Dim varA As Boolean
        Dim varPosID As String = FBrowse.fgBrowse.CurrentRow.Cells("AgruparNr").FormattedValue
        Dim varID = XElement.Parse(Controls.Item(varPosID).Tag)

        Controls.Item("AgruparNr").Text = varID.@notify

        Return varA
    End Function

    ''' <summary>
    ''' Unchecks every checkbox named in argpos and returns True.
    ''' </summary>
    Private Function PosagDSM(sender As CheckBox, elem As XElement) As Boolean
        Dim varA As Boolean = True
        Dim varControls As String() = elem.@argpos.Split(",")

        For Each varCtrl As String In varControls
            DirectCast(Controls(varCtrl), CheckBox).Checked = False
        Next

        Return varA
    End Function

    Private Function PosContaBancariab(sender As TextBox, elem As XElement) As Boolean
        Dim varA As Boolean = True

        ' Keeps the account look-up row so VDBoleto can read BOFormaPagtoNr from it. PosCarteiraNr
        ' does the same for the carteira look-up.
        dtConta = dtTeclado

        Return varA
    End Function

    Private Function PosCarteiraNr(sender As TextBox, elem As XElement) As Boolean
        Dim varA As Boolean = True

        dtConta = dtTeclado

        Return varA
    End Function

    Private Sub PrintGrade()
        Dim varCell As DataGridViewCell = MeGrid.Grid.FirstDisplayedCellOf(FGrade)
        Dim varPrint As New AGEPrinter.AGEPrint

        varPrint.GridPrint = FGrade
        varPrint.GridTotal = dgHeader
        ' xmlGrade is read into an XmlNode because the printer takes the node's ChildNodes list.
        Dim varNode As System.Xml.XmlNode = New System.Xml.XmlDocument().ReadNode(xmlGrade.CreateReader())
        varPrint.xmlPrint = varNode.ChildNodes
        varPrint.RowTotal = 0
        varPrint.HeaderText = Me.Text
        varPrint.HPrint = Controls("HGrade").Text
        ' Uses the column of the first visible cell, or the first visible column when the grid
        ' has no displayed cell.
        Dim varCol As DataGridViewColumn = If(varCell IsNot Nothing, varCell.OwningColumn, MeGrid.Grid.VisibleColumnsOf(FGrade).FirstOrDefault)
        If varCol IsNot Nothing Then varPrint.ExitLoop = varCol.Name
        varPrint.InitPrint()
    End Sub

#End Region

    Private Sub cmdRecebido_Click(sender As Object, e As EventArgs) Handles cmdRecebido.Click
        getPesquisa("3")
    End Sub

    Private Sub cmdGeral_Click(sender As Object, e As EventArgs) Handles cmdGeral.Click
        Controls("Periodo").Text = ""
        ' Select Case True picks the first checked option. When neither date option is checked,
        ' the search uses EmitidoEm.
        Select Case True
            Case pDTEmissao.Checked
                Controls("Periodo").Text = "Emissao"
            Case pDTVencimento.Checked
                Controls("Periodo").Text = "Vencimento"
            Case Else
                Controls("Periodo").Text = "EmitidoEm"
        End Select
        getPesquisa("7")
    End Sub

    Private Sub cmdCancelado_Click(sender As Object, e As EventArgs) Handles cmdCancelado.Click
        getPesquisa("9")
    End Sub

    ''' <summary>
    ''' Called back by Receber once it finishes. Compromisso is saved and restored around the new
    ''' search so RowVisaoFind can reposition on the same title.
    ''' </summary>
    Private Sub RefazPesquisa(Hwnd As IntPtr)
        Dim vCompromisso = Compromisso
        getPesquisa(curVisao)
        Compromisso = vCompromisso
        RowVisaoFind()
    End Sub

    Private Sub cmdReceber_Click(sender As Object, e As EventArgs) Handles cmdReceber.Click
        If (FGrade.CurrentRow Is Nothing) Then
            Exit Sub
        End If

        ' Acts only when the grid has a ReceberNr column and the current row's value is not
        ' DBNull.
        If Not (FGrade.Columns("ReceberNr") Is Nothing) AndAlso Not IsDBNull(FGrade.CurrentRow.Cells("ReceberNr").Value) Then
            FGrade.Focus()

            SetCompromisso()
            ' Reuses an open Receber form. Otherwise a new one is created and shown under this
            ' form's owner.
            Dim vForm = (From x As Form In Application.OpenForms Where x.Name = Receber.Name).FirstOrDefault()

            If (vForm Is Nothing) Then
                vForm = New Receber
                vForm.Show(Me.Owner)
            End If

            ' A bare row tag means no callback attributes are set, unlike the agreement flow.
            Me.Tag = "<row />"
            vForm.Select()
            ' Order matters: the Receber form is reset first, then loaded with this title's value
            ' and installment, then told to call RefazPesquisa on this form.
            FormsMetodo("CancelInput", vForm, True)
            vForm.Controls("ReceberNr").Focus()
            FormsMetodo("GetReceber", vForm, Compromisso.Valor, Compromisso.Parcela)
            FormsMetodo("SetRelationCaller", vForm, Me.Handle, "RefazPesquisa", "")
            AGEControls.PositionForm(Me.Handle, vForm.Handle)

        End If

    End Sub

    Private Sub cmdAcordo_Click(sender As Object, e As EventArgs) Handles cmdAcordo.Click
        If popvlReceber() > 0 Then
            Dim vForm = (From x As Form In Application.OpenForms Where x.Name = Receber.Name).FirstOrDefault()

            If (vForm IsNot Nothing) Then
                ' Any open Receber is closed because the agreement runs in a new, modal instance.
                vForm.Close()
            End If

            ' The Tag names this form's methods that the Receber form uses as callbacks for the
            ' agreement.
            Me.Tag = "<row callback='RefazPesquisa' subject='Acordo' afterload='PopularAcordo' afterupdate='BaixarAcordos' />"

            vForm = New Receber
            vForm.ShowDialog(Me)
            vForm.Dispose()
            FGrade.Focus()
        End If

        ' The total is cleared whether or not the dialog was opened.
        vlReceber.Text = ""

    End Sub

    ''' <summary>
    ''' Fills the modal Receber form identified by Hwnd with the agreement's data. It copies and
    ''' looks up sale and collaborator, sets the document fields, and switches enabled controls.
    ''' Returns True.
    ''' </summary>
    Private Function PopularAcordo(Hwnd As IntPtr) As Boolean
        Dim vleInt As Form = Control.FromHandle(Hwnd)
        With vleInt

            For Each cmp In {"PVendaNr", "ColaboradorNr"}
                .Controls(CStr(cmp)).Text = Me.Controls(cmp).Text
            Next

            clsCtrls.TextGetCodigo(.Controls("PVendaNr"), XElement.Parse(.Controls("PVendaNr").Tag))
            clsCtrls.TextGetCodigo(.Controls("ColaboradorNr"), XElement.Parse(.Controls("ColaboradorNr").Tag))

            .Controls("Comprovante").Text = "Acordo"
            ' The agreement's document number must be new: its look-up (AcordoNr) fills and clears none of
            ' the fields set here, and a number that exists is refused (PosAcordoNr).
            Dim xeNr As XElement = XElement.Parse(.Controls("ComprovanteNr").Tag)
            xeNr.@getcodigo = "AcordoNr" : xeNr.@callfunction = "PosAcordoNr" : xeNr.@callfunctionx = ""
            .Controls("ComprovanteNr").Tag = xeNr.ToString
            clsCtrls.TextGetCodigo(.Controls("Comprovante"), XElement.Parse(.Controls("Comprovante").Tag))

            .Controls("ComprovanteDT").Text = Now.ToShortDateString

            ' Reads the total that popvlReceber stored before the dialog opened; cmdAcordo clears
            ' it only after the dialog closes.
            .Controls("ComprovanteVl").Text = vlReceber.Text

            .Controls("Referencia").Text = $"Não recebidos de {Controls("De").Text} à {Controls("Ate").Text}"

            ' Disables the controls from index 1 up to ComprovanteVl whose notify is "9", then
            ' enables those whose notify is "D.".
            clsCtrls.EnabledControls(clsForm.SelectControls(.Controls, 1, "ComprovanteVl", "notify", "9"), False)
            clsCtrls.EnabledControls(clsForm.SelectCtrls(vleInt.Controls, "notify", {"D."}), True)

        End With

        Return True
    End Function

End Class
