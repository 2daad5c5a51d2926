' Reconciles a bank account's movements: Header holds bank and account, Dialog holds filters,
' balances and user stamps, and Result shows the FGrade detail grid above the dgHeader totals
' grid. GetPesquisa turns the filled filters into a search key, loads its stored query and JSON
' settings into clsPesquisa, fills dtPesquisa and rebuilds both grids, either by plain cloning or
' pivoted by SpanColumns. Buttons then compensate, reverse, recalculate, close a period or edit
' history, each write inside a SqlTransaction on ETL.Global.SQLConnect that rolls back on any
' exception. Load needs SetComps first, since the write code uses the operation type numbers it
' reads.
Imports DBSQL
Imports Galdenix
Imports MeGrid
Imports Newtonsoft.Json
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Reflection
Imports System.Windows

Public Class Conciliacao
    ''' <summary>
    ''' Last key pressed in either grid, stored by DG_KeyDown on every KeyDown of FGrade or
    ''' dgHeader.
    ''' </summary>
    Dim keyDirection As Keys
    Dim WColResize As Integer = 0
    ''' <summary>
    ''' Caption label above the result grid; Load stores its parent's starting height in the label's
    ''' defaultvalue tag attribute, so GetPesquisa starts each height fit from that value instead of
    ''' from the last fitted height.
    ''' </summary>
    Dim HGrade As Label
    ''' <summary>
    ''' Grid row index remembered by FilterTable when it applies a filter and restored when the
    ''' filter is removed; GetPesquisa resets it to 0 on every search.
    ''' </summary>
    Dim nRowSelect As Integer = 0
    ''' <summary>
    ''' Search key built by GetPesquisa: optional group number and underscore, the summed qnumber of
    ''' the filled filters, then a period letter, e.g. "4_10W". It is emptied when no stored query
    ''' matches, and SpanColumns reads its first two characters.
    ''' </summary>
    Dim nPesquisa As String = ""
    ''' <summary>
    ''' Current result table bound to FGrade; its DefaultView carries the user's filter and sort,
    ''' and GetCompensaoFutura borrows it for pending movements before any search.
    ''' </summary>
    Dim dtPesquisa As New DataTable
    ''' <summary>
    ''' Chart data cache filled by IChart; while it holds tables IChart just shows the panel, and
    ''' each search replaces it with an empty set so the charts are rebuilt.
    ''' </summary>
    Dim dsChart As New DataSet
    Dim pathExcel As String = ""
    ''' <summary>
    ''' Settings of the current search (caption, layout, span, totals rows, hidden and frozen
    ''' columns, enabled buttons, sort tie-breaker), replaced by the JSON stored with each query
    ''' definition.
    ''' </summary>
    Dim clsPesquisa As New AGEClass.AGEPGestaoNF
    Dim clsQuery As New AGEClass.AGEQuery
    Dim clsPerson As New Comercial.PVPerson
    Dim FGrade As MeGrid.Grid
    Dim dgHeader As MeGrid.Grid
    ''' <summary>
    ''' Shared tooltip provider for the grid caption and the sort buttons.
    ''' </summary>
    Dim TTForm As New ToolTip
    ''' <summary>
    ''' Operation type numbers of 'Estorno Crédito' and 'Estorno Débito', read by SetComps and
    ''' written into reversal rows by EstornoO and EstornoOD.
    ''' </summary>
    Dim EstornoTPC As Integer = 0
    Dim EstornoTPD As Integer = 0
    ''' <summary>
    ''' Operation type of 'Tarifa Bancária'; CompensaLancamento does not mark titles compensated for
    ''' movements of this type.
    ''' </summary>
    Dim OPTarifa As Integer
    ''' <summary>
    ''' Title type of 'Abatimento', excluded by ShowEstornar when looking for a later paid balance
    ''' installment.
    ''' </summary>
    Dim TTAbatimento As Integer
    ''' <summary>
    ''' Compensation form model, read from the XML folder on the first ShowCompensar that gets past
    ''' its checks and reused afterwards.
    ''' </summary>
    Dim xeCompensa As XElement
    ''' <summary>
    ''' Export settings, rebuilt on each ExportExcel call.
    ''' </summary>
    Dim xeExcel As XElement
    Dim ColorDown As Color

    ''' <summary>
    ''' Adds one extended window style bit to the styles produced by the base form; the Or keeps
    ''' every base style intact.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or &H2000000
            Return cp
        End Get
    End Property

#Region "Teclas"
    ''' <summary>
    ''' Function keys F1 to F11 go to TeclasAcao and are consumed. The range test works on the raw
    ''' key value, so a modified key such as Shift+F3 (the Shift flag added to F3) lies above F11
    ''' and falls through to the base handling. Backspace matches an empty case and reaches the base
    ''' call unchanged.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Select Case True

            Case (Keys.F1 <= keyData And keyData <= Keys.F11)
                TeclasAcao(keyData)
                Return True

            Case keyData = Keys.Back

            ' Tab from a Button or TextBox jumps to the control named in its tabfocus tag
            ' attribute, searched recursively under the same parent; without that attribute Tab
            ' keeps its normal behaviour.
            Case keyData = Keys.Tab
                Dim ctr As Control = Control.FromHandle(msg.HWnd)
                Select Case ctr.GetType
                    Case GetType(Button), GetType(TextBox)
                        Dim sTab As String = OForm.XETag.Attribute(ctr, "tabfocus")

                        If sTab <> "" Then
                            Dim xtr As Control = ctr.Parent.Controls.Find(sTab, True).FirstOrDefault
                            xtr.Focus()
                            Return True
                        End If
                End Select
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' F3 resets the screen through CancelInput, and F11 acts only while a debugger is attached.
    ''' Other keys in the F1 to F11 range do nothing here but are still consumed by ProcessCmdKey.
    ''' </summary>
    Private Sub TeclasAcao(Tecla As Keys)
        Select Case Tecla
            Case Keys.F3
                CancelInput()
            Case Keys.F11
                If Debugger.IsAttached Then
                    Dim xfrm As New ETL.Programador
                    xfrm.Controls("DDE").Text = Name & "," & Name & ","
                End If

        End Select
    End Sub
    ''' <summary>
    ''' Enables the Estornar button for a row only if it is compensated (OPCompensacao non-zero),
    ''' not yet reversed (OPEstorno not positive) and not itself a reversal (Operacao text not
    ''' starting with "Estorno"). These are the same row tests ShowEstornar makes before reversing.
    ''' Header row events (index -1) are ignored.
    ''' </summary>
    Private Sub DG_RowEnter(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex > -1 Then
            Dim bEstorno As Boolean = True
            Dim bt As Control = Controls("Result").Controls("Botoeira")


            Select Case True
                Case FGrade.Rows(e.RowIndex).Cells("OPCompensacao").Value = 0
                    bEstorno = False
                Case FGrade.Rows(e.RowIndex).Cells("OPEstorno").Value > 0
                    bEstorno = False
                Case FGrade.Rows(e.RowIndex).Cells("Operacao").FormattedValue.ToString.StartsWith("Estorno")
                    bEstorno = False
            End Select

            bt.Controls("Estornar").Enabled = bEstorno
            bt = Nothing
        End If
    End Sub

#End Region
    ''' <summary>
    ''' On each activation, passes this form's handle as an integer to SetWindowText for the window
    ''' whose handle sits in the first row of tbForms. It then sets the six menu button flags with
    ''' only the third on; FormClosed sets them all to zero.
    ''' </summary>
    Private Sub Conciliacao_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        Dim hwnd As IntPtr = tbForms.Rows(0)(0)
        AGEDeclares.SetWindowText(hwnd, CInt(Me.Handle))
        MenuBotoes(0, 0, 1, 0, 0, 0)
    End Sub
    ''' <summary>
    ''' Setup runs in a fixed order: XESeletor prepares the controls and SetComps reads the
    ''' operation type numbers, and either failing closes the form before anything else runs.
    ''' </summary>
    Private Sub Conciliacao_Load(sender As Object, e As EventArgs) Handles Me.Load

        If OForm.Funcs.XESeletor(Controls, Me.Name.ToString) = False Then Me.Close() : Exit Sub
        If SetComps() = False Then Me.Close() : Exit Sub

        SetUSer()
        OForm.ext.ClassInit(clsPesquisa)


        ' The grids are found by name anywhere under the form; most later methods use these
        ' fields, so they must be set before GetCompensaoFutura or any search.
        FGrade = Me.Controls.Find("FGrade", True).FirstOrDefault
        dgHeader = Me.Controls.Find("dgHeader", True).FirstOrDefault
        AddHandler dgHeader.LostFocus, AddressOf DG_LostFocus
        AddHandler dgHeader.KeyDown, AddressOf DG_KeyDown
        AddHandler FGrade.KeyDown, AddressOf DG_KeyDown

        HGrade = Me.Controls.Find("HGrade", True).FirstOrDefault
        ' Stores the starting height of HGrade's parent so GetPesquisa can fit the visible height
        ' from it after each search.
        OForm.XETag.SetAttribute(HGrade, "defaultvalue", HGrade.Parent.Height)

        ' Pending future movements are compensated at once, before the user searches.
        GetCompensaoFutura()

        ' Moves focus to the first tab stop after the Header panel.
        Me.SelectNextControl(Me.Controls("Header"), True, True, True, True)

    End Sub
    ''' <summary>
    ''' Removes the highlight when a grid loses focus; GetPesquisa also calls it on dgHeader so the
    ''' totals grid starts unselected.
    ''' </summary>
    Private Sub DG_LostFocus(sender As Object, e As EventArgs)
        DirectCast(sender, Grid).ClearSelection()
    End Sub
    ''' <summary>
    ''' Opens the generic browser styled by the GridStyle label's XML tag. The outcome comes back
    ''' through the sender's Tag, whose Browse element's choice attribute is "true" when the user
    ''' picked a row.
    ''' </summary>
    Private Function ShowBrowse(sender As System.Windows.Forms.Control) As Boolean
        Dim xeGrid As New XElement(XElement.Parse(DirectCast(Controls("GridStyle"), Label).Tag))

        Dim frm As New ETL.ETLBrowse With {.ShowInTaskbar = False}
        frm.ShowBrowse(sender, xeGrid, Nothing)
        frm.Dispose()
        Dim xeCtr As New XElement(XElement.Parse(sender.Tag.ToString))
        Return xeCtr.Element("Browse").Attribute("choice").Value = "true"
    End Function
    Private Function BindBool(sender As Check) As Boolean
        OForm.Controls.BindPropBool(sender)
        Return True
    End Function
    Private Sub DG_KeyDown(sender As Object, e As KeyEventArgs)
        keyDirection = e.KeyData
    End Sub
    ''' <summary>
    ''' Returns the screen to its loaded state, clears the status text and focuses the last visible,
    ''' enabled tab-stop control in Header. It then writes the current user number back into
    ''' UsuarioNr.
    ''' </summary>
    Private Sub CancelInput()
        MomentoCarga()
        Controls("Dialog").Controls("Display").Text = ""
        Me.Controls("Header").Controls.OfType(Of Control).LastOrDefault(Function(c) c.Visible And c.Enabled And c.TabStop).Focus()
        Controls("Dialog").Controls("UsuarioNr").Text = AGEDeclares.EPC.UserNr
    End Sub
    Private Sub MomentoCarga()
        OForm.ext.LoadMoment(Me, True)
    End Sub
    ''' <summary>
    ''' Clears the global error list, then closes; the cleanup happens in FormClosed.
    ''' </summary>
    Private Function MeClose(sender As Button) As Boolean
        ETL.Global.FError.Clear()
        Me.Close()
        Return True
    End Function
    ''' <summary>
    ''' Teardown order: drop the form's stored query, detach the focused control's handlers, release
    ''' the background image and clipboard, switch the menu buttons off, dispose, then call
    ''' ExitForm. An error from CheckExitForm is swallowed, so it does not stop the remaining steps.
    ''' </summary>
    Private Sub Conciliacao_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        OForm.Funcs.DelFormquery(Name.ToString)
        Try
            CheckExitForm()
        Catch ex As Exception

        End Try
        BackgroundImage = Nothing
        My.Computer.Clipboard.Clear()
        MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub
    ''' <summary>
    ''' Detaches the shared text handlers from a focused TextBox, so leaving it during disposal does
    ''' not run them. A grid editing control instead cancels and then ends its edit, discarding the
    ''' pending value. Nothing happens when no control has focus.
    ''' </summary>
    Private Sub CheckExitForm()
        If ActiveControl Is Nothing Then Exit Sub

        Select Case ActiveControl.GetType
            Case GetType(TextBox)
                RemoveHandler ActiveControl.Leave, AddressOf OForm.Funcs.TextLeave
                RemoveHandler ActiveControl.Validating, AddressOf OForm.Funcs.TextValidating
                RemoveHandler ActiveControl.Validated, AddressOf OForm.Funcs.TextValidated

            Case GetType(DataGridViewTextBoxEditingControl)
                DirectCast(ActiveControl, DataGridViewTextBoxEditingControl).EditingControlDataGridView.CancelEdit()
                DirectCast(ActiveControl, DataGridViewTextBoxEditingControl).EditingControlDataGridView.EndEdit()

            Case Else

        End Select

    End Sub
    ''' <summary>
    ''' Scores the active filters: each TextBox or Check in Header and Dialog with a positive
    ''' qnumber tag attribute adds that number when filled or checked. With nAcao 0 it returns the
    ''' sum, e.g. a filled TextBox with qnumber 2 plus a checked Check with qnumber 8 gives "10".
    ''' With any other nAcao it returns their names, e.g. "BancoNr,Dia,", which are used for
    ''' logging.
    ''' </summary>
    Private Function NumberQuery(Optional nAcao As Integer = 0) As String
        Dim nRet As String
        Dim nQuery As Double = 0
        Dim sRet As String = ""

        Dim Lst As List(Of Control) = Controls("Header").Controls.OfType(Of Control).Concat(Controls("Dialog").Controls.OfType(Of Control)).ToList
        ' Ordering by the parent panel's TabIndex and then the control's keeps the returned name
        ' list in a stable screen order.
        For Each ctr As Control In Lst.Where(Function(c As Control) Val(OForm.XETag.Attribute(c, "qnumber")) > 0).OrderBy(Function(c As Control) c.Parent.TabIndex).ThenBy(Function(c As Control) c.TabIndex)
            Dim xe As XElement = XElement.Parse(ctr.Tag)
            Select Case True
                Case TypeOf ctr Is TextBox
                    If ctr.Text <> "" Then
                        nQuery += Val(xe.@qnumber)
                        sRet &= ctr.Name & ","
                    End If

                Case TypeOf ctr Is Check
                    If DirectCast(ctr, Check).Checked Then
                        nQuery += Val(xe.@qnumber)
                        sRet &= ctr.Name & ","
                    End If

            End Select

        Next

        ' IIf evaluates both values; only the one matching nAcao is returned.
        nRet = IIf(nAcao = 0, CStr(nQuery), sRet)
        Return nRet
    End Function

    ''' <summary>
    ''' Turns a comma-separated list of control names into controls found anywhere on the form,
    ''' dropping names that match nothing; the result feeds CtrlsParameters to build SQL parameters.
    ''' </summary>
    Private Function CreateListControl(Ctrs As String) As List(Of Control)
        Dim aCtrs As String() = Ctrs.Split(",")
        Dim LstRet As New List(Of Control)
        For Each sCtr As String In aCtrs
            Dim Ctr As Control = Me.Controls.Find(sCtr, True).FirstOrDefault
            If Ctr IsNot Nothing Then
                LstRet.Add(Ctr)
            End If
        Next
        Return LstRet
    End Function

#Region "Pesquisa"
    ''' <summary>
    ''' Runs a search: builds the key, fetches its stored definition and runs it with parameters
    ''' from the listed controls. It then rebuilds FGrade and dgHeader with layout, totals, hidden
    ''' and frozen columns, and the enabled buttons. It returns False when no definition exists or
    ''' the definition is not a plain query. The write methods call it after success to refresh the
    ''' grid.
    ''' </summary>
    Private Function GetPesquisa(sender As Button) As Boolean
        SetUSer()

        Dim sKey As String
        Dim sQuery As String
        Dim nOrigem As String = ""
        Dim nChart As Integer = 0
        nRowSelect = 0


        With Me
            Dim lbHGrade As Label = .Controls.Find("HGrade", True).FirstOrDefault

            ' Key example: qnumber sum 10, AgrupaNr "4" and Semana checked give "4_10W" and nChart
            ' 2. Only the first checked of Dia, Semana and Mes counts; with none, the key has no
            ' letter and nChart stays 0.
            nPesquisa = NumberQuery()
            With .Controls("Dialog")
                If .Controls("AgrupaNr").Text <> "" Then
                    nPesquisa = String.Format("{0}_{1}", .Controls("AgrupaNr").Text, nPesquisa)
                End If
                Select Case True
                    Case DirectCast(.Controls("Dia"), Check).Checked
                        nPesquisa &= "D"
                        nChart = 1

                    Case DirectCast(.Controls("Semana"), Check).Checked
                        nPesquisa &= "W"
                        nChart = 2

                    Case DirectCast(.Controls("Mes"), Check).Checked
                        nPesquisa &= "M"
                        nChart = 3

                End Select

            End With

            ' Tools and every Botoeira button are disabled first. After a successful search only
            ' those named in clsPesquisa.botoeira are enabled again, so a failed search leaves
            ' them all off.
            With .Controls("Result").Controls("Tools")
                .Enabled = False
            End With

            For Each bt As Button In .Controls("Result").Controls("Botoeira").Controls.OfType(Of Button)
                bt.Enabled = False
            Next

            ' Hides and clears the result panels related to the sender's notify value before new
            ' data arrives.
            VisiblePanels(OForm.XETag.Attribute(sender, "notify"))

            sKey = "Conciliacao" & nPesquisa
            dtTeclado = New DataTable
            ' The definition comes from QueryModel with :Consulta: and :Numero: replaced by the
            ' screen name and the key; its first row carries Query, Componentes and JSONParam.
            dtTeclado = DBSQL.Funcs.DTReturn(New List(Of SqlParameter), Replace(Replace(clsQuery.QueryModel, ":Consulta:", "Conciliacao"), ":Numero:", nPesquisa), Nothing)
            ' With no definition: hide the results, reset the caption and empty both grids. The
            ' key is then logged with the names of the filters used, except for user number -1000,
            ' which returns before logging.
            If dtTeclado.Rows.Count = 0 OrElse dtTeclado.Rows(0)("Query").ToString = "" Then
                MsgBox("Consulta não disponível.", vbInformation, "Consulta " & nPesquisa)
                With Me.Controls("Result").Controls
                    .Item("HResult").Visible = False
                    .Item("DTResult").Visible = False
                End With

                HGrade.Text = Me.Text

                If dtPesquisa IsNot Nothing Then
                    dtPesquisa.Rows.Clear()
                End If
                dgHeader.Rows.Clear()

                If EPC.UserNr = -1000 Then Return False

                nOrigem = NumberQuery(1)
                AGESaveLog(Me.Name, "Consulta não localizada - " & nPesquisa, nOrigem)
                nPesquisa = ""
                Return False
            End If

            ' Rejects definitions that CheckNotSelect flags as inserting, editing or deleting.
            If DBSQL.Funcs.CheckNotSelect(dtTeclado.Rows(0)("Query").ToString) Then
                MessageBox.Show("Pesquisa não permite Inserção, Edição e Exclusão.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                dtTeclado.Clear()
                Return False
            End If


            sQuery = dtTeclado.Rows(0)("Query").ToString

            Dim LstP As New List(Of Control)
            ' Componentes names the controls whose values become the query's parameters.
            LstP = CreateListControl(dtTeclado.Rows(0)("Componentes").ToString)
            OForm.ext.ClassInit(clsPesquisa)

            ' JSONParam replaces clsPesquisa with a new object; with NullValueHandling.Ignore, a
            ' null in the JSON leaves that property at the new object's default.
            clsPesquisa = JsonConvert.DeserializeObject(Of AGEClass.AGEPGestaoNF)(dtTeclado.Rows(0)("JSONParam").ToString, New JsonSerializerSettings() With {.NullValueHandling = NullValueHandling.Ignore})
            dtTeclado.Clear()

            TTForm.SetToolTip(HGrade, clsPesquisa.layout & "-" & nPesquisa)

            ' Caption placeholders such as "[ContaBancaria]" are replaced by the text of the
            ' same-named control in Header or Dialog; e.g. "Conta [ContaBancaria]" with 12345
            ' typed becomes "Conta 12345".
            For Each Pnl As String In {"Header", "Dialog"}
                For Each Ctr As Control In Me.Controls(Pnl).Controls
                    clsPesquisa.header = Replace(clsPesquisa.header, "[" & Ctr.Name & "]", Ctr.Text)
                Next
            Next

            HGrade.Text = clsPesquisa.header
            ' A positive colspan marks a pivoted result: MountPTCols fills the period-column
            ' placeholders in the SQL, and dgHeader switches to spanned header cells.
            If clsPesquisa.colspan > 0 Then
                sQuery = MountPTCols(clsPesquisa.colspan, sQuery, nChart, clsPesquisa.comando)
                dgHeader.ColSpan = True
            Else
                dgHeader.ColSpan = False
            End If

            dsChart = New DataSet
            dtPesquisa = New DataTable

            Dim PSQL As New List(Of SqlParameter)
            DBSQL.Funcs.CtrlsParameters(LstP, PSQL, False)

            dtPesquisa = DBSQL.Funcs.DTReturn(PSQL, sQuery, Nothing)

            FGrade.Parent.Visible = True
            dgHeader.Parent.Visible = FGrade.Parent.Visible
            .Controls("Result").Controls.Item("Tools").Enabled = True
            ' Columns are opened for writing and nulls because SpanColumns writes totals into the
            ' data rows and AtualizaHistorico edits bound rows.
            For Each CR As DataColumn In dtPesquisa.Columns
                CR.ReadOnly = False
                CR.AllowDBNull = True
            Next

            ' EnterLeave stays off while both grids are unbound and rebuilt, and is turned on
            ' again at the end of a successful search.
            FGrade.DataSource = Nothing
            FGrade.Rows.Clear()
            FGrade.Columns.Clear()
            FGrade.EnterLeave = False

            dgHeader.Rows.Clear()
            dgHeader.Columns.Clear()
            dgHeader.EnterLeave = False

            FGrade.DataSource = dtPesquisa
            ' Default path: FGrade gets its layout, then dgHeader receives a clone of each FGrade
            ' column in display order so the totals line up with the detail columns. The columns
            ' are read-only in both grids, and unsortable in dgHeader. rowtotal empty rows are
            ' added, and SumRowsCols fills row rowtotal-1; e.g. rowtotal 2 puts the totals in the
            ' second row.
            Select Case clsPesquisa.callfunction
                Case "spancolumns"
                    SpanColumns(FGrade, dgHeader)

                Case Else
                    dgHeader.ScrollBars = ScrollBars.None
                    OGrid.Funcs.XERowColumns(FGrade, clsPesquisa.layout, 0, 0)

                    For Each CCol As DataGridViewColumn In FGrade.Columns.OfType(Of DataGridViewColumn).OrderBy(Function(X) X.DisplayIndex)
                        dgHeader.Columns.Add(CCol.Clone)
                        dgHeader.Columns(CCol.Name).SortMode = DataGridViewColumnSortMode.NotSortable
                        dgHeader.Columns(CCol.Name).ReadOnly = True
                        FGrade.Columns(CCol.Name).ReadOnly = True

                    Next

                    For I As Integer = 1 To clsPesquisa.rowtotal
                        dgHeader.Rows.Add()
                    Next

                    If clsPesquisa.rowtotal > 0 Then
                        OGrid.Funcs.SumRowsCols(dgHeader, dtPesquisa, clsPesquisa.rowtotal - 1)
                    End If
            End Select
            ' changecols is a flat list of name and width-delta pairs applied to both grids; e.g.
            ' {"Valor", 20, "Historico", -10} widens Valor by 20 and narrows Historico by 10.
            If clsPesquisa.changecols IsNot Nothing AndAlso clsPesquisa.changecols.Count > 0 Then
                Dim nCol As Integer = 0
                For nX As Integer = 0 To clsPesquisa.changecols.Count - 1 Step 2
                    nCol = clsPesquisa.changecols(nX + 1)
                    FGrade.Columns(clsPesquisa.changecols(nX)).Width += nCol
                    dgHeader.Columns(clsPesquisa.changecols(nX)).Width += nCol
                Next

            End If

            ' novisible is a comma list of columns hidden in both grids.
            If Not String.IsNullOrEmpty(clsPesquisa.novisible) Then
                Dim xeNo As String() = clsPesquisa.novisible.Split(",")
                For ncf As Integer = 0 To xeNo.Count - 1
                    FGrade.Columns(xeNo(ncf)).Visible = False
                    dgHeader.Columns(xeNo(ncf)).Visible = False
                Next
                xeNo = Nothing
            End If
            ' Freezing the same column in both grids keeps their scrolled parts aligned.
            dgHeader.Columns(clsPesquisa.fixedcol).Frozen = True
            FGrade.Columns(clsPesquisa.fixedcol).Frozen = True


            ' Shows the key that was run in PesquisaNr.
            .Controls("Dialog").Controls("PesquisaNr").Text = nPesquisa

            ' Height fit: start from the stored default. When there is no horizontal scroll bar
            ' and rows exist, subtract the part of the last displayed row that is cut off.
            ' GetRowDisplayRectangle with cutOverflow True returns only the visible part, so a
            ' 22-pixel row showing 15 pixels lowers the height by 7.
            Dim HVisible As Integer = Convert.ToInt32(OForm.XETag.Attribute(lbHGrade, "defaultvalue"))

            Dim HScroll As HScrollBar = FGrade.Controls.OfType(Of HScrollBar).SingleOrDefault
            If HScroll.Visible = False AndAlso FGrade.RowCount > 0 Then

                Dim lRow As Integer = MeGrid.Grid.LastDisplayedRowOf(FGrade)
                Dim fRow As Rectangle = FGrade.GetRowDisplayRectangle(lRow, True)
                Dim nHeight As Integer = fRow.Height
                HVisible = HVisible - (FGrade.Rows(lRow).Height - nHeight)

            End If

            lbHGrade.Parent.Height = HVisible

            ' Re-enables just the buttons named in botoeira; names not found in Botoeira are
            ' skipped.
            If clsPesquisa.botoeira <> "" Then
                Dim aBt As String() = clsPesquisa.botoeira.Split(",")
                For Each sBt As String In aBt
                    Dim Ctr As Control = .Controls("Result").Controls("Botoeira").Controls.Find(sBt, False).FirstOrDefault
                    If Ctr IsNot Nothing Then Ctr.Enabled = True
                Next
            End If

            ' dgHeader is sized only after its rows exist, and the resize column is then adjusted
            ' for FGrade's vertical scroll bar.
            AjustedgHeader()

            Dim DT As Panel = .Controls("Result").Controls("DTResult")
            ' Applies BorderGrid to FGrade once for each label in the DTResult panel.
            For Each ele As Label In DT.Controls.OfType(Of Label)
                AGEControls.BorderGrid(FGrade, ele)
            Next

            dgHeader.EnterLeave = True
            FGrade.EnterLeave = True

            ' Balances are refreshed from BancoConta after every successful search.
            SaldoBanco()
            DG_LostFocus(dgHeader, EventArgs.Empty)
            Return True

        End With

    End Function
    ''' <summary>
    ''' Builds a pivoted layout from the XML named by clsPesquisa.layout. Leading Corner columns are
    ''' fixed. After them the data columns repeat in blocks of colspan columns styled from the Data
    ''' template, and the last block is overwritten with the sums of the matching positions in the
    ''' earlier blocks. dgHeader gets cloned columns plus headers, totals rows, alternating block
    ''' colors and block labels from HCorner, HData, HTotal, SpanColor and HSpanCol.
    ''' </summary>
    Private Sub SpanColumns(dg As Grid, dgh As Grid)
        Dim xeC As XElement = OForm.Controls.OpenXElement(clsPesquisa.layout, ETL.Global.PathXML)

        Dim nFim As Integer = dtPesquisa.Columns.Count - 1
        Dim xeCorner As XElement = xeC.Element("Corner")
        Dim nRowsCorner As Integer = xeCorner.Elements.Count
        Dim xeCell As XElement
        Dim xeHCorner As XElement
        Dim xeData As XElement
        Dim xeHData As XElement
        Dim Ctr As String
        Dim nH As Integer

        '-------------------------Coluna Fixa-------------------------
        For Each Cell As XElement In xeCorner.Elements
            ' Corner cells are matched to columns by name and set visibility, header text, width
            ' and alignment.
            Ctr = Cell.Attribute("Name").Value
            dg.Columns(Ctr).ReadOnly = True
            dg.Columns(Ctr).Visible = Convert.ToBoolean(Cell.Attribute("Visible").Value)
            dg.Columns(Ctr).HeaderText = Cell.Attribute("Text").Value
            dg.Columns(Ctr).Width = Convert.ToInt32(Cell.Attribute("Width").Value)
            dg.Columns(Ctr).DefaultCellStyle.Alignment = Convert.ToInt32(Cell.Attribute("Alignment").Value)
        Next

        Dim nSair As Integer = dg.Columns(clsPesquisa.colresize).Width

        '-------------------------Colunas de Dados-------------------------
        xeData = xeC.Element("Data")
        ' Block walk: with 2 Corner columns, colspan 3 and 11 columns (nFim 10), blocks start at
        ' 2, 5 and 8, and the k-th Data element styles the k-th column of each block. The Data
        ' element count is therefore expected to equal colspan.
        For nCol As Integer = nRowsCorner To nFim Step clsPesquisa.colspan
            Dim nLoop As Integer = nCol
            For Each xeCell In xeData.Elements
                dg.Columns(nLoop).ReadOnly = True
                dg.Columns(nLoop).Width = Convert.ToInt32(xeCell.Attribute("Width").Value)
                dg.Columns(nLoop).DefaultCellStyle.Alignment = Convert.ToInt32(xeCell.Attribute("Alignment").Value)
                dg.Columns(nLoop).DefaultCellStyle.Format = xeCell.Attribute("Format").Value
                nLoop += 1
            Next

        Next

        '-------------------------Somar as colunas dos Dados-------------------------
        For Each dR As DataRow In dtPesquisa.Rows
            ' For each data row, the last block gets the sum of the same position in the earlier
            ' blocks. With the numbers above nI is 8: column 8 sums 2 and 5, column 9 sums 3 and
            ' 6, and column 10 sums 4 and 7. DBNull cells are skipped, and text goes through
            ' Convert.ToDecimal with the current culture.
            Dim nI As Integer = nFim + 1 - clsPesquisa.colspan
            Dim nD As Integer = 0
            For nC As Integer = nI To nFim
                Dim Som As Decimal = 0
                For nLoop As Integer = nRowsCorner + nD To nFim - clsPesquisa.colspan Step clsPesquisa.colspan
                    If Not dR(nLoop) Is DBNull.Value Then
                        Som += Convert.ToDecimal(dR(nLoop).ToString)
                    End If
                Next
                dR(nC) = Som
                nD += 1
            Next
        Next
        '-------------------------Definindo primeira linha da TOTAL-------------------------
        dgh.ScrollBars = ScrollBars.None
        ' The totals grid gets one clone per detail column, in collection order, read-only and
        ' unsortable.
        For Each CCol As DataGridViewColumn In dg.Columns
            dgh.Columns.Add(CCol.Clone)
            dgh.Columns(CCol.Name).SortMode = DataGridViewColumnSortMode.NotSortable
            dgh.Columns(CCol.Name).ReadOnly = True
        Next

        '-------------------------Colunas de Cabeçalho-------------------------
        xeHCorner = xeC.Element("HCorner")
        ' HCorner sets the totals-grid header text and alignment of the fixed columns by name.
        ' When BackColor is given it also sets colors, and ForeColor is then read too.
        For Each xeCell In xeHCorner.Elements
            Ctr = xeCell.Attribute("Name").Value
            dgh.Columns(Ctr).HeaderText = xeCell.Attribute("Text").Value
            dgh.Columns(Ctr).HeaderCell.Style.Alignment = Convert.ToInt32(xeCell.Attribute("Alignment").Value)
            dgh.Columns(Ctr).DefaultCellStyle.Alignment = Convert.ToInt32(xeCell.Attribute("Alignment").Value)

            If xeCell.Attribute("BackColor") IsNot Nothing Then
                dgh.Columns(Ctr).HeaderCell.Style.BackColor = Drawing.ColorTranslator.FromHtml(xeCell.Attribute("BackColor").Value)
                dgh.Columns(Ctr).HeaderCell.Style.SelectionBackColor = Drawing.ColorTranslator.FromHtml(xeCell.Attribute("BackColor").Value)
                dgh.Columns(Ctr).HeaderCell.Style.ForeColor = Drawing.ColorTranslator.FromHtml(xeCell.Attribute("ForeColor").Value)

            End If
        Next
        '-------------------------Colunas de Dados-------------------------
        xeHData = xeC.Element("HData")


        Dim nSum As Integer = 0
        If xeHData.Attribute("sumpivot") IsNot Nothing Then nSum = xeHData.Attribute("sumpivot").Value

        ' Each block's header texts come from the data column names with trailing underscores
        ' removed, e.g. "Jan_" shows as "Jan"; the loop stops once nH passes nFim-1.
        nH = nRowsCorner
        Do Until nH > nFim - 1
            Dim nLoop As Integer = nH
            For Each xeCell In xeHData.Elements
                dgh.Columns(nLoop).ReadOnly = True
                dgh.Columns(nLoop).HeaderText = dtPesquisa.Columns(nLoop).ColumnName.TrimEnd("_")
                dgh.Columns(nLoop).HeaderCell.Style.Alignment = Convert.ToInt32(xeCell.Attribute("HAlignment").Value)
                dgh.Columns(nLoop).DefaultCellStyle.Alignment = Convert.ToInt32(xeCell.Attribute("Alignment").Value)
                dgh.Columns(nLoop).DefaultCellStyle.Format = xeCell.Attribute("Format").Value

                nLoop += 1
            Next
            nH += clsPesquisa.colspan
        Loop
        '-------------------------Totais de Colunas-------------------------
        If xeC.Element("HTotal") Is Nothing = False Then
            ' HTotal adds one dgHeader row per child element, and each grandchild names a cell in
            ' that row and gives its text, alignment and colors. The row attribute picks the row
            ' that receives the numeric totals.
            Dim xeHTotal As XElement = xeC.Element("HTotal")
            Dim nRowHTotal As Integer = Convert.ToInt32(xeHTotal.Attribute("row").Value)
            Dim nLinha As Integer = 0
            Dim nCarga As Integer = xeHTotal.Elements().Count

            dgh.Rows.Add(nCarga)

            For Each xeCell In xeHTotal.Elements

                For Each xeC1 In xeCell.Elements
                    Dim nNome As String = xeC1.Attribute("Name").Value
                    dgh.Rows(nLinha).Cells(nNome).Value = xeC1.Attribute("Text").Value
                    dgh.Rows(nLinha).Cells(nNome).Style.Alignment = Convert.ToInt32(xeC1.Attribute("Alignment").Value)

                    Dim dS As New DataGridViewCellStyle()
                    dS.BackColor = Drawing.ColorTranslator.FromHtml(xeC1.Attribute("BackColor").Value)
                    dS.ForeColor = Drawing.ColorTranslator.FromHtml(xeC1.Attribute("ForeColor").Value)
                    dS.SelectionBackColor = Drawing.ColorTranslator.FromHtml(xeC1.Attribute("SelectionBackColor").Value)
                    dS.SelectionForeColor = Drawing.ColorTranslator.FromHtml(xeC1.Attribute("SelectionForeColor").Value)
                    dgh.Rows(nLinha).Cells(nNome).Style = New DataGridViewCellStyle(dS)

                Next

                nLinha += 1
            Next

            '-------------------------Somatório UP - Banco de dados-------------------------
            If nPesquisa.Substring(0, 2) = "4_" Then
                ' Group key "4_": a column's total counts only rows whose ContaContabil is as long
                ' as the first dot-separated segment of EPC.FConta; e.g. FConta "1.01.001" keeps
                ' one-character accounts. TryParse writes Vlr inside Where, and Sum reads it in
                ' its selector. Because LINQ pulls one row at a time, each Sum step sees the value
                ' parsed for that row.
                For nColSom As Integer = nRowsCorner To nFim
                    Dim cField As String = dtPesquisa.Columns(nColSom).ColumnName
                    Dim Vlr As Decimal = 0
                    Dim arrCta As String() = EPC.FConta.Split(".")
                    Dim Som = dtPesquisa.AsEnumerable.Where(Function(r) Not r.IsNull(cField) AndAlso
                                                   r.Item("ContaContabil").ToString.Length = arrCta(0).Length AndAlso
                                                   Decimal.TryParse(r.Item(cField).ToString, Vlr)).Sum(Function(r) Vlr)

                    dgh.Rows(nRowHTotal).Cells(nColSom).Value = Som
                Next
            Else
                ' Otherwise a column's total is the accounts starting with "1" minus those
                ' starting with "2": 500 from "1" rows and 200 from "2" rows give 300. Rows
                ' failing the number parse are left out. Totals are written for every column from
                ' the first data column to the last, the sum block included.
                For nColSom As Integer = nRowsCorner To nFim
                    Dim cField As String = dtPesquisa.Columns(nColSom).ColumnName
                    Dim Vlr As Decimal = 0
                    Dim Som = dtPesquisa.AsEnumerable.Where(Function(r) Not r.IsNull(cField) AndAlso
                                                   r.Item("ContaContabil").ToString.Substring(0, 1) = "1" AndAlso
                                                   Decimal.TryParse(r.Item(cField).ToString, Vlr)).Sum(Function(r) Vlr)

                    dgh.Rows(nRowHTotal).Cells(nColSom).Value = Som
                Next

                For nColSom As Integer = nRowsCorner To nFim
                    Dim cField As String = dtPesquisa.Columns(nColSom).ColumnName
                    Dim Vlr As Decimal = 0
                    Dim Som = dtPesquisa.AsEnumerable.Where(Function(r) Not r.IsNull(cField) AndAlso
                                                   r.Item("ContaContabil").ToString.Substring(0, 1) = "2" AndAlso
                                                   Decimal.TryParse(r.Item(cField).ToString, Vlr)).Sum(Function(r) Vlr)
                    ' The -= works on the cell's Object value through late binding, subtracting
                    ' from the total written by the previous loop.
                    dgh.Rows(nRowHTotal).Cells(nColSom).Value -= Som

                Next
            End If
        End If
        If clsPesquisa.callpopafter <> "" Then
            Dim aPop As String() = clsPesquisa.callpopafter.Split(",")
            For Each sMethod As String In aPop
                sMethod.ToLower()
            Next
        End If

        Dim nIni As Integer
        ' A sumpivot attribute of 1 sets nIni to the position after the fixed column; otherwise
        ' nIni stays 0.
        If nSum = 1 Then nIni = dtPesquisa.Columns(clsPesquisa.fixedcol).Ordinal + 1

        '----------------------------------------------------------------------------
        If xeC.Element("SpanColor") IsNot Nothing Then
            ' SpanColor alternates its first two elements across blocks, so blocks at 2, 5 and 8
            ' get colors 0, 1 and 0. Each block's colors go on its header cells and on every
            ' dgHeader row cell in the block, selection colors included.
            Dim n As Integer = 0
            Dim s As Integer = 0

            For nCol As Integer = nRowsCorner To nFim - 1 Step clsPesquisa.colspan
                Dim xeS1 As XElement = xeC.Element("SpanColor").Elements.ToArray()(n)

                For s = nCol To nCol + clsPesquisa.colspan - 1

                    dgh.Columns(s).HeaderCell.Style.BackColor = Drawing.ColorTranslator.FromHtml(xeS1.Attribute("BackColor").Value)
                    dgh.Columns(s).HeaderCell.Style.SelectionBackColor = dgh.Columns(s).HeaderCell.Style.BackColor
                    dgh.Columns(s).HeaderCell.Style.ForeColor = Drawing.ColorTranslator.FromHtml(xeS1.Attribute("ForeColor").Value)
                    Dim dS As New DataGridViewCellStyle()
                    dS.BackColor = dgh.Columns(s).HeaderCell.Style.BackColor
                    dS.ForeColor = dgh.Columns(s).HeaderCell.Style.ForeColor
                    dS.SelectionBackColor = Drawing.ColorTranslator.FromHtml(xeS1.Attribute("SelectionBackColor").Value)
                    dS.SelectionForeColor = Drawing.ColorTranslator.FromHtml(xeS1.Attribute("SelectionForeColor").Value)

                    For Each dR As DataGridViewRow In dgh.Rows
                        dR.Cells(s).Style = dS
                    Next

                Next

                n += 1
                If n > 1 Then n = 0
            Next

            '----------------------------------Totalizador da faixa de Datas do PArcial
            Dim xeHSpanCol As XElement = xeC.Element("HSpanCol")
            ' HSpanCol must exist when SpanColor does. Its children write label texts into its row
            ' at the start of each block, keeping each cell's style except the alignment; e.g. two
            ' children fill the first two cells of every block.
            Dim ndgh As Integer = xeHSpanCol.Attribute("row").Value
            Dim nCel As Integer = 0

            For nc As Integer = nRowsCorner To nFim - 1 Step clsPesquisa.colspan

                nCel = nc
                For Each xeC1 As XElement In xeHSpanCol.Elements
                    Dim dS As New DataGridViewCellStyle(dgh.Rows(ndgh).Cells(nCel).Style)
                    dS.Alignment = Convert.ToInt32(xeC1.Attribute("Alignment").Value)
                    dgh.Rows(ndgh).Cells(nCel).Value = xeC1.Attribute("Text").Value
                    dgh.Rows(ndgh).Cells(nCel).Style = New DataGridViewCellStyle(dS)
                    nCel += 1
                Next

            Next

        End If
    End Sub
    ''' <summary>
    ''' Sizes the totals panel to fit: column header height plus every row plus one pixel, e.g. a
    ''' 40-pixel header and two rows of 22 give 85.
    ''' </summary>
    Private Sub AjustedgHeader()
        Dim nHeight As Integer = dgHeader.ColumnHeadersHeight
        For Each dRow As DataGridViewRow In dgHeader.Rows
            nHeight += dRow.Height
        Next
        dgHeader.Parent.Height = nHeight + 1

        If clsPesquisa.colresize <> "" Then ResizeCol()

    End Sub
    ''' <summary>
    ''' Keeps the resize column clear of FGrade's vertical scroll bar. Convert.ToInt32(True) is 1,
    ''' so a visible 17-pixel bar takes 17 pixels off and a hidden one takes 0. dgHeader copies the
    ''' width so both grids stay aligned, and BorderHeader is shown or hidden with the bar and takes
    ''' its width.
    ''' </summary>
    Private Sub ResizeCol()
        Dim vScroll As VScrollBar = FGrade.Controls.OfType(Of VScrollBar).SingleOrDefault
        Dim HScroll As Integer = vScroll.Width * Convert.ToInt32(vScroll.Visible)
        FGrade.Columns(clsPesquisa.colresize).Width -= HScroll

        Dim ctrBorderHeader As Control = Controls.Find("BorderHeader", True).FirstOrDefault

        With dgHeader
            .Columns(clsPesquisa.colresize).Width = FGrade.Columns(clsPesquisa.colresize).Width
            If HScroll <> 0 Then ctrBorderHeader.Width = Math.Abs(HScroll)
            ctrBorderHeader.Visible = vScroll.Visible
        End With

    End Sub
    ''' <summary>
    ''' Fills the pivot placeholders of the SQL. PTColSpan computes column lists from EmissaoDe and
    ''' EmissaoAte, the period type and the span. :ptCols: takes aCols(0), and :ptCols1: to
    ''' :ptColsN: take aCols(1) to aCols(N), matched case-insensitively. With ColSpan 0 the SQL is
    ''' returned unchanged.
    ''' </summary>
    Private Function MountPTCols(ColSpan As Integer, sql As String, nTempo As Integer, Optional Comando As String = "") As String
        Dim sRet As String = ""
        Dim aCols As String()
        Dim Msg As String = ""

        If ColSpan <> 0 Then
            ' ReDim with upper bound ColSpan+1 gives ColSpan+2 slots, e.g. 5 for a span of 3.
            ReDim aCols(ColSpan + 1)

            PTColSpan(Me.Controls("EmissaoDe").Text, Me.Controls("EmissaoAte").Text, nTempo, ColSpan, aCols, Comando)

            sql = Replace(sql, ":ptCols:", aCols(0), , , CompareMethod.Text)

            For x As Integer = 1 To ColSpan
                sql = Replace(sql, ":ptCols" & x & ":", aCols(x), , , CompareMethod.Text)
            Next
            Msg = ""
            aCols = Nothing
        End If

        sRet = sql
        Return sRet
    End Function
    ''' <summary>
    ''' Returns the result area to its empty state: caption reset, tools and buttons disabled,
    ''' panels hidden, rows cleared, user stamps rewritten, status text cleared, and both Compensado
    ''' and NCompensado checked.
    ''' </summary>
    Private Sub ResetResult()
        With DirectCast(Controls("Result"), Panel)
            .Controls("Tools").Enabled = False
            With .Controls("Tools").Controls
                .Item("HGrade").Text = Me.Text
            End With

            For Each bt As Button In .Controls("Botoeira").Controls.OfType(Of Button)
                bt.Enabled = False
            Next


            .Controls("HResult").Visible = False
            .Controls("DTResult").Visible = False
        End With

        SetUSer()

        dtPesquisa.Rows.Clear()

        With Me.Controls("Dialog")
            DirectCast(.Controls("Compensado"), Check).Checked = True
            DirectCast(.Controls("NCompensado"), Check).Checked = True
            .Controls("Display").Text = ""
        End With

    End Sub
#End Region
#Region "Chart"

    ''' <summary>
    ''' Shows charts for the current result. While dsChart holds tables the charts are already
    ''' built, so the panel is just shown. Otherwise each element of the chart XML names a chart in
    ''' PChart, which is cleared and given its properties. A Get child loads a table named after the
    ''' chart into dsChart, and Title, Legend, ChartAreas and Series children go to AGEControls
    ''' methods found by name. Returns False when the chart XML cannot be opened.
    ''' </summary>
    Private Function IChart(sender As Button) As Boolean
        Dim PChart As Panel = Controls.Find("PChart", True).FirstOrDefault
        If dsChart.Tables.Count > 0 Then
            Me.Controls("Result").Controls.Item("HResult").Visible = False
            Me.Controls("Result").Controls.Item("DTResult").Visible = False
            Me.Controls("PChart").Controls("HChart").Text = HGrade.Text
            PChart.Visible = True

            Return True
        End If

        Dim xeGr As XElement = OForm.Controls.OpenXElement(clsPesquisa.chart, ETL.Global.PathXML)

        If xeGr Is Nothing Then Return False

        dsChart = New DataSet
        ' Room for four chart tables, at indexes 0 to 3.
        Dim dtChart(3) As DataTable
        Dim nChart As Integer = 0
        Dim acg As New AGEControls
        Dim fobj As Type = acg.GetType
        For Each xeCH As XElement In xeGr.Elements
            Dim ChartDB As New DataVisualization.Charting.Chart
            ChartDB = PChart.Controls(xeCH.Attribute("Name").Value)
            ChartDB.Legends.Clear()
            ChartDB.Titles.Clear()
            ChartDB.Series.Clear()
            ChartDB.ChartAreas.Clear()
            OForm.Funcs.XEControlsProp(ChartDB, xeCH, True)

            If xeCH.Element("Get") IsNot Nothing Then
                dtChart(nChart) = New DataTable
                GetTable(xeCH.Element("Get"), dtChart(nChart))
                dtChart(nChart).TableName = ChartDB.Name

                dsChart.Tables.Add(dtChart(nChart))
                nChart += 1
            End If

            For Each sTp As String In {"Title", "Legend", "ChartAreas", "Series"}
                If xeCH.Element(sTp) IsNot Nothing Then
                    Dim xeP As XElement = xeCH.Element(sTp)
                    ' Reflection by name: a section called Series calls ChartSeries on the
                    ' AGEControls instance with the section element and the chart.
                    Dim mi As MethodInfo = fobj.GetMethod($"Chart{sTp}")
                    mi.Invoke(acg, {xeP, ChartDB})
                End If
            Next
            ChartDB.Visible = True
        Next

        PChart.BringToFront()

        Me.Controls("Result").Controls.Item("HResult").Visible = False
        Me.Controls("Result").Controls.Item("DTResult").Visible = False
        Me.Controls("PChart").Controls("HChart").Text = HGrade.Text

        PChart.Visible = True

        Return True

    End Function

    ''' <summary>
    ''' Loads a chart's data: the Get element's query and number select a stored query, whose second
    ''' part lists parameter names; nothing is loaded when the query text is empty.
    ''' </summary>
    Private Sub GetTable(e As XElement, dt As DataTable)

        dt.Rows.Clear()
        Dim aQuery As String() = DBSQL.Funcs.GetQuery(Me.Name, e.@query, e.@number)

        If aQuery(0) = "" Then Exit Sub


        ' An empty row list means that every listed name that is not a control gets a null
        ' parameter.
        Dim lstQ As List(Of SqlParameter) = StringDataRowParameters(aQuery(1), New List(Of DataRow))

        Using sa As New SqlDataAdapter(aQuery(0), ETL.Global.SQLConnect)
            sa.SelectCommand.Parameters.AddRange(lstQ.ToArray)
            sa.Fill(dt)
        End Using

    End Sub

    Private Function StringDataRowParameters(Qry As String, Rows As List(Of DataRow)) As List(Of SqlParameter)
        Dim Lstc As New List(Of Control)
        Dim aLst As String() = Qry.Split(",")

        For Each str As String In aLst
            Dim ctr As Control = Controls.Find(str, True).FirstOrDefault
            If ctr IsNot Nothing Then
                Lstc.Add(ctr)
                aLst = aLst.Where(Function(w) w IsNot str).ToArray
            End If
        Next

        Dim tbSql As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(Lstc, tbSql, False)

        For Each dr As DataRow In Rows

            For Each str As String In aLst
                If dr.Table.Columns.Contains(str) Then
                    tbSql.Add(New SqlParameter("@" & str, dr(str)))
                    aLst = aLst.Where(Function(w) w IsNot str).ToArray
                End If

            Next

        Next

        For Each str As String In aLst
            tbSql.Add(New SqlParameter("@" & str, DBNull.Value))
        Next

        Return tbSql
    End Function

#End Region
#Region "DialogPesquisa"
    ''' <summary>
    ''' Makes related Check boxes exclusive: checking one unchecks the other Dialog checks whose
    ''' relation tag contains its relation. E.g. relation "per" on Dia, Semana and Mes lets only one
    ''' of them stay checked. Matching is by substring, so an empty relation matches every other
    ''' check. Unchecking changes nothing.
    ''' </summary>
    Private Sub CheckRelations(sender As Check)
        Dim Dialog As Panel = Controls("Dialog")
        If sender.Checked Then
            Dim sRel As String = OForm.XETag.Attribute(sender, "relation")
            Dim lstC As List(Of Check) = Dialog.Controls.OfType(Of Check).Where(Function(C) C.Name <> sender.Name And OForm.XETag.Attribute(C, "relation").Contains(sRel)).ToList
            For Each ctr In lstC
                ctr.Checked = False
            Next
        End If
    End Sub
    ''' <summary>
    ''' Clears every Header and Dialog control and the result area, then returns True.
    ''' </summary>
    Private Function ClearBancoNr(sender As Control) As Boolean
        Dim Header As Panel = Controls("Header")
        Dim Dialog As Panel = Controls("Dialog")

        OForm.Controls.ClearControls(Header.Controls.OfType(Of Control).Concat(Dialog.Controls.OfType(Of Control)))
        ResetResult()

        Return True
    End Function

    ''' <summary>
    ''' Runs after a bank is picked: clears everything, then fills the Header controls whose names
    ''' match columns of the picked table from its first row, in TabIndex order. The table needs at
    ''' least one row.
    ''' </summary>
    Private Function PosBancoNr(sender As TextBox, dt As DataTable) As Boolean
        Dim RetPos As Boolean = True

        ClearBancoNr(sender)

        Dim Header As Panel = Controls("Header")

        Dim lst As IEnumerable(Of Control) = Header.Controls.OfType(Of Control).ToList.Where(Function(Ctr As Control) dt.Columns.Contains(Ctr.Name)).OrderBy(Function(Ctr As Control) Ctr.TabIndex)
        OForm.Funcs.DROfControls(lst, dt.Rows(0))

        Return RetPos
    End Function
    ''' <summary>
    ''' Clears the sender's sibling controls whose relation tag contains the sender's relation, then
    ''' all of Dialog and the result area, so a newly picked account does not show the old account's
    ''' values.
    ''' </summary>
    Private Function ClearContaBancaria(sender As Control) As Boolean
        'Clear ContaBancaria Header
        Dim TPRel As String = OForm.XETag.Attribute(sender, "relation")
        Dim lst As List(Of Control) = sender.Parent.Controls.OfType(Of Control).Where(Function(T) OForm.XETag.Attribute(T, "relation").Contains(TPRel)).ToList
        OForm.Controls.ClearControls(lst)

        'Clear Dialog de Par
        Dim Dialog As Panel = Controls("Dialog")
        OForm.Controls.ClearControls(Dialog.Controls.OfType(Of Control))
        ResetResult()

        Return True
    End Function
    ''' <summary>
    ''' Reads the chosen account again with its Get query, using BancoNr and ContaBancaria as
    ''' parameters. It fills Header and Dialog from the first row and then recomputes the available
    ''' balance. Returns False when the query text is empty or no row comes back. The write methods
    ''' call it after success so the balances shown match the database.
    ''' </summary>
    Private Function ReLoadContaBancaria() As Boolean
        Dim dtB As New DataTable
        Dim RetPos As Boolean

        With Controls("Header")
            Dim gcmd As XElement = XElement.Parse(.Controls("ContaBancaria").Tag).Element("Get")
            Dim aQuery As String() = DBSQL.Funcs.GetQuery(Me.Name, gcmd.@query, gcmd.@number)

            If aQuery(0) = "" Then Return False


            Dim Ctrls As New List(Of TextBox) From {.Controls("BancoNr"), .Controls("ContaBancaria")}
            Dim PSQL As New List(Of SqlParameter)
            DBSQL.Funcs.CtrlsParameters(Ctrls, PSQL, False)

            Using sada As New SqlDataAdapter(aQuery(0), ETL.Global.SQLConnect)
                sada.SelectCommand.Parameters.AddRange(PSQL.ToArray)
                sada.Fill(dtB)
            End Using

            If dtB.Rows.Count > 0 Then
                Dim Header As Panel = Controls("Header")
                Dim Dialog As Panel = Controls("Dialog")
                Dim lst As IEnumerable(Of Control) = Header.Controls.OfType(Of Control).Concat(Dialog.Controls.OfType(Of Control)).ToList.Where(Function(Ctr As Control) dtB.Columns.Contains(Ctr.Name)).OrderBy(Function(Ctr As Control) Ctr.TabIndex)
                OForm.Funcs.DROfControls(lst, dtB.Rows(0))

                CalcDisponivel()

                RetPos = True
            Else
                RetPos = False
            End If

        End With

        Return RetPos
    End Function
    ''' <summary>
    ''' Runs after an account is picked: clears related fields, fills Header and Dialog from the
    ''' picked row, recomputes the available balance and stamps the position time in Display.
    ''' </summary>
    Private Function PosContaBancaria(sender As TextBox, dt As DataTable) As Boolean

        Dim RetPos As Boolean = True
        ClearContaBancaria(sender)

        Dim Header As Panel = Controls("Header")
        Dim Dialog As Panel = Controls("Dialog")

        Dim lst As IEnumerable(Of Control) = Header.Controls.OfType(Of Control).Concat(Dialog.Controls.OfType(Of Control)).ToList.Where(Function(Ctr As Control) dt.Columns.Contains(Ctr.Name)).OrderBy(Function(Ctr As Control) Ctr.TabIndex)

        OForm.Funcs.DROfControls(lst, dt.Rows(0))

        CalcDisponivel()

        Controls("Dialog").Controls("Display").Text = $"Posição em {Now.ToShortDateString} {Now.ToShortTimeString}"

        Return RetPos
    End Function

    ''' <summary>
    ''' Runs after a grouping is picked: Dialog TextBoxes related to the sender take values from the
    ''' row. The row's AgrupaNr value names a control whose qnumber becomes the group number.
    ''' Picking "Banco" from ShowAgrupar gives control BancoNr; if its qnumber is 4, the next key
    ''' starts with "4_", the case SpanColumns totals by account length.
    ''' </summary>
    Private Function EscAgrupa(sender As Control, dgr As DataGridViewRow) As Boolean
        Dim dr As DataRow = DirectCast(dgr.DataBoundItem, DataRowView).Row

        Dim TP As String = OForm.XETag.Attribute(sender, "relation")
        Dim lst As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls("Dialog").Controls.OfType(Of TextBox), "relation", True, New String() {TP})
        OForm.Funcs.DROfControls(lst, dr)
        Dim ctr = Controls.Find(dgr.Cells("AgrupaNr").FormattedValue, True).FirstOrDefault
        sender.Parent.Controls("AgrupaNr").Text = OForm.XETag.Attribute(ctr, "qnumber")
        Return True
    End Function

    ''' <summary>
    ''' Writes the current user number as both text and default of the three user fields, and the
    ''' current time, to the millisecond, into the two date fields.
    ''' </summary>
    Private Sub SetUSer()
        For Each C In {"UsuarioNr", "UserCad", "UserAlt"}
            OForm.XETag.SetAttribute(Controls("Dialog").Controls(C), "defaultvalue", ETL.Global.keyUserNr.ToString)
            Controls("Dialog").Controls(C).Text = ETL.Global.keyUserNr.ToString
        Next

        For Each C In {"Cadastrado", "Atualizado"}
            Controls("Dialog").Controls(C).Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Next
    End Sub
    ''' <summary>
    ''' Runs after a comparison is picked: the button shows the symbol, with the description as its
    ''' tip. The description with spaces removed names a CompareQuery property whose value goes into
    ''' Operador for FilterTable; e.g. the description "A B" reads property "AB".
    ''' </summary>
    Private Function EscCompare(sender As Control, dgr As DataGridViewRow) As Boolean
        sender.Text = dgr.Cells(sender.Name).FormattedValue
        DirectCast(sender, Button).TipLabel = dgr.Cells("Descricao").FormattedValue
        Dim sCompara As String = dgr.Cells("Descricao").FormattedValue.ToString.Replace(" ", "")
        Dim clsCmp As New AGEClass.CompareQuery
        Controls("Operador").Text = clsCmp.GetType.GetProperty(sCompara).GetValue(clsCmp, Nothing)

        Return True
    End Function
#End Region
#Region "Filter/Sort/Compare"
    ''' <summary>
    ''' Lists every readable and writable CompareSymbol property as a symbol and description pair,
    ''' the description being the property name with underscores turned into spaces. The user picks
    ''' one, and the method returns whether a row was chosen.
    ''' </summary>
    Private Function ShowCompare(sender As Button) As Boolean
        Dim clsC As New AGEClass.CompareSymbol
        Dim dtCmp As New DataTable
        Dim I As Integer = 0
        dtCmp.Columns.Add("Compara", GetType(String))
        dtCmp.Columns.Add("Descricao", GetType(String))

        For Each pInfo As PropertyInfo In clsC.GetType.GetProperties.Where(Function(pi) pi.CanRead AndAlso pi.CanWrite)
            Dim varValue As Object = pInfo.GetValue(clsC, Nothing)
            dtCmp.Rows.Add()
            dtCmp.Rows(I)("Compara") = varValue
            dtCmp.Rows(I)("Descricao") = pInfo.Name.Replace("_", " ")
            I += 1
        Next

        Dim xeGrid As New XElement(XElement.Parse(DirectCast(Controls("GridStyle"), Label).Tag))

        Dim FBr As New ETL.ETLBrowse With {.ShowInTaskbar = False}
        FBr.ShowBrowse(sender, xeGrid, dtCmp)
        FBr.Dispose()
        dtCmp.Clear()
        dtCmp.Dispose()

        Dim xeCtr As New XElement(XElement.Parse(sender.Tag.ToString))
        Return xeCtr.Element("Browse").Attribute("choice").Value = "true"

    End Function
    ''' <summary>
    ''' Offers three fixed groupings, each paired with the control name that EscAgrupa uses to find
    ''' the group number.
    ''' </summary>
    Private Function ShowAgrupar(sender As Control) As Boolean
        Dim dtAg As New DataTable
        Dim I As Integer = 0
        dtAg.Columns.Add("Agrupa", GetType(String))
        dtAg.Columns.Add("AgrupaNr", GetType(String))


        dtAg.Rows.Add("Empresa", "PVendaNr")
        dtAg.Rows.Add("Banco", "BancoNr")
        dtAg.Rows.Add("Conta Bancária", "BancoContaNr")

        Dim xeGrid As New XElement(XElement.Parse(DirectCast(Controls("GridStyle"), Label).Tag))

        Dim FBr As New ETL.ETLBrowse With {.ShowInTaskbar = False}
        FBr.ShowBrowse(sender, xeGrid, dtAg)
        FBr.Dispose()
        dtAg.Clear()
        dtAg.Dispose()

        Dim xeCtr As New XElement(XElement.Parse(sender.Tag.ToString))
        Return xeCtr.Element("Browse").Attribute("choice").Value = "true"

    End Function
    ''' <summary>
    ''' Prints FGrade with dgHeader as the totals grid, the form title and the grid caption.
    ''' ExitLoop gets the column name of the first displayed cell, so the grid must have one.
    ''' </summary>
    Private Sub PrintGrade()
        Dim dgr As DataGridViewCell = FGrade.FirstDisplayedCell

        With New AGEPrinter.AGEPrint
            .GridPrint = FGrade
            .GridTotal = dgHeader
            .RowTotal = 0
            .HeaderText = Me.Text
            .HPrint = HGrade.Text
            .ExitLoop = dgr.OwningColumn.Name
            .InitPrint()
        End With

    End Sub
    ''' <summary>
    ''' Sorts by the current column in the direction held in the button's defaultvalue attribute and
    ''' shows the sort description as the button's tip. It also clears the tip of the friend button,
    ''' so only the last-used direction shows one.
    ''' </summary>
    Private Function OrderTable(sender As Button) As Boolean
        Dim Direcao As String = OForm.XETag.Attribute(sender, "defaultvalue")
        Dim sFriend As String = OForm.XETag.Attribute(sender, "friend")
        Dim sOrdener As String = SortTable(Direcao)
        TTForm.SetToolTip(sender, sOrdener)
        TTForm.SetToolTip(sender.Parent.Controls(sFriend), "")
        Return True
    End Function
    ''' <summary>
    ''' Hides and clears the visible Result panels picked by SelectCtrls on relation with the given
    ''' notify value.
    ''' </summary>
    Private Sub VisiblePanels(notify As String)
        Dim Lsc As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Controls("Result").Controls.OfType(Of Panel), "relation", False, New String() {notify})
        For Each pnl As Panel In Lsc.Where(Function(X) X.Visible)
            OForm.Controls.ClearControls(pnl.Controls.OfType(Of Control))
            pnl.Visible = False
        Next
    End Sub
    ''' <summary>
    ''' Toggles a one-cell filter. With no filter, the current cell's value and the operator in
    ''' Operador build a RowFilter and a caption. With a filter, both are removed and the saved row
    ''' comes back. Returns False when a string column gets an operator other than = or &lt;&gt;.
    ''' </summary>
    Private Function FilterTable(sender As Button) As Boolean
        VisiblePanels(OForm.XETag.Attribute(sender, "notify"))

        Dim dg As Grid = FGrade
        dg.EnterLeave = False

        Dim sFilter As String = ""
        Dim nRow As Integer = 0
        Dim nCol As Integer = -1
        Dim lHGrid As Label = Controls("Result").Controls("Tools").Controls.Item("HGrade")

        If dg.CurrentCell IsNot Nothing Then nCol = dg.CurrentCell.ColumnIndex

        Dim sFilterHGrid As String
        If dtPesquisa.DefaultView.RowFilter = "" Then

            ' The caption is the column header, the operator and the displayed value, e.g.
            ' "Valor>100,00".
            sFilterHGrid = dg.Columns(dg.CurrentCell.ColumnIndex).HeaderText.Replace(vbCr, "") & Controls("Operador").Text & dg.Rows(dg.CurrentCell.RowIndex).Cells(dg.CurrentCell.ColumnIndex).FormattedValue

            ' For an empty value, string columns accept only = or <>, = also matching Null. Other
            ' types test for Null, with "<>" meaning not Null. Other operators on strings return
            ' without filtering.
            If dg.Rows(dg.CurrentCell.RowIndex).Cells(dg.CurrentCell.ColumnIndex).FormattedValue = "" Then
                Select Case dg.Columns(dg.CurrentCell.ColumnIndex).ValueType
                    Case GetType(String)
                        If Controls("Operador").Text = "=" Or Controls("Operador").Text = "<>" Then
                            sFilter = dg.CurrentCell.OwningColumn.Name & Controls("Operador").Text & If(Controls("Operador").Text = "=", "'' or ", "'' and Not ") & dg.CurrentCell.OwningColumn.Name & " Is Null"
                            sFilterHGrid &= " - Vazio"
                        Else
                            Return False
                        End If

                    Case Else
                        sFilterHGrid = dg.Columns(dg.CurrentCell.ColumnIndex).HeaderText.Replace(vbCr, "") & Controls("Operador").Text & "Vazio"
                        Select Case Controls("Operador").Text
                            Case "<>"
                                sFilter = "Not " & dg.CurrentCell.OwningColumn.Name & " Is Null"
                            Case Else
                                sFilter = dg.CurrentCell.OwningColumn.Name & " Is Null"

                        End Select

                End Select

            Else
                ' Numeric columns convert both sides to Decimal, with the displayed value passed
                ' through DBNumber for the expression.
                Select Case dg.Columns(dg.CurrentCell.ColumnIndex).ValueType
                    Case GetType(Decimal), GetType(Double), GetType(Integer)
                        sFilter = "Convert(" & dg.CurrentCell.OwningColumn.Name & ",System.Decimal)" & Controls("Operador").Text & "Convert(" & DBNumber(dg.CurrentCell.FormattedValue) & ",System.Decimal)"

                    ' Quotes are doubled for the DataView expression, e.g. it's becomes 'it''s'.
                    Case GetType(String)
                        If Controls("Operador").Text = "=" Or Controls("Operador").Text = "<>" Then
                            sFilter = dg.CurrentCell.OwningColumn.Name & Controls("Operador").Text & "'" & dg.CurrentCell.Value.ToString.Replace("'", "''") & "'"
                        Else
                            Return False
                        End If

                    ' Other types, such as dates, are compared with the raw value quoted as text.
                    Case Else
                        sFilter = dg.CurrentCell.OwningColumn.Name & Controls("Operador").Text & "'" & dg.CurrentCell.Value.ToString & "'"


                End Select

                sFilter = sFilter
            End If

            lHGrid.Text = clsPesquisa.header & " - " & sFilterHGrid

            ' The row index is saved before filtering because the filtered view renumbers the
            ' rows.
            nRowSelect = FGrade.CurrentRow.Index
            dtPesquisa.DefaultView.RowFilter = sFilter

        Else
            ' Clearing the filter restores the caption and returns to the row saved when the
            ' filter was applied.
            dtPesquisa.DefaultView.RowFilter = ""
            lHGrid.Text = clsPesquisa.header
            nRow = nRowSelect

        End If

        ' Reselects a cell in the same column: row 0 of the filtered view after filtering, the
        ' saved row after clearing, or the first displayed cell when no column was current.
        If FGrade.Rows.Count > 0 Then
            If Not String.IsNullOrEmpty(clsPesquisa.colresize) Then ResizeCol()
            If dg.CurrentCell IsNot Nothing Then
                If nCol = -1 Then

                    dg.CurrentCell = FGrade.FirstDisplayedCell
                Else
                    dg.CurrentCell = FGrade.Item(nCol, nRow)
                End If
                dg.CurrentCell.Selected = True
            End If

            dg.Focus()
            dg.LeaveCell = True
        Else
            dg.Focus()
        End If
        dg = Nothing

        ' The totals are recomputed after the view changes.
        If clsPesquisa.rowtotal > 0 Then
            OGrid.Funcs.SumRowsCols(dgHeader, dtPesquisa, clsPesquisa.rowtotal - 1)
        End If

        Return True
    End Function
    ''' <summary>
    ''' The sort expression is column, direction and the fixed tie-breaker xorder; e.g. "Valor", "
    ''' DESC" and ",Lancamento" give "Valor DESC,Lancamento". The returned caption drops xorder when
    ''' the column is the tie-breaker itself, compared case-insensitively: column Lancamento with
    ''' xorder ",lancamento" returns just the header text.
    ''' </summary>
    Private Function SortTable(Direcao As String) As String
        Dim sRet As String = ""
        Dim dg As Grid = FGrade
        dg.EnterLeave = False
        Dim nRow As Integer = dg.CurrentCell.RowIndex

        Dim nCol As Integer = dg.CurrentCell.ColumnIndex

        dtPesquisa.DefaultView.Sort = dg.Columns(dg.CurrentCell.ColumnIndex).Name & Direcao & clsPesquisa.xorder.ToString

        If "," & dg.Columns(dg.CurrentCell.ColumnIndex).Name.ToLower = clsPesquisa.xorder.ToString.ToLower Then
            sRet = dg.Columns(dg.CurrentCell.ColumnIndex).HeaderText.Replace(vbCr, "")
        Else
            sRet = dg.Columns(dg.CurrentCell.ColumnIndex).HeaderText.Replace(vbCr, "") & clsPesquisa.xorder.ToString
        End If

        ' Keeps the current column after the view reorders.
        dg.CurrentCell = FGrade.Item(nCol, dg.CurrentCell.RowIndex)

        dg.Focus()
        dg.LeaveCell = True

        dg = Nothing
        Return sRet
    End Function

    ''' <summary>
    ''' Exports dgHeader and FGrade, with the caption, to the workbook described by the inline XML
    ''' (file name, sheet, folder, header colors), showing a wait cursor meanwhile; returns False.
    ''' </summary>
    Private Function ExportExcel(sender As Button)

        Dim sExcel As String = $"<Excel workbook='Conciliacao.xlsx' worksheet='Conciliação' folder='{pathExcel}' >
<HeaderColor BackColor='#EBEDEF' ForeColor='#02735E' />
</Excel>"

        xeExcel = New XElement(XElement.Parse(sExcel))

        If xeExcel IsNot Nothing Then
            Cursor = Cursors.WaitCursor
            AGEControls.GridHeaderDetailExcell(dgHeader, FGrade, dtPesquisa, xeExcel, HGrade.Text)
            Cursor = Cursors.Default
        End If

        Return False
    End Function
#End Region

#Region "Liquidation"
    ''' <summary>
    ''' Reads four lookup numbers in a chain: the 'Estorno Crédito', 'Estorno Débito' and 'Tarifa
    ''' Bancária' operation types and the 'Abatimento' title type. Each step runs only if the
    ''' previous one found a row, and with several rows the last one read wins. The message names
    ''' the first missing operation. With no connection it returns False without a message. Load
    ''' closes the form on False.
    ''' </summary>
    Private Function SetComps() As Boolean
        Dim lRet As Boolean = False
        If DBSQL.Funcs.CheckConnect Then
            AUTIOSQL.CurDecimal(1)
            Dim sMsg As String = ""
            Using cmd As New SqlCommand("select OperacaoTP from OperacaoBancaria where Operacao='Estorno Crédito'", ETL.Global.SQLConnect)
                Using dr As SqlDataReader = cmd.ExecuteReader
                    lRet = dr.HasRows
                    Do While dr.Read
                        EstornoTPC = dr(0)
                    Loop
                End Using

                If lRet Then
                    cmd.CommandText = "select OperacaoTP from OperacaoBancaria where Operacao='Estorno Débito'"
                    Using dr As SqlDataReader = cmd.ExecuteReader
                        lRet = dr.HasRows
                        Do While dr.Read
                            EstornoTPD = dr(0)
                        Loop
                    End Using

                    If lRet Then
                        cmd.CommandText = "select OperacaoTP from OperacaoBancaria where Operacao='Tarifa Bancária'"
                        Using dr As SqlDataReader = cmd.ExecuteReader
                            lRet = dr.HasRows
                            Do While dr.Read
                                OPTarifa = dr(0)
                            Loop
                        End Using
                        If lRet Then
                            cmd.CommandText = "select TituloTP from Titulos where Titulo='Abatimento'"
                            Using dr As SqlDataReader = cmd.ExecuteReader
                                lRet = dr.HasRows
                                Do While dr.Read
                                    TTAbatimento = dr(0)
                                Loop
                            End Using
                        Else
                            sMsg = "Não foi possível obter Operação 'Tarifa Bancária'."
                        End If

                    Else
                        sMsg = "Não foi possível obter Operação 'Estorno Débito'."
                    End If

                Else
                    sMsg = "Não foi possível obter Operação 'Estorno Crédito'."
                End If
            End Using

            If lRet = False Then MessageBox.Show(sMsg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        Return lRet
    End Function
    ''' <summary>
    ''' Available equals Saldo + Credito + Vinculado − Emitidos from the Dialog texts. Unparsable
    ''' text counts as 0 because TryParse sets the result to 0 on failure; e.g. 1000 + 200 + 50 −
    ''' 300 = 950. A positive result gets one color, zero or negative another. SaldoBanco's SQL uses
    ''' the same formula.
    ''' </summary>
    Private Sub CalcDisponivel()
        Dim nSaldo As Double = 0
        Dim nEmitidos As Double = 0
        Dim nVinculado As Double = 0
        Dim nCredito As Double = 0

        With Me.Controls("Dialog")
            Dim vSaldo As Decimal

            Decimal.TryParse(.Controls("Saldo").Text, vSaldo)
            nSaldo = vSaldo

            Decimal.TryParse(.Controls("Credito").Text, vSaldo)
            nCredito = vSaldo

            Decimal.TryParse(.Controls("Emitidos").Text, vSaldo)
            nEmitidos = vSaldo

            Decimal.TryParse(.Controls("Vinculado").Text, vSaldo)
            nVinculado = vSaldo

            Dim nTotal As Decimal = nSaldo + nCredito + nVinculado - nEmitidos
            If nTotal > 0 Then
                .Controls("Disponivel").ForeColor = Drawing.ColorTranslator.FromHtml("#008C00")
            Else
                .Controls("Disponivel").ForeColor = Drawing.ColorTranslator.FromHtml("#B20000")
            End If
            .Controls("Disponivel").Text = FormataDados(nTotal, "#,##0.00", "double", 0)

        End With

    End Sub
    ''' <summary>
    ''' Compensates the movements returned by the stored GetFuturos query for the account in
    ''' BancoContaNr. Each row is selected in turn and passed to CompensaLancamento with this form's
    ''' Compensar button, so ParentForm is this form: the date is today, and the date check and
    ''' reload are skipped. dtPesquisa is emptied afterwards, which also empties the bound grid.
    ''' </summary>
    Private Sub GetCompensaoFutura()
        Dim xeGrid As String() = DBSQL.Funcs.GetQuery(Me.Name, "Conciliacao", "GetFuturos")
        If xeGrid(0) = "" Then Exit Sub

        Dim LstP As New List(Of TextBox)
        LstP.Add(Controls("Header").Controls.Item("BancoContaNr"))

        Dim PSQL As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(LstP, PSQL, False)

        dtPesquisa.Rows.Clear()
        Using da As New SqlDataAdapter(xeGrid(0), ETL.Global.SQLConnect)
            da.SelectCommand.Parameters.AddRange(PSQL.ToArray)
            da.Fill(dtPesquisa)
        End Using

        If dtPesquisa.Rows.Count > 0 Then
            MessageBox.Show("Existe(m) " & dtPesquisa.Rows.Count & ", lançamento(s) a compensar.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            FGrade.DataSource = dtPesquisa
            For Each dgr As DataGridViewRow In FGrade.Rows
                dgr.Selected = True
                CompensaLancamento(Controls("Result").Controls("Botoeira").Controls("Compensar"))
                dgr.Selected = False
            Next

            dtPesquisa.Rows.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Checks before a reversal, in order: rows exist, exactly one is selected, the required
    ''' columns exist, the row is compensated, not already reversed, not compensated by a later
    ''' movement and not itself a reversal, and the connection is up (failing silently). It then
    ''' refuses when a later balance installment of the same title is already paid, so that one is
    ''' reversed first; otherwise it opens the reversal form.
    ''' </summary>
    Private Function ShowEstornar(sender As Button) As Boolean
        Select Case True
            Case dtPesquisa.Rows.Count = 0
                MessageBox.Show("Nenhum lançamento disponível.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)

            Case FGrade.SelectedRows.Count = 0
                MessageBox.Show("Nenhum lançamento selecionado.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)

            Case FGrade.SelectedRows.Count > 1
                MessageBox.Show("Selecione apenas um lançamento para Estorno.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)

            Case FGrade.Columns("OPBancariaNr") Is Nothing
                MessageBox.Show("Nº Operação Bancária, não disponível.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Case FGrade.Columns("OPCompensacao") Is Nothing
                MessageBox.Show("Nº Operação Compensada, não disponível.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)

            Case FGrade.SelectedRows(0).Cells("OPCompensacao").Value = 0
                MessageBox.Show("Necessário Compensar Operação Antes de Estornar", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Case FGrade.SelectedRows(0).Cells("OPEstorno").Value > 0
                MessageBox.Show("Operação Já Estornada.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)

            ' OPBancariaNr below OPCompensacao means the compensation was recorded as a newer
            ' movement, as CompensaLancamento does for a different date. That newer movement must
            ' be reversed instead, and its number is shown.
            Case FGrade.SelectedRows(0).Cells("OPBancariaNr").Value < FGrade.SelectedRows(0).Cells("OPCompensacao").Value
                MessageBox.Show($"Necessário estornar operação de Compensação ({FGrade.SelectedRows(0).Cells("OPCompensacao").Value}).", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)

            Case FGrade.SelectedRows(0).Cells("Operacao").FormattedValue.ToString.StartsWith("Estorno")
                MessageBox.Show("Não é Possível Reverter um Estorno!", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Case Not DBSQL.Funcs.CheckConnect()
            Case Else
                Dim sQry As String = "Declare "

                Dim DBR As Decimal = FGrade.SelectedRows(0).Cells("OPBancariaNr").FormattedValue
                ' DC "1" checks payable titles, anything else receivable ones. The script finds
                ' the installment paid by this movement, then a paid installment of the same title
                ' between it plus .01 and plus .99, ignoring titles of the Abatimento type; e.g.
                ' installment 2 looks at 2.01 to 2.99.
                If FGrade.SelectedRows(0).Cells("DC").FormattedValue = "1" Then
                    sQry &= $"@PagarNr as decimal(21),@Parcela as decimal(5,2);{vbCr}
Select Top 1 @PagarNr=PagarNr,@Parcela=Parcela from PGTitulos where OPBancariaNr={DBR}{vbCr}
Select Concat('Título a Pagar(',@PagarNr,'), parcela de saldo(',@Parcela,') paga.') ret From PGTitulos Where PagarNr=@PagarNr And Parcela between @Parcela+.01 And @Parcela+.99 And Not RecebidoEm Is Null and not TituloTP={TTAbatimento}"
                Else
                    sQry &= $"@ReceberNr as decimal(21),@Parcela as decimal(5,2);{vbCr}
Select Top 1 @ReceberNr=ReceberNr,@Parcela=Parcela from RCTitulos where OPBancariaNr={DBR}{vbCr}
Select Concat('Título a Receber(',@ReceberNr,'), parcela de saldo(',@Parcela,') recebida.') ret From RCTitulos Where ReceberNr=@ReceberNr And Parcela between @Parcela+.01 And @Parcela+.99 And Not RecebidoEm Is Null and not TituloTP={TTAbatimento}"
                End If

                Dim sRet As String = ""
                Try
                    Dim sCmd As New SqlCommand()
                    sCmd.CommandText = sQry
                    sCmd.Connection = ETL.Global.SQLConnect
                    Using cmd As SqlCommand = sCmd
                        ' ExecuteScalar returns the first text found, or Nothing when no later
                        ' paid installment exists; a query error becomes the message instead.
                        Dim Rect As Object = cmd.ExecuteScalar
                        If Not IsNothing(Rect) Then
                            sRet = $"{Rect.ToString}{vbCr}Estorne antes a parcela de saldo."
                        End If
                    End Using

                Catch ex As Exception
                    sRet = ex.Message
                End Try

                If sRet <> "" Then
                    MessageBox.Show(sRet, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    ShowEditControl(sender)
                End If

        End Select

        Return True
    End Function
    ''' <summary>
    ''' Opens the edit form for the sender and reports whether it set the sender's return tag
    ''' attribute to "true".
    ''' </summary>
    Private Function ShowEditControl(sender As Button) As Boolean
        Dim frm As New EditControl With {.ShowInTaskbar = False}
        frm.ShowForm(sender, "")
        Return OForm.XETag.Attribute(sender, "return") = "true"
    End Function

    ''' <summary>
    ''' Fills the reversal form with a summary of the selected row, including its compensation date,
    ''' and sets today as the default reversal date.
    ''' </summary>
    Private Function InfoEstorno(F As Form) As Boolean
        With FGrade.SelectedRows(0)
            F.Controls("Info").Text = $"{ .Cells("Operacao").FormattedValue}-{ .Cells("FormaPagto").FormattedValue} { .Cells("FormaPagtoDoc").FormattedValue}
Valor { .Cells("Valor").FormattedValue} Compensado { .Cells("Compensacao").FormattedValue}{vbCr}{ .Cells("Favorecido").FormattedValue}"

            F.Controls("DiaCorrente").Text = Now.ToString("dd/MM/yyyy")
            F.Controls("Info").Cursor = Cursors.Default
        End With
        Return True
    End Function
    ''' <summary>
    ''' Reverses the selected movement on the date typed in the form. A date before the compensation
    ''' is refused, a later one needs confirmation, and the same date goes ahead. Rows with OPOrigem
    ''' above 0 have a paired movement and go to EstornoOD, others to EstornoO, both with the date
    ''' as yyyyMMdd and the reason text. A failure is logged only when a log text exists (unexpected
    ''' errors) and its message shown; success reloads the account and reruns the search.
    ''' </summary>
    Private Function EstornaLancamento(sender As Button) As Boolean
        sender.Focus()
        Dim dgr As DataGridViewRow = FGrade.SelectedRows(0)
        With dgr
            If True = (CDate(sender.ParentForm.Controls("DiaCorrente").Text) < .Cells("Compensacao").Value) Then
                MessageBox.Show("Data de Estorno não pode ser inferior a data de compensação.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If

            If True = (CDate(sender.ParentForm.Controls("DiaCorrente").Text) > .Cells("Compensacao").Value) Then
                If MessageBox.Show($"Data de estorno maior do que data de compensação.{vbCr}{vbCr}Confirma o Estorno da Operação Bancária?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                    Return False
                End If
            End If

            Cursor = Cursors.WaitCursor

            Dim nRet As (NR As Integer, exec As String, log As String) = (0, "", "")

            If .Cells("OPOrigem").Value > 0 Then
                nRet = EstornoOD(dgr, CDate(sender.ParentForm.Controls("DiaCorrente").Text).ToString("yyyyMMdd"), sender.ParentForm.Controls("Motivo").Text)
            Else
                nRet = EstornoO(dgr, CDate(sender.ParentForm.Controls("DiaCorrente").Text).ToString("yyyyMMdd"), sender.ParentForm.Controls("Motivo").Text)
            End If
            Dim lRet As Boolean = nRet.NR > 0
            Cursor = Cursors.Default
            If Not lRet Then
                If nRet.log <> "" Then
                    AGESaveLog($"{Me.Name}-EstornaLancamento", nRet.exec, nRet.log)
                End If
                MessageBox.Show(nRet.exec, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                ReLoadContaBancaria()
                GetPesquisa(Controls("Dialog").Controls("cmdPesquisar"))
            End If
            Return lRet
        End With
    End Function
    Private Function ContarOperacao(Trans As SqlTransaction, Contador As String) As (Integer, String, String)
        'Update Contador for BancoMV Table
        Dim nContar As Integer
        Dim sRet As String = ""
        Dim Msg As String = ""
        Dim sQuery As String
        Dim lstP As New List(Of SqlParameter)
        sQuery = DBSQL.Funcs.CreateParamContadores({"@PVendaNr", "@Serie", "@Doc", "@Contar", "@Contador"}, {0, 0, Contador, 1, 0}, lstP)

        Try
            Dim scmd As New SqlCommand
            scmd.CommandText = sQuery
            scmd.Connection = ETL.Global.SQLConnect
            scmd.Transaction = Trans

            Using cmd As SqlCommand = scmd
                cmd.Parameters.AddRange(lstP.ToArray)
                cmd.ExecuteNonQuery()
                Dim cValor = cmd.Parameters("@Contador").Value
                If cValor Is Nothing Then
                    Msg = "Falha na contagem de Movimento Bancário."
                Else
                    nContar = Convert.ToDecimal(cValor)
                End If

            End Using

        Catch ex As Exception
            Msg = "Não foi possível Contar Movimento Bancário"
            sRet = $"Contador Operação Bancária-{ex.Message}"
        End Try

        Return (nContar, Msg, sRet)

    End Function
    ''' <summary>
    ''' Reverses a paired movement (one with OPOrigem) in one transaction. It takes a new number,
    ''' OPBPai, and deletes the open balance installment. It marks the row reversed and inserts a
    ''' negated copy as the reversal row. It repeats this with a second number, OPBFilho, for the
    ''' paired movement, then moves the value back between the two accounts. A zero row count raises
    ''' DataException, rolling back with its message; other errors roll back with a generic message
    ''' and a log text.
    ''' </summary>
    Private Function EstornoOD(dgr As DataGridViewRow, sDia As String, Motivo As String) As (NR As Integer, exec As String, log As String)

        Dim Rects As (Nr As Integer, exec As String, log As String) = (0, "", "")
        Dim OPBPai, OPBFilho, nDC As Integer
        nDC = CInt(CDec(dgr.Cells("DC").FormattedValue))
        Dim sQuery As String = QueryDeleteTitulo(nDC, dgr.Cells("OPBancariaNr").Value)

        Dim Dia As DateTime = DateTime.ParseExact(sDia, "yyyyMMdd", CultureInfo.InvariantCulture)
        Using cn As SqlTransaction = ETL.Global.SQLConnect.BeginTransaction
            Try

                Rects = ContarOperacao(cn, "OPBancariaNr")
                If Rects.Nr = 0 Then Throw New AGEClass.DataException(Rects.exec)
                OPBPai = Rects.Nr
                Using cmd As New SqlCommand()
                    cmd.CommandText = sQuery
                    cmd.Connection = ETL.Global.SQLConnect
                    cmd.Transaction = cn
                    Rects.Nr = cmd.ExecuteNonQuery

                    Dim sQueryOIni As String
                    ' The reversal date is written as yyyyMMdd text, a form SQL Server reads the
                    ' same way whatever its language setting.
                    sQueryOIni = $"UPDate BancoMV Set OPEstorno={OPBPai}, Estorno='{sDia}' Where OPBancariaNr={dgr.Cells("OPBancariaNr").Value}"
                    cmd.CommandText = sQueryOIni
                    Rects.Nr = cmd.ExecuteNonQuery

                    If Rects.Nr = 0 Then Throw New AGEClass.DataException("Não foi possível atualizar Estorno Origem de Movimento Bancário.")

                    ' The reversal row starts as a full copy of the original, re-read inside the
                    ' transaction, so every column not overwritten below keeps the original's
                    ' value.
                    Dim [dO] As New DataTable
                    Using da As New SqlDataAdapter($"Select * From BancoMV Where OPBancariaNr={dgr.Cells("OPBancariaNr").Value}", ETL.Global.SQLConnect)
                        da.SelectCommand.Transaction = cn
                        da.Fill([dO])
                    End Using

                    If [dO].Rows.Count = 0 Then Throw New AGEClass.DataException("Não foi possível ler Movimento Bancário Origem.")

                    With [dO]
                        .Rows(0)("OPCompensacao") = OPBPai
                        .Rows(0)("OPBancariaNr") = OPBPai
                        .Rows(0)("Lancamento") = Dia.ToString("dd/MM/yyyy")
                        .Rows(0)("Compensacao") = Dia.ToString("dd/MM/yyyy")

                        .Rows(0)("OPOrigem") = dgr.Cells("OPBancariaNr").Value
                        .Rows(0)("OPEstorno") = 0
                        .Rows(0)("Estorno") = DBNull.Value
                        ' The type follows the selected row's DC: DC 0 gets the 'Estorno Crédito'
                        ' type and DC 1, while anything else gets the 'Estorno Débito' type and DC
                        ' 0. Valor is negated, so 150 becomes -150.
                        If dgr.Cells("DC").Value = 0 Then
                            .Rows(0)("OperacaoTP") = EstornoTPC
                            .Rows(0)("DC") = 1
                        Else
                            .Rows(0)("OperacaoTP") = EstornoTPD
                            .Rows(0)("DC") = 0
                        End If
                        .Rows(0)("Valor") = .Rows(0)("Valor") * -1
                        .Rows(0)("Historico") = Motivo
                        .Rows(0)("UserCad") = EPC.UserNr
                        .Rows(0)("Cadastrado") = Now.Date
                    End With
                    cmd.CommandText = AUTIOSQL.TableToSqlInsert([dO].Rows(0), "BancoMV")
                    Rects.Nr = cmd.ExecuteNonQuery
                    If Rects.Nr = 0 Then Throw New AGEClass.DataException("Não foi possível criar Lançamento Estorno Origem.")

                    Rects = ContarOperacao(cn, "OPBancariaNr")
                    If Rects.Nr = 0 Then Throw New AGEClass.DataException(Rects.exec)
                    OPBFilho = Rects.Nr

                    ' The same steps run for the paired movement, read through OPOrigem. Its type
                    ' is chosen from the selected row's DC, so it gets the reversal type opposite
                    ' to the first copy's.
                    sQueryOIni = $"UPDate BancoMV Set OPEstorno={OPBFilho}, Estorno='{sDia}' Where OPBancariaNr={dgr.Cells("OPOrigem").Value}"
                    cmd.CommandText = sQueryOIni
                    Rects.Nr = cmd.ExecuteNonQuery

                    If Rects.Nr = 0 Then Throw New AGEClass.DataException("Não foi possível atualizar Estorno Origem de Movimento Bancário.")

                    Dim dD As New DataTable
                    Using da As New SqlDataAdapter($"Select * From BancoMV Where OPBancariaNr={dgr.Cells("OPOrigem").Value}", ETL.Global.SQLConnect)
                        da.SelectCommand.Transaction = cn
                        da.Fill(dD)
                    End Using

                    If dD.Rows.Count = 0 Then Throw New AGEClass.DataException("Não foi possível ler Movimento Bancário Origem.")

                    With dD
                        .Rows(0)("OPCompensacao") = OPBFilho
                        .Rows(0)("OPBancariaNr") = OPBFilho
                        .Rows(0)("Lancamento") = Dia.ToString("dd/MM/yyyy")
                        .Rows(0)("Compensacao") = Dia.ToString("dd/MM/yyyy")

                        .Rows(0)("OPOrigem") = dgr.Cells("OPOrigem").Value
                        .Rows(0)("OPEstorno") = 0
                        .Rows(0)("Estorno") = DBNull.Value
                        If dgr.Cells("DC").Value = 0 Then
                            .Rows(0)("OperacaoTP") = EstornoTPD
                            .Rows(0)("DC") = 1
                        Else
                            .Rows(0)("OperacaoTP") = EstornoTPC
                            .Rows(0)("DC") = 0
                        End If
                        .Rows(0)("Valor") = .Rows(0)("Valor") * -1
                        .Rows(0)("Historico") = Motivo
                        .Rows(0)("UserCad") = EPC.UserNr
                        .Rows(0)("Cadastrado") = Now.Date
                    End With
                    cmd.CommandText = AUTIOSQL.TableToSqlInsert(dD.Rows(0), "BancoMV")
                    Rects.Nr = cmd.ExecuteNonQuery
                    If Rects.Nr = 0 Then Throw New AGEClass.DataException("Não foi possível criar Lançamento Estorno Destino.")

                    ' Balances: the selected row's account loses Valor and the paired account
                    ' (BancoContaNrcp) gains it, e.g. Valor 150 gives −150 and +150. The
                    ' parentheses keep a negative value valid, as in Saldo-(-150).
                    sQueryOIni = $"UPDate BancoConta Set Saldo=Saldo-({DBNumber(dgr.Cells("Valor").FormattedValue)}) Where BancoContaNr={dgr.Cells("BancoContaNr").Value}"
                    cmd.CommandText = sQueryOIni
                    Rects.Nr = cmd.ExecuteNonQuery
                    If Rects.Nr = 0 Then Throw New AGEClass.DataException("Não foi possível atualizar saldo banco origem.")

                    Dim sQueryI As String = $"UPDate BancoConta Set Saldo=Saldo+{DBNumber(dgr.Cells("Valor").FormattedValue)} Where BancoContaNr={dgr.Cells("BancoContaNrcp").Value}"
                    cmd.CommandText = sQueryI
                    Rects.Nr = cmd.ExecuteNonQuery
                    If Rects.Nr = 0 Then Throw New AGEClass.DataException("Não foi possível atualizar saldo banco destino.")
                End Using

                cn.Commit()
            Catch ex As AGEClass.DataException
                cn.Rollback()
                Rects.Nr = 0
                Rects.exec = ex.Message
            Catch ex As Exception
                cn.Rollback()
                Rects.Nr = 0
                Rects.exec = "Não foi possível efetuar Estorno do Lançamento."
                Rects.log = ex.Message
            End Try
        End Using
        Return Rects
    End Function

    Private Function QueryDeleteTitulo(RecPag As Integer, OPBancaria As Decimal) As String
        Dim sQuery As String = "Declare "
        Select Case RecPag
            Case 1
                sQuery &= $"@PagarNr as decimal(21),@Parcela as decimal(5,2);{vbCrLf}Select Top 1 @PagarNr=PagarNr,@Parcela=Parcela from PGTitulos where  OPBancariaNr={OPBancaria}{vbCrLf}Select Top 1 @Parcela=Parcela From PGTitulos Where PagarNr=@PagarNr And Parcela between round(@Parcela,0)+.01 And round(@Parcela,0)+.99 And RecebidoEm Is Null{vbCrLf}Delete From PGTitulos Where PagarNr=@PagarNr And Parcela=@Parcela And RecebidoEm Is Null"
            Case 0
                sQuery &= $"@ReceberNr as decimal(21),@Parcela as decimal(5,2);{vbCrLf}Select Top 1 @ReceberNr=ReceberNr,@Parcela=Parcela from RCTitulos where OPBancariaNr={OPBancaria}{vbCrLf}Select Top 1 @Parcela=Parcela From RCTitulos Where ReceberNr=@ReceberNr And Parcela between round(@Parcela,0)+.01 And round(@Parcela,0)+.99 And RecebidoEm Is Null{vbCrLf}Delete From RCTitulos Where ReceberNr=@ReceberNr And Parcela=@Parcela And RecebidoEm Is Null"
        End Select
        Return sQuery
    End Function

    ''' <summary>
    ''' Reverses a single movement in one transaction. It takes a new number, deletes the open
    ''' balance installment, marks the row reversed and inserts a negated copy with the reversal
    ''' type. It then subtracts Valor from the account and reopens the titles linked to the row's
    ''' OPCompensacao, clearing paid amounts, dates and the link. The title update has no row-count
    ''' check, so a movement without titles still succeeds.
    ''' </summary>
    Private Function EstornoO(dgr As DataGridViewRow, sDia As String, Motivo As String) As (NR As Integer, exec As String, log As String)
        Dim Rects As (Nr As Integer, exec As String, log As String) = (0, "", "")
        Dim OPB As Integer
        Dim nDC As Integer
        nDC = CInt(CDec(dgr.Cells("DC").FormattedValue))
        Dim sQuery As String = QueryDeleteTitulo(nDC, dgr.Cells("OPBancariaNr").Value)

        Dim TipoTitulo As String = ""
        Dim Dia As DateTime = DateTime.ParseExact(sDia, "yyyyMMdd", CultureInfo.InvariantCulture)

        Using cn As SqlTransaction = ETL.Global.SQLConnect.BeginTransaction
            Try
                Rects = ContarOperacao(cn, "OPBancariaNr")
                If Rects.Nr = 0 Then Throw New AGEClass.DataException(Rects.exec)
                OPB = Rects.Nr

                Dim sCmd As New SqlCommand()
                sCmd.CommandText = sQuery
                sCmd.Connection = ETL.Global.SQLConnect
                sCmd.Transaction = cn
                Using cmd As SqlCommand = sCmd
                    Rects.Nr = cmd.ExecuteNonQuery

                    Dim sQueryOri As String
                    sQueryOri = $"UPDate BancoMV Set OPEstorno={OPB}, Estorno='{sDia}' Where OPBancariaNr={dgr.Cells("OPBancariaNr").Value}"
                    cmd.CommandText = sQueryOri
                    Rects.Nr = cmd.ExecuteNonQuery

                    If Rects.Nr = 0 Then Throw New AGEClass.DataException("Não foi possível atualizar Estorno Origem de Movimento Bancário.")

                    Dim [dO] As New DataTable
                    Using da As New SqlDataAdapter($"Select * From BancoMV Where OPBancariaNr={dgr.Cells("OPBancariaNr").Value}", ETL.Global.SQLConnect)
                        da.SelectCommand.Transaction = cn
                        da.Fill([dO])
                    End Using

                    If [dO].Rows.Count = 0 Then Throw New AGEClass.DataException("Não foi possível ler Movimento Bancário Origem.")

                    With [dO]
                        .Rows(0)("OPCompensacao") = OPB
                        .Rows(0)("OPBancariaNr") = OPB
                        .Rows(0)("Lancamento") = Dia.ToString("dd/MM/yyyy")
                        .Rows(0)("Compensacao") = Dia.ToString("dd/MM/yyyy")

                        .Rows(0)("OPOrigem") = dgr.Cells("OPBancariaNr").Value
                        .Rows(0)("OPEstorno") = 0
                        .Rows(0)("Estorno") = DBNull.Value
                        If dgr.Cells("DC").Value = 0 Then
                            .Rows(0)("OperacaoTP") = EstornoTPC
                            .Rows(0)("DC") = 1
                        Else
                            .Rows(0)("OperacaoTP") = EstornoTPD
                            .Rows(0)("DC") = 0
                        End If
                        .Rows(0)("Valor") = .Rows(0)("Valor") * -1
                        .Rows(0)("Historico") = Motivo
                        .Rows(0)("UserCad") = EPC.UserNr
                        .Rows(0)("Cadastrado") = Now.Date
                    End With
                    cmd.CommandText = AUTIOSQL.TableToSqlInsert([dO].Rows(0), "BancoMV")
                    Rects.Nr = cmd.ExecuteNonQuery
                    If Rects.Nr = 0 Then Throw New AGEClass.DataException("Não foi possível criar Lançamento Estorno Origem.")

                    ' Saldo-(Valor) takes back what CompensaLancamento added to Saldo; a negative
                    ' value such as -50 gives Saldo-(-50), which adds 50.
                    Dim sQueryI As String = $"UPDate BancoConta Set Saldo=Saldo-({DBNumber(dgr.Cells("Valor").FormattedValue)}) Where BancoContaNr={dgr.Cells("BancoContaNr").Value}"
                    cmd.CommandText = sQueryI
                    Rects.Nr = cmd.ExecuteNonQuery
                    If Rects.Nr = 0 Then Throw New AGEClass.DataException("Não foi possível atualizar Saldo Conta Bancária.")

                    Dim sQueryCP As String = "Update "
                    If dgr.Cells("DC").Value = 1 Then
                        ' TipoTitulo prefixes the messages of unexpected errors so they show which
                        ' kind of title was being reopened.
                        TipoTitulo = "Contas a Pagar - "
                        sQueryCP &= $"PGTitulos Set Compensado=0,OPBancariaNr=Null,ValorRecebido=0,vMulta=0,vJuroDia=0,vDesconto=0,RecebidoEm=Null,LancarPara=NULL Where OPBancariaNr={dgr.Cells("OPCompensacao").Value}"
                        cmd.CommandText = sQueryCP

                        cmd.ExecuteNonQuery()
                    Else
                        TipoTitulo = "Contas a Receber - "
                        sQueryCP &= $"RCTitulos Set Compensado=0,OPBancariaNr=Null,ValorRecebido=0,vMulta=0,vJuroDia=0,vDesconto=0,RecebidoEm=Null,LancarPara=NULL Where OPBancariaNr={dgr.Cells("OPCompensacao").Value}"
                        cmd.CommandText = sQueryCP

                        cmd.ExecuteNonQuery()
                    End If

                End Using

                cn.Commit()
            Catch ex As AGEClass.DataException
                cn.Rollback()
                Rects.Nr = 0
                Rects.exec = ex.Message
            Catch ex As Exception
                cn.Rollback()
                Rects.Nr = 0
                Rects.exec = $"{TipoTitulo}Não foi possível efetuar Estorno Do Lançamento."
                Rects.log = $"{TipoTitulo}{ex.Message}"
            End Try
        End Using

        Return Rects
    End Function

    Private Function RecalculaSaldo(sender As Button) As Boolean
        Cursor = Cursors.WaitCursor
        Dim Rects As (Nr As Integer, exec As String, log As String) = (0, "", "")
        Dim xeGrid As XElement = XElement.Parse(sender.Tag).Element("Get")
        Dim aQuery As String() = DBSQL.Funcs.GetQuery(Me.Name, xeGrid.@query, xeGrid.@number)

        If aQuery(0) = "" Then
            Cursor = Cursors.Default
            Return False
        End If

        Dim LstP As New List(Of TextBox)
        LstP.Add(Controls("Header").Controls.Item("BancoContaNr"))

        Dim PSQL As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(LstP, PSQL, False)

        Dim sQuery As String = "Update BancoConta Set Saldo="
        Dim lRows As Boolean

        Using cn As SqlTransaction = ETL.Global.SQLConnect.BeginTransaction
            Try
                Dim cmd As New SqlCommand()
                cmd.CommandText = aQuery(0)
                cmd.Connection = ETL.Global.SQLConnect
                cmd.Transaction = cn
                Using sc As SqlCommand = cmd
                    sc.Parameters.AddRange(PSQL.ToArray)
                    Using dr As SqlDataReader = sc.ExecuteReader
                        lRows = dr.HasRows
                        While dr.Read
                            sQuery &= $"{DBNumber(dr("Saldo"))},Emitidos={DBNumber(dr("Emitidos"))},Vinculado={DBNumber(dr("Vinculado"))} Where BancoContaNr=@BancoContaNr"
                            Exit While
                        End While
                    End Using
                    If lRows Then
                        cmd.CommandText = sQuery
                        Rects.Nr = cmd.ExecuteNonQuery
                        If Rects.Nr = 0 Then Throw New AGEClass.DataException("Não foi possível atualizar Saldo.")
                    Else
                        Throw New AGEClass.DataException("Não encontrado dados da Conta Bancária.")
                    End If

                End Using
                cn.Commit()
            Catch ex As AGEClass.DataException
                cn.Rollback()
                Rects.Nr = 0
                Rects.exec = ex.Message
            Catch ex As Exception
                cn.Rollback()
                Rects.Nr = 0
                Rects.exec = "Não foi possível atualizar Saldo."
                Rects.log = ex.Message
            End Try
        End Using

        Dim lRet As Boolean = Rects.Nr > 0
        If Not lRet Then
            If Rects.log <> "" Then
                AGESaveLog($"{Me.Name}-RecalculaSaldo", Rects.exec, Rects.log)
            End If
            MessageBox.Show(Rects.exec, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            ReLoadContaBancaria()
            GetPesquisa(Controls("Dialog").Controls("cmdPesquisar"))

        End If
        Cursor = Cursors.Default

        Return True
    End Function
    ''' <summary>
    ''' Checks, in order, that there are rows, a bank, an account, a live connection (failing
    ''' silently) and the user's confirmation before recalculating; returns the recalculation's
    ''' result, or False.
    ''' </summary>
    Private Function ShowSaldo(sender As Button) As Boolean
        With Me.Controls("Header")
            Select Case True
                Case dtPesquisa.Rows.Count = 0
                    MessageBox.Show("Nenhum lançamento disponível.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)

                Case .Controls("BancoNr").Text = ""
                    MessageBox.Show("Necessário informar Banco.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)

                Case .Controls("ContaBancaria").Text = ""
                    MessageBox.Show("Necessário informar Conta Bancária.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)

                Case Not DBSQL.Funcs.CheckConnect()

                Case MessageBox.Show("Confirma recálculo do Saldo?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No

                Case Else
                    Return RecalculaSaldo(sender)
            End Select
        End With
        Return False
    End Function
    ''' <summary>
    ''' Checks that exactly one uncompensated row of a result with an OPCompensacao column is
    ''' selected. It then opens the edit form with the compensation model, loaded from the sender's
    ''' model tag the first time. Returns the form's return flag, or True when a check fails or the
    ''' model cannot be opened.
    ''' </summary>
    Private Function ShowCompensar(sender As Button) As Boolean
        With Me
            Select Case True
                Case .dtPesquisa.Rows.Count = 0
                    MessageBox.Show("Nenhum lançamento disponível.", .Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Case .FGrade.SelectedRows.Count = 0
                    MessageBox.Show("Nenhum lançamento selecionado.", .Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Case .FGrade.SelectedRows.Count > 1
                    MessageBox.Show("Selecione apenas um lançamento para Estorno.", .Text, MessageBoxButtons.OK, MessageBoxIcon.Information)

                Case .FGrade.Columns("OPCompensacao") Is Nothing
                    MessageBox.Show("Dados apresentados não permite compensação.", .Text, MessageBoxButtons.OK, MessageBoxIcon.Information)

                Case .FGrade.SelectedRows(0).Cells("OPCompensacao").Value > 0
                    MessageBox.Show("Lançamento já compensado.", .Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Case Else
                    Dim xeC As New XElement(XElement.Parse(sender.Tag))
                    If xeCompensa Is Nothing Then
                        xeCompensa = OForm.Controls.OpenXElement(xeC.@model, ETL.Global.PathXML)
                    End If
                    If xeCompensa IsNot Nothing Then
                        Dim frm As New EditControl With {.ShowInTaskbar = False}
                        frm.ShowForm(sender, xeCompensa.ToString)
                        Return OForm.XETag.Attribute(sender, "return") = "true"
                    End If

            End Select

        End With

        Return True
    End Function
    Private Function ClosePeriod(sender As Button) As Boolean
        Dim lastRow As Integer = dtPesquisa.Rows.Count - 1
        Dim dgRow As DataRow = If(lastRow >= 0, dtPesquisa.Rows(lastRow), Nothing)
        With Me
            Select Case True
                Case True = (CDate(.Controls("Dialog").Controls("Ate").Text) > Now)
                    MessageBox.Show($"Fechamento do período deve ser menor ou igual {Now.ToShortDateString}", .Text, MessageBoxButtons.OK, MessageBoxIcon.Information)

                Case True = (.dtPesquisa.Rows.Count = 0)
                    MessageBox.Show("Nenhuma informação encontrada para fechamento.", .Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Case True = (DBSQL.Funcs.CheckConnect() = False)
                    MessageBox.Show("Conexão com o banco de dados perdida.", .Text, MessageBoxButtons.OK, MessageBoxIcon.Information)

                Case (MessageBox.Show($"Confirma o fechamento do período no banco {.Controls("Header").Controls("BancoNr").Text} - {vbCrLf}{.Controls("Header").Controls("Banco").Text} / Conta {.Controls("Header").Controls("ContaBancaria").Text} - {vbCrLf}{.Controls("Header").Controls("Tipo").Text} com data de {.Controls("Dialog").Controls("Ate").Text}?{vbCr}{vbCrLf}Posição:{vbCr}Saldo........: R$ {dgRow("SaldoDia"):N2}{vbCr}Vinculado: R$ {dgRow("SaldoVinc"):N2}{vbCrLf}Emitido....: R$ {dgRow("SaldoEmit"):N2}", .Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No)

                Case Else
                    Dim sQuery As String = "
if Exists(select Top 1 BancoContaNr from BancoConciliacao where BancoContaNr=@BancoContaNr and Dia>=@Ate order by Dia Desc) begin
		select 'Já existe um fechamento com data igual ou inferior a data de fechamento informada.' ret
	end
else if Exists(select Top 1 OPBancariaNr From BancoMV where BancoContaNr=@BancoContaNr and Lancamento<=@Ate and OPBancariaNr>@OPBancariaNr order by OPBancariaNr Desc) begin
		Select 'Existem novos lançamentos realizados na conta bancária durante a conciliação! Faça uma nova pesquisa para atualizar os dados em tela, confira e faça um novo fechamento do Período.' ret
	end
else
	Insert Into BancoConciliacao (BancoContaNr,Dia,Saldo,Emitido,Vinculado,UserCad,Cadastrado) values (@BancoContaNr,@Ate,@Saldo,@Emitido,@Vinculado,@UserCad,@Cadastrado)
    Select @@ROWCOUNT ret
"
                    Dim lstP As New List(Of SqlParameter)
                    lstP.Add(New SqlParameter("@OPBancariaNr", dgRow("OPBancariaNr")))
                    lstP.Add(New SqlParameter("@BancoContaNr", CDec(.Controls("Header").Controls("BancoContaNr").Text)))
                    lstP.Add(New SqlParameter("@Ate", CDate(.Controls("Dialog").Controls("Ate").Text)))
                    lstP.Add(New SqlParameter("@Saldo", dgRow("SaldoDia")))
                    lstP.Add(New SqlParameter("@Emitido", dgRow("SaldoEmit")))
                    lstP.Add(New SqlParameter("@Vinculado", dgRow("SaldoVinc")))
                    lstP.Add(New SqlParameter("@UserCad", ETL.Global.keyUserNr))
                    ' Formatting Now and converting it back drops the milliseconds; CDate parses
                    ' with the current culture.
                    lstP.Add(New SqlParameter("@Cadastrado", CDate(Now.ToString("dd/MM/yyyy HH:mm:ss"))))
                    Dim Rects As (Nr As Integer, exec As String, log As String) = (0, "", "")

                    Using cn As SqlTransaction = ETL.Global.SQLConnect.BeginTransaction
                        Try
                            Dim cmd As New SqlCommand()
                            cmd.CommandText = sQuery
                            cmd.Connection = ETL.Global.SQLConnect
                            cmd.Transaction = cn
                            Using scmd As SqlCommand = cmd
                                scmd.Parameters.AddRange(lstP.ToArray)
                                ' A numeric result is the insert count, and 0 fails; a text result
                                ' is the server's refusal and becomes the message through
                                ' DataException. Rects.Nr stays 0 even on success, so only the
                                ' message tells the outcome, and no reload follows.
                                Dim nFechado = scmd.ExecuteScalar
                                If nFechado Is Nothing Then Throw New AGEClass.DataException("Não foi possível realizar fechamento.")

                                If True = OForm.Funcs.IsNumeric(nFechado) Then
                                    If CDec(nFechado) = 0 Then Throw New AGEClass.DataException("Não será possível realizar fechamento.")
                                    Rects.exec = "Período fechado com sucesso."

                                Else
                                    Throw New AGEClass.DataException(nFechado.ToString)
                                End If

                            End Using
                            cn.Commit()

                        Catch exD As AGEClass.DataException
                            cn.Rollback()
                            Rects.Nr = 0
                            Rects.exec = exD.Message
                        Catch ex As Exception
                            cn.Rollback()
                            Rects.Nr = 0
                            Rects.exec = "Não foi possível realizar fechamento."
                            Rects.log = ex.Message
                        End Try
                    End Using
                    If Rects.log <> "" Then
                        AGESaveLog($"{Me.Name}-ClosePeriod", Rects.exec, Rects.log)
                    End If
                    MessageBox.Show(Rects.exec, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Select

        End With


        Return True
    End Function
    ''' <summary>
    ''' Fills the compensation form with a summary of the selected row, including its posting date,
    ''' and sets today as the default compensation date.
    ''' </summary>
    Private Function InfoCompensacao(F As Form) As Boolean
        With FGrade.SelectedRows(0)
            F.Controls("Info").Text = $"{.Cells("Operacao").FormattedValue}-{.Cells("FormaPagto").FormattedValue} {.Cells("FormaPagtoDoc").FormattedValue}
Valor {.Cells("Valor").FormattedValue} Lançado {.Cells("Lancamento").FormattedValue}{vbCr}{.Cells("Favorecido").FormattedValue}"

            F.Controls("DiaCorrente").Text = Now.ToString("dd/MM/yyyy")
            F.Controls("Info").Cursor = Cursors.Default
        End With
        Return True
    End Function
    ''' <summary>
    ''' Compensates the selected movement in one transaction. From the compensation form, the date
    ''' comes from DiaCorrente, must not precede Lancamento, and success reloads. With this form's
    ''' own button (GetCompensaoFutura) the date is today, with no check or reload. Same-day
    ''' compensation marks the row itself, while another date creates new movements dated that day.
    ''' The account balance is then updated, and for an unpaired movement with titles that is not a
    ''' fee, the titles are marked compensated.
    ''' </summary>
    Private Function CompensaLancamento(sender As Button) As Boolean
        sender.Focus()
        With FGrade.SelectedRows(0)
            If sender.ParentForm.Handle <> Me.Handle Then

                If CDate(sender.ParentForm.Controls("DiaCorrente").Text) < .Cells("Lancamento").Value Then
                    MessageBox.Show("Data de Compensação não pode ser inferior a data de lançamento.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return False
                End If

            End If
            Cursor = Cursors.WaitCursor

            Dim Rects As (Nr As Integer, exec As String, log As String) = (0, "", "")
            Dim OPBPai, OPBFilho, vobpRecPg As Integer
            Dim lTemTitulo As Boolean
            Dim nRecPag As Integer = CInt(CDec(FGrade.SelectedRows(0).Cells("DC").FormattedValue))
            Dim sQuery As String = QueryDeleteTitulo(nRecPag, FGrade.SelectedRows(0).Cells("OPBancariaNr").Value)
            Dim sDia As String

            If sender.ParentForm.Handle <> Me.Handle Then
                sDia = CDate(sender.ParentForm.Controls("DiaCorrente").Text).ToString("yyyyMMdd")
            Else
                sDia = Now.ToString("yyyyMMdd")
            End If

            Dim Dia As DateTime = DateTime.ParseExact(sDia, "yyyyMMdd", CultureInfo.InvariantCulture)


            ' lTemTitulo records whether any receivable or payable title points at this movement.
            Dim sqlTit As String = $"Select Top 1 ReceberNr Nr From RCTitulos Where OPBancariaNr={FGrade.SelectedRows(0).Cells("OPBancariaNr").Value}
 UNION Select Top 1 PagarNr Nr From PGTitulos Where OPBancariaNr={FGrade.SelectedRows(0).Cells("OPBancariaNr").Value}"

            Using cn As SqlTransaction = ETL.Global.SQLConnect.BeginTransaction
                Try

                    Using cmd As New SqlCommand(sqlTit, ETL.Global.SQLConnect, cn)
                        Using dr As SqlDataReader = cmd.ExecuteReader
                            lTemTitulo = dr.HasRows
                        End Using

                        ' Same day: the row, and its paired movement when OPOrigem is above 0, get
                        ' an OPCompensacao equal to their own number; for an unpaired row,
                        ' vobpRecPg keeps its number for the title update.
                        If Dia = .Cells("Lancamento").Value Then
                            Dim sQueryO As String

                            sQueryO = $"UPDate BancoMV Set Compensacao ='{sDia}',OPCompensacao={FGrade.SelectedRows(0).Cells("OPBancariaNr").Value} Where OPBancariaNr={FGrade.SelectedRows(0).Cells("OPBancariaNr").Value}"
                            cmd.CommandText = sQueryO
                            Rects.Nr = cmd.ExecuteNonQuery
                            If Rects.Nr = 0 Then Throw New AGEClass.DataException("Não foi possível compensar lançamento.")

                            If FGrade.SelectedRows(0).Cells("OPOrigem").Value > 0 Then
                                sQueryO = $"UPDate BancoMV Set Compensacao='{sDia}',OPCompensacao={FGrade.SelectedRows(0).Cells("OPOrigem").Value} Where OPBancariaNr={FGrade.SelectedRows(0).Cells("OPOrigem").Value}"
                                cmd.CommandText = sQueryO
                                Rects.Nr = cmd.ExecuteNonQuery
                                If Rects.Nr = 0 Then Throw New AGEClass.DataException("Não foi possível compensar lançamento.")

                            Else
                                vobpRecPg = FGrade.SelectedRows(0).Cells("OPBancariaNr").Value

                            End If
                        Else

                            ' Other day: OPBPai numbers the new compensating copy and, for a
                            ' paired movement, OPBFilho numbers its copy. The original gets
                            ' OPCompensacao = OPBPai, which makes OPBancariaNr < OPCompensacao,
                            ' the case ShowEstornar sends to the newer movement.
                            Rects = ContarOperacao(cn, "OPBancariaNr")
                            If Rects.Nr = 0 Then Throw New AGEClass.DataException(Rects.exec)
                            OPBPai = Rects.Nr

                            If FGrade.SelectedRows(0).Cells("OPOrigem").Value > 0 Then
                                Rects = ContarOperacao(cn, "OPBancariaNr")
                                If Rects.Nr = 0 Then Throw New AGEClass.DataException(Rects.exec)
                                OPBFilho = Rects.Nr

                            Else
                                vobpRecPg = FGrade.SelectedRows(0).Cells("OPBancariaNr").Value
                            End If

                            Dim sQueryOIni As String
                            sQueryOIni = $"UPDate BancoMV Set OPCompensacao={OPBPai},Compensacao='{sDia}' Where OPBancariaNr={FGrade.SelectedRows(0).Cells("OPBancariaNr").Value}"
                            cmd.CommandText = sQueryOIni
                            Rects.Nr = cmd.ExecuteNonQuery
                            If Rects.Nr = 0 Then Throw New AGEClass.DataException("Não foi possível atualizar Compensação Origem.")

                            Dim dM As New DataTable
                            Using da As New SqlDataAdapter($"Select * From BancoMV Where OPBancariaNr={FGrade.SelectedRows(0).Cells("OPBancariaNr").Value}", ETL.Global.SQLConnect)
                                da.SelectCommand.Transaction = cn
                                da.Fill(dM)
                            End Using

                            If dM.Rows.Count = 0 Then Throw New AGEClass.DataException("Não foi possível ler Movimento Bancário Origem.")

                            ' The copy points back at the original through OPCompensacao and at
                            ' the paired copy through OPOrigem, which is 0 when unpaired; when
                            ' both copies exist they point at each other.
                            With dM
                                .Rows(0)("OPCompensacao") = FGrade.SelectedRows(0).Cells("OPBancariaNr").Value
                                .Rows(0)("OPBancariaNr") = OPBPai
                                .Rows(0)("Lancamento") = Dia.ToString("dd/MM/yyyy")
                                .Rows(0)("Compensacao") = Dia.ToString("dd/MM/yyyy")
                                .Rows(0)("OPOrigem") = OPBFilho

                                .Rows(0)("UserCad") = EPC.UserNr
                                .Rows(0)("Cadastrado") = Now.Date
                            End With
                            cmd.CommandText = AUTIOSQL.TableToSqlInsert(dM.Rows(0), "BancoMV")
                            Rects.Nr = cmd.ExecuteNonQuery
                            If Rects.Nr = 0 Then Throw New AGEClass.DataException("Não foi possível efetuar Compensação.")

                            If OPBFilho > 0 Then

                                sQueryOIni = $"UPDate BancoMV Set OPCompensacao={OPBFilho},Compensacao='{sDia}' Where OPBancariaNr={FGrade.SelectedRows(0).Cells("OPOrigem").Value}"
                                cmd.CommandText = sQueryOIni
                                Rects.Nr = cmd.ExecuteNonQuery
                                If Rects.Nr = 0 Then Throw New AGEClass.DataException("Não foi possível efetuar Compensação.")

                                Dim dM1 As New DataTable
                                Using da As New SqlDataAdapter($"Select * From BancoMV Where OPBancariaNr={FGrade.SelectedRows(0).Cells("OPOrigem").Value}", ETL.Global.SQLConnect)
                                    da.SelectCommand.Transaction = cn
                                    da.Fill(dM1)
                                End Using

                                If dM1.Rows.Count = 0 Then Throw New AGEClass.DataException("Não foi possível ler Movimento Bancário Destino.")

                                With dM1
                                    .Rows(0)("OPCompensacao") = FGrade.SelectedRows(0).Cells("OPOrigem").Value
                                    .Rows(0)("OPBancariaNr") = OPBFilho
                                    .Rows(0)("Lancamento") = Dia.ToString("dd/MM/yyyy")
                                    .Rows(0)("Compensacao") = Dia.ToString("dd/MM/yyyy")
                                    .Rows(0)("OPOrigem") = OPBPai

                                    .Rows(0)("UserCad") = EPC.UserNr
                                    .Rows(0)("Cadastrado") = Now.Date
                                End With
                                cmd.CommandText = AUTIOSQL.TableToSqlInsert(dM1.Rows(0), "BancoMV")
                                Rects.Nr = cmd.ExecuteNonQuery
                                If Rects.Nr = 0 Then Throw New AGEClass.DataException("Não foi possível efetuar Compensação.")

                            End If

                        End If
                        ' Only the selected row's account is updated: Saldo gains Valor, then DC 0
                        ' lowers Vinculado by it and other DC values raise Emitidos by it. E.g. DC
                        ' 0 with Valor 100 gives Saldo +100 and Vinculado −100.
                        Dim sQueryI As String = $"UPDate BancoConta Set Saldo=Saldo+{DBNumber(FGrade.SelectedRows(0).Cells("Valor").FormattedValue)}"
                        If FGrade.SelectedRows(0).Cells("DC").Value = 0 Then
                            sQueryI &= $",Vinculado=Vinculado-{DBNumber(FGrade.SelectedRows(0).Cells("Valor").FormattedValue)}"
                        Else
                            sQueryI &= $",Emitidos=Emitidos+{DBNumber(FGrade.SelectedRows(0).Cells("Valor").FormattedValue)}"
                        End If
                        sQueryI &= $" Where BancoContaNr={FGrade.SelectedRows(0).Cells("BancoContaNr").Value}"
                        cmd.CommandText = sQueryI
                        Rects.Nr = cmd.ExecuteNonQuery
                        If Rects.Nr = 0 Then Throw New AGEClass.DataException("Não foi possível atualizar Banco Conta.")

                        ' Titles are marked compensated only for unpaired movements (vobpRecPg
                        ' set) that are not of the fee type and have a title. DC 0 updates
                        ' receivables and other values payables, and an update matching no title
                        ' raises DataException.
                        If (vobpRecPg > 0) And Not (FGrade.SelectedRows(0).Cells("OperacaoTP").Value = OPTarifa) And lTemTitulo Then
                            Dim sQueryCR As String = "Update "
                            If FGrade.SelectedRows(0).Cells("DC").Value = 0 Then

                                sQueryCR &= $"RCTitulos Set Compensado=1 where OPBancariaNr={vobpRecPg}"
                                cmd.CommandText = sQueryCR
                                Rects.Nr = cmd.ExecuteNonQuery
                                If Rects.Nr = 0 Then Throw New AGEClass.DataException("Não foi possível atualizar Contas a Receber.")

                            Else
                                sQueryCR &= $"PGTitulos Set Compensado=1 where OPBancariaNr={vobpRecPg}"
                                cmd.CommandText = sQueryCR
                                Rects.Nr = cmd.ExecuteNonQuery
                                If Rects.Nr = 0 Then Throw New AGEClass.DataException("Não foi possível atualizar Contas a Pagar.")

                            End If
                        End If
                    End Using

                    cn.Commit()
                Catch ex As AGEClass.DataException
                    cn.Rollback()
                    Rects.Nr = 0
                    Rects.exec = ex.Message
                Catch ex As Exception
                    cn.Rollback()
                    Rects.Nr = 0
                    Rects.exec = "Não foi possível Compensar Lançamento."
                    Rects.log = ex.Message
                End Try

            End Using
            Dim lRet As Boolean = Rects.Nr > 0
            Cursor = Cursors.Default
            If Not lRet Then
                If Rects.log <> "" Then
                    AGESaveLog($"{Me.Name}-CompensaLancamento", Rects.exec, Rects.log)
                End If
                MessageBox.Show(Rects.exec, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)

            Else
                If sender.ParentForm.Handle <> Me.Handle Then
                    ReLoadContaBancaria()
                    GetPesquisa(Controls("Dialog").Controls("cmdPesquisar"))
                End If
            End If
            Return lRet
        End With

    End Function
    ''' <summary>
    ''' Fills the history form with a summary of the selected row and its current Favorecido and
    ''' Historico.
    ''' </summary>
    Private Function InfoHistorico(F As Form) As Boolean
        With FGrade.SelectedRows(0)
            F.Controls("Info").Text = $"{.Cells("Operacao").FormattedValue}-{.Cells("FormaPagto").FormattedValue} {.Cells("FormaPagtoDoc").FormattedValue}
Valor {.Cells("Valor").FormattedValue} Lançado {.Cells("Lancamento").FormattedValue}"
            F.Controls("Favorecido").Text = .Cells("Favorecido").FormattedValue
            F.Controls("Historico").Text = .Cells("Historico").FormattedValue
            F.Controls("Info").Cursor = Cursors.Default
        End With

        Return True
    End Function

    ''' <summary>
    ''' Saves the edited Favorecido and Historico of the selected movement, passed as parameters,
    ''' with the user and date stamp. It then copies them into the bound row and accepts the change,
    ''' so the row is not left marked as modified. Failures show a message, and unexpected errors
    ''' are also logged.
    ''' </summary>
    Private Function AtualizaHistorico(sender As Button) As Boolean
        Dim Rects As (Nr As Integer, exec As String, log As String) = (0, "", "")

        SetUSer()
        Dim sQuery As String = $"Update BancoMV Set UserAlt={Controls("Dialog").Controls("UserAlt").Text},Atualizado='{Now.ToString("yyyyMMdd")}',"
        sQuery &= $"Favorecido=@Favorecido,Historico=@Historico Where OPBancariaNr={FGrade.SelectedRows(0).Cells("OPBancariaNr").Value}"

        Using cn As SqlTransaction = ETL.Global.SQLConnect.BeginTransaction
            Try

                Dim cmd As New SqlCommand()
                cmd.CommandText = sQuery
                cmd.Connection = ETL.Global.SQLConnect
                cmd.Transaction = cn
                Using scmd As SqlCommand = cmd
                    With sender.ParentForm
                        scmd.Parameters.AddWithValue("@Favorecido", .Controls("Favorecido").Text)
                        scmd.Parameters.AddWithValue("@Historico", .Controls("Historico").Text)
                    End With
                    Rects.Nr = scmd.ExecuteNonQuery
                    If Rects.Nr = 0 Then Throw New AGEClass.DataException("Não foi possível atualizar Edição.")

                    Dim dr As DataRow = FGrade.SelectedRows(0).DataBoundItem.Row
                    With sender.ParentForm
                        dr("Favorecido") = .Controls("Favorecido").Text
                        dr("Historico") = .Controls("Historico").Text
                    End With
                    dr.AcceptChanges()
                End Using
                cn.Commit()
            Catch ex As AGEClass.DataException
                cn.Rollback()
                Rects.Nr = 0
                Rects.exec = ex.Message
            Catch ex As Exception
                cn.Rollback()
                Rects.Nr = 0
                Rects.exec = "Não foi possível atualizar Edição."
                Rects.log = ex.Message
            End Try
        End Using

        Dim lRet As Boolean = Rects.Nr > 0
        If Not lRet Then
            If Rects.log <> "" Then
                AGESaveLog($"{Me.Name}-AtualizaHistorico", Rects.exec, Rects.log)
            End If
            MessageBox.Show(Rects.exec, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        Return lRet
    End Function
#End Region

    ''' <summary>
    ''' Refreshes the Dialog labels whose relation contains ".sd." from BancoConta. Each label's
    ''' name must match a query column (Credito, Saldo, Vinculado, Emitidos, Disponivel). Values get
    ''' two decimals, a leading zero and a minus sign for negatives. No account, no row or any error
    ''' clears the labels. Display shows the position time only after success.
    ''' </summary>
    Private Sub SaldoBanco()
        With DirectCast(Controls("Dialog"), Panel)
            .Controls("Display").Visible = False
            Dim lb As List(Of Label) = .Controls.OfType(Of Label).Where(Function(L) OForm.XETag.Attribute(L, "relation").Contains(".sd.")).ToList
            If Me.Controls("Header").Controls.Item("BancoContaNr").Text = "" Then
                OForm.Controls.ClearControls(lb)
            Else

                Dim sQuery As String = "Select isnull(Credito,0) Credito,isnull(Saldo,0) Saldo,isnull(Vinculado,0) Vinculado,isnull(Emitidos,0) Emitidos,(isnull(Saldo,0)+isnull(Credito,0)+isnull(Vinculado,0))-isnull(Emitidos,0) Disponivel From BancoConta Where BancoContaNr=@BancoContaNr"

                Dim LstP As New List(Of TextBox)
                LstP.Add(Controls("Header").Controls.Item("BancoContaNr"))

                Dim PSQL As New List(Of SqlParameter)
                DBSQL.Funcs.CtrlsParameters(LstP, PSQL, False)

                Try
                    Dim cmd As New SqlCommand()
                    cmd.CommandText = sQuery
                    cmd.Connection = ETL.Global.SQLConnect
                    Using scmd As SqlCommand = cmd
                        scmd.Parameters.AddRange(PSQL.ToArray)
                        Using dr As SqlDataReader = scmd.ExecuteReader
                            If dr.HasRows Then
                                While dr.Read
                                    For Each l As Label In lb
                                        l.Text = FormatNumber(dr(l.Name), 2, vbTrue, vbFalse)
                                    Next
                                    Exit While
                                End While
                            Else
                                OForm.Controls.ClearControls(lb)
                            End If
                        End Using
                    End Using
                    .Controls("Display").Text = $"Posição em {Now.ToShortDateString} {Now.ToShortTimeString}"
                    .Controls("Display").Visible = True
                Catch ex As Exception
                    OForm.Controls.ClearControls(lb)
                    MessageBox.Show("Não foi possível obter saldo da conta bancária.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                End Try
            End If
        End With
    End Sub
#Region "Relatórios por Pesquisa"
    Private Function ShowReport(sender As Button) As Boolean
        ' The search's report, its layout and stored query the screen's own (Relatorios\Conciliacao.rdlc, Conciliacao R).
        AGEDeclares.Mula.argReport = $"Conciliacao.rdlc{vbTab}Conciliacao;R{vbTab}{HGrade.Text}"
        FReport.MontarReport(Me.Controls, FGrade.CurrentRow, "", 1, "")
        ' argReport is cleared right after the report is built, so it applies to this call only.
        AGEDeclares.Mula.argReport = ""
        FReport.Dispose()
        System.Windows.Forms.Cursor.Current = Cursors.Default


        Return True
    End Function
#End Region
#Region "Chart Close"
    ''' <summary>
    ''' Undoes IChart: hides the chart panel and shows the result panels again. dsChart keeps its
    ''' tables, so IChart reopens the charts without reloading.
    ''' </summary>
    Private Function HClose(sender As Button) As Boolean
        Controls("PChart").Visible = False
        Controls("Result").Controls.Item("HResult").Visible = True
        Controls("Result").Controls.Item("DTResult").Visible = True

        Return True
    End Function

#End Region
    ''' <summary>
    ''' Binds a series to a chart table. BindChart(0) holds the X and Y column names and
    ''' BindChart(1) the dsChart table name; e.g. {"Dia,Valor", "ChartSaldo"} plots Valor over Dia
    ''' from the table that IChart named after that chart. It binds the DefaultView, so any filter
    ''' or sort on the view applies.
    ''' </summary>
    Private Function BindChartData(BindChart As String(), ChartSerie As DataVisualization.Charting.Series) As Boolean
        Dim aX As String() = BindChart(0).Split(",")
        ChartSerie.Points.DataBind(dsChart.Tables(BindChart(1)).DefaultView, aX(0), aX(1), Nothing)

        Return True
    End Function
End Class
