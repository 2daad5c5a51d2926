' Partial form code for a financial-flow view, with five jobs. It keeps the dialog's check options
' consistent, and a check can run a named follow-up method. Its search buttons validate the period
' and grouping, reload bank balances and run the search. It rolls up and colours the result table
' by account-code level. It lets the user drill into a grid cell's entries or collapse an account
' branch. The account-code mask in EPC.FConta is shared state: InitEstru sets it, and PivotSumNode
' and NivelContrai read it, so InitEstru must run first.
Imports AGEDeclares
Imports DBSQL.Funcs
Imports ETL.[Global]
Imports Keyb

Partial Public Class GestaoFinanceira
    Inherits System.Windows.Forms.Form


#Region " Controls "

#End Region

    ''' <summary>
    ''' Rebuilds option state around one clicked check. The checks that SelectCtrls picks by their
    ''' relation attribute, using the projeto and agrupa values from the dialog's Tag XML, are
    ''' unchecked and disabled whatever the sender's state. The rest of the work runs only when the
    ''' sender has just been checked.
    ''' </summary>
    Private Sub CheckVisao(sender As Galdenix.Check)
        Dim oDialog As Panel = Controls.Item("Dialog")
        ' The dialog's Tag must hold parseable XML; an attribute missing from it gives Nothing to
        ' xpGrid or xpAgrupa.
        Dim ex As XElement = New XElement(XElement.Parse(oDialog.Tag.ToString))
        Dim xpGrid As String = ex.@projeto
        Dim xpAgrupa As String = ex.@agrupa
        Dim check = OForm.Controls.SelectCtrls(oDialog.Controls.OfType(Of Galdenix.Check), "relation", False, xpGrid, xpAgrupa)
        For Each item As Galdenix.Check In check
            item.Checked = False
            item.Enabled = False
        Next

        If sender.Checked Then
            Dim xpAgreg As String = OForm.XETag.Attribute(sender, "relation")

            ' Options whose relation contains the sender's relation text behave like a radio
            ' group: checking one unchecks the others.
            Dim checks = oDialog.Controls.OfType(Of Galdenix.Check).Where(
                Function(c)
                    ' Options whose relation contains "xy" are never cleared here, nor the option clicked.
                    Return c IsNot sender And OForm.XETag.Attribute(c, "relation").Contains(xpAgreg) And Not OForm.XETag.Attribute(c, "relation").Contains("xy")
                End Function).ToList
            For Each item As Galdenix.Check In checks
                item.Checked = False
            Next

            Dim NotifyTag As String = OForm.XETag.Attribute(sender, "notify")
            ' The notify attribute holds colon-separated relation values. The checks they select
            ' are enabled, since sender.Checked is always True inside this branch.
            Dim NotifyCtrls = OForm.Controls.SelectCtrls(oDialog.Controls.OfType(Of Galdenix.Check), "relation", False, NotifyTag.Split(":"))
            For Each item As Galdenix.Check In NotifyCtrls
                item.Enabled = sender.Checked
            Next

            Dim sAfterClick As String = OForm.XETag.Attribute(sender, "afterclick")
            If sAfterClick <> "" Then
                ' The afterclick value names a private instance method, matched without regard to
                ' case. It must take no parameters and return Boolean, or CreateDelegate throws.
                ' PoscbRealizado, PoscbProjetado and PoscbAging have that shape. The returned
                ' Boolean is not used.
                Dim pInfo As System.Reflection.MethodInfo = Me.GetType.GetMethod(sAfterClick, Reflection.BindingFlags.Instance Or
                                                                                              Reflection.BindingFlags.NonPublic Or
                                                                                              Reflection.BindingFlags.IgnoreCase)
                Dim pAfter = CType([Delegate].CreateDelegate(GetType(Func(Of Boolean)), Me, pInfo), Func(Of Boolean))
                Dim ok = pAfter.Invoke
            End If
        End If

        ' Runs for both states, so buttons whose relation contains ".ba" are enabled on check and
        ' disabled on uncheck.
        Dim buttons = oDialog.Controls.OfType(Of Galdenix.Button).Where(Function(button) OForm.XETag.Attribute(button, "relation").Contains(".ba")).ToList
        For Each ch As Galdenix.Button In buttons
            ch.Enabled = sender.Checked
        Next
    End Sub

    ''' <summary>
    ''' Radio-group behaviour without the other resets: when the sender is checked, other checks
    ''' whose relation contains its relation are unchecked. Those whose relation contains "_" are
    ''' exempt. Unchecking does nothing.
    ''' </summary>
    Private Sub CheckRelations(sender As Galdenix.Check)
        Dim oDialog As Panel = Controls.Item("Dialog")
        If sender.Checked Then
            Dim xpAgreg As String = OForm.XETag.Attribute(sender, "relation")

            Dim checks = oDialog.Controls.OfType(Of Galdenix.Check).Where(
                Function(c)
                    Return c IsNot sender And OForm.XETag.Attribute(c, "relation").Contains(xpAgreg) And Not OForm.XETag.Attribute(c, "relation").Contains("_")
                End Function).ToList
            For Each item As Galdenix.Check In checks
                item.Checked = False
            Next
        End If
    End Sub

    ''' <summary>
    ''' Sets the account-code mask that PivotSumNode and NivelContrai split on dots. Visao is
    ''' compared as a number after implicit conversion. Values 0, 1 and 4 take the mask from
    ''' drPersonal, 2 and 3 share one fixed mask, and any other value leaves the previous mask in
    ''' place.
    ''' </summary>
    Private Sub InitEstru(Visao As String)
        If Visao = 0 Then
            EPC.FConta = drPersonal("2002")
        ElseIf Visao = 1 Then
            EPC.FConta = drPersonal("2010")
        ElseIf Visao = 4 Then
            EPC.FConta = drPersonal("2000")
        ElseIf Visao = 3 Then
            EPC.FConta = "X.######.########"
        ElseIf Visao = 2 Then
            EPC.FConta = "X.######.########"
        End If
    End Sub

    ''' <summary>
    ''' Rolls leaf-account values up into their parent rows and colours the first two levels. dtNode
    ''' rows must be in the same order as FGrade rows, because one index addresses both.
    ''' </summary>
    Private Sub PivotSumNode(dtNode As DataTable, nColIni As Integer, eColor As XElement)
        Dim nRowCount As Integer = dtNode.Rows.Count - 1
        ' A search with no rows has nothing to roll up or colour.
        If nRowCount < 0 Then Exit Sub
        ' alen holds the cumulative prefix length of each level, dots included. For
        ' "X.######.########" the segment lengths 1, 6 and 8 give alen = 1, 8 and 17, and 17 is
        ' also the full mask length.
        Dim Sintetica = EPC.FConta.Split(".")
        Dim alen(Sintetica.Count - 1) As String
        alen(0) = Sintetica(0).Length
        For ix As Integer = 1 To Sintetica.Count - 1
            alen(ix) = alen(ix - 1) + Sintetica(ix).Length + 1
        Next

        Dim XColor = eColor.Element("INivel")
        FGrade.Rows(0).DefaultCellStyle.BackColor = ColorTranslator.FromHtml(XColor.Attribute("BackColor").Value)
        FGrade.Rows(0).DefaultCellStyle.ForeColor = ColorTranslator.FromHtml(XColor.Attribute("ForeColor").Value)

        ' Walks from the bottom up to row 1, so row 0 is never a source. Only full-length rows add
        ' values, and each adds directly into every ancestor whose mask segment isn't "X".
        ' Intermediate rows are never added upward, so nothing is counted twice. With the mask
        ' above, a 17-character code adds into its 8-character prefix row only, because segment 0
        ' is "X".
        For xi As Integer = nRowCount To 1 Step -1
            If dtNode.Rows(xi)("ContaContabil").ToString.Length = EPC.FConta.Length Then
                For ixSint As Integer = Sintetica.Count - 2 To 0 Step -1
                    If Sintetica(ixSint) <> "X" Then
                        ' Precondition: a row whose code equals the prefix must exist, since
                        ' Rows(0) is read unchecked.
                        Dim Rows = dtNode.Select("ContaContabil='" & dtNode.Rows(xi)("ContaContabil").ToString.Substring(0, alen(ixSint)) & "'")
                        For ixCol As Integer = nColIni To dtNode.Columns.Count - 1
                            ' A null leaf cell is skipped. A null ancestor cell takes the leaf
                            ' value instead of adding to DBNull.
                            If Not IsDBNull(dtNode.Rows(xi)(ixCol)) Then
                                If IsDBNull(Rows(0)(ixCol)) Then
                                    Rows(0)(ixCol) = dtNode.Rows(xi)(ixCol)
                                Else
                                    Rows(0)(ixCol) += dtNode.Rows(xi)(ixCol)
                                End If
                            End If
                        Next
                    End If
                Next


            ElseIf dtNode.Rows(xi)("ContaContabil").ToString.Length = alen(0) Then
                ' Rows as long as the first segment get first-level colours. Leaf rows match the
                ' first branch, so they keep the default style.
                FGrade.Rows(xi).DefaultCellStyle.BackColor = ColorTranslator.FromHtml(XColor.Attribute("BackColor").Value)
                FGrade.Rows(xi).DefaultCellStyle.ForeColor = ColorTranslator.FromHtml(XColor.Attribute("ForeColor").Value)
            ElseIf alen.Length > 1 AndAlso dtNode.Rows(xi)("ContaContabil").ToString.Length = alen(1) Then
                ' Second-level colours. The alen.Length guard in the condition stops a
                ' single-segment mask from reading alen(1).
                Dim XSecColor = eColor.Element("IINivel")
                FGrade.Rows(xi).DefaultCellStyle.BackColor = ColorTranslator.FromHtml(XSecColor.Attribute("BackColor").Value)
                FGrade.Rows(xi).DefaultCellStyle.ForeColor = ColorTranslator.FromHtml(XSecColor.Attribute("ForeColor").Value)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reloads dtSaldos from the BancoSaldo query and puts a total row at index 0. The total row's
    ''' Saldo drives the balance label.
    ''' </summary>
    Private Sub BuscaSaldo()
        Dim QSQL = GetQuery(Name, "GestaoFinanceira", "BancoSaldo")
        ' An empty query leaves the table and the label as they were.
        If QSQL(0) = "" Then Exit Sub
        dtSaldos.Rows.Clear()
        Using da As New SqlClient.SqlDataAdapter(QSQL(0), SQLConnect)
            da.Fill(dtSaldos)
        End Using
        dtSaldos.Rows.InsertAt(dtSaldos.NewRow, 0)
        For Each col As String In {"Saldo", "Credito", "Vinculado", "Emitido", "Disponivel"}
            Dim valor As Decimal = 0
            ' The Not Banco Is Null filter excludes the new total row, whose Banco is still null.
            ' With no matching rows Compute returns DBNull, TryParse fails and the total stays 0.
            Decimal.TryParse(dtSaldos.Compute("Sum([" & col & "])", "Not Banco Is Null").ToString, valor)
            dtSaldos.Rows(0).Item(col) = valor
        Next
        dtSaldos.Rows(0).Item("Banco") = "Saldo Banco/Contas(s)"

        ' Shown to two decimals, red when negative and green otherwise, zero included.
        Dim vSaldo As Decimal = dtSaldos.Rows(0).Item("Saldo")
        With Controls.Item("Dialog")
            .Controls.Item("lSaldo").Text = FormatNumber(vSaldo, 2)
            If vSaldo < 0 Then
                .Controls.Item("lSaldo").ForeColor = Color.FromArgb(217, 0, 0)
            Else
                .Controls.Item("lSaldo").ForeColor = Color.FromArgb(0, 140, 35)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Returns True only when every check passes. Otherwise it shows one message and returns False.
    ''' Focus goes to the offending field, or to the grid on success.
    ''' </summary>
    Private Function VDIntervalos(sender As Galdenix.Button) As Boolean
        Dim oDialog As Control = Controls.Item("Dialog")
        Dim EmptyTotal As Boolean

        Dim chAgreg As New List(Of Galdenix.Check)
        chAgreg.Add(oDialog.Controls.Item("Dia"))
        chAgreg.Add(oDialog.Controls.Item("Semana"))
        chAgreg.Add(oDialog.Controls.Item("Mes"))

        EmptyTotal = chAgreg.All(Function(x)
                                     Return Not x.Checked
                                 End Function)

        Dim Fail As Boolean = False
        Dim AutoFocus As IntPtr = FGrade.Handle

        ' An aging search covers a single day: the end date is overwritten with the start date
        ' before any check runs.
        If CType(oDialog.Controls.Item("cbAging"), Galdenix.Check).Checked Then
            oDialog.Controls.Item("Ate").Text = oDialog.Controls.Item("De").Text
        End If

        ' Select Case True takes only the first case that is true, so the checks run in this
        ' order. Missing grouping, missing dates and reversed dates are reported before the
        ' projected, realized or range-length rules.
        Select Case True
            Case EmptyTotal = True
                MessageBox.Show("Necessário informar um agrupamento" & vbCr & "Mês, Semana ou Dia", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                AutoFocus = oDialog.Controls.Item("Mes").Handle


            Case oDialog.Controls.Item("De").Text = ""
                MessageBox.Show("Necessário informar período inicial", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                AutoFocus = oDialog.Controls.Item("De").Handle

            ' Aging is excluded here because its end date was just copied from the start date, and
            ' an empty start date is caught one case earlier.
            Case oDialog.Controls.Item("Ate").Text = "" And Not CType(oDialog.Controls.Item("cbAging"), Galdenix.Check).Checked
                MessageBox.Show("Necessário informar período final", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                AutoFocus = oDialog.Controls.Item("Ate").Handle

            Case DateDiff("d", CDate(oDialog.Controls.Item("De").Text), CDate(oDialog.Controls.Item("Ate").Text)) < 0
                MessageBox.Show("Data Final dever maior ou igual a inicial.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                AutoFocus = oDialog.Controls.Item("De").Handle

            ' Today is compared at midnight, so a projected start equal to today is accepted.
            Case CType(oDialog.Controls.Item("cbProjetado"), Galdenix.Check).Checked And CDate(oDialog.Controls.Item("De").Text) < CDate(Now.ToShortDateString)
                MessageBox.Show("Fluxo Projetado não pode ter período inicial menor que hoje.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                AutoFocus = oDialog.Controls.Item("De").Handle

            Case CType(oDialog.Controls.Item("cbRealizado"), Galdenix.Check).Checked And CDate(oDialog.Controls.Item("Ate").Text) > CDate(Now.ToShortDateString)
                MessageBox.Show("Fluxo Realizado não pode ter período final maior que hoje.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                AutoFocus = oDialog.Controls.Item("Ate").Handle

            ' Only the first checked of Dia, Semana and Mes sets the limit. For example,
            ' 01/01/2024 to 31/12/2024 is 365 days and passes, while ending 01/01/2025 gives 366
            ' and is rejected.
            Case CType(oDialog.Controls.Item("Dia"), Galdenix.Check).Checked
                If DateDiff("d", CDate(oDialog.Controls.Item("De").Text), CDate(oDialog.Controls.Item("Ate").Text)) > 365 Then
                    MessageBox.Show("Limite de dias = 365", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                    AutoFocus = oDialog.Controls.Item("De").Handle
                Else
                    Fail = True
                End If

            Case CType(oDialog.Controls.Item("Semana"), Galdenix.Check).Checked
                ' DateDiff "ww" counts calendar-week boundaries crossed, not elapsed days divided
                ' by seven.
                If DateDiff("ww", CDate(oDialog.Controls.Item("De").Text),
                            CDate(oDialog.Controls.Item("Ate").Text)) > 48 Then
                    MessageBox.Show("Limite de semanas = 48", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                    AutoFocus = oDialog.Controls.Item("De").Handle
                Else
                    Fail = True
                End If

            Case CType(oDialog.Controls.Item("Mes"), Galdenix.Check).Checked
                ' Counts month boundaries: January 2020 to January 2025 is 60 and passes, and
                ' February 2025 is 61 and is rejected.
                If DateDiff("m", CDate(oDialog.Controls.Item("De").Text),
                            CDate(oDialog.Controls.Item("ate").Text)) > 60 Then
                    MessageBox.Show("Limite de meses = 60", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                    AutoFocus = oDialog.Controls.Item("De").Handle
                Else
                    Fail = True
                End If

            Case Else
                Fail = True
        End Select

        Control.FromHandle(AutoFocus).Focus()
        Return Fail
    End Function

    ''' <summary>
    ''' Follow-up for the realized option: the start date is cleared, the end date is today, and Mes
    ''' is checked if no grouping is chosen.
    ''' </summary>
    Private Function PoscbRealizado() As Boolean
        With Controls.Item("Dialog")
            .Controls.Item("De").Text = ""
            .Controls.Item("Ate").Text = Now.ToShortDateString

            Dim chAgreg As New List(Of Galdenix.Check)
            chAgreg.Add(.Controls.Item("Dia"))
            chAgreg.Add(.Controls.Item("Semana"))
            chAgreg.Add(.Controls.Item("Mes"))

            Dim EmptyTotal As Boolean = chAgreg.All(Function(x)
                                                        Return Not x.Checked
                                                    End Function)

            If EmptyTotal Then
                CType(.Controls.Item("Mes"), Galdenix.Check).Checked = True
            End If
        End With
        Return True
    End Function

    ''' <summary>
    ''' Follow-up for the projected option: the start date is today, the end date is cleared,
    ''' cbPTitulo is checked, and Mes is checked if no grouping is chosen.
    ''' </summary>
    Private Function PoscbProjetado() As Boolean
        With Controls.Item("Dialog")
            .Controls.Item("De").Text = Now.ToShortDateString
            .Controls.Item("Ate").Text = ""
            CType(.Controls.Item("cbPTitulo"), Galdenix.Check).Checked = True

            Dim chAgreg As New List(Of Galdenix.Check)
            chAgreg.Add(.Controls.Item("Dia"))
            chAgreg.Add(.Controls.Item("Semana"))
            chAgreg.Add(.Controls.Item("Mes"))

            Dim EmptyTotal As Boolean = chAgreg.All(Function(x)
                                                        Return Not x.Checked
                                                    End Function)

            If EmptyTotal Then
                CType(.Controls.Item("Mes"), Galdenix.Check).Checked = True
            End If
        End With
        Return True
    End Function

    ''' <summary>
    ''' Follow-up for aging: both dates are set to today and Dia is checked, matching the single-day
    ''' range that VDIntervalos enforces.
    ''' </summary>
    Private Function PoscbAging() As Boolean
        With Controls.Item("Dialog")
            .Controls.Item("De").Text = Now.ToShortDateString
            .Controls.Item("Ate").Text = Now.ToShortDateString
            CType(.Controls.Item("Dia"), Galdenix.Check).Checked = True
        End With
        Return True
    End Function

#Region " BrowseGrid "

    ''' <summary>
    ''' Opens the entries behind the current grid cell. It builds a period filter from the column
    ''' header and passes that filter and the row's account code through the Periodo and
    ''' ContaContabil controls.
    ''' </summary>
    Private Sub brwLancamentos()
        ' Weekly grouping has no drill-down.
        If CType(Controls.Item("Dialog").Controls.Item("Semana"), Galdenix.Check).Checked Then Exit Sub
        Dim nRow As Integer = FGrade.CurrentCell.RowIndex
        Dim nCol As Integer = FGrade.CurrentCell.ColumnIndex

        ' The header text loses its "/" and "-" separators and is quoted for use in SQL.
        Dim Periodo As String = "'" & dgHeader.Columns(nCol).HeaderText.ToString.Replace("/", "").Replace("-", "") & "'"

        Dim WherePeriodo As String = ""
        ' With neither Mes nor Dia checked, WherePeriodo stays empty.
        Select Case True
            Case CType(Controls.Item("Dialog").Controls.Item("Mes"), Galdenix.Check).Checked
                WherePeriodo = "concat(Month(BMV.Compensacao),Year(BMV.Compensacao))=" & Periodo

            Case CType(Controls.Item("Dialog").Controls.Item("Dia"), Galdenix.Check).Checked
                WherePeriodo = "BMV.Compensacao=" & Periodo

        End Select

        Controls.Item("Periodo").Text = WherePeriodo
        Controls.Item("ContaContabil").Text = FGrade.CurrentRow.Cells("ContaContabil").FormattedValue

        ' Num.Brw is set only for the BackDoor call and then restored, so its previous value is
        ' kept.
        Dim oldBrw As Boolean = Num.Brw
        Num.Brw = True
        FBrowse.BackDoor(Controls.Item("Periodo"), Me.Handle)

        FBrowse.Dispose()
        Num.Brw = oldBrw

        '*** DataGrid Selelect
        FGrade.Focus()
        FGrade.CurrentCell.Selected = True
    End Sub

