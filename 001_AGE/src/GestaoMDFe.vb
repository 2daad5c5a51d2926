' Runs stored, parameterised searches on this form and shows the results in a data grid, with a
' second grid above it for totals and merged column headings; it also filters, sorts, charts,
' prints reports and exports to Excel. Load checks the user's access, builds the controls and then
' wires the two grids in SetComps. ShowPesquisa checks the date range and calls GetPesquisa, which
' builds a search key from the filled inputs. It reads the query row for that key, turns its JSON
' into display settings held in clsPesquisa, and fills dtPesquisa either directly or through a
' private method named in those settings. Later actions (filter, sort, charts, reports, export)
' all read dtPesquisa, clsPesquisa, nPesquisa and WhereModelo, so a search must have run first.
' Several private methods are reached only by name, from the search settings or chart XML, rather
' than by direct calls.
Imports MeGrid
Imports System.Data.SqlClient
Imports System.Xml
Imports System.IO
Imports System.ComponentModel
Imports System.Reflection
Imports Newtonsoft.Json
Imports AGEClass
Imports AGE.AGETables
Public Class GestaoMDFe
    ''' <summary>
    ''' Name of the chart XML last built by IChart; a repeat request for the same name skips
    ''' rebuilding, and GetPesquisa empties it so new data forces a rebuild.
    ''' </summary>
    Private chartActive As String = ""
    ''' <summary>
    ''' Set to 1, 2, 3 or 4 for day, week, month or year grouping; if no grouping box is checked it
    ''' keeps the previous search's value.
    ''' </summary>
    Private nTempo As Int32
    ''' <summary>
    ''' Holds the search key; GetPesquisa first stores the qnumber sum here and then the full
    ''' composite key, which ShowReport also uses as the report Path.
    ''' </summary>
    Private nPesquisa As String = ""
    ''' <summary>
    ''' Row index saved when a filter is applied, so clearing the filter can return the cursor to
    ''' the same row.
    ''' </summary>
    Private nRowSelect As Int32 = 0
    ''' <summary>
    ''' Horizontal scroll position and last direction, read by HeaderCellPaint to decide which way
    ''' to shift the header grid.
    ''' </summary>
    Private lastScrollValue As Integer = 0
    Private keyDirection As Keys = Keys.Right
    ''' <summary>
    ''' Parameters attached to every chart query in GetTableChart; cleared when the Chart button
    ''' ends up disabled after a search.
    ''' </summary>
    Private ListParsPesquisa As New List(Of SqlClient.SqlParameter)
    ''' <summary>
    ''' Text taken from the query row and substituted for :Wherex: in chart queries.
    ''' </summary>
    Private WhereModelo As String = ""
    Private gbLastCol As Integer = 0
    Private RowTotal As Integer = 0
    Private pathExcel As String = ""
    ''' <summary>
    ''' Result table bound to FGrade; replaced on each search and read by filter, sort, totals,
    ''' charts and export.
    ''' </summary>
    Private dtPesquisa As New DataTable
    Private xeExcel As XElement
    ''' <summary>
    ''' The span element taken out of the layout by SinglePivot; TotalPivotRows reads its after and
    ''' before attributes later in the same search.
    ''' </summary>
    Private xeSpan As XElement
    Private xmlGrade As XmlNodeList
    Private TTForm As New ToolTip With {.IsBalloon = True}
    Private clsQuery As New AGEClass.AGEQuery
    Private clsRotina As New AGE.QSQL.UserApl
    Private clsAcesso As AGEClass.Acessocls
    Private drAcesso As DataRow
    ''' <summary>
    ''' Declared as Object, so members such as layout, header and rowtotal are resolved at run time;
    ''' GetPesquisa replaces it with the settings deserialized from the query row.
    ''' </summary>
    Private clsPesquisa As Object = New AGEClass.AGEPesquisa
    ''' <summary>
    ''' Data grid and totals grid, both looked up by name in SetComps; the header grid gets cloned
    ''' copies of the data grid's columns so the two line up.
    ''' </summary>
    Private FGrade As MeGrid.Grid
    Private dgHeader As MeGrid.Grid
    Private HGrade As System.Windows.Forms.Label
    ''' <summary>
    ''' Button that ran the last successful search; ExportExcel reads its wks attribute for the
    ''' worksheet name.
    ''' </summary>
    Private curVisao As Galdenix.Button
    Private lbCaption As Galdenix.Label
    Private lineFocus As System.Windows.Forms.Label
    Private brVisoes As System.Windows.Forms.Label
    Private dsChart As DataSet = New DataSet
    ''' <summary>
    ''' Adds the Win32 WS_EX_COMPOSITED extended style (&amp;H2000000), so the form and its children
    ''' paint double-buffered and redraw with less flicker.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or &H2000000
            Return cp
        End Get
    End Property
    ''' <summary>
    ''' Handles keys before the focused control sees them, so function keys act at form level
    ''' whatever has focus.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Select Case True
            ' F1 to F11 with no modifier land here. Any modifier raises the value past this
            ' range, so Alt+F4 reaches its own case below. F-keys with no action in TeclasAcao are
            ' still swallowed.
            Case keyData >= Keys.F1 And keyData <= Keys.F11
                TeclasAcao(keyData)
                Return True
            Case keyData = Keys.Back
                Return MyBase.ProcessCmdKey(msg, keyData)
            ' Alt+F4 goes through MeClose, the same path as the form's close button, instead of
            ' the default system close.
            Case keyData = (Keys.F4 Or Keys.Alt)
                Me.MeClose(Controls.Item("MeClose"))
                Return True
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function
    ''' <summary>
    ''' F3 clears the current search. F11 does anything only while a debugger is attached, and then
    ''' writes the form name, twice, into the DDE control of a new ETL.Programador.
    ''' </summary>
    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F3
                CancelInput()
            Case Keys.F11
                If System.Diagnostics.Debugger.IsAttached Then
                    Dim FProgramador As New ETL.Programador()
                    FProgramador.Controls.Item("DDE").Text = Me.Name & "," & Me.Name & ","
                End If
            Case Else
        End Select
    End Sub
    ''' <summary>
    ''' Returns the form to its empty state: focus moves to the caption, grid enter/leave handling
    ''' is turned off while the grids are emptied, the caption text is restored from its tag, and
    ''' focus ends on PVendaNr.
    ''' </summary>
    Private Sub CancelInput()
        Me.lbCaption.Focus()
        Me.FGrade.EnterLeave = False
        Me.dgHeader.EnterLeave = False
        OForm.ext.LoadMoment(Me, True)
        ' The row filter is cleared before the rows, so the next search starts unfiltered.
        dtPesquisa.DefaultView.RowFilter = ""
        dtPesquisa.Clear()
        Me.FGrade.DataSource = Nothing
        Me.FGrade.Rows.Clear()
        Me.dgHeader.Rows.Clear()
        HGrade.Text = OForm.XETag.Caption(HGrade)
        Me.Controls.Item("Header").Controls.Item("PVendaNr").Focus()
    End Sub
    Private Sub GestaoMDFe_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' Publishes this form's window handle through the MDI parent's DDE text and sets the
        ' shared menu buttons for this form.
        My.Forms.AGEMDI.DDE.Text = CInt(Me.Handle)
        Aplicacao.MenuBotoes(0, 0, 1, 0, 0, 0)

        AUTIOSQL.CurDecimal(0)
    End Sub
    ''' <summary>
    ''' On close, the form's query registration is removed, the result table is disposed and the
    ''' menu buttons are reset before ExitForm runs.
    ''' </summary>
    Private Sub GestaoMDFe_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        OForm.Funcs.DelFormquery(Name.ToString)
        TTForm = Nothing
        Me.dtPesquisa.Dispose()
        Me.BackgroundImage = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub
    ''' <summary>
    ''' Loads the user's permission row for this form; Nothing means no access. The row is kept in
    ''' drAcesso so ActiveBotoeira can enable buttons by column name.
    ''' </summary>
    Private Function FormAcessos() As Boolean
        Dim clsUser As New QSQL.UserApl()
        drAcesso = clsUser.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, CInt(AGEDeclares.EPC.UserNr), clsAcesso)
        Return drAcesso IsNot Nothing
    End Function
    ''' <summary>
    ''' Order matters: access is checked before any controls are built, and SetComps runs only after
    ''' XESeletor has created the controls it finds by name.
    ''' </summary>
    Private Sub GestaoMDFe_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not FormAcessos() Then
            Close()
            Exit Sub
        End If
        If OForm.Funcs.XESeletor(Me.Controls, Name.ToString) Then
            If SetComps() = False Then Close()
        Else
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Offers the AGEMDFe.Retorno statuses for picking; each enum name is shown with underscores
    ''' turned into spaces (A_B becomes "A B") next to its numeric value.
    ''' </summary>
    Private Function ShowStatus(ByVal sender As Control) As Boolean
        Dim dtEstados As New DataTable()
        dtEstados.Columns.Add("Status", GetType(String))
        dtEstados.Columns.Add("StatusNr", GetType(Integer))
        For Each nStatus As Integer In System.Enum.GetValues(GetType(AGEMDFe.Retorno))
            dtEstados.Rows.Add(System.Enum.Parse(GetType(AGEMDFe.Retorno), nStatus).ToString().Replace("_", " "), nStatus)
        Next
        dtEstados.DefaultView.Sort = "Status"

        ' The GridStyle label's Tag holds the XML style shared by every browse dialog on this
        ' form.
        Dim xeStyle As XElement = New XElement(XElement.Parse(CType(Me.Controls.Item("GridStyle"), System.Windows.Forms.Label).Tag))
        Using ShowF As New ETL.ETLBrowse()
            ShowF.ShowInTaskbar = False

            ShowF.ShowBrowse(sender, xeStyle, dtEstados)
        End Using
        dtEstados.Clear()
        dtEstados.Dispose()

        ' The browse dialog writes its result back into the sender's Tag; choice="true" under
        ' Browse means a row was chosen.
        Dim xeSender As XElement = New XElement(XElement.Parse(CType(sender, Control).Tag.ToString))
        Return xeSender.Element("Browse").Attribute("choice").Value = "true"
    End Function

    ''' <summary>
    ''' Same dialog with no table of its own; here the choice flag is read from the form's Tag, not
    ''' the sender's.
    ''' </summary>
    Private Function ShowBrowse(ByVal sender As Control) As Boolean
        Dim xeStyle As XElement = New XElement(XElement.Parse(CType(Me.Controls.Item("GridStyle"), System.Windows.Forms.Label).Tag))
        Using ShowF As New ETL.ETLBrowse()
            ShowF.ShowInTaskbar = False
            ShowF.ShowBrowse(sender, xeStyle, Nothing)
        End Using
        Dim xeSender As XElement = New XElement(XElement.Parse(Me.Tag.ToString))
        Return xeSender.Attribute("choice").Value = "true"
    End Function

    ''' <summary>
    ''' Makes checkboxes behave as an exclusive group: checking one unchecks each sibling in the
    ''' same panel whose relation attribute contains the sender's. For example, a sender with
    ''' relation "per" clears a sibling with "per,agr". Unchecking does nothing.
    ''' </summary>
    Private Sub CheckRelations(ByVal sender As Galdenix.Check)
        Dim chk As Panel = CType(sender.Parent, Panel)
        If sender.Checked = True Then
            Dim LstRel As List(Of Galdenix.Check) = chk.Controls.OfType(Of Galdenix.Check).Where(Function(C) C.Name <> sender.Name And OForm.XETag.Attribute(C, "relation").Contains(OForm.XETag.Attribute(sender, "relation"))).ToList
            For Each RC In LstRel
                RC.Checked = False
            Next
        End If
    End Sub
    ''' <summary>
    ''' Fills the UsuarioNr control with the logged-in user's number, so it can be read like any
    ''' other input control.
    ''' </summary>
    Private Sub SetUSer()
        Dim arr() As String = {"UsuarioNr"}
        For Each ct As String In arr
            Me.Controls.Item(ct).Text = ETL.Global.keyUserNr
        Next
    End Sub
    ''' <summary>
    ''' Adds up the qnumber attribute of every filled TextBox or Label and every checked Check,
    ''' giving a number that identifies the combination of inputs used. For example, filled controls
    ''' with qnumber 1 and 4 give "5". Distinct combinations give distinct sums only if the qnumber
    ''' values are chosen that way. Val turns an unreadable qnumber into 0. A nonzero nAcao returns
    ''' the comma-separated control names instead of the sum.
    ''' </summary>
    Private Function NumberQuery(Optional ByVal nAcao As Int32 = 0) As String
        Dim nQuery As Double = 0
        Dim sCtrls As String = ""
        Dim xlCtrls As IEnumerable(Of Control) = OForm.XETag.ControlsEntry(Me.Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Label", "Check"}, "qnumber", {""}, "<>")
        For Each ct As Control In xlCtrls
            Dim xeCt As XElement = XElement.Parse(ct.Tag)
            Select Case True
                Case TypeOf (ct) Is TextBox
                    If ct.Text <> "" Then
                        nQuery += Val(xeCt.@qnumber)
                        sCtrls &= ct.Name & ","
                    End If
                Case TypeOf (ct) Is Label
                    If ct.Text <> "" Then
                        nQuery += Val(xeCt.@qnumber)
                        sCtrls &= ct.Name & ","
                    End If
                Case TypeOf (ct) Is Galdenix.Check
                    If CType(ct, Galdenix.Check).Checked = True Then
                        nQuery += Val(xeCt.@qnumber)
                        sCtrls &= ct.Name & ","
                    End If
            End Select
        Next
        Return IIf(nAcao = 0, CStr(nQuery), sCtrls)
    End Function
    ''' <summary>
    ''' Runs one search end to end and returns (success, message to show, query text to log). Item3
    ''' is set only when the query itself fails.
    ''' </summary>
    Private Function GetPesquisa(ByVal sender As Galdenix.Button) As (Boolean, String, String)
        If DBSQL.Funcs.CheckConnect() = False Then Return (False, "", "")
        Me.lbCaption.Focus()
        Dim Retorno As (Boolean, String, String) = (False, "", "")
        Dim pnDialog As Panel = CType(Me.Controls.Item("Dialog"), Panel)

        Dim sVisao As String = OForm.XETag.Attribute(sender, "visao")

        ' nPesquisa briefly holds only the qnumber sum; it becomes the full key below.
        nPesquisa = NumberQuery()
        nRowSelect = 0
        Dim Pesquisa As String = $"{Me.Name} - {sVisao}_{nPesquisa}"
        ' For example, visao "Emit" with sum 5 gives "Emit_5".
        nPesquisa = $"{sVisao}_{nPesquisa}"

        With Me.Controls.Item("Dialog").Controls.Item("Pesquisas")
            ' The grouping and period numbers wrap the key: AgrupaNr "2" and PeriodosNr "3" turn
            ' "Emit_5" into "2_Emit_5_3". A checked agMes then appends "M", giving "2_Emit_5_3M".
            ' The checkboxes are tested in the order day, week, month, year, and the first checked
            ' one wins.
            If .Controls.Item("AgrupaNr").Text <> "" And .Controls.Item("PeriodosNr").Text <> "" Then
                nPesquisa = .Controls.Item("AgrupaNr").Text & "_" & nPesquisa & "_" & .Controls.Item("PeriodosNr").Text
            ElseIf .Controls.Item("AgrupaNr").Text <> "" Then
                nPesquisa = .Controls.Item("AgrupaNr").Text & "_" & nPesquisa
            ElseIf .Controls.Item("PeriodosNr").Text <> "" Then
                nPesquisa &= "_" & .Controls.Item("PeriodosNr").Text
            Else
                nPesquisa = $"{nPesquisa}"
            End If
            Select Case True
                Case CType(.Controls.Item("agDia"), Galdenix.Check).Checked = True
                    nPesquisa &= "D"
                    nTempo = 1
                Case CType(.Controls.Item("agSemana"), Galdenix.Check).Checked = True
                    nPesquisa &= "W"
                    nTempo = 2
                Case CType(.Controls.Item("agMes"), Galdenix.Check).Checked = True
                    nPesquisa &= "M"
                    nTempo = 3
                Case CType(.Controls.Item("agAno"), Galdenix.Check).Checked = True
                    nPesquisa &= "A"
                    nTempo = 4
            End Select
        End With

        Dim dtQuery As New DataTable

        ' The query model's placeholders are filled with the form name and the key. Because the
        ' key is pasted into SQL text, its single quotes are doubled so it stays inside a string
        ' literal.
        Using daQuery As New SqlDataAdapter(Replace(Replace((clsQuery.QueryModel & ",@FQQuery WhereModelo"), ":Consulta:", Me.Name), ":Numero:", nPesquisa.Replace("'", "''")), ETL.Global.SQLConnect)
            daQuery.Fill(dtQuery)
        End Using
        ' A missing row or a blank Query column means no search is defined for this key. A stored
        ' query that would insert, edit or delete data is refused with its own message.
        If dtQuery.Rows.Count = 0 OrElse dtQuery.Rows(0)("Query").ToString = "" Then
            Retorno.Item2 = $"Consulta {nPesquisa}, não disponível."
            Return Retorno
        ElseIf DBSQL.Funcs.CheckNotSelect(dtQuery.Rows(0)("Query").ToString) Then
            Retorno.Item2 = "Pesquisa não permite Inserção, Edição e Exclusão."
            dtQuery.Clear()
            Return Retorno
        End If
        Dim pQuery As String = dtQuery.Rows(0)("Query").ToString
        WhereModelo = dtQuery.Rows(0)("WhereModelo").ToString
        Dim ListPars As New List(Of Control)
        ' Componentes lists the controls whose values become SQL parameters through
        ' CtrlsParameters; unknown names are skipped.
        ListPars = CreateListControl(dtQuery.Rows(0)("Componentes").ToString())
        ' The WhereX control is the only source used for the bracketed placeholders in the query
        ' text itself.
        Dim ListPWhere As New List(Of Control) From {pnDialog.Controls.Item("WhereX")}
        ' JSONParam carries the display settings (layout, header, totals rows, fixed column,
        ' buttons and so on). Null members are skipped, so they keep the deserialized defaults
        ' before ClassInit runs.
        clsPesquisa = JsonConvert.DeserializeObject(Of AGEClass.AGEPesquisa)(dtQuery.Rows(0)("JSONParam").ToString(), New JsonSerializerSettings() With {.NullValueHandling = NullValueHandling.Ignore})
        OForm.ext.ClassInit(clsPesquisa)
        dtQuery.Clear()
        ' Only for user number -1000, the caption's tooltip shows the layout name and the resolved
        ' key.
        If AGEDeclares.EPC.UserNr = -1000 Then
            TTForm.SetToolTip(HGrade, clsPesquisa.layout & "-" & nPesquisa)
        End If
        ' The pattern matches bracketed tokens such as [De]; each is replaced from the controls
        ' picked here, and the header then becomes the grid caption.
        Dim lstParam As IEnumerable(Of Control) = OForm.XETag.ControlsEntry(Me.Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Label"}, "nullvalue", {"0", "1"}, "[")
        '
        'Troca parâmetros null values por registros seleciinados
        '
        AGEControls.ReplaceQueryPartWithControlValue(clsPesquisa.header, "\[([^]]+)\]", lstParam)

        HGrade.Text = clsPesquisa.header
        Dim pars As New List(Of SqlClient.SqlParameter)
        DBSQL.Funcs.CtrlsParameters(ListPars, pars, False)

        ' The paint handler is detached before the columns are rebuilt and attached again further
        ' down only when colspan is above 1. This keeps repeated searches from stacking handlers
        ' and stops old span settings from painting new columns.
        RemoveHandler dgHeader.CellPainting, AddressOf HeaderCellPaint
        ' Enter/leave handling stays off while the grids are torn down and refilled, and is
        ' switched back on only after the data and totals are in place.
        FGrade.EnterLeave = False
        dgHeader.EnterLeave = False
        FGrade.DataSource = Nothing
        FGrade.Rows.Clear()
        FGrade.Columns.Clear()

        dgHeader.Rows.Clear()
        dgHeader.Columns.Clear()
        dgHeader.ColSpan = False
        ' Fresh chart and result containers, so nothing from the previous search survives into
        ' this one.
        dsChart = New DataSet
        dtPesquisa = New DataTable

        AGEControls.ReplaceQueryPartWithControlValue(pQuery, "\[([^]]+)\]", ListPWhere)

        ' callfunction names a private method that receives (query, parameters) and must fill
        ' dtPesquisa itself, as SinglePivot does; IgnoreCase lets the JSON use any letter case.
        ' Any exception becomes the returned message.
        If Not clsPesquisa.callfunction = "" Then
            'Chama função SinglePivot que fará o tratamento do Pivot 
            Try
                Me.GetType().InvokeMember(clsPesquisa.callfunction, BindingFlags.Instance Or BindingFlags.InvokeMethod Or BindingFlags.NonPublic Or BindingFlags.IgnoreCase, Nothing, Me, {pQuery, pars})
            Catch ex As Exception
                Retorno.Item2 = ex.Message
                Return Retorno
            End Try
        Else
            ' A Nothing result is treated as a failed query just below.
            dtPesquisa = DBSQL.Funcs.DTReturn(pars, pQuery, Nothing)
        End If

        ' On failure the query text goes back for logging, and dtPesquisa is reset to an empty
        ' table so later handlers never see Nothing.
        If dtPesquisa Is Nothing Then
            Retorno.Item2 = $"Consulta falhou{Chr(13)}Favor contatar Suporte Técnico{Chr(13)}{nPesquisa}"
            Retorno.Item3 = pQuery
            dtPesquisa = New DataTable
            Return Retorno
        Else
            ' Shows the results panel and disables every action button; ActiveBotoeira later
            ' enables only the listed ones, and only when rows came back.
            Dim ShowPanel As Panel = Me.ShowPanelForm(sender)
            For Each ib As Galdenix.Button In ShowPanel.Controls("Botoeira").Controls.OfType(Of Galdenix.Button)()
                ib.Enabled = False
            Next
            '==================================================================================
            '================= Inicia Popular Datagrid Cabeçalho e Dados ======================
            '==================================================================================
            '
            ' Popula Colunas dgdados
            '
            FGrade.DataSource = dtPesquisa

            ' Applies the layout XML (a file name, or inline XML after SinglePivot) to the data
            ' grid's columns.
            OGrid.Funcs.XERowColumns(FGrade, clsPesquisa.layout, 0, 0)
            '
            ' Popula Columns dgHeader
            '
            For Each DC As DataGridViewColumn In FGrade.Columns.OfType(Of DataGridViewColumn).OrderBy(Function(X) X.DisplayIndex)
                dgHeader.Columns.Add(DC.Clone)
                dgHeader.Columns.Item(DC.Name).SortMode = DataGridViewColumnSortMode.NotSortable
                dgHeader.Columns.Item(DC.Name).ReadOnly = True
            Next
            '
            ' Popula Rows dgHeader (Append)
            '
            For i = 1 To clsPesquisa.rowtotal
                dgHeader.Rows.Add()
            Next
            '
            ' Popula Rows datagrids (Append)
            '
            If Not clsPesquisa.callpopafter = "" Then
                ' Comma-separated names of parameterless private methods, run in list order. When
                ' this list is set, the default totals step below is skipped, so one of the
                ' methods must fill the header totals. The first exception stops the remaining
                ' calls and its message is shown.
                Dim arrCalls As String() = clsPesquisa.callpopafter.Split(",")
                ' Every name is invoked with no arguments, so each must be a parameterless private
                ' method such as LiberaCols or TotalPivotRows.
                Try
                    For Each ArrR As String In arrCalls
                        Me.GetType().InvokeMember(ArrR, BindingFlags.InvokeMethod Or BindingFlags.NonPublic Or BindingFlags.IgnoreCase Or BindingFlags.Instance, Nothing, Me, {})
                    Next
                Catch exc As Exception
                    MessageBox.Show(If(exc.InnerException, exc).Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            Else
                If clsPesquisa.rowtotal > 0 Then
                    ' Totals go into the last header row; with rowtotal 2 they are written to row
                    ' index 1.
                    OGrid.Funcs.SumRowsCols(dgHeader, dtPesquisa, clsPesquisa.rowtotal - 1)
                End If
            End If
            dgHeader.EnterLeave = True
            FGrade.EnterLeave = True
            ' changecols is a flat list of name/width-change pairs; {"Valor", 20} widens Valor by
            ' 20 pixels in both grids. An odd count fails on the missing width.
            If Not clsPesquisa.changecols Is Nothing Then
                If clsPesquisa.changecols.Count > 0 Then
                    Dim ctresize As Integer = 0
                    For ctr = 0 To clsPesquisa.changecols.Count - 1 Step 2
                        ctresize = clsPesquisa.changecols(ctr + 1)
                        FGrade.Columns.Item(clsPesquisa.changecols(ctr)).Width += ctresize
                        dgHeader.Columns.Item(clsPesquisa.changecols(ctr)).Width += ctresize
                    Next
                End If
            End If

            ' Comma-separated column names hidden in both grids; each name must exist in both.
            If Not String.IsNullOrEmpty(clsPesquisa.novisible) Then
                Dim cols() As String = clsPesquisa.novisible.Split(",")
                For ctvisible = 0 To cols.Count - 1
                    FGrade.Columns.Item(cols(ctvisible)).Visible = False
                    dgHeader.Columns.Item(cols(ctvisible)).Visible = False
                Next
                cols = Nothing
            End If
            Me.Controls.Item("ChartGroup").Text = clsPesquisa.chart
            ' Freezing the same column in both grids keeps their left parts aligned while
            ' scrolling; HeaderCellPaint also uses this column as the point where merged headings
            ' start.
            dgHeader.Columns.Item(clsPesquisa.fixedcol).Frozen = True
            FGrade.Columns.Item(clsPesquisa.fixedcol).Frozen = True
            '
            ' Seleciona Primeira Row
            '
            Dim NotEmpty As Boolean = dtPesquisa.Rows.Count > 0
            ShowPanel.Controls.Item("Tools").Enabled = NotEmpty
            If clsPesquisa.colspan > 1 Then
                AddHandler dgHeader.CellPainting, AddressOf HeaderCellPaint
            End If
            If NotEmpty Then
                ' Selects the first data row in the first visible column and clears the header's
                ' selection, so only one grid shows a highlighted cell.
                FGrade.CurrentCell = FGrade.Item(FGrade.FirstDisplayedCell.ColumnIndex, 0)
                DG_LostFocus(dgHeader, EventArgs.Empty)
                sender.GoFocus = FGrade.Handle.ToString
                ActiveBotoeira(ShowPanel.Controls.Item("Botoeira"))
            Else
                dgHeader.CurrentCell = dgHeader.Item(dgHeader.FirstDisplayedCell.ColumnIndex, 0)
                dgHeader.LeaveCell = True
                sender.GoFocus = dgHeader.Handle.ToString
            End If

            ' Controls.Item matches keys without regard to case, so "botoeira" finds Botoeira. If
            ' charts are off for this search, chart parameters and where text are dropped so a
            ' later chart can't use stale ones.
            If ShowPanel.Controls.Item("botoeira").Controls.Item("Chart").Enabled = False Then
                ListParsPesquisa.Clear()
                WhereModelo = ""
            End If
            ' Stores the column's full width; dgDadosColResize later subtracts the scrollbar width
            ' from this saved value.
            If Not String.IsNullOrEmpty(clsPesquisa.colresize) Then
                clsPesquisa.wcolresize = FGrade.Columns.Item(clsPesquisa.colresize).Width
            End If
            '
            ' Atualizado processos secundários (WhereModelo, Chart, etc...)
            '
            chartActive = ""
            ' Fits the header panel to its rows first, then adjusts the resizable column for the
            ' scrollbar.
            AjustedgHeader()
            curVisao = sender
            Return (True, Retorno.Item2, Retorno.Item3)
        End If
    End Function
    ''' <summary>
    ''' Turns a comma-separated list of control names into controls, searching nested containers.
    ''' Unknown names are skipped and an empty string gives an empty list.
    ''' </summary>
    Private Function CreateListControl(ByVal Ctrs As String) As List(Of Control)
        Dim ListPars As New List(Of Control)
        If Ctrs <> "" Then
            For Each pnl As String In Ctrs.Split(",")
                Dim NewPnl As Control = Me.Controls.Find(pnl, True).FirstOrDefault
                If Not NewPnl Is Nothing Then ListPars.Add(NewPnl)
            Next
        End If
        Return ListPars
    End Function
    ''' <summary>
    ''' The sender's Tag XML names the panel to show in its active attribute; each attribute name
    ''' under Deactive is a control to hide, and attribute values are ignored. For example,
    ''' active="Result" with Deactive Dialog="" shows Result and hides Dialog.
    ''' </summary>
    Private Function ShowPanelForm(ByVal sender As Control) As Panel
        Dim xeSender As XElement = New XElement(XElement.Parse(sender.Tag.ToString))
        Dim ShowPanel As Panel = Me.Controls.Item(xeSender.@active)
        ShowPanel.Visible = True
        Dim xeDeactive As New XElement(xeSender.Element("Deactive"))
        For Each XCtrl As XAttribute In xeDeactive.Attributes
            Me.Controls.Item(XCtrl.Name.ToString()).Visible = False
        Next
        Return ShowPanel
    End Function
    ''' <summary>
    ''' Same Tag layout as ShowPanelForm, but the active panel is hidden as well as the Deactive
    ''' controls.
    ''' </summary>
    Private Sub ResetPanels(ByVal sender As Control)
        Dim xeSender As XElement = New XElement(XElement.Parse(sender.Tag.ToString))
        Dim HidePanel As Panel = Me.Controls.Item(xeSender.@active)
        HidePanel.Visible = False
        Dim xeDeactive As New XElement(xeSender.Element("Deactive"))
        For Each XCtrl As XAttribute In xeDeactive.Attributes
            Me.Controls.Item(XCtrl.Name.ToString()).Visible = False
        Next
    End Sub
    ''' <summary>
    ''' Enables the buttons named in the comma-separated botoeira setting, after a leading comma is
    ''' trimmed off, which is written back. A button with a matching column in the permission row
    ''' takes that column's value; otherwise it is enabled. Buttons left out of the list stay
    ''' disabled.
    ''' </summary>
    Private Sub ActiveBotoeira(ByVal Botoeira As Panel)
        If clsPesquisa.botoeira <> "" Then
            clsPesquisa.botoeira = clsPesquisa.botoeira.TrimStart(",")
            Dim btnAcoes As String() = clsPesquisa.botoeira.Split(",")
            For Each nm In btnAcoes
                Dim Btn = Botoeira.Controls.Find(nm, False).FirstOrDefault
                If Not Btn Is Nothing Then
                    If drAcesso.Table.Columns.Contains(Btn.Name) = True Then
                        Btn.Enabled = drAcesso(Btn.Name)
                    Else
                        Btn.Enabled = True
                    End If
                End If
            Next
        End If
        Exit Sub
    End Sub
    Private Function MountPTCols(ByVal ColSpan As Integer, ByVal sql As String, ByVal nTempo As Integer, Optional ByVal Comando As String = "") As String
        Return ""
    End Function
    Private Sub FGrade_DataError(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs)
        e.Cancel = False
    End Sub
    ''' <summary>
    ''' Toggles a filter on the current cell's value: with no filter set, it builds a RowFilter from
    ''' the column, the Operador text and the value; with a filter set, it clears it. A string
    ''' column Nome holding O'Neil with "=" gives Nome='O''Neil'. A string column allows only = and
    ''' &lt;&gt;.
    ''' </summary>
    Private Function FilterTable(ByVal sender As Galdenix.Button) As Boolean
        If Not FGrade.CurrentCell Is Nothing Then
            Dim Operador As String = Me.Controls.Item("Operador").Text
            With FGrade
                .EnterLeave = False
                Dim Filtro As String = ""
                Dim nRS As Int32 = 0
                Dim dgRow = .Rows(.CurrentCell.RowIndex)
                Dim dgCol As Integer = .CurrentCell.ColumnIndex
                If dtPesquisa.DefaultView.RowFilter = "" Then
                    Dim Caption As String = ""
                    Caption = .Columns(dgCol).HeaderText.Replace(Chr(13), "") & Operador & dgRow.Cells(dgCol).FormattedValue
                    If IsDBNull(dgRow.Cells(dgCol).Value) Then
                        Select Case .Columns(dgCol).ValueType
                            Case GetType(String)
                                If Operador = "=" Or Operador = "<>" Then
                                    ' An empty string cell also matches nulls: "=" gives Nome=''
                                    ' or Nome Is Null, and "<>" gives Nome<>'' and Not Nome Is
                                    ' Null.
                                    Filtro = .CurrentCell.OwningColumn.Name & Operador & "''" & IIf(Operador = "=", " or ", " and Not ") & .CurrentCell.OwningColumn.Name & " Is Null"
                                    Caption &= " - Vazio"
                                Else
                                    Return False
                                End If
                            Case Else
                                Caption = .Columns(dgCol).HeaderText.Replace(Chr(13), "") & Operador & "Vazio"
                                Select Case Operador
                                    Case "<>"
                                        Filtro = "Not " & .CurrentCell.OwningColumn.Name & " Is Null"
                                    Case Else
                                        Filtro = .CurrentCell.OwningColumn.Name & " Is Null"
                                End Select
                        End Select
                    Else
                        Select Case .Columns(dgCol).ValueType
                            Case GetType(Decimal), GetType(Double), GetType(Int32)
                                ' Both sides are converted to Decimal so numeric columns compare
                                ' by value, not as text; DBNumber puts the displayed value into a
                                ' form the filter expression can parse.
                                Filtro = "Convert(" & .CurrentCell.OwningColumn.Name & ",System.Decimal)" & Operador & "Convert(" & Aplicacao.DBNumber(.CurrentCell.FormattedValue) & ",System.Decimal)"
                            Case GetType(String)
                                If Operador = "=" Or Operador = "<>" Then
                                    Filtro = .CurrentCell.OwningColumn.Name & Operador & "'" & .CurrentCell.Value.ToString.Replace("'", "''") & "'"
                                Else
                                    Return False
                                End If
                            Case Else
                                Filtro = .CurrentCell.OwningColumn.Name & Operador & "'" & .CurrentCell.Value.ToString.Replace("'", "''") & "'"
                        End Select
                        Filtro = Filtro
                    End If
                    ' Yes/no columns read as Sim/Não in the caption instead of True/False.
                    HGrade.Text = clsPesquisa.header & " - " & Caption.Replace("True", "Sim").Replace("False", "Não")
                    ' The row is saved before filtering so clearing restores it; while a filter is
                    ' on, nRS stays 0 and the cursor goes to the first matching row.
                    nRowSelect = FGrade.CurrentRow.Index
                    dtPesquisa.DefaultView.RowFilter = Filtro
                Else
                    dtPesquisa.DefaultView.RowFilter = ""
                    HGrade.Text = clsPesquisa.header
                    nRS = nRowSelect
                End If
                If .Rows.Count > 0 Then
                    ' Filtering can show or hide the vertical scrollbar, so the border and the
                    ' resizable column are recalculated.
                    If Not String.IsNullOrEmpty(clsPesquisa.colresize) Then
                        ChangedgHeaderBorder()
                        dgDadosColResize()
                    End If
                    .CurrentCell = DirectCast(.Item(dgCol, nRS), DataGridViewCell)
                    .CurrentCell.Selected = True
                    .Focus()
                    .LeaveCell = True

                Else
                    .Focus()
                End If
            End With
            ' Totals are taken from the visible rows only; a filtered view is copied with ToTable
            ' so the header matches what the grid shows.
            If clsPesquisa.rowtotal > 0 Then
                If dtPesquisa.DefaultView.RowFilter = "" Then
                    OGrid.Funcs.SumRowsCols(dgHeader, dtPesquisa, clsPesquisa.rowtotal - 1)
                Else
                    OGrid.Funcs.SumRowsCols(dgHeader, dtPesquisa.DefaultView.ToTable, clsPesquisa.rowtotal - 1)
                End If
            End If
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' The button's defaultvalue attribute supplies the sort direction text. The sibling named by
    ''' friend has its tooltip cleared while this button's tooltip shows the new order.
    ''' </summary>
    Private Function OrderTable(ByVal sender As Galdenix.Button) As Boolean
        Dim Direc As String = OForm.XETag.Attribute(sender, "defaultvalue")
        Dim XTable As String = OForm.XETag.Attribute(sender, "friend")
        Dim GradeOrder = SortTable(Direc)
        TTForm.SetToolTip(sender, GradeOrder)
        TTForm.SetToolTip(sender.Parent.Controls(XTable), "")
        Return True
    End Function
    ''' <summary>
    ''' Sorts by the selected column and then by the settings' xorder suffix. Direcao " DESC" and
    ''' xorder ",Data" give "Valor DESC,Data". xorder is compared with a leading comma added, so it
    ''' is expected to start with one. The cursor returns to the same row index, which now holds a
    ''' different record.
    ''' </summary>
    Private Function SortTable(ByVal Direcao As String) As String
        Dim Caption As String = ""
        With FGrade
            .EnterLeave = False
            Dim RowSelected As Int32 = .CurrentCell.RowIndex
            Dim ColSelected As Int32 = .CurrentCell.ColumnIndex
            dtPesquisa.DefaultView.Sort = .Columns(ColSelected).Name & Direcao & clsPesquisa.xorder.ToString
            If "," & .Columns(ColSelected).Name.ToLower = clsPesquisa.xorder.ToString.ToLower Then
                Caption = .Columns(ColSelected).HeaderText.Replace(Chr(13), "")
            Else
                Caption = .Columns(ColSelected).HeaderText.Replace(Chr(13), "") & clsPesquisa.xorder.ToString
            End If
            .CurrentCell = FGrade.Item(ColSelected, RowSelected)
            .Focus()
            .LeaveCell = True
        End With
        Return Caption
    End Function
    ''' <summary>
    ''' Lists the reports registered for this form and the current search key, with their
    ''' parameters. It returns False without a dialog when there are none; otherwise the choice is
    ''' read from the form's Tag.
    ''' </summary>
    Private Function ShowReport(ByVal sender As Galdenix.Button) As Boolean
        Dim sql As String = "Select Descricao Relatorio,Report,Params From Relatorio Where Form=@Form And Path=@Path Order By Descricao"
        Dim dtReport As New DataTable
        Using dt As New System.Data.SqlClient.SqlDataAdapter(sql, ETL.Global.SQLConnect)
            dt.SelectCommand.Parameters.AddWithValue("@Form", Me.Name)
            dt.SelectCommand.Parameters.AddWithValue("@Path", nPesquisa)
            dt.Fill(dtReport)
        End Using
        If dtReport.Rows.Count = 0 Then
            Return False
        Else
            Dim xeStyle As XElement = New XElement(XElement.Parse(CType(Me.Controls.Item("GridStyle"), System.Windows.Forms.Label).Tag))
            Using ShowF As New ETL.ETLBrowse()
                ShowF.ShowInTaskbar = False
                ShowF.ShowBrowse(sender, xeStyle, dtReport)
            End Using
            Dim xeSender As XElement = New XElement(XElement.Parse(Me.Tag.ToString))
            Return xeSender.Attribute("choice").Value = "true"
        End If
    End Function
    ''' <summary>
    ''' Passes the report name, its parameters and the grid caption tab-separated through the shared
    ''' argReport, which is emptied straight after so no later report picks them up.
    ''' </summary>
    Private Function EscReport(ByVal sender As Control, ByVal dgr As DataGridViewRow) As Boolean
        Me.Cursor = Cursors.WaitCursor
        AGEDeclares.Mula.argReport = dgr.Cells("Report").FormattedValue & Chr(9) & dgr.Cells("Params").FormattedValue & Chr(9) & HGrade.Text
        FReport.MontarReport(Me.Controls.Item("Dialog").Controls, dgr, "", 1, "")
        AGEDeclares.Mula.argReport = ""
        FReport.Dispose()
        Me.Cursor = Cursors.Default
        Return True
    End Function
    ''' <summary>
    ''' The sender's Browse element names the query to run; when it returns no rows, no dialog is
    ''' shown and the result is False.
    ''' </summary>
    Private Function ShowDTBrowse(ByVal sender As Control) As Boolean
        Dim dt As New DataTable
        Dim xeSender As New XElement(XElement.Parse(sender.Tag.ToString).Element("Browse"))
        GetTable(xeSender, dt)
        Dim Retorno As Boolean = dt.Rows.Count > 0
        If Retorno Then
            Dim xeStyle As XElement = New XElement(XElement.Parse(CType(Me.Controls.Item("GridStyle"), System.Windows.Forms.Label).Tag))
            Using ShowF As New ETL.ETLBrowse() With {.ShowInTaskbar = False}
                ShowF.ShowBrowse(sender, xeStyle, dt)
            End Using
            Dim xeSender1 As XElement = New XElement(XElement.Parse(sender.Tag.ToString))
            Retorno = xeSender1.Element("Browse").Attribute("choice").Value = "true"
        End If
        dt.Clear()
        dt.Dispose()
        Return Retorno
    End Function
    ''' <summary>
    ''' Builds the charts named in the chosen row's XMLChart, using the Result panel's cmdChart
    ''' button as sender because its Tag drives which panels are shown.
    ''' </summary>
    Private Function EscChart(ByVal sender As Control, ByVal dgr As DataGridViewRow) As Boolean
        Me.Cursor = Cursors.WaitCursor
        IChart(Me.Controls.Item("Result").Controls.Item("Botoeira").Controls.Item("cmdChart"), dgr.Cells("XMLChart").FormattedValue)
        Me.Cursor = Cursors.Default
        Return True
    End Function
    ''' <summary>
    ''' Loads a chart XML file from PathXML and rebuilds each Chart control it names in the Charts
    ''' panel. Series, titles, legends and areas are cleared first, then properties are applied. A
    ''' Get child loads a data table, named after its chart, into dsChart, where the bind methods
    ''' look tables up by name. The dtChart array has four slots, so at most four Get elements can
    ''' be used.
    ''' </summary>
    Private Function IChart(ByVal sender As Galdenix.Button, ByVal XMLChart As String) As Boolean
        Dim xeSender As XElement = New XElement(XElement.Parse(sender.Tag))
        Dim ShowPanel As Panel = Me.Controls.Item(xeSender.@active)
        ShowPanel.Visible = True
        ShowPanel.Controls.Item("Header").Controls.Item("HChart").Text = HGrade.Text
        For Each XCtrl As XAttribute In xeSender.Elements("Deactive").Attributes
            Me.Controls.Item(XCtrl.Name.ToString()).Visible = False
        Next
        ' Asking again for the chart already shown leaves the controls as they are, with no new
        ' queries.
        If chartActive = XMLChart Then
            Return True
        Else
            Dim xeChart As XElement
            xeChart = OForm.Controls.OpenXElement(XMLChart, ETL.Global.PathXML)
            If xeChart Is Nothing Then Return False

            dsChart = New DataSet
            Dim dtChart(3) As DataTable
            Dim nDt As Integer = 0
            Dim clsChart As New AGEControls
            Dim clsType As Type = clsChart.GetType()
            For Each XeCtrl As XElement In xeChart.Elements
                Dim cChart As New DataVisualization.Charting.Chart()
                cChart = CType(ShowPanel.Controls.Item("Charts").Controls.Item(XeCtrl.Attribute("Name").Value), DataVisualization.Charting.Chart)

                cChart.Legends.Clear()
                cChart.Titles.Clear()
                cChart.Series.Clear()
                cChart.ChartAreas.Clear()
                OForm.Funcs.XEControlsProp(cChart, XeCtrl, True)
                Dim xeGet As XElement = XeCtrl.Element("Get")
                If Not xeGet Is Nothing Then
                    dtChart(nDt) = New DataTable()
                    GetTableChart(xeGet, dtChart(nDt))
                    dtChart(nDt).TableName = cChart.Name
                    dsChart.Tables.Add(dtChart(nDt))
                    nDt += 1
                End If

                ' Each present section is passed to the public AGEControls method called Chart
                ' plus the section name, such as ChartSeries for Series.
                For Each xelm As String In {"Title", "Legend", "ChartAreas", "Series"}
                    If Not XeCtrl.Element(xelm) Is Nothing Then
                        Dim xeChartItem As XElement = XeCtrl.Element(xelm)
                        Dim chartMember As MethodInfo = clsType.GetMethod($"Chart{xelm}")
                        chartMember.Invoke(clsChart, {xeChartItem, cChart})
                    End If
                Next
                cChart.Visible = True
            Next

            chartActive = XMLChart
        End If
        Return True
    End Function
    ''' <summary>
    ''' BindChart(0) holds "X,Y" column names and BindChart(1) the dsChart table name, e.g.
    ''' {"Mes,Total","cht1"}. On error a message is shown and False is returned.
    ''' </summary>
    Private Function BindChartData(ByVal BindChart() As String, ByVal ChartSerie As DataVisualization.Charting.Series) As Boolean
        Try
            Dim bxys As String() = BindChart(0).Split(",")
            ChartSerie.Points.DataBind(dsChart.Tables(BindChart(1)).DefaultView, bxys(0), bxys(1), Nothing)
            Return True
        Catch exc As Exception
            MessageBox.Show(exc.Message, ChartSerie.Name, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Takes one string "X,Y,...,Table" whose last item is the dsChart table name, e.g.
    ''' "Mes,Total,cht1" binds Mes to Total from cht1.
    ''' </summary>
    Private Function BindChartTable(ByVal BindChart() As String, ByVal ChartSerie As DataVisualization.Charting.Series) As Boolean
        Try
            Dim bxys As String() = BindChart(0).Split(",")
            Dim ct As Integer = bxys.Count - 1
            ChartSerie.Points.DataBind(dsChart.Tables(bxys(ct)).DefaultView, bxys(0), bxys(1), Nothing)
            Return True
        Catch exc As Exception
            MessageBox.Show(exc.Message, ChartSerie.Name, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Groups rows and adds one point per inner pair, using its first item as X and its decimal as
    ''' Y; the outer key is not used for the point. Order defaults to "Agrupa.ASC". Agrupa missing
    ''' or "Soma" means sum, and any other value means count.
    ''' </summary>
    Private Function BindChartGroupList(ByVal xe As XElement, ByVal ChartSerie As DataVisualization.Charting.Series) As Boolean
        Try
            Dim xys As String() = xe.Attribute("SerieXY").Value.Split(",")
            Dim xysList As New List(Of (String, String)) From {(xys(0), xys(1))}
            Dim xFilters As New List(Of (String, Object))
            Dim Order As String
            If xe.Attribute("Order") Is Nothing Then
                Order = "Agrupa.ASC"
            Else
                Order = xe.@Order
            End If

            Dim dict As List(Of (X As Object, lstY As List(Of (Y As Object, z As Decimal))))
            Select Case True
                ' With no Table attribute the current results are grouped. Otherwise Table names a
                ' private method, optionally with one argument after a dot; "CopyRowsTable.10"
                ' groups the first eleven result rows.
                Case xe.Attribute("Table") Is Nothing
                    Select Case True
                        Case xe.Attribute("Agrupa") Is Nothing
                            dict = PopTables.SomaGrupoColunasDistintas(dtPesquisa, xysList, xFilters, Order)
                        Case xe.Attribute("Agrupa").Value = "Soma"
                            dict = PopTables.SomaGrupoColunasDistintas(dtPesquisa, xysList, xFilters, Order)
                        Case Else
                            dict = PopTables.ContaGrupoColunasDistintas(dtPesquisa, xysList, xFilters, Order)
                    End Select
                Case Else
                    Dim dtSel As New DataTable
                    Dim Table As String() = xe.@Table.Split(".")
                    Dim selTable As MethodInfo = Me.GetType.GetMethod(Table(0), BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.IgnoreCase)
                    If Table.Count = 1 Then
                        selTable.Invoke(Me, {})
                    Else
                        dtSel = selTable.Invoke(Me, {Table(1)})
                    End If
                    Select Case True
                        Case xe.Attribute("Agrupa") Is Nothing
                            dict = PopTables.SomaGrupoColunasDistintas(dtSel, xysList, xFilters, Order)
                        Case xe.Attribute("Agrupa").Value = "Soma"
                            dict = PopTables.SomaGrupoColunasDistintas(dtSel, xysList, xFilters, Order)
                        Case Else
                            dict = PopTables.ContaGrupoColunasDistintas(dtSel, xysList, xFilters, Order)
                    End Select
                    dtSel.Rows.Clear()

            End Select

            For Each tp In dict
                For Each dpoints In tp.Item2
                    ChartSerie.Points.AddXY(dpoints.Item1, dpoints.Item2)
                Next
            Next
            Return True
        Catch exc As Exception
            MessageBox.Show(exc.Message, ChartSerie.Name, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same grouping rules as BindChartGroupList, read from the Bindings child, but each pair
    ''' becomes its own series. It is named after the pair's X value, styled from xeSerie and given
    ''' one point. Series are addressed by count, which relies on IChart having cleared the chart's
    ''' series first.
    ''' </summary>
    Private Function BindSeriesRowsGroupList(ByVal xeSerie As XElement, ByVal ChartSerie As DataVisualization.Charting.Chart) As Boolean
        Try
            Dim xeBinds As XElement = xeSerie.Element("Bindings")
            Dim xys As String() = xeBinds.Attribute("SerieXY").Value.Split(",")
            Dim xysList As New List(Of (String, String)) From {(xys(0), xys(1))}
            Dim xFilters As New List(Of (String, Object))
            Dim Order As String
            If xeBinds.Attribute("Order") Is Nothing Then
                Order = "Agrupa.ASC"
            Else
                Order = xeBinds.@Order
            End If

            Dim dict As List(Of (X As Object, lstY As List(Of (Y As Object, z As Decimal))))
            Select Case True
                Case xeBinds.Attribute("Table") Is Nothing
                    Select Case True
                        Case xeBinds.Attribute("Agrupa") Is Nothing
                            dict = PopTables.SomaGrupoColunasDistintas(dtPesquisa, xysList, xFilters, Order)
                        Case xeBinds.Attribute("Agrupa").Value = "Soma"
                            dict = PopTables.SomaGrupoColunasDistintas(dtPesquisa, xysList, xFilters, Order)
                        Case Else
                            dict = PopTables.ContaGrupoColunasDistintas(dtPesquisa, xysList, xFilters, Order)
                    End Select
                Case Else
                    Dim dtSel As New DataTable
                    Dim Table As String() = xeBinds.@Table.Split(".")
                    Dim selTable As MethodInfo = Me.GetType.GetMethod(Table(0), BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.IgnoreCase)
                    If Table.Count = 1 Then
                        selTable.Invoke(Me, {})
                    Else
                        dtSel = selTable.Invoke(Me, {Table(1)})
                    End If
                    Select Case True
                        Case xeBinds.Attribute("Agrupa") Is Nothing
                            dict = PopTables.SomaGrupoColunasDistintas(dtSel, xysList, xFilters, Order)
                        Case xeBinds.Attribute("Agrupa").Value = "Soma"
                            dict = PopTables.SomaGrupoColunasDistintas(dtSel, xysList, xFilters, Order)
                        Case Else
                            dict = PopTables.ContaGrupoColunasDistintas(dtSel, xysList, xFilters, Order)
                    End Select
                    dtSel.Rows.Clear()
            End Select
            Dim cS As Integer = 0
            For Each tp In dict
                For Each dpoints In tp.Item2
                    ChartSerie.Series.Add(dpoints.Item1)
                    AGEControls.XESetSerie(xeSerie, ChartSerie.Series.Item(cS))
                    ChartSerie.Series.Item(cS).Points.AddXY(dpoints.Item1, dpoints.Item2)
                    cS += 1
                Next
            Next
            Return True
        Catch exc As Exception
            MessageBox.Show(exc.Message, ChartSerie.Name, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' GetQuery returns the SQL in slot 0; an empty string means no query, and the table stays
    ''' empty. :Wherex: takes the search's where text.
    ''' </summary>
    Private Sub GetTableChart(ByVal e As XElement, ByVal dt As DataTable)
        dt.Rows.Clear()
        Dim getQuery As String() = DBSQL.Funcs.GetQuery(Name, e.@query, e.@number)
        If getQuery(0) = "" Then
            Exit Sub
        Else
            getQuery(0) = getQuery(0).Replace(":Wherex:", WhereModelo)
            Using da As New System.Data.SqlClient.SqlDataAdapter(getQuery(0), ETL.Global.SQLConnect)
                da.SelectCommand.Parameters.AddRange(ListParsPesquisa.ToArray)
                Try
                    da.Fill(dt)
                Finally
                    ' The shared parameters are detached in Finally because an SqlParameter can
                    ' belong to only one command; if one were left attached, the next chart query
                    ' would throw.
                    da.SelectCommand.Parameters.Clear()
                End Try
            End Using
        End If
    End Sub

    ''' <summary>
    ''' rows is the last index to copy, inclusive and capped at the table's end: "10" copies rows 0
    ''' to 10, and on a five-row table it copies 0 to 4. An empty table gives -1 and copies nothing.
    ''' The parameter is untyped because it arrives as text from a Table attribute.
    ''' </summary>
    Private Function CopyRowsTable(ByVal rows) As DataTable
        Dim dtCols As New DataTable
        dtCols = dtPesquisa.Clone()
        If CInt(rows) >= dtPesquisa.Rows.Count Then
            rows = dtPesquisa.Rows.Count - 1
        End If
        For ct As Integer = 0 To rows
            dtCols.ImportRow(dtPesquisa.Rows(ct))
        Next
        Return dtCols
    End Function
    ''' <summary>
    ''' getQuery(1) is a comma-separated list of parameter names, resolved from controls with no
    ''' data rows to draw from.
    ''' </summary>
    Private Sub GetTable(ByVal e As XElement, ByVal dt As DataTable)
        dt.Rows.Clear()
        Dim getQuery As String() = DBSQL.Funcs.GetQuery(Name, e.@query, e.@number)
        If getQuery(0) = "" Then
            Exit Sub
        Else
            Dim cmdPars As List(Of SqlParameter) = StringDataRowParameters(getQuery(1), New List(Of DataRow))
            Using da As New System.Data.SqlClient.SqlDataAdapter(getQuery(0), ETL.Global.SQLConnect)
                da.SelectCommand.Parameters.AddRange(cmdPars.ToArray)
                da.Fill(dt)
                da.SelectCommand.Parameters.Clear()
            End Using
        End If
    End Sub
    Private Function StringDataRowParameters(ByVal Qry As String, ByVal Rows As List(Of DataRow)) As List(Of SqlParameter)
        Dim ListPars As New List(Of Control)
        Dim ListOficial As String() = Qry.Split(",")
        For Each LO As String In ListOficial
            Dim pnl As Control = Me.Controls.Find(LO, True).FirstOrDefault
            If Not pnl Is Nothing Then
                ListPars.Add(pnl)
                ' Reassigning the array inside For Each doesn't change the loop, which keeps
                ' walking the array it started with; the new array just marks the name as
                ' resolved.
                ListOficial = ListOficial.Where(Function(w) w IsNot LO).ToArray
            End If
        Next
        Dim Parameters As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(ListPars, Parameters, False)
        For Each drRow As DataRow In Rows
            For Each LO As String In ListOficial
                If drRow.Table.Columns.Contains(LO) Then
                    Parameters.Add(New SqlParameter($"@{LO}", drRow.Item(LO)))
                    ListOficial = ListOficial.Where(Function(w) w IsNot LO).ToArray
                End If
            Next
        Next
        For Each LO As String In ListOficial
            Parameters.Add(New SqlParameter($"@{LO}", DBNull.Value))
        Next
        Return Parameters

    End Function
    ''' <summary>
    ''' Validates the date range, runs the search under a wait cursor, shows any message, and logs
    ''' the failed query text under a key built from the form name.
    ''' </summary>
    Private Function ShowPesquisa(ByVal sender As Galdenix.Button) As Boolean
        Me.lbCaption.Focus()
        If Not VDIntervalos(sender) Then Return False
        Me.Cursor = Cursors.WaitCursor
        Dim lRetorno As (Boolean, String, String) = GetPesquisa(sender)
        Me.Cursor = Cursors.Default
        If lRetorno.Item2 <> "" Then MessageBox.Show(lRetorno.Item2, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        If lRetorno.Item3 <> "" Then DGCodes.AGESaveLog($"{Name}-ShowEstoque", lRetorno.Item2, lRetorno.Item3)
        Return lRetorno.Item1

    End Function
    ''' <summary>
    ''' Must run after the controls exist: it caches the grids and labels by name and wires their
    ''' handlers once. BarHeader is sized to the data grid's vertical scrollbar, so the header grid
    ''' stops where the data columns stop.
    ''' </summary>
    Private Function SetComps() As Boolean
        SetUSer()
        lbCaption = DirectCast(Me.Controls.Item("Header").Controls.Item("Caption"), Galdenix.Label)
        brVisoes = CType(Me.Controls.Item("brVisoes"), System.Windows.Forms.Label)
        lineFocus = CType(Me.Controls.Item("LineFocus"), System.Windows.Forms.Label)
        OForm.ext.ClassInit(clsPesquisa)
        FGrade = DirectCast(Me.Controls.Find("dgDados", True).FirstOrDefault, MeGrid.Grid)
        dgHeader = DirectCast(Me.Controls.Find("dgHeader", True).FirstOrDefault, MeGrid.Grid)

        AddHandler dgHeader.KeyDown, AddressOf DG_KeyDown
        AddHandler dgHeader.LostFocus, AddressOf DG_LostFocus
        AddHandler dgHeader.ColumnAdded, AddressOf dgHeader_ColumnAdded

        Dim BarHeader As Control = dgHeader.Parent.Controls.Item("BarHeader")
        BarHeader.BackColor = Control.DefaultBackColor
        Dim vScroll As VScrollBar = CType(FGrade, Control).Controls.OfType(Of VScrollBar).FirstOrDefault
        BarHeader.Width = vScroll.Width

        BarHeader = Nothing
        AddHandler FGrade.KeyDown, AddressOf DG_KeyDown
        AddHandler FGrade.Scroll, AddressOf FGrade_Scroll
        AddHandler FGrade.ColumnAdded, AddressOf FGrade_ColumnAdded
        AddHandler FGrade.DataBindingComplete, AddressOf FGrade_DataBindingComplete

        HGrade = CType(Me.Controls.Find("HGrade", True).FirstOrDefault, System.Windows.Forms.Label)
        ' The caption panel's starting height is kept in HGrade's defaultvalue attribute.
        OForm.XETag.SetAttribute(HGrade, "defaultvalue", HGrade.Parent.Height)

        Return True
    End Function
    ''' <summary>
    ''' Records only horizontal movement: the direction is compared with the last scroll position
    ''' and kept for HeaderCellPaint.
    ''' </summary>
    Private Sub FGrade_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs)
        If e.ScrollOrientation = ScrollOrientation.HorizontalScroll Then
            ' check the direction that we scrolled, assign a variable
            ' to track direction for other actions
            If e.NewValue > lastScrollValue Then
                keyDirection = Keys.Right
            ElseIf e.NewValue < lastScrollValue Then
                keyDirection = Keys.Left
            End If
            lastScrollValue = e.NewValue
        End If
    End Sub
    Private Sub DG_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        DirectCast(sender, MeGrid.Grid).ClearSelection()
    End Sub
    ''' <summary>
    ''' Stores the full key data, so only plain Right or Left, with no modifier, counts as a
    ''' direction in HeaderCellPaint.
    ''' </summary>
    Private Sub DG_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        keyDirection = e.KeyData
    End Sub
    ''' <summary>
    ''' Draws one merged heading over each group of colspan columns to the right of the fixed
    ''' column. A column's group start is its name with trailing underscores removed, so "Jan",
    ''' "Jan_" and "Jan__" all paint the heading of "Jan". Errors abandon the paint quietly.
    ''' </summary>
    Private Sub HeaderCellPaint(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs)
        If clsPesquisa.colspan < 2 Then Exit Sub
        If e.ColumnIndex > dgHeader.Columns.Item(clsPesquisa.fixedcol).Index Then
            Dim Suf As String = dgHeader.Columns(e.ColumnIndex).Name.TrimEnd("_")
            Dim Initial As Integer = dgHeader.Columns.Item(Suf).Index
            Try
                ' Adjust the scrolling position based on the current KeyDirection.
                Dim VisibleRect As Integer = dgHeader.GetColumnDisplayRectangle(e.ColumnIndex, True).Width
                Dim TotalRect As Integer = dgHeader.GetColumnDisplayRectangle(e.ColumnIndex, False).Width
                ' A clipped cell pulls the header's scroll offset back by its visible width. If
                ' the group's first column is off-screen, the offset moves by that width in the
                ' last scroll or key direction.
                If TotalRect <> VisibleRect Then
                    dgHeader.HorizontalScrollingOffset -= VisibleRect
                Else
                    If Not dgHeader.Columns.Item(Suf).Displayed Then
                        If keyDirection = Keys.Right Then
                            dgHeader.HorizontalScrollingOffset += VisibleRect
                        ElseIf keyDirection = Keys.Left Then
                            dgHeader.HorizontalScrollingOffset -= VisibleRect
                        End If
                    End If
                End If

                Dim hRect As Rectangle = dgHeader.GetCellDisplayRectangle(Initial, -1, True)
                Dim visibleWidth As Integer = dgHeader.GetCellDisplayRectangle(e.ColumnIndex, -1, True).Width

                hRect.X += 0
                hRect.Y += 1
                hRect.Height -= 2
                ' The span covers colspan visible widths minus one: visible width 80 with colspan
                ' 3 gives 239 pixels.
                hRect.Width = (visibleWidth * clsPesquisa.colspan) - 1

                'ILuminate Cell
                Dim HBorder As Rectangle = New Rectangle(hRect.X, hRect.Top, hRect.Width + 1, hRect.Height)
                ' The grid-colour rectangle is one pixel wider than the back-colour fill, leaving
                ' a one-pixel divider on the span's right edge.
                Using brGrid As New SolidBrush(dgHeader.GridColor), brBack As New SolidBrush(dgHeader.Columns(Initial).HeaderCell.Style.BackColor)
                    e.Graphics.FillRectangle(brGrid, HBorder)
                    e.Graphics.FillRectangle(brBack, hRect)
                End Using
                hRect.Y += 1
                ' Set the default formatting flags to show the text correctly.
                Dim format As TextFormatFlags = TextFormatFlags.HorizontalCenter Or _
                                                TextFormatFlags.VerticalCenter Or _
                                                TextFormatFlags.WordBreak

                ' Draw column text and apply the dgHeader formatting.  
                TextRenderer.DrawText(e.Graphics, _
                           dgHeader.Columns(Initial).HeaderText, _
                           dgHeader.ColumnHeadersDefaultCellStyle.Font, _
                           hRect, _
                           dgHeader.Columns(e.ColumnIndex).HeaderCell.Style.ForeColor, _
                           format)

            Catch exc As Exception
                Exit Sub
            End Try

        End If
    End Sub
    ''' <summary>
    ''' When the data grid shows its vertical scrollbar, BarHeader fills the matching gap above it;
    ''' otherwise the right border is shown at the header panel's height.
    ''' </summary>
    Private Sub ChangedgHeaderBorder()
        Dim vScroll As VScrollBar = CType(FGrade, Control).Controls.OfType(Of VScrollBar).FirstOrDefault
        Dim visible As Boolean = vScroll.Visible
        With dgHeader.Parent
            .Controls.Item("BarHeader").Visible = visible
            .Parent.Controls.Item("BorderRight").Height = .Height
            .Parent.Controls.Item("BorderRight").Visible = Not visible
        End With
    End Sub
    ''' <summary>
    ''' Sizes the header panel to its column headings plus every totals row plus one pixel, e.g. 40
    ''' + 2 × 22 + 1 = 85, so no scrollbar appears in it.
    ''' </summary>
    Private Sub AjustedgHeader()
        Dim hHeight As Integer = dgHeader.ColumnHeadersHeight
        For Each RCt As DataGridViewRow In dgHeader.Rows
            hHeight += RCt.Height
        Next
        dgHeader.Parent.Height = hHeight + 1
        dgDadosColResize()
    End Sub
    ''' <summary>
    ''' Shrinks the resizable column by the scrollbar width while the scrollbar is visible (300
    ''' becomes 283 with a 17-pixel bar) and copies the width to the header grid.
    ''' </summary>
    Private Sub dgDadosColResize()
        If String.IsNullOrEmpty(clsPesquisa.colresize) Then Exit Sub
        Dim vScroll As VScrollBar = CType(FGrade, Control).Controls.OfType(Of VScrollBar).FirstOrDefault
        Dim visible As Boolean = vScroll.Visible
        Dim iVs As Integer = vScroll.Width
        Dim IVisible As Integer = IIf(visible, 1, 0)
        FGrade.Columns.Item(clsPesquisa.colresize).Width = clsPesquisa.wcolresize - (IVisible * iVs)
        dgHeader.Columns.Item(clsPesquisa.colresize).Width = FGrade.Columns.Item(clsPesquisa.colresize).Width
    End Sub

    Private Sub FGrade_DataBindingComplete(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewBindingCompleteEventArgs)
        FGrade.SuspendLayout()
        ChangedgHeaderBorder()
        FGrade.ResumeLayout()
    End Sub
    Private Sub FGrade_ColumnAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewColumnEventArgs)
        ' DataGridView caps the sum of FillWeight across columns at 65535; a weight of 1 instead
        ' of the default 100 lets wide pivot results add far more columns.
        e.Column.FillWeight = 1
    End Sub
    Private Sub dgHeader_ColumnAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewColumnEventArgs)
        e.Column.FillWeight = 1
    End Sub
    Private Sub dgHeader_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        dgHeader.ClearSelection()
    End Sub
    ''' <summary>
    ''' Checks the period before searching: without day, month or year grouping it passes at once.
    ''' Otherwise both dates are required, the end can't precede the start, day grouping allows at
    ''' most 180 days and month grouping at most 60 months. A 200-day span with day grouping fails.
    ''' Focus ends on the field to correct, or on the data grid.
    ''' </summary>
    Private Function VDIntervalos(ByVal sender As Galdenix.Button) As Boolean
        Dim pnDialog As Control = Me.Controls.Item("Dialog").Controls.Item("Pesquisas")
        Dim Filtros As New List(Of Galdenix.Check) From {pnDialog.Controls.Item("agDia"), pnDialog.Controls.Item("agMes"), pnDialog.Controls.Item("agAno")}
        Dim NoHasChecks As Boolean = Filtros.All(Function(x) Not x.Checked)
        Dim Saida As Boolean = False
        Dim handle As IntPtr = FGrade.Handle
        Select Case True
            Case NoHasChecks
                Saida = True
            Case pnDialog.Controls.Item("De").Text = ""
                MessageBox.Show("Necessário informar período inicial", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                handle = pnDialog.Controls.Item("De").Handle
            Case pnDialog.Controls.Item("Ate").Text = ""
                MessageBox.Show("Necessário informar período final", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                handle = pnDialog.Controls.Item("Ate").Handle
            ' The dates are parsed with CDate, so they follow the current culture's format.
            Case DateDiff("d", CDate(pnDialog.Controls.Item("De").Text), CDate(pnDialog.Controls.Item("Ate").Text)) < 0
                MessageBox.Show("Data Final dever maior ou igual a inicial.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                handle = pnDialog.Controls.Item("De").Handle
            Case CType(pnDialog.Controls.Item("agDia"), Galdenix.Check).Checked = True
                If DateDiff("d", CDate(pnDialog.Controls.Item("De").Text), CDate(pnDialog.Controls.Item("Ate").Text)) > 180 Then
                    MessageBox.Show("Limite de dias = 180", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    handle = pnDialog.Controls.Item("De").Handle
                Else
                    Saida = True
                End If
            Case CType(pnDialog.Controls.Item("agMes"), Galdenix.Check).Checked = True
                If DateDiff("m", CDate(pnDialog.Controls.Item("De").Text), CDate(pnDialog.Controls.Item("ate").Text)) > 60 Then
                    MessageBox.Show("Limite de meses = 60", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    handle = pnDialog.Controls.Item("De").Handle
                Else
                    Saida = True
                End If
            Case Else
                Saida = True
        End Select
        Control.FromHandle(handle).Focus()
        Return Saida
    End Function
    ''' <summary>
    ''' Unlocks every result column for editing and null values and then recomputes the totals; it
    ''' takes no arguments, so it can be named in callpopafter.
    ''' </summary>
    Private Sub LiberaCols()
        For Each ccn As DataColumn In dtPesquisa.Columns
            ccn.ReadOnly = False
            ccn.AllowDBNull = True
        Next
        If clsPesquisa.rowtotal > 0 Then
            OGrid.Funcs.SumRowsCols(dgHeader, dtPesquisa, clsPesquisa.rowtotal - 1)
        End If
    End Sub
    ''' <summary>
    ''' The edit dialog reports its outcome by writing a return attribute into the sender's Tag.
    ''' </summary>
    Private Function ShowEditControl(ByVal sender As Galdenix.Button) As Boolean
        Using EditC As New EditControl
            EditC.ShowInTaskbar = False
            EditC.ShowForm(sender, "")
        End Using
        Return OForm.XETag.Attribute(sender, "return") = "true"
    End Function
    ''' <summary>
    ''' Fills dtPesquisa and widens the layout to match a pivot result. The span element is taken
    ''' out of the layout XML and kept. For every column after its after column, a copy of its first
    ''' child is added, named and titled after that column. The layout then becomes inline XML for
    ''' XERowColumns. Any failure sets dtPesquisa to Nothing, which GetPesquisa reports as a failed
    ''' query.
    ''' </summary>
    Private Sub SinglePivot(ByVal Qry As String, ByVal Pars As List(Of SqlClient.SqlParameter))
        Try
            Using dt As New System.Data.SqlClient.SqlDataAdapter(Qry, ETL.Global.SQLConnect)
                dt.SelectCommand.Parameters.AddRange(Pars.ToArray)
                dt.Fill(dtPesquisa)
                dt.SelectCommand.Parameters.Clear()
            End Using
            Dim xe As XElement = OForm.Controls.OpenXElement(clsPesquisa.layout, ETL.Global.PathXML)
            If xe Is Nothing Then Throw New Exception("")
            xeSpan = New XElement(xe.Element("span"))
            xe.Element("span").Remove()
            ' Intervalo a partir da coluna a ser clonado
            Dim col1 = dtPesquisa.Columns(xeSpan.@after).Ordinal + 1
            ' With after="Cliente" and columns Cliente, Jan, Fev, Total, column entries are
            ' generated for Jan, Fev and Total.
            For Nwc = col1 To dtPesquisa.Columns.Count - 1
                Dim nwXC As New XElement(xeSpan.FirstNode)
                nwXC.SetAttributeValue("Name", $"{dtPesquisa.Columns(Nwc).ColumnName}")
                nwXC.SetAttributeValue("Text", dtPesquisa.Columns(Nwc).ColumnName)
                nwXC.SetAttributeValue("HeaderAlign", xeSpan.@TextAlign)
                xe.Add(nwXC)
            Next
            clsPesquisa.layout = xe.ToString
        Catch exc As Exception
            dtPesquisa = Nothing
        End Try
        Exit Sub
    End Sub
    ''' <summary>
    ''' Writes each row's total into the span's before column, summing the columns strictly between
    ''' after and before and skipping nulls. With Cliente, Jan, Fev, Total, it puts Jan + Fev into
    ''' Total. It needs xeSpan from SinglePivot in the same search.
    ''' </summary>
    Private Sub TotalPivotRows()
        Dim col1 = dtPesquisa.Columns(xeSpan.Attribute("after").Value).Ordinal + 1
        Dim col2 = dtPesquisa.Columns.Count - 1
        Dim col3 = dtPesquisa.Columns(xeSpan.Attribute("before").Value).Ordinal - 1
        Dim CTotalCol As String = xeSpan.@before
        For Each dRow As DataRow In dtPesquisa.Rows
            Dim cont = 0
            Dim ctot As Decimal = 0
            For ct1 = col1 To col3
                Dim ColName As String = dtPesquisa.Columns.Item(ct1 + cont).ColumnName
                If Not dRow.Item(ColName) Is DBNull.Value Then
                    ctot += dRow.Item(ColName)
                End If
            Next
            dRow.Item(CTotalCol) = ctot
            cont += 1
        Next
    End Sub
    ''' <summary>
    ''' Builds an export descriptor naming the workbook, the worksheet from the last search button's
    ''' wks attribute and the header colours, then writes both grids and the caption through
    ''' GridHeaderDetailExcell. It returns False in every case.
    ''' </summary>
    Private Function ExportExcel(ByVal sender As Galdenix.Button) As Boolean
        Dim wks As String = OForm.XETag.Attribute(curVisao, "wks")
        Dim sExcel As String = $"<Excel workbook='GestaoMDFe.xlsx' worksheet='{wks}' folder='{pathExcel}' >
<HeaderColor BackColor='#EBEDEF' ForeColor='#02735E' />
</Excel>"
        xeExcel = New XElement(XElement.Parse(sExcel))
        If Not xeExcel Is Nothing Then
            Me.Cursor = Cursors.WaitCursor
            AGEControls.GridHeaderDetailExcell(dgHeader, FGrade, dtPesquisa, xeExcel, HGrade.Text)
            Me.Cursor = Cursors.Default
        End If
        Return False
    End Function
    ''' <summary>
    ''' Closes the form; FormClosed then does the cleanup.
    ''' </summary>
    Private Function MeClose(ByVal sender As Galdenix.Button) As Boolean
        Me.Close()
        Return True
    End Function
End Class
