' Runs stored, configurable production queries and shows the results in a data grid with a linked
' header grid that holds totals and spanned column captions. A button's "visao" attribute, the
' filled filter controls and the grouping and period choices are combined into a key that selects
' one query row, which carries the SQL, the names of the parameter controls and a JSON settings
' object. GetPesquisa loads that row and fills dtPesquisa, either directly or through a method
' named in the settings. It binds dtPesquisa to FGrade and mirrors the columns into dgHeader.
' Filtering, sorting, reports, charts and Excel export all read dtPesquisa and the clsPesquisa
' settings, so they depend on a search having run. Chart queries reuse ListParsPesquisa and
' WhereModelo from the last search, and both are cleared when the Chart button ends up disabled.
Imports Newtonsoft.Json

Public Class GestaoProducao
    ''' <summary>
    ''' Set by GetPesquisa from the first checked grouping box: 1 for agDia, 2 for agSemana, 3 for
    ''' agMes, 4 for agAno. If no box is checked, it keeps its previous value.
    ''' </summary>
    Private nTempo As Integer
    ''' <summary>
    ''' Query key built by GetPesquisa, also used as the Path filter in ShowReport. For example,
    ''' visao "V1", NumberQuery "5", AgrupaNr "2", PeriodosNr "3" and agMes checked give
    ''' "2_V1_5_3M".
    ''' </summary>
    Private nPesquisa As String = ""
    ''' <summary>
    ''' Index of the data row that was current when FilterTable applied a filter. It is restored as
    ''' the current row when the filter is removed.
    ''' </summary>
    Private nRowSelect As Integer = 0
    ''' <summary>
    ''' Last horizontal scroll position of FGrade. FGrade_Scroll compares the new position with it
    ''' to decide whether keyDirection becomes Right or Left.
    ''' </summary>
    Private lastScrollValue As Integer = 0
    Private keyDirection As Keys = Keys.Right
    ''' <summary>
    ''' Copy of the search parameters kept after GetPesquisa, so GetTableChart can run chart queries
    ''' with the same values.
    ''' </summary>
    Private ListParsPesquisa As New List(Of SqlClient.SqlParameter)
    ''' <summary>
    ''' WHERE text from the chosen query row. GetTableChart substitutes it for ":Wherex:" in chart
    ''' queries.
    ''' </summary>
    Private WhereModelo As String = ""
    Private gbLastCol As Integer = 0
    Private RowTotal As Integer = 0
    Private pathExcel As String = ""
    Private dtPesquisa As New DataTable
    Private xeExcel As XElement
    Private xeSpan As XElement
    Private xmlGrade As Xml.XmlNodeList
    Private TTForm As New ToolTip With {.IsBalloon = True}
    Private clsQuery As New AGEClass.AGEQuery
    Private clsRotina As New QSQL.UserApl
    Private clsAcesso As AGEClass.Acessocls
    Private drAcesso As DataRow
    ''' <summary>
    ''' Declared As Object, so members such as layout, rowtotal, colspan or callfunction are
    ''' resolved late, at run time. Each search replaces it with the settings deserialized from the
    ''' query row.
    ''' </summary>
    Private clsPesquisa As Object = New AGEClass.AGEPesquisa
    Private FGrade As MeGrid.Grid
    Private dgHeader As MeGrid.Grid
    Private HGrade As Label
    Private curVisao As Galdenix.Button
    Private lbCaption As Galdenix.Label
    Private lineFocus As Label
    Private brVisoes As Label
    Private dsChart As New DataSet
    ''' <summary>
    ''' Adds an extended window style bit to the base creation parameters, which Windows Forms
    ''' applies when the form's handle is created.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or &H2000000
            Return cp
        End Get
    End Property
    ''' <summary>
    ''' Alt+F4 carries the Alt modifier bit, so its value is above Keys.F11 and it falls through to
    ''' the third case instead of the function-key range. Every plain key from F1 to F11 is consumed
    ''' here, even those TeclasAcao does nothing with.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Select Case True
            Case (keyData >= Keys.F1) And (keyData <= Keys.F11)
                TeclasAcao(keyData)
                Return True
            Case keyData = (Keys.Back)
                Return MyBase.ProcessCmdKey(msg, keyData)
            Case keyData = Keys.F4 + Keys.Alt
                MeClose(Me.Controls("MeClose"))
                Return True
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function
    ''' <summary>
    ''' Only F3 and F11 have actions. F11 acts only while a debugger is attached and writes the form
    ''' name twice, comma-separated, into the DDE control of a new ETL.Programador.
    ''' </summary>
    Private Sub TeclasAcao(Tecla As Keys)
        Select Case Tecla
            Case Keys.F3
                Me.CancelInput()
            Case Keys.F11
                If Debugger.IsAttached Then
                    Dim clsETL As New ETL.Programador
                    clsETL.Controls("DDE").Text = Me.Name + "," + Me.Name + ","
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Resets the screen to its pre-search state. EnterLeave is switched off on both grids before
    ''' rows are cleared, and the row filter is emptied before dtPesquisa.Clear so the default view
    ''' is not left filtered.
    ''' </summary>
    Private Sub CancelInput()
        lbCaption.Focus()
        FGrade.EnterLeave = False
        dgHeader.EnterLeave = False

        OForm.ext.LoadMoment(Me, True)
        dtPesquisa.DefaultView.RowFilter = ""
        dtPesquisa.Clear()
        FGrade.DataSource = Nothing
        FGrade.Rows.Clear()
        dgHeader.Rows.Clear()

        ' The HGrade caption comes back from the text stored in its Tag, and input focus returns
        ' to PVendaNr in the Header panel.
        HGrade.Text = OForm.XETag.Caption(HGrade)
        Me.Controls("Header").Controls("PVendaNr").Focus()

    End Sub
    Private Sub GestaoProducao_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Publishes this form's window handle through the MDI parent's DDE control each time the
        ' form becomes active.
        AGEMDI.DDE.Text = Me.Handle

        Aplicacao.MenuBotoes(0, 0, 1, 0, 0, 0)

        AUTIOSQL.CurDecimal(0)

    End Sub
    Private Sub GestaoProducao_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Unregisters the form's query entry, releases the result table and background image, and
        ' resets the menu buttons to all zero before ExitForm.
        OForm.Funcs.DelFormquery(Me.Name.ToString)
        TTForm = Nothing
        dtPesquisa.Dispose()
        Me.BackgroundImage = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        Me.Dispose()
        OForm.Funcs.ExitForm()
    End Sub
    ''' <summary>
    ''' Loads the user's access row for this application and form. A missing row means no access,
    ''' and the row is kept in drAcesso so ActiveBotoeira can enable buttons from its columns.
    ''' </summary>
    Private Function FormAcessos() As Boolean
        Dim clsRotina As QSQL.UserApl = New QSQL.UserApl
        drAcesso = clsRotina.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, AGEDeclares.EPC.UserNr, clsAcesso)
        Return Not drAcesso Is Nothing
    End Function
    ''' <summary>
    ''' Three gates run in order: access, XESeletor on the controls, then SetComps. The first one
    ''' that fails closes the form.
    ''' </summary>
    Private Sub GestaoProducao_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Not FormAcessos() Then
            Close()
        Else
            If OForm.Funcs.XESeletor(Controls, Me.Name.ToString) Then
                If Not SetComps() Then
                    Close()
                End If
            Else
                Close()
            End If

        End If
    End Sub
    ''' <summary>
    ''' Opens the browse dialog styled from the GridStyle label's Tag XML. Afterwards it reads the
    ''' "choice" attribute from the form's own Tag, and "true" there yields True.
    ''' </summary>
    Private Function ShowBrowse(sender As Control) As Boolean
        Dim XE As New XElement(XElement.Parse(CType(Me.Controls("GridStyle"), Label).Tag))
        Using clsBrowse As New ETL.ETLBrowse With {.ShowInTaskbar = False}
            clsBrowse.ShowBrowse(sender, XE, Nothing)
        End Using
        Dim xeRet As New XElement(XElement.Parse(Me.Tag.ToString))
        Return xeRet.Attribute("choice").Value = "true"
    End Function
    ''' <summary>
    ''' Makes related check boxes exclusive. When sender is checked, every sibling in the same panel
    ''' whose "relation" attribute contains sender's relation text is unchecked. The match is a
    ''' substring test, so a relation "ag" also matches "agx".
    ''' </summary>
    Private Sub CheckRelations(sender As Galdenix.Check)
        Dim clsPai = CType(sender.Parent, Panel)
        If sender.Checked Then
            Dim strRelation As String = OForm.XETag.Attribute(sender, "relation")
            Dim Checks As List(Of Galdenix.Check) = (From chk As Galdenix.Check In clsPai.Controls.OfType(Of Galdenix.Check) Where chk.Name <> sender.Name And OForm.XETag.Attribute(chk, "relation").Contains(strRelation)).ToList
            For Each chk In Checks
                chk.Checked = False
            Next
        End If

    End Sub
    ''' <summary>
    ''' Fills each listed control, here only UsuarioNr, with the logged-in user number from
    ''' ETL.Global.keyUserNr.
    ''' </summary>
    Private Sub SetUSer()
        Dim ComponentsUser() As String = {"UsuarioNr"}
        For Each A In ComponentsUser
            Me.Controls(A).Text = ETL.Global.keyUserNr
        Next
    End Sub
    ''' <summary>
    ''' Builds the numeric part of the query key by adding the "qnumber" values of the tagged
    ''' controls that are in use: text boxes and labels with text, and check boxes that are checked.
    ''' For example, a filled TextBox with qnumber 1 and a checked Check with qnumber 4 give "5".
    ''' With nAcao other than 0, it returns the used control names instead, such as "A,B,". Val
    ''' turns a non-numeric qnumber into 0.
    ''' </summary>
    Private Function NumberQuery(Optional nAcao As Integer = 0) As String
        Dim nNumber As Double = 0
        Dim strComps As String = ""
        Dim ctrfrom As IEnumerable(Of Control) = OForm.XETag.ControlsEntry(Me.Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Label", "Check"}, "qnumber", {""}, "<>")
        For Each ctr As Control In ctrfrom
            Dim xe As XElement = XElement.Parse(ctr.Tag)
            Select Case True
                Case TypeOf ctr Is TextBox
                    If ctr.Text <> "" Then
                        nNumber += Val(xe.@qnumber)
                        strComps += ctr.Name + ","
                    End If
                Case TypeOf ctr Is Label
                    If ctr.Text <> "" Then
                        nNumber += Val(xe.@qnumber)
                        strComps += ctr.Name + ","
                    End If
                Case TypeOf ctr Is Galdenix.Check
                    If CType(ctr, Galdenix.Check).Checked Then
                        nNumber += Val(xe.@qnumber)
                        strComps += ctr.Name + ","
                    End If
            End Select

        Next
        Return IIf(nAcao = 0, CStr(nNumber), strComps)

    End Function

    ''' <summary>
    ''' Runs one search end to end and returns a tuple. Item1 is success, Item2 is a message for the
    ''' user, and Item3 is the query text, which is filled only when the query itself fails so
    ''' ShowPesquisa can log it. A failed connection check returns False with no message.
    ''' </summary>
    Private Function GetPesquisa(sender As Galdenix.Button) As (blPesquisa As Boolean, strErr As String, strQuery As String)
        If Not DBSQL.Funcs.CheckConnect() Then
            Return (False, "", "")
        End If
        lbCaption.Focus()
        Dim RetPesquisa As (Boolean, String, String) = (False, "", "")

        Dim clsEsquerda As Panel = CType(Controls("Dialog"), Panel)
        Dim Visao As String = OForm.XETag.Attribute(sender, "visao")

        ' nPesquisa is first the sum from NumberQuery, then "visao_sum". The grouping and period
        ' numbers are then wrapped around it and a time letter is appended.
        nPesquisa = NumberQuery()
        nRowSelect = 0
        Dim anumber As String = String.Format("{0} - {1}_{2}", Me.Name, Visao, nPesquisa)
        nPesquisa = String.Format("{0}_{1}", Visao, nPesquisa)
        With Controls("Dialog").Controls("Pesquisas")
            If .Controls("AgrupaNr").Text <> "" And .Controls("PeriodosNr").Text <> "" Then
                nPesquisa = String.Format("{0}_{1}_{2}", .Controls("AgrupaNr").Text, nPesquisa, .Controls("PeriodosNr").Text)
            ElseIf .Controls("AgrupaNr").Text <> "" Then
                nPesquisa = String.Format("{0}_{1}", .Controls("AgrupaNr").Text, nPesquisa)
            ElseIf .Controls("PeriodosNr").Text <> "" Then
                nPesquisa = String.Format("{0}_{1}", nPesquisa, .Controls("PeriodosNr").Text)
            Else
                nPesquisa = String.Format("{0}", nPesquisa)
            End If

            ' Only the first checked box in the order Dia, Semana, Mes, Ano adds its letter. With
            ' none checked, no letter is added and nTempo keeps its previous value.
            Select Case True
                Case CType(.Controls("agDia"), Galdenix.Check).Checked
                    nPesquisa += "D"
                    nTempo = 1
                Case CType(.Controls("agSemana"), Galdenix.Check).Checked
                    nPesquisa += "W"
                    nTempo = 2
                Case CType(.Controls("agMes"), Galdenix.Check).Checked
                    nPesquisa += "M"
                    nTempo = 3
                Case CType(.Controls("agAno"), Galdenix.Check).Checked
                    nPesquisa += "A"
                    nTempo = 4
            End Select
        End With


        Dim dtQr As New DataTable
        ' The query lookup is plain text substitution into clsQuery.QueryModel: ":Consulta:"
        ' becomes the form name and ":Numero:" becomes the key in nPesquisa.
        Dim strQuery As String =
            clsQuery.QueryModel & ",@FQQuery WhereModelo"
        strQuery = Replace(strQuery, ":Consulta:", Me.Name)
        strQuery = Replace(strQuery, ":Numero:", nPesquisa)

        Using adpQr As New SqlClient.SqlDataAdapter(strQuery, ETL.Global.SQLConnect)
            adpQr.Fill(dtQr)
        End Using
        ' A missing row or an empty Query column means no search exists for this key combination,
        ' and the user sees the key in the message.
        If dtQr.Rows.Count = 0 OrElse dtQr.Rows(0).Item("Query").ToString = "" Then
            RetPesquisa.Item2 = $"Consulta {nPesquisa}, não disponível."
            Return RetPesquisa
        End If
        ' Stored queries that CheckNotSelect flags are refused before anything runs.
        If DBSQL.Funcs.CheckNotSelect(dtQr.Rows(0).Item("Query").ToString) Then
            RetPesquisa.Item2 = "Pesquisa não permite Inserção, Edição e Exclusão."
            dtQr.Clear()
            Return RetPesquisa
        End If

        Dim Qry As String = dtQr.Rows(0).Item("Query").ToString
        WhereModelo = dtQr.Rows(0).Item("WhereModelo").ToString()

        Dim ctrParams As New List(Of Control)
        ' "Componentes" is a comma list of control names whose values become the SQL parameters of
        ' this search.
        ctrParams = CreateListControl(dtQr.Rows(0).Item("Componentes").ToString())
        Dim ctrWhereX As IEnumerable(Of Control) = New List(Of Control) From {clsEsquerda.Controls("WhereX")}
        ' The JSON settings drive the rest of the layout: header text, layout name, total rows,
        ' spans, hidden and resized columns, buttons and optional callback methods. Null JSON
        ' values are skipped during deserialization.
        clsPesquisa = JsonConvert.DeserializeObject(Of AGEClass.AGEPesquisa)(dtQr.Rows(0).Item("JSONParam").ToString, New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore})

        OForm.ext.ClassInit(clsPesquisa)
        dtQr.Clear()
        ' For user number -1000, a tooltip on the caption shows the layout name and the query key.
        If AGEDeclares.EPC.UserNr = -1000 Then
            TTForm.SetToolTip(HGrade, clsPesquisa.layout & "-" & nPesquisa)
        End If

        Dim ControlCaption = Me.Controls.OfType(Of Control)
        ' Bracketed names in the header text are replaced with values from the controls that
        ' ControlsEntry selects by their "nullvalue" attribute.
        Dim ctrfrom As IEnumerable(Of Control) = OForm.XETag.ControlsEntry(ControlCaption, New List(Of Control), {"TextBox", "Label"}, "nullvalue", {"0", "1"}, "[")
        AGEControls.ReplaceQueryPartWithControlValue(clsPesquisa.header, "\[([^]]+)\]", ctrfrom)
        HGrade.Text = clsPesquisa.header

        ' Two lists are built from the same controls because an SqlParameter can belong to only
        ' one command's parameter collection at a time. ListPars goes to this query, and
        ' ListParsPesquisa is kept for chart queries.
        Dim ListPars As New List(Of SqlClient.SqlParameter)
        DBSQL.Funcs.CtrlsParameters(ctrParams, ListPars, False)
        ListParsPesquisa.Clear()
        DBSQL.Funcs.CtrlsParameters(ctrParams, ListParsPesquisa, False)

        ' The paint handler is removed before the grids are rebuilt and added back only when
        ' colspan > 1, so it is never attached twice.
        RemoveHandler dgHeader.CellPainting, AddressOf HeaderCellPaint

        FGrade.EnterLeave = False

        dgHeader.EnterLeave = False
        FGrade.DataSource = Nothing
        FGrade.Rows.Clear()

        FGrade.Columns.Clear()
        dgHeader.Rows.Clear()
        dgHeader.Columns.Clear()
        dgHeader.ColSpan = False
        dsChart = New DataSet
        dtPesquisa = New DataTable

        ' Bracketed parts of the query text are filled from the WhereX control before the query
        ' runs.
        AGEControls.ReplaceQueryPartWithControlValue(Qry, "\[([^]]+)\]", ctrWhereX)

        ' When the settings name a callfunction, that private method is invoked by name with (Qry,
        ' ListPars) and must fill dtPesquisa itself, as SinglePivot does. Otherwise DTReturn runs
        ' the query directly.
        If Not clsPesquisa.callfunction = "" Then
            Try
                Me.GetType().InvokeMember(clsPesquisa.callfunction, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.InvokeMethod Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.IgnoreCase, Nothing, Me, New Object() {Qry, ListPars})
            Catch ex As Exception
                RetPesquisa.Item2 = ex.Message
                Return RetPesquisa
            End Try
        Else
            dtPesquisa = DBSQL.Funcs.DTReturn(ListPars, Qry, Nothing)
        End If
        ' A Nothing table, either from DTReturn or set by the callback, means the query failed.
        ' Item3 carries the query text so ShowPesquisa writes a log entry.
        If dtPesquisa Is Nothing Then
            RetPesquisa.Item2 = String.Format("Consulta falhou{0}Favor contatar Suporte Técnico{1}{2}", vbCr, vbCr, nPesquisa)
            RetPesquisa.Item3 = Qry
            dtPesquisa = New DataTable
            Return RetPesquisa
        End If

        ' Shows the result panel and disables every Botoeira button. ActiveBotoeira re-enables
        ' only the buttons listed in the settings, and only when the grid has rows.
        Dim clsBotoeira As Panel = ShowPanelForm(sender)
        For Each clsButton As Galdenix.Button In clsBotoeira.Controls("Botoeira").Controls.OfType(Of Galdenix.Button)
            clsButton.Enabled = False
        Next
        FGrade.DataSource = dtPesquisa

        OGrid.Funcs.XERowColumns(FGrade, clsPesquisa.layout, 0, 0)

        ' Header columns are cloned in display order and made read-only and not sortable, so
        ' dgHeader lines up column by column with FGrade.
        For Each Col As DataGridViewColumn In FGrade.Columns.OfType(Of DataGridViewColumn).OrderBy(Function(X) X.DisplayIndex)
            dgHeader.Columns.Add(Col.Clone)
            dgHeader.Columns(Col.Name).SortMode = DataGridViewColumnSortMode.NotSortable
            dgHeader.Columns(Col.Name).ReadOnly = True
        Next

        ' Adds rowtotal empty rows to the header grid to hold totals.
        For I As Object = 1 To clsPesquisa.rowtotal
            dgHeader.Rows.Add()
        Next
        ' callpopafter is a comma list of parameterless methods run in place of the default
        ' totals. An exception ends the list with a message, so the calls after a failing one do
        ' not run.
        If Not clsPesquisa.callpopafter = "" Then
            Dim arrCommand As String() = clsPesquisa.callpopafter.Split(",")
            Try
                For Each cCall As String In arrCommand
                    Me.GetType().InvokeMember(cCall, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.InvokeMethod Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.IgnoreCase, Nothing, Me, New Object() {})
                Next
            Catch ex As Exception
                MessageBox.Show(If(ex.InnerException, ex).Message, "Chamadas de Funções", MessageBoxButtons.OK, MessageBoxIcon.None)
            End Try
        Else
            ' The default totals go into the last header row. For example, rowtotal 2 creates rows
            ' 0 and 1, and SumRowsCols fills row 1.
            If clsPesquisa.rowtotal > 0 Then
                OGrid.Funcs.SumRowsCols(dgHeader,
                                        dtPesquisa, clsPesquisa.rowtotal - 1)
            End If
        End If
        dgHeader.EnterLeave = True

        FGrade.EnterLeave = True

        ' changecols is a flat list of name and width-delta pairs. For example, {"Qtd", 20} widens
        ' Qtd by 20 pixels in both grids.
        If Not clsPesquisa.changecols Is Nothing Then
            If clsPesquisa.changecols.Count > 0 Then
                Dim p As Integer = 0
                For I As Object = 0 To clsPesquisa.changecols.Count - 1 Step 2
                    p = clsPesquisa.changecols(I + 1)
                    FGrade.Columns.Item(clsPesquisa.changecols(I)).Width += p
                    dgHeader.Columns.Item(clsPesquisa.changecols(I)).Width += p

                Next
            End If
        End If

        ' novisible is a comma list of column names hidden in both grids. Every name must exist in
        ' both grids.
        If Not String.IsNullOrEmpty(clsPesquisa.novisible) Then
            Dim astNoVisible As String() = clsPesquisa.novisible.Split(",")
            For I As Integer = 0 To astNoVisible.Count - 1
                FGrade.Columns.Item(astNoVisible(I)).Visible = False
                dgHeader.Columns.Item(astNoVisible(I)).Visible = False
            Next
            astNoVisible = Nothing
        End If
        Me.Controls("ChartGroup").Text = clsPesquisa.chart
        ' The fixedcol column is frozen in both grids so it stays in place during horizontal
        ' scrolling. HeaderCellPaint only spans columns to its right.
        dgHeader.Columns.Item(clsPesquisa.fixedcol).Frozen = True
        FGrade.Columns.Item(clsPesquisa.fixedcol).Frozen = True
        ' The Tools panel is usable only when the search returned rows.
        Dim nEnabled As Boolean = dtPesquisa.Rows.Count > 0
        clsBotoeira.Controls("Tools").Enabled = nEnabled

        If clsPesquisa.colspan > 1 Then
            AddHandler dgHeader.CellPainting, AddressOf HeaderCellPaint
        End If
        ' With rows, focus goes to the first data row and the header selection is cleared. Without
        ' rows, focus goes to the header grid instead. GoFocus records which grid handle should
        ' take focus.
        If nEnabled Then
            FGrade.CurrentCell = FGrade.Item(FGrade.FirstDisplayedCell.ColumnIndex, 0)
            DG_LostFocus(dgHeader, EventArgs.Empty)
            sender.GoFocus = FGrade.Handle.ToString
            ActiveBotoeira(clsBotoeira.Controls("Botoeira"))
        Else
            dgHeader.CurrentCell = dgHeader.Item(dgHeader.FirstDisplayedCell.ColumnIndex, 0)
            dgHeader.LeaveCell = True
            sender.GoFocus = dgHeader.Handle.ToString
        End If

        ' When the Chart button stays disabled, the saved chart parameters and WHERE text are
        ' dropped, so no chart runs on stale values.
        If Not clsBotoeira.Controls("botoeira").Controls("Chart").Enabled Then
            ListParsPesquisa.Clear()
            WhereModelo = ""
        End If
        ' Stores the full width of the colresize column so that dgDadosColResize can always
        ' subtract from this base instead of from an already reduced width.
        clsPesquisa.wcolresize = FGrade.Columns.Item(clsPesquisa.colresize).Width
        ' Clearing chartActive makes the next IChart call rebuild the charts for the new data.
        chartActive = ""
        AjustedgHeader()
        curVisao = sender
        Return (True, RetPesquisa.Item2, RetPesquisa.Item3)

    End Function
    ''' <summary>
    ''' Turns a comma list of control names into controls, searching nested containers as well.
    ''' Unknown names are skipped, and an empty string gives an empty list.
    ''' </summary>
    Private Function CreateListControl(Ctrs As String) As List(Of Control)
        Dim ctrList As New List(Of Control)
        If Ctrs <> "" Then
            Dim arrCtrs As String() = Ctrs.Split(",")
            For Each Ctr As String In arrCtrs
                Dim c As Control = Me.Controls.Find(Ctr, True).FirstOrDefault
                If Not c Is Nothing Then
                    ctrList.Add(c)
                End If
            Next

        End If

        Return ctrList

    End Function
    ''' <summary>
    ''' Reads the sender's Tag XML. The "active" attribute names the panel to show, and each
    ''' attribute name on the Deactive child names a form control to hide. For example, &lt;x
    ''' active="Result"&gt;&lt;Deactive Dialog=""/&gt;&lt;/x&gt; shows Result and hides Dialog.
    ''' </summary>
    Private Function ShowPanelForm(sender As Control) As Panel
        Dim xeRet As New XElement(XElement.Parse(sender.Tag.ToString))
        Dim clsPanel As Panel = CType(Me.Controls(xeRet.@active), Panel)
        clsPanel.Visible = True
        Dim xeHidden As New XElement(xeRet.Element("Deactive"))
        For Each xta As XAttribute In xeHidden.Attributes
            Me.Controls(xta.Name.ToString).Visible = False
        Next

        Return clsPanel
    End Function
    ''' <summary>
    ''' Same Tag layout as ShowPanelForm, but the active panel is hidden as well.
    ''' </summary>
    Private Sub ResetPanels(sender As Control)
        Dim xeRet As New XElement(XElement.Parse(sender.Tag.ToString))
        Me.Controls(xeRet.@active).Visible = False

        Dim xeHidden As New XElement(xeRet.Element("Deactive"))

        For Each xta As XAttribute In xeHidden.Attributes
            Me.Controls(xta.Name.ToString).Visible = False
        Next

    End Sub
    ''' <summary>
    ''' The settings' botoeira value is a comma list of button names, and a leading comma is trimmed
    ''' off first. A listed button is enabled from the access-row column with the same name when
    ''' that column exists, and otherwise it is always enabled. Names with no matching button are
    ''' ignored.
    ''' </summary>
    Private Sub ActiveBotoeira(Botoeira As Panel)
        If Not clsPesquisa.botoeira = "" Then
            clsPesquisa.botoeira = clsPesquisa.botoeira.TrimStart(",")
            Dim arrBoto As String() = clsPesquisa.botoeira.Split(",")
            For Each Sbotoeira As String In arrBoto
                Dim ctr As Control = Botoeira.Controls.Find(Sbotoeira, False).FirstOrDefault
                If Not ctr Is Nothing Then
                    If drAcesso.Table.Columns.Contains(ctr.Name) Then
                        ctr.Enabled = drAcesso(ctr.Name)
                    Else
                        ctr.Enabled = True
                    End If
                End If

            Next
        End If
    End Sub
    Private Function MountPTCols(ColSpan As Integer, sql As String, nTempo As Integer, Optional Comando As String = "") As String
        Return ""
    End Function
    Private Sub FGrade_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        e.Cancel = False
    End Sub
    ''' <summary>
    ''' Toggles a one-cell filter. With no filter active, the current cell's column, the operator
    ''' from the "Operador" control and the cell value become the RowFilter. With a filter active,
    ''' it is removed and the saved row becomes current again. It returns False without a current
    ''' cell, and for string columns with an operator other than = or &lt;&gt;.
    ''' </summary>
    Private Function FilterTable(sender As Galdenix.Button) As Boolean
        If FGrade.CurrentCell Is Nothing Then
            Return False
        End If
        Dim tpFilter As String = Me.Controls("Operador").Text
        With FGrade
            .EnterLeave = False
            Dim strFilter As String = ""
            Dim nRowSource As Integer = 0
            Dim row As DataGridViewRow = FGrade.Rows(FGrade.CurrentCell.RowIndex)
            Dim col As Integer = FGrade.CurrentCell.ColumnIndex
            If dtPesquisa.DefaultView.RowFilter = "" Then
                ' Caption for the filtered view, such as "Cliente=ACME", with carriage returns
                ' removed from the header text.
                Dim CaptionHead As String = $"{FGrade.Columns(col).HeaderText.Replace(vbCr, "")}{tpFilter}{row.Cells(col).FormattedValue}"
                ' For a null string cell, = matches empty and null, <> neither. Other operators are
                ' refused. For a null cell of any other type, <> keeps non-null rows and every
                ' other operator keeps null rows.
                If IsDBNull(row.Cells(col).Value) Then
                    Select Case FGrade.Columns(col).ValueType
                        Case GetType(String)
                            If tpFilter = "=" Or tpFilter = "<>" Then
                                strFilter = FGrade.CurrentCell.OwningColumn.Name + tpFilter + If(tpFilter = "=", "'' or ", "'' and Not ") + FGrade.CurrentCell.OwningColumn.Name + " Is Null"
                                CaptionHead += " - Vazio"
                            Else
                                Return False
                            End If
                        Case Else
                            CaptionHead = FGrade.Columns(col).HeaderText.Replace(vbCr, "") + tpFilter + "Vazio"

                            Select Case tpFilter
                                Case "<>"
                                    strFilter = "Not " + FGrade.CurrentCell.OwningColumn.Name + " Is Null"
                                Case Else
                                    strFilter = FGrade.CurrentCell.OwningColumn.Name + " Is Null"
                            End Select
                    End Select
                Else
                    Select Case FGrade.Columns(col).ValueType
                        Case GetType(Decimal), GetType(Double), GetType(Integer)
                            ' Numeric columns compare after Convert to Decimal on both sides,
                            ' using the value from DBNumber. For example, column Qtd, operator ">"
                            ' and value 10 give
                            ' "Convert(Qtd,System.Decimal)>Convert(10,System.Decimal)" when
                            ' DBNumber returns 10.
                            strFilter = "Convert(" + FGrade.CurrentCell.OwningColumn.Name + ",System.Decimal)" + tpFilter + "Convert(" + DBNumber(FGrade.CurrentCell.FormattedValue) + ",System.Decimal)"
                        Case GetType(String)
                            If tpFilter = "=" Or tpFilter = "<>" Then
                                ' Apostrophes are doubled so the value stays inside the quoted
                                ' literal of the filter expression.
                                strFilter = FGrade.CurrentCell.OwningColumn.Name + tpFilter + "'" + FGrade.CurrentCell.Value.ToString.Replace("'", "''") + "'"

                            Else
                                Return False

                            End If
                        Case Else
                            strFilter = FGrade.CurrentCell.OwningColumn.Name + tpFilter + "'" + FGrade.CurrentCell.Value.ToString.Replace("'", "''") + "'"

                    End Select
                    strFilter = strFilter

                End If

                ' Boolean values in the caption are shown in Portuguese: True becomes Sim and
                ' False becomes Não.
                HGrade.Text = clsPesquisa.header & " - " & CaptionHead.Replace("True", "Sim").Replace("False", "Não")
                nRowSelect = FGrade.CurrentRow.Index
                dtPesquisa.DefaultView.RowFilter = strFilter
            Else
                dtPesquisa.DefaultView.RowFilter = ""
                HGrade.Text = clsPesquisa.header
                nRowSource = nRowSelect
            End If

            ' After filtering, the current cell moves to row 0 of the filtered view. After
            ' clearing the filter, it moves back to nRowSelect in the same column. The header
            ' border and the resize column are adjusted first because the row count may have
            ' changed the scrollbar.
            If .Rows.Count > 0 Then
                If Not String.IsNullOrEmpty(clsPesquisa.colresize) Then

                    ChangedgHeaderBorder()
                    dgDadosColResize()
                End If

                .CurrentCell = FGrade.Item(col, nRowSource)
                .CurrentCell.Selected = True
                .Focus()
                .LeaveCell = True

            Else
                .Focus()

            End If
        End With

        ' Totals follow the view. Without a filter they come from the whole table, and with a
        ' filter from DefaultView.ToTable, which holds only the visible rows.
        If clsPesquisa.rowtotal > 0 Then
            If dtPesquisa.DefaultView.RowFilter = "" Then
                OGrid.Funcs.SumRowsCols(dgHeader,
                                               dtPesquisa, clsPesquisa.rowtotal - 1)
            Else
                OGrid.Funcs.SumRowsCols(dgHeader,
                                               dtPesquisa.DefaultView.ToTable,
                                               clsPesquisa.rowtotal - 1)
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' The sort direction comes from the button's "defaultvalue" attribute. The paired "friend"
    ''' button loses its tooltip, so only the last used sort button describes the active order.
    ''' </summary>
    Private Function OrderTable(sender As Galdenix.Button) As Boolean

        Dim Direcao As String = OForm.XETag.Attribute(sender, "defaultvalue")
        Dim [friend] As String = OForm.XETag.Attribute(sender, "friend")

        Dim Caption = SortTable(Direcao)
        TTForm.SetToolTip(sender, Caption)
        TTForm.SetToolTip(sender.Parent.Controls([friend]), "")

        Return True
    End Function
    ''' <summary>
    ''' The sort string is the column name, the direction and the fixed secondary order in xorder,
    ''' which starts with a comma. For example, column "Data", direction " DESC" and xorder
    ''' ",Cliente" give "Data DESC,Cliente". When the chosen column is the xorder column itself, the
    ''' caption leaves out the repeated suffix.
    ''' </summary>
    Private Function SortTable(Direcao As String) As String
        Dim Caption As String = ""
        With FGrade
            .EnterLeave = False
            Dim nRow As Integer = .CurrentCell.RowIndex
            Dim nCol As Integer = .CurrentCell.ColumnIndex
            dtPesquisa.DefaultView.Sort = .Columns(nCol).Name + Direcao + clsPesquisa.xorder.ToString
            If "," + .Columns(nCol).Name.ToLower = clsPesquisa.xorder.ToString.ToLower Then
                Caption = .Columns(nCol).HeaderText.Replace(vbCr, "")
            Else
                Caption = .Columns(nCol).HeaderText.Replace(vbCr, "") + clsPesquisa.xorder.ToString
            End If

            .CurrentCell = FGrade.Item(nCol, nRow)
            .Focus()
            .LeaveCell = True

        End With
        Return Caption
    End Function
    ''' <summary>
    ''' Lists the grouping options for a relation. It selects the controls whose "notify" matches
    ''' the sender's relation, then orders them by parent tab index and then by their own tab index,
    ''' with parentless controls last. Each becomes a row with its caption and its "anumber", and
    ''' the chosen row is read back from the form's Tag "choice".
    ''' </summary>
    Private Function ShowAgrupar(sender As Control) As Boolean
        Dim strRelation As String = OForm.XETag.Attribute(sender, "relation")
        Dim ctrfrom As IEnumerable(Of Control) = OForm.XETag.ControlsEntry(Me.Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Label"}, "notify", {strRelation}, "[")
        Dim dtIndicadores As New DataTable

        dtIndicadores.Columns.Add("Agrupa", GetType(String))
        dtIndicadores.Columns.Add("AgrupaNr", GetType(String))

        Dim listCtrl As List(Of Control) = ctrfrom.
            OrderBy(Function(ctrl) If(ctrl.Parent IsNot Nothing, ctrl.Parent.TabIndex, Integer.MaxValue)).
            ThenBy(Function(ctrl) ctrl.TabIndex).
            ToList()
        For Each ctrl As Control In listCtrl
            dtIndicadores.Rows.Add(OForm.XETag.Caption(ctrl), OForm.XETag.Attribute(ctrl, "anumber"))
        Next
        Dim XE As New XElement(XElement.Parse(CType(Me.Controls("GridStyle"), Label).Tag))

        Using clsBrowse As New ETL.ETLBrowse With {.ShowInTaskbar = False}
            clsBrowse.ShowBrowse(sender, XE, dtIndicadores)
        End Using
        dtIndicadores.Clear()
        dtIndicadores.Dispose()

        Dim xeRet As New XElement(XElement.Parse(Me.Tag.ToString))
        Return xeRet.Attribute("choice").Value = "true"

    End Function
    ''' <summary>
    ''' Lists the reports stored for this form and the current query key. With none stored, it
    ''' returns False without opening the browse.
    ''' </summary>
    Private Function ShowReport(sender As Galdenix.Button) As Boolean
        Dim strSQL As String = "Select Descricao Relatorio,Report,Params From Relatorio Where Form=@Form And Path=@Path Order By Descricao"
        Dim dtRelat As New DataTable

        Using da As New SqlClient.SqlDataAdapter(strSQL, ETL.Global.SQLConnect)
            da.SelectCommand.Parameters.AddWithValue("@Form", Me.Name)
            da.SelectCommand.Parameters.AddWithValue("@Path", nPesquisa)
            da.Fill(dtRelat)
        End Using

        If dtRelat.Rows.Count = 0 Then
            Return False
        End If

        Dim XE As New XElement(XElement.Parse(CType(Me.Controls("GridStyle"), Label).Tag))
        Using clsBrowse As New ETL.ETLBrowse With {.ShowInTaskbar = False}
            clsBrowse.ShowBrowse(sender, XE, dtRelat)
        End Using
        Dim xeRet As New XElement(XElement.Parse(Me.Tag.ToString))
        Return xeRet.Attribute("choice").Value = "true"

    End Function
    ''' <summary>
    ''' Passes the chosen report as "report&lt;TAB&gt;params&lt;TAB&gt;caption" through
    ''' AGEDeclares.Mula.argReport for the time of MontarReport, then clears it again.
    ''' </summary>
    Private Function EscReport(sender As Control, dgr As DataGridViewRow) As Boolean
        Me.Cursor = Cursors.WaitCursor
        AGEDeclares.Mula.argReport = $"{dgr.Cells("Report").FormattedValue}{vbTab}{dgr.Cells("Params").FormattedValue}{vbTab}{HGrade.Text}"
        FReport.MontarReport(Me.Controls("Dialog").Controls, dgr, "", 1, "")
        AGEDeclares.Mula.argReport = ""
        FReport.Dispose()
        Me.Cursor = Cursors.Default
        Return True
    End Function
    ''' <summary>
    ''' The query that fills the browse comes from the Browse child of the sender's Tag. The result
    ''' is read from that same Browse element's "choice", not from the form's Tag. An empty result
    ''' returns False without showing anything.
    ''' </summary>
    Private Function ShowDTBrowse(sender As Control) As Boolean
        Dim dtXE As New DataTable
        Dim XEBrowse As New XElement(XElement.Parse(sender.Tag.ToString).Element("Browse"))
        GetTable(XEBrowse, dtXE)
        Dim blnRet As Boolean = dtXE.Rows.Count > 0
        If blnRet Then
            Dim XE As New XElement(XElement.Parse(CType(Me.Controls("GridStyle"), Label).Tag))

            Using clsBrowse As New ETL.ETLBrowse With {.ShowInTaskbar = False}
                clsBrowse.ShowBrowse(sender, XE, dtXE)
            End Using
            Dim xeRet As New XElement(XElement.Parse(sender.Tag.ToString))
            blnRet = xeRet.Element("Browse").Attribute("choice").Value = "true"
        End If

        dtXE.Clear()
        dtXE.Dispose()

        Return blnRet
    End Function
    ''' <summary>
    ''' Builds the chart described by the XMLChart column of the chosen row, always through the
    ''' cmdChart button of the Result panel.
    ''' </summary>
    Private Function EscChart(sender As Control, dgr As DataGridViewRow) As Boolean
        Me.Cursor = Cursors.WaitCursor
        IChart(Me.Controls("Result").Controls("Botoeira").Controls("cmdChart"), dgr.Cells("XMLChart").FormattedValue)
        Me.Cursor = Cursors.Default
        Return True
    End Function
    ''' <summary>
    ''' Name of the chart XML last built by IChart. An equal name lets IChart skip the rebuild and
    ''' just show the panel.
    ''' </summary>
    Dim chartActive As String = ""
    ''' <summary>
    ''' Shows the chart panel, copies the grid caption and hides the Deactive controls before
    ''' checking chartActive, so a repeated call only re-shows the panel. Otherwise it opens the
    ''' XML, and each child element configures the chart control of the same Name. The control is
    ''' cleared, its properties are applied, data is loaded when there is a Get element, and then
    ''' the AGEControls methods ChartTitle, ChartLegend, ChartChartAreas and ChartSeries are called
    ''' by reflection in that order. chartActive is updated only after the loop completes.
    ''' </summary>
    Private Function IChart(sender As Galdenix.Button, XMLChart As String) As Boolean

        Dim xeRet As New XElement(XElement.Parse(sender.Tag))
        Dim clsPanel As Panel = CType(Me.Controls(xeRet.@active), Panel)

        clsPanel.Visible = True
        clsPanel.Controls("Header").Controls("HChart").Text = HGrade.Text

        For Each xta As XAttribute In xeRet.Elements("Deactive").Attributes()
            Me.Controls(xta.Name.ToString).Visible = False
        Next
        If chartActive = XMLChart Then
            Return True
        End If

        Dim xeCharts As XElement = OForm.Controls.OpenXElement(XMLChart, ETL.Global.PathXML)
        If xeCharts Is Nothing Then
            Return False
        End If

        dsChart = New DataSet


        ' Holds the data tables for chart elements that have a Get element, in slots 0 to 3. Each
        ' table is named after its chart and added to dsChart, where the Bind methods look it up
        ' by name.
        Dim adpChart(3) As DataTable
        Dim AdapterCount As Integer = 0
        Dim AGEC As New AGEControls
        Dim ClassType As Type = AGEC.GetType
        For Each xeCtrl As XElement In xeCharts.Elements
            Dim ctr As New DataVisualization.Charting.Chart
            ctr = clsPanel.Controls("Charts").Controls(xeCtrl.Attribute("Name").Value)
            'Initialize chart 
            ctr.Legends.Clear()
            ctr.Titles.Clear()
            ctr.Series.Clear()
            ctr.ChartAreas.Clear()
            OForm.Funcs.XEControlsProp(ctr, xeCtrl, True)
            If Not xeCtrl.Element("Get") Is Nothing Then
                adpChart(AdapterCount) = New DataTable
                GetTableChart(xeCtrl.Element("Get"), adpChart(AdapterCount))
                adpChart(AdapterCount).TableName = ctr.Name
                dsChart.Tables.Add(adpChart(AdapterCount))
                AdapterCount += 1
            End If
            Dim ChartParts() As String = {"Title", "Legend", "ChartAreas", "Series"}
            For Each Part In ChartParts
                If Not xeCtrl.Element(Part) Is Nothing Then
                    Dim xePart As XElement = xeCtrl.Element(Part)
                    Dim MethodPart As Reflection.MethodInfo = ClassType.GetMethod($"Chart{Part}")
                    MethodPart.Invoke(AGEC, New Object() {xePart, ctr})
                End If
            Next
            ctr.Visible = True
        Next
        chartActive = XMLChart
        Return True

    End Function

    ''' <summary>
    ''' BindChart(0) is "XColumn,YColumn" and BindChart(1) is the dsChart table name. Any error is
    ''' shown under the series name and returns False.
    ''' </summary>
    Private Function BindChartData(BindChart() As String, ChartSerie As DataVisualization.Charting.Series) As Boolean
        Try
            Dim strBind() As String = BindChart(0).Split(",")
            ChartSerie.Points.DataBind(dsChart.Tables(BindChart(1)).DefaultView, strBind(0), strBind(1), Nothing)

            Return True
        Catch ex As Exception
            MessageBox.Show(ex.Message, ChartSerie.Name, Windows.Forms.MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' The table name is the last item of the comma list, for example "Mes,Total,Vendas" binds Mes
    ''' and Total from table Vendas.
    ''' </summary>
    Private Function BindChartTable(BindChart() As String, ChartSerie As DataVisualization.Charting.Series) As Boolean
        Try
            Dim strBind() As String = BindChart(0).Split(",")
            Dim ntable = strBind.Count - 1
            ChartSerie.Points.DataBind(dsChart.Tables(strBind(ntable)).DefaultView, strBind(0), strBind(1), Nothing)
            Return True
        Catch ex As Exception
            MessageBox.Show(ex.Message, ChartSerie.Name, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Groups a table by the SerieXY column pair and adds one point per (Total, Qtd) pair of every
    ''' group. It sums when "Agrupa" is absent or "Soma" and counts otherwise, in the "Order"
    ''' attribute's order, which defaults to "Agrupa.ASC". Without "Table" it uses dtPesquisa. With
    ''' "Table" set to "Method.arg", it uses what that private method returns, for example
    ''' "CopyRowsTable.9" for the first ten result rows. A bare method name is invoked with no
    ''' arguments and its return value is not assigned.
    ''' </summary>
    Private Function BindChartGroupList(xe As XElement, ChartSerie As DataVisualization.Charting.Series) As Boolean

        Try
            Dim sattr() As String = xe.Attribute("SerieXY").Value.Split(",")
            Dim listAxis As New List(Of (String, String)) From {(sattr(0), sattr(1))}
            Dim listIntervals As New List(Of (String, Object))
            Dim sOrder As String
            If xe.Attribute("Order") Is Nothing Then
                sOrder = "Agrupa.ASC"
            Else
                sOrder = xe.@Order
            End If
            Dim listOY As List(Of (Group As Object,
                 Sum As List(Of (Total As Object, Qtd As Decimal))))
            If xe.Attribute("Table") Is Nothing Then
                Select Case True
                    Case xe.Attribute("Agrupa") Is Nothing
                        listOY = AGETables.PopTables.SomaGrupoColunasDistintas(dtPesquisa, listAxis, listIntervals, sOrder)
                    Case xe.Attribute("Agrupa").Value = "Soma"
                        listOY = AGETables.PopTables.SomaGrupoColunasDistintas(dtPesquisa, listAxis, listIntervals, sOrder)
                    Case Else
                        listOY = AGETables.PopTables.ContaGrupoColunasDistintas(dtPesquisa, listAxis, listIntervals, sOrder)
                End Select
            Else
                Dim dt As New DataTable
                Dim attribute As String = xe.@Table
                Dim attrMethod() As String = attribute.Split(".")
                Dim tblMethod As Reflection.MethodInfo = Me.GetType().GetMethod(attrMethod(0), Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.IgnoreCase)
                If attrMethod.Count = 1 Then
                    tblMethod.Invoke(Me, New Object() {})
                Else
                    dt = tblMethod.Invoke(Me, New Object() {attrMethod(1)})
                End If

                Select Case True
                    Case xe.Attribute("Agrupa") Is Nothing
                        listOY = AGETables.PopTables.SomaGrupoColunasDistintas(dt, listAxis, listIntervals, sOrder)
                    Case xe.Attribute("Agrupa").Value = "Soma"
                        listOY = AGETables.PopTables.SomaGrupoColunasDistintas(dt, listAxis, listIntervals, sOrder)
                    Case Else
                        listOY = AGETables.PopTables.ContaGrupoColunasDistintas(dt, listAxis, listIntervals, sOrder)
                End Select
                dt.Rows.Clear()
            End If

            For Each OX In listOY
                For Each OY In OX.Sum
                    ChartSerie.Points.AddXY(OY.Total, OY.Qtd)
                Next
            Next
            Return True
        Catch ex As Exception
            MessageBox.Show(ex.Message, ChartSerie.Name, Windows.Forms.MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Same grouping rules as BindChartGroupList, read from the Bindings child, but each (Total,
    ''' Qty) pair becomes its own series named by the Total value with one point, styled from
    ''' xeSerie by XESetSerie. Series are indexed from 0, which matches a chart whose series were
    ''' cleared as IChart does.
    ''' </summary>
    Private Function BindSeriesRowsGroupList(xeSerie As XElement, ChartSerie As DataVisualization.Charting.Chart) As Boolean
        Dim BindSerie As XElement
        Try

            BindSerie = xeSerie.Element("Bindings")
            Dim sattr As String() = BindSerie.Attribute("SerieXY").Value.Split(",")
            Dim listAxis As New List(Of (String, String)) From {(sattr(0), sattr(1))}
            Dim listIntervals As New List(Of (String, Object))
            Dim sOrder As String
            If BindSerie.Attribute("Order") Is Nothing Then
                sOrder = "Agrupa.ASC"
            Else
                sOrder = BindSerie.@Order
            End If
            Dim listOY As List(Of (Group As Object, Sum As List(Of (Total As Object, Qtd As Decimal))))
            If BindSerie.Attribute("Table") Is Nothing Then
                Select Case True
                    Case BindSerie.Attribute("Agrupa") Is Nothing
                        listOY = AGETables.PopTables.SomaGrupoColunasDistintas(dtPesquisa, listAxis, listIntervals, sOrder)
                    Case BindSerie.Attribute("Agrupa").Value = "Soma"
                        listOY = AGETables.PopTables.SomaGrupoColunasDistintas(dtPesquisa, listAxis, listIntervals, sOrder)
                    Case Else
                        listOY = AGETables.PopTables.ContaGrupoColunasDistintas(dtPesquisa, listAxis, listIntervals, sOrder)
                End Select
            Else
                Dim dt As New DataTable
                Dim attribute As String = BindSerie.@Table
                Dim attrMethod() As String = attribute.Split(".")
                Dim tblMethod As Reflection.MethodInfo = Me.GetType().GetMethod(attrMethod(0), Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.IgnoreCase)
                If attrMethod.Count = 1 Then
                    tblMethod.Invoke(Me, New Object() {})
                Else
                    dt = tblMethod.Invoke(Me, New Object() {attrMethod(1)})
                End If
                Select Case True
                    Case BindSerie.Attribute("Agrupa") Is Nothing
                        listOY = AGETables.PopTables.SomaGrupoColunasDistintas(dt, listAxis, listIntervals, sOrder)
                    Case BindSerie.Attribute("Agrupa").Value = "Soma"
                        listOY = AGETables.PopTables.SomaGrupoColunasDistintas(dt, listAxis, listIntervals, sOrder)
                    Case Else
                        listOY = AGETables.PopTables.ContaGrupoColunasDistintas(dt, listAxis, listIntervals, sOrder)
                End Select
                dt.Rows.Clear()
            End If

            Dim Serie As Integer = 0
            For Each OX In listOY
                For Each OY In OX.Sum
                    ChartSerie.Series.Add(OY.Total)
                    AGEControls.XESetSerie(xeSerie, ChartSerie.Series(Serie))
                    ChartSerie.Series(Serie).Points.AddXY(OY.Total, OY.Qtd)
                    Serie += 1
                Next
            Next
            Return True
        Catch ex As Exception
            MessageBox.Show(ex.Message, ChartSerie.Name, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' GetQuery returns the SQL in element 0, and an empty SQL leaves dt emptied. The shared
    ''' ListParsPesquisa parameters are detached in Finally, even when Fill fails, so the same
    ''' objects can be added to the next chart command.
    ''' </summary>
    Private Sub GetTableChart(e As XElement, ByVal dt As DataTable)
        dt.Rows.Clear()
        Dim strQuery() As String = DBSQL.Funcs.GetQuery(Me.Name, e.@query, e.@number)
        If strQuery(0) = "" Then
            Exit Sub
        End If
        strQuery(0) = strQuery(0).Replace(":Wherex:", WhereModelo)
        Using da As New SqlClient.SqlDataAdapter(strQuery(0), ETL.Global.SQLConnect)
            da.SelectCommand.Parameters.AddRange(ListParsPesquisa.ToArray())
            Try
                da.Fill(dt)
            Finally
                da.SelectCommand.Parameters.Clear()
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' rows is the last row index to copy, inclusive, clamped to the table size. For example, with
    ''' 5 rows, "9" copies rows 0 to 4 and "2" copies 3 rows. An empty table gives an empty clone
    ''' with the same columns.
    ''' </summary>
    Private Function CopyRowsTable(rows As Object) As DataTable
        Dim dt As New DataTable
        dt = dtPesquisa.Clone
        If CInt(rows) >= dtPesquisa.Rows.Count Then
            rows = dtPesquisa.Rows.Count - 1
        End If

        For X As Integer = 0 To rows
            dt.ImportRow(dtPesquisa.Rows(X))
        Next
        Return dt
    End Function
    ''' <summary>
    ''' Element 1 from GetQuery is a comma list of parameter names, resolved by
    ''' StringDataRowParameters without data rows.
    ''' </summary>
    Private Sub GetTable(e As XElement, dt As DataTable)
        dt.Rows.Clear()
        Dim strQuery() As String = DBSQL.Funcs.GetQuery(Me.Name, e.@query, e.@number)
        If strQuery(0) = "" Then
            Exit Sub
        End If

        Dim newParameterList As List(Of SqlClient.SqlParameter) = StringDataRowParameters(strQuery(1), New List(Of DataRow))
        Using da As New SqlClient.SqlDataAdapter(strQuery(0), ETL.Global.SQLConnect)
            da.SelectCommand.Parameters.AddRange(newParameterList.ToArray())
            da.Fill(dt)
            da.SelectCommand.Parameters.Clear()
        End Using
    End Sub
    Private Function StringDataRowParameters(Qry As String, Rows As List(Of DataRow)) As List(Of SqlClient.SqlParameter)
        Dim listPars As New List(Of Control)
        Dim p() = Qry.Split(",")

        For Each par In p
            Dim ctr As Control = Controls.Find(par, True).FirstOrDefault
            If Not ctr Is Nothing Then
                listPars.Add(ctr)
                p = p.Where(Function(w) w IsNot par).ToArray
            End If
        Next

        Dim newParameterList As New List(Of SqlClient.SqlParameter)
        DBSQL.Funcs.CtrlsParameters(listPars, newParameterList, False)

        For Each dr In Rows
            For Each par In p
                If dr.Table.Columns.Contains(par) Then
                    newParameterList.Add(New SqlClient.SqlParameter("@" + par, dr(par)))
                    p = p.Where(Function(w) w IsNot par).ToArray
                End If
            Next
        Next
        For Each par In p
            newParameterList.Add(New SqlClient.SqlParameter("@" + par, DBNull.Value))
        Next

        Return newParameterList

    End Function

    ''' <summary>
    ''' Validates the date range first, then runs the search under a wait cursor. Item2 is shown as
    ''' a message, and when Item3 holds query text it is also logged.
    ''' </summary>
    Private Function ShowPesquisa(sender As Galdenix.Button) As Boolean
        lbCaption.Focus()

        If Not VDIntervalos(sender) Then
            Return False
        End If

        Dim RetPesquisa As (Boolean, String, String)
        Me.Cursor = Cursors.WaitCursor
        RetPesquisa = GetPesquisa(sender)
        Me.Cursor = Cursors.Default
        If RetPesquisa.Item2 <> "" Then
            MessageBox.Show(RetPesquisa.Item2, Me.Text, Windows.Forms.MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        If RetPesquisa.Item3 <> "" Then
            DGCodes.AGESaveLog($"{Me.Name}-ShowEstoque", RetPesquisa.Item2, RetPesquisa.Item3)
        End If
        Return RetPesquisa.Item1

    End Function

    ''' <summary>
    ''' Binds the named controls to fields and attaches the grid handlers. BarHeader takes the width
    ''' of FGrade's vertical scrollbar so the header grid lines up with the data columns. HGrade's
    ''' parent height is saved in its "defaultvalue" attribute.
    ''' </summary>
    Private Function SetComps() As Boolean
        SetUSer()

        lbCaption = Controls("Header").Controls("Caption")
        brVisoes = Controls("brVisoes")
        lineFocus = Controls("LineFocus")

        OForm.ext.ClassInit(clsPesquisa)
        FGrade = Me.Controls.Find("dgDados", True).FirstOrDefault
        dgHeader = Me.Controls.Find("dgHeader", True).FirstOrDefault
        AddHandler dgHeader.KeyDown, AddressOf DG_KeyDown
        AddHandler dgHeader.LostFocus, AddressOf DG_LostFocus
        AddHandler dgHeader.ColumnAdded, AddressOf dgHeader_ColumnAdded
        With dgHeader.Parent.Controls("BarHeader")
            .BackColor = DefaultBackColor
            Dim vs As VScrollBar = FGrade.Controls.OfType(Of VScrollBar).FirstOrDefault
            .Width = vs.Width
        End With
        AddHandler FGrade.KeyDown, AddressOf DG_KeyDown
        AddHandler FGrade.Scroll, AddressOf FGrade_Scroll
        AddHandler FGrade.ColumnAdded, AddressOf FGrade_ColumnAdded
        AddHandler FGrade.DataBindingComplete, AddressOf FGrade_DataBindingComplete

        HGrade = Me.Controls.Find("HGrade", True).FirstOrDefault
        OForm.XETag.SetAttribute(HGrade, "defaultvalue", HGrade.Parent.Height)
        Return True

    End Function

    ''' <summary>
    ''' Only horizontal scrolling changes keyDirection. An equal value leaves it unchanged.
    ''' </summary>
    Private Sub FGrade_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs)
        If e.ScrollOrientation = ScrollOrientation.HorizontalScroll Then

            If e.NewValue > lastScrollValue Then
                keyDirection = Keys.Right
            ElseIf e.NewValue < lastScrollValue Then
                keyDirection = Keys.Left
            End If

            lastScrollValue = e.NewValue

        End If
    End Sub
    Private Sub DG_LostFocus(sender As Object, e As EventArgs)
        CType(sender, MeGrid.Grid).ClearSelection()
    End Sub
    ''' <summary>
    ''' Stores the full KeyData, so a key with modifiers matches neither Keys.Right nor Keys.Left in
    ''' HeaderCellPaint.
    ''' </summary>
    Private Sub DG_KeyDown(sender As Object, e As KeyEventArgs)
        keyDirection = e.KeyData
    End Sub
    ''' <summary>
    ''' Draws one caption box across colspan header columns for every column to the right of
    ''' fixedcol. Columns whose names differ only by trailing underscores, such as "Jan", "Jan_" and
    ''' "Jan__", share the base column "Jan". The box starts at the base column and is the current
    ''' column's width × colspan − 1 wide, so 60-pixel columns with colspan 3 give 179. When the
    ''' span is clipped or off screen, the header scroll offset is shifted by one column width in
    ''' the last known direction. Drawing errors end the paint silently.
    ''' </summary>
    Private Sub HeaderCellPaint(sender As Object, e As DataGridViewCellPaintingEventArgs)
        If clsPesquisa.colspan < 2 Then
            Return
        End If

        Dim curColSpan As Double = e.ColumnIndex

        If curColSpan > dgHeader.Columns.Item(clsPesquisa.fixedcol).Index Then
            Dim ColName As String = dgHeader.Columns(e.ColumnIndex).Name.TrimEnd("_")
            Dim ColIndex As Integer = dgHeader.Columns(ColName).Index
            Try
                Dim HeaderWidth As Integer = dgHeader.GetColumnDisplayRectangle(e.ColumnIndex, True).Width
                If dgHeader.GetColumnDisplayRectangle(e.ColumnIndex, False).Width <> HeaderWidth Then
                    dgHeader.HorizontalScrollingOffset -= HeaderWidth
                ElseIf Not dgHeader.Columns(ColName).Displayed Then
                    If keyDirection = Keys.Right Then
                        dgHeader.HorizontalScrollingOffset += HeaderWidth
                    ElseIf keyDirection = Keys.Left Then
                        dgHeader.HorizontalScrollingOffset -= HeaderWidth
                    End If
                End If

                Dim rect As Rectangle = dgHeader.GetCellDisplayRectangle(ColIndex, -1, True)
                Dim rwSpan As Integer = dgHeader.GetCellDisplayRectangle(e.ColumnIndex, -1, True).Width

                rect.X += 0
                rect.Y += 1
                rect.Height -= 2
                rect.Width = (rwSpan * clsPesquisa.colspan) - 1
                Dim rectBorder As New Rectangle(rect.X, rect.Top, rect.Width + 1, rect.Height)
                Using brBorder As New SolidBrush(dgHeader.GridColor), brFill As New SolidBrush(dgHeader.Columns(ColIndex).HeaderCell.Style.BackColor)
                    e.Graphics.FillRectangle(brBorder, rectBorder)
                    e.Graphics.FillRectangle(brFill, rect)
                End Using
                rect.Y += 1
                Dim flags As TextFormatFlags = TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak
                TextRenderer.DrawText(e.Graphics, dgHeader.Columns(ColIndex).HeaderText, dgHeader.ColumnHeadersDefaultCellStyle.Font, rect, dgHeader.Columns(e.ColumnIndex).HeaderCell.Style.ForeColor, flags)
            Catch ex As Exception
                Return

            End Try

        End If
    End Sub
    ''' <summary>
    ''' Exactly one of BarHeader and BorderRight is shown, depending on whether FGrade's vertical
    ''' scrollbar is visible. BorderRight also takes the height of the header container.
    ''' </summary>
    Private Sub ChangedgHeaderBorder()
        Dim vs As VScrollBar = FGrade.Controls.OfType(Of VScrollBar).FirstOrDefault

        Dim sd As Control = dgHeader.Parent
        sd.Controls("BarHeader").Visible = vs.Visible
        sd.Parent.Controls("BorderRight").Height = sd.Height
        sd.Parent.Controls("BorderRight").Visible = Not vs.Visible
        sd = Nothing
    End Sub
    ''' <summary>
    ''' Sizes the header container to fit its column headers and total rows exactly. For example, a
    ''' 40-pixel header and two 22-pixel rows give 85.
    ''' </summary>
    Private Sub AjustedgHeader()
        Dim nHeight As Integer = dgHeader.ColumnHeadersHeight
        For Each dgr As DataGridViewRow In dgHeader.Rows
            nHeight += dgr.Height
        Next
        dgHeader.Parent.Height = nHeight + 1
        dgDadosColResize()
    End Sub
    ''' <summary>
    ''' Narrows the colresize column by the scrollbar width when the scrollbar is visible, always
    ''' measured from the stored wcolresize. For example, 200 with a 17-pixel bar gives 183, and
    ''' both grids get the same width.
    ''' </summary>
    Private Sub dgDadosColResize()
        Dim vs As VScrollBar = FGrade.Controls.OfType(Of VScrollBar).FirstOrDefault
        Dim vsBarVisible As Boolean = vs.Visible
        Dim vsWidht As Integer = vs.Width
        Dim vsVisiReduce As Integer = IIf(vsBarVisible, 1, 0)

        FGrade.Columns.Item(clsPesquisa.colresize).Width = clsPesquisa.wcolresize - (vsVisiReduce * vsWidht)
        dgHeader.Columns.Item(clsPesquisa.colresize).Width = FGrade.Columns.Item(clsPesquisa.colresize).Width
    End Sub
    Private Sub FGrade_DataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs)
        FGrade.SuspendLayout()
        ChangedgHeaderBorder()
        FGrade.ResumeLayout()
    End Sub
    ''' <summary>
    ''' A fill weight of 1 keeps the grid's total fill weight low when a pivot adds many columns.
    ''' </summary>
    Private Sub FGrade_ColumnAdded(sender As Object, e As DataGridViewColumnEventArgs)
        e.Column.FillWeight = 1
    End Sub
    Private Sub dgHeader_ColumnAdded(sender As Object, e As DataGridViewColumnEventArgs)
        e.Column.FillWeight = 1
    End Sub
    Private Sub dgHeader_LostFocus(sender As Object, e As EventArgs)
        dgHeader.ClearSelection()
    End Sub
    ''' <summary>
    ''' Checks the period before a search. With none of agDia, agMes and agAno checked, it passes
    ''' without date checks, because agSemana is not tested here. Otherwise De and Ate must be
    ''' filled and Ate must not be before De. agDia allows up to 180 days and agMes up to 60 months,
    ''' so a 181-day range is rejected. Focus goes to FGrade on success, or to the field that
    ''' failed.
    ''' </summary>
    Private Function VDIntervalos(sender As Galdenix.Button) As Boolean

        Dim SectionEsquerda As Control = Me.Controls("Dialog").Controls("Pesquisas")
        Dim ListCheck As New List(Of Galdenix.Check)
        ListCheck.Add(CType(SectionEsquerda.Controls("agDia"), Galdenix.Check))
        ListCheck.Add(CType(SectionEsquerda.Controls("agMes"), Galdenix.Check))
        ListCheck.Add(CType(SectionEsquerda.Controls("agAno"), Galdenix.Check))

        Dim blnCheck As Boolean = ListCheck.All(Function(x) Not x.Checked)
        Dim blnRet As Boolean = False
        Dim nGoFocus As IntPtr = FGrade.Handle

        Select Case True
            Case blnCheck
                blnRet = True
            Case SectionEsquerda.Controls("De").Text = ""
                MessageBox.Show("Necessário informar período inicial", Me.Text, Windows.Forms.MessageBoxButtons.OK, MessageBoxIcon.Information)
                nGoFocus = SectionEsquerda.Controls("De").Handle
            Case SectionEsquerda.Controls("Ate").Text = ""
                MessageBox.Show("Necessário informar período final", Me.Text, Windows.Forms.MessageBoxButtons.OK, MessageBoxIcon.Information)
                nGoFocus = SectionEsquerda.Controls("Ate").Handle
            Case DateDiff("d", CDate(SectionEsquerda.Controls("De").Text), CDate(SectionEsquerda.Controls("Ate").Text)) < 0
                MessageBox.Show("Data Final dever maior ou igual a inicial.", Me.Text, Windows.Forms.MessageBoxButtons.OK, MessageBoxIcon.Error)
                nGoFocus = SectionEsquerda.Controls("De").Handle
            Case True = CType(SectionEsquerda.Controls("agDia"), Galdenix.Check).Checked
                Dim nDiasInterval As Long = DateDiff("d", CDate(SectionEsquerda.Controls("De").Text), CDate(SectionEsquerda.Controls("Ate").Text))
                If nDiasInterval > 180 Then
                    MessageBox.Show("Limite de dias = 180", Me.Text, Windows.Forms.MessageBoxButtons.OK, MessageBoxIcon.Error)
                    nGoFocus = SectionEsquerda.Controls("De").Handle
                Else
                    blnRet = True
                End If
            Case True = CType(SectionEsquerda.Controls("agMes"), Galdenix.Check).Checked
                Dim nMesesInterval As Long = DateDiff("m", CDate(SectionEsquerda.Controls("De").Text), CDate(SectionEsquerda.Controls("ate").Text))
                If nMesesInterval > 60 Then
                    MessageBox.Show("Limite de meses = 60", Me.Text, Windows.Forms.MessageBoxButtons.OK, MessageBoxIcon.Error)
                    nGoFocus = SectionEsquerda.Controls("De").Handle
                Else
                    blnRet = True
                End If
            Case Else
                blnRet = True
        End Select

        Dim clsGoFocus As Control = Control.FromHandle(nGoFocus)
        clsGoFocus.Focus()
        Return blnRet

    End Function
    ''' <summary>
    ''' Makes every result column editable and nullable, then recomputes the totals row. Being
    ''' parameterless, it can be named in callpopafter.
    ''' </summary>
    Private Sub LiberaCols()
        For Each column As DataColumn In dtPesquisa.Columns
            column.ReadOnly = False
            column.AllowDBNull = True
        Next
        If clsPesquisa.rowtotal > 0 Then
            OGrid.Funcs.SumRowsCols(dgHeader,
                                           dtPesquisa, clsPesquisa.rowtotal - 1)
        End If
    End Sub

    ''' <summary>
    ''' The edit form reports its outcome through the sender's "return" attribute, where "true"
    ''' yields True.
    ''' </summary>
    Private Function ShowEditControl(sender As Galdenix.Button) As Boolean
        Using ClsControl As New EditControl With {.ShowInTaskbar = False}
            ClsControl.ShowForm(sender, "")
        End Using
        Return OForm.XETag.Attribute(sender, "return") = "true"

    End Function
    ''' <summary>
    ''' A callfunction target. It fills dtPesquisa, then expands the layout. The "span" element is
    ''' taken out as a template, and for every data column after the column named in its "after"
    ''' attribute, a copy of its first child is added with Name and Text set to that column and the
    ''' span's TextAlign as header alignment. For example, after="Produto" with columns Produto,
    ''' Jan, Fev adds entries for Jan and Fev. Any failure sets dtPesquisa to Nothing, which
    ''' GetPesquisa reports as a failed query.
    ''' </summary>
    Private Sub SinglePivot(Qry As String, Pars As List(Of SqlClient.SqlParameter))
        Try
            Using da As New SqlClient.SqlDataAdapter(Qry, ETL.Global.SQLConnect)
                da.SelectCommand.Parameters.AddRange(Pars.ToArray())
                da.Fill(Me.dtPesquisa)
                da.SelectCommand.Parameters.Clear()
            End Using

            Dim X As XElement = OForm.Controls.OpenXElement(clsPesquisa.layout, ETL.Global.PathXML)
            If X Is Nothing Then
                Throw New Exception("")
            End If
            xeSpan = New XElement(X.Element("span"))
            X.Element("span").Remove()
            Dim nCol As Integer = Me.dtPesquisa.Columns(xeSpan.@after).Ordinal + 1
            For I As Integer = nCol To dtPesquisa.Columns.Count - 1
                Dim xeColP As New XElement(xeSpan.FirstNode)
                xeColP.SetAttributeValue("Name", $"{dtPesquisa.Columns(I).ColumnName}")
                xeColP.SetAttributeValue("Text", dtPesquisa.Columns(I).ColumnName)
                xeColP.SetAttributeValue("HeaderAlign", xeSpan.@TextAlign)
                X.Add(xeColP)
            Next
            clsPesquisa.layout = X.ToString
        Catch ex As Exception
            dtPesquisa = Nothing

        End Try

    End Sub
    ''' <summary>
    ''' Uses the xeSpan kept by SinglePivot. For each row, it sums the columns between "after" and
    ''' "before" into the "before" column and skips nulls. For example, Jan 10, Fev null and Mar 5
    ''' give 15.
    ''' </summary>
    Private Sub TotalPivotRows()
        Dim nColi As Integer = dtPesquisa.Columns(xeSpan.Attribute("after").Value).Ordinal + 1
        Dim nColf As Integer = dtPesquisa.Columns.Count - 1
        Dim nColt As Integer = dtPesquisa.Columns(xeSpan.Attribute("before").Value).Ordinal - 1
        Dim strTotalRow As String = xeSpan.@before
        For Each row As DataRow In dtPesquisa.Rows
            Dim J As Integer = 0
            Dim Total As Decimal = 0
            For I As Integer = nColi To nColt
                Dim nCol As String = dtPesquisa.Columns(I + J).ColumnName
                If row(nCol) Is DBNull.Value Then
                    Continue For
                End If
                Total += row(nCol)

            Next
            row(strTotalRow) = Total
            J += 1

        Next


    End Sub
    ''' <summary>
    ''' Exports both grids and the result table under the current caption. The worksheet name comes
    ''' from the "wks" attribute of the last search button, and the folder comes from pathExcel. It
    ''' always returns False.
    ''' </summary>
    Private Function ExportExcel(sender As Galdenix.Button) As Boolean

        Dim strExcelxWks As String = OForm.XETag.Attribute(curVisao, "wks")
        Dim XEStr As String = $"<Excel workbook='GestaoProducao.xlsx' worksheet='{strExcelxWks}' folder='{pathExcel}' >
<HeaderColor BackColor='#EBEDEF' ForeColor='#02735E' />
</Excel>"
        xeExcel = New XElement(XElement.Parse(XEStr))


        If Not xeExcel Is Nothing Then
            Me.Cursor = Cursors.WaitCursor
            AGEControls.GridHeaderDetailExcell(dgHeader, FGrade, dtPesquisa, xeExcel, HGrade.Text)
            Me.Cursor = Cursors.Default
        End If

        Return False

    End Function
    ''' <summary>
    ''' Closes the form, which triggers the FormClosed clean-up. Alt+F4 also reaches this method
    ''' through ProcessCmdKey.
    ''' </summary>
    Private Function MeClose(sender As Galdenix.Button) As Boolean
        Me.Close()
        Return True
    End Function

End Class