#End Region

    Private Sub SendPanels(sender As Galdenix.Button)
    End Sub

    ''' <summary>
    ''' Moves focus to the header caption so the dialog fields lose focus before they are validated.
    ''' A failed validation stops before balances or search run.
    ''' </summary>
    Private Function GetFinanceiro(sender As Galdenix.Button) As Boolean
        Controls.Item("Header").Controls.Item("lbCaption").Focus()

        If VDIntervalos(sender) Then
            Cursor = Cursors.WaitCursor

            ' Balances are reloaded before GetPesquisa runs the search for the chosen view.
            BuscaSaldo()
            GetPesquisa(sender)

            Cursor = Cursors.Default
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same pipeline as GetFinanceiro, plus a call to SendPanels, whose body is empty.
    ''' </summary>
    Private Function GetGerencial(sender As Galdenix.Button) As Boolean
        Controls.Item("Header").Controls.Item("lbCaption").Focus()
        If VDIntervalos(sender) Then
            Cursor = Cursors.WaitCursor
            BuscaSaldo()
            GetPesquisa(sender)
            SendPanels(sender)
            Cursor = Cursors.Default
            Return True
        Else
            Return False
        End If
    End Function

    Private Function GetProjeto(sender As Galdenix.Button) As Boolean
        Controls.Item("Header").Controls.Item("lbCaption").Focus()
        If VDIntervalos(sender) Then
            Cursor = Cursors.WaitCursor
            BuscaSaldo()
            GetPesquisa(sender)
            SendPanels(sender)
            Cursor = Cursors.Default
            Return True
        Else
            Return False
        End If
    End Function

    Private Function GetColaborador(sender As Galdenix.Button) As Boolean
        Controls.Item("Header").Controls.Item("lbCaption").Focus()
        If VDIntervalos(sender) Then
            Cursor = Cursors.WaitCursor
            BuscaSaldo()
            GetPesquisa(sender)
            SendPanels(sender)
            Cursor = Cursors.Default
            Return True
        Else
            Return False
        End If
    End Function

    Private Function GetCDC(sender As Galdenix.Button) As Boolean
        Controls.Item("Header").Controls.Item("lbCaption").Focus()
        If VDIntervalos(sender) Then
            Cursor = Cursors.WaitCursor
            BuscaSaldo()
            GetPesquisa(sender)
            SendPanels(sender)
            Cursor = Cursors.Default
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Collapses the branch under the current row by hiding every row whose code starts with that
    ''' row's code and a dot. A leaf row, whose code is as long as the mask, changes nothing.
    ''' </summary>
    Private Function NivelContrai(sender As Galdenix.Button) As Boolean
        With FGrade
            If .CurrentRow.Cells("ContaContabil").FormattedValue.ToString.Length <> EPC.FConta.Length Then
                Dim ContaContabil As String = .CurrentRow.Cells("ContaContabil").FormattedValue
                Dim nCol As Integer = .CurrentCell.ColumnIndex

                Dim Sintetica = EPC.FConta.Split(".")

                ' Hides the rows below the selected account (their code starts with it and a dot),
                ' leaving the selected row visible.
                Dim linhas = FGrade.Rows.Cast(Of Object).Select(Function(r) CType(r, DataGridViewRow)) _
                            .Where(Function(r) Not r.Cells("ContaContabil").Value.Equals(ContaContabil) And
                                 r.Cells("ContaContabil").FormattedValue.ToString.StartsWith(ContaContabil & ".")).ToList
                For Each item As DataGridViewRow In linhas
                    item.Visible = False
                Next

                ' RepaintNode gets the first segment's length, then the columns are resized and
                ' FindConta reselects the collapsed account in the same column.
                RepaintNode(Sintetica(0).Length)
                ResizeCol()
                FindConta(ContaContabil, nCol)
            End If
        End With
        ' Always True, whether or not a branch was collapsed.
        Return True
    End Function



End Class
