' Runs a filtered search screen and shows the result in two aligned grids. GetPesquisa turns the
' filled Header and Dialog fields into a search key. It loads the stored SQL, component list and
' JSON layout for that key, runs the query, and binds the result to FGrade, while dgHeader holds
' captions, total rows and block headers. The deserialized clsPesquisa settings (colspan,
' fixedcol, colresize, rowtotal, callfunction, and others) are shared state read by SpanColumns,
' SumRowsCols, ResizeCol and HeaderCellPaint, so a search must load them before those run. For
' pivot layouts, MountPTCols fills the period placeholders in the SQL, and SpanColumns builds
' column blocks, block totals and colours from an XML layout; HeaderCellPaint then draws one
' merged caption per block. Key handling, load and close hooks connect the form to the
' application's menu flags and query registry.
Imports AGE.OForm.ext
Imports AGE.OForm.Controls
Imports AGE.OForm.XETag

Public Class Integracoes
    ''' <summary>
    ''' HeaderCellPaint reads this value: Right or Left decides which way the header's scroll offset
    ''' moves when a block's first column leaves the view.
    ''' </summary>
    Dim keyDirection As Keys 'Get direction cell
    ''' <summary>
    ''' Base width of the clsPesquisa.colresize column before any scrollbar adjustment. ResizeCol
    ''' always subtracts from this stored value, so repeated resizes do not shrink the column
    ''' cumulatively.
    ''' </summary>
    Dim WColResize As Integer = 0
    ''' <summary>
    ''' Caption label above the result. Its parent's height at load is saved in the "defaultvalue"
    ''' tag attribute, and every search starts its height calculation from that value.
    ''' </summary>
    Dim HGrade As Label
    Dim nRowSelect As Integer = 0
    Dim pathExcel As String = ""
    ''' <summary>
    ''' Search key built by GetPesquisa: the NumberQuery total, then "mdfe" when the first dtDoc row
    ''' names it, then a D, W, M or A grouping letter. It picks the stored query and is written to
    ''' PesquisaNr.
    ''' </summary>
    Dim nPesquisa As String = ""
    ''' <summary>
    ''' Rebuilt on every search. SpanColumns writes block totals back into its rows, and SumRowsCols
    ''' reads it directly.
    ''' </summary>
    Dim dtPesquisa As New DataTable 'Result
    Dim dtEmpresa As New DataTable
    Dim dtDoc As New DataTable
    Dim dsChart As New DataSet
    Dim TTForm As New ToolTip
    ''' <summary>
    ''' Layout settings for the current search. It is initialised at load and then replaced by the
    ''' JSON stored with each query, so grid sizing and painting depend on the last successful load.
    ''' </summary>
    Dim clsPesquisa As New AGEClass.AGEPGestaoNF
    Dim clsQuery As New AGEClass.AGEQuery
    Dim clsPerson As New AGE.Comercial.PVPerson
    Dim clsEveNFe As New Fiscal.NFeEventos
    ''' <summary>
    ''' Result grid bound to dtPesquisa. Its columns are cloned into dgHeader, so the two grids line
    ''' up column by column.
    ''' </summary>
    Dim FGrade As MeGrid.Grid
    Dim dgHeader As MeGrid.Grid

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            ' WS_EX_COMPOSITED makes Windows paint the form and its child controls with double
            ' buffering, which reduces flicker while both grids and the custom header repaint.
            Const WS_EX_COMPOSITED As Integer = &H2000000
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = (cp.ExStyle Or WS_EX_COMPOSITED)
            Return cp
        End Get

    End Property

    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        ' keyData includes modifier flags, so only unmodified F1 to F9 fall in this range. These
        ' keys are consumed here and passed to TeclasAcao, where only F3 has an action.
        If keyData >= Keys.F1 And keyData < Keys.F10 Then
            Me.TeclasAcao(keyData)
            Return True
        ElseIf keyData = Keys.Back Then
            Return MyBase.ProcessCmdKey(msg, keyData)
        ElseIf keyData = Keys.Tab Then
            ' Tab on a Galdenix.Button or TextBox whose tag has a tabfocus attribute moves focus
            ' to the named control, searched recursively inside the sender's parent, and consumes
            ' the key. Without the attribute, normal Tab handling runs.
            Dim ctrItem As Control = Control.FromHandle(msg.HWnd)
            Dim ctrType As Type = ctrItem.GetType()
            If ctrType Is GetType(Galdenix.Button) OrElse ctrType Is GetType(TextBox) Then
                Dim ctrFocus As String = OForm.XETag.Attribute(ctrItem, "tabfocus")
                If ctrFocus <> "" Then
                    Dim Ctr As Control = ctrItem.Parent.Controls.Find(ctrFocus, True).FirstOrDefault
                    Ctr.Focus()
                    Return True
                End If
            End If
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub TeclasAcao(ByVal Tecla As Keys)

        Select Case Tecla
            ' F3 discards the current filter entries and returns focus to the Header panel.
            Case Keys.F3
                CancelInput()
        End Select

    End Sub
    Private Sub Integracoes_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        ' Sends this form's handle as window text to the window stored in the first row of
        ' AGEDeclares.tbForms. The menu flags set here are all reset to zero in FormClosed.
        AGEDeclares.SetWindowText(AGEDeclares.tbForms.Rows(0).Item(0), CStr(Me.Handle))
        Aplicacao.MenuBotoes(0, 0, 1, 0, 0, 0)
    End Sub
    Private Function ShowDesig(sender As Galdenix.Button) As Boolean
        ' The ETL.Programador helper is prepared only while a debugger is attached; its DDE field
        ' receives the form name twice, comma separated. The function returns True either way.
        If System.Diagnostics.Debugger.IsAttached Then
            Dim pDesig As New ETL.Programador
            pDesig.Controls("DDE").Text = Me.Name & "," & Me.Name & ","
        End If
        Return True
    End Function

    Private Sub Integracoes_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Either failure closes the form before any grid wiring: first XESeletor over the form's
        ' controls, then SetComps, which needs a live database connection.
        If Not OForm.Funcs.XESeletor(Me.Controls, Me.Name.ToString) Then
            Me.Close()
        ElseIf Not SetComps() Then
            Me.Close()
        Else

            OForm.ext.ClassInit(clsPesquisa)

            FGrade = Me.Controls.Find("FGrade", True).FirstOrDefault
            dgHeader = Me.Controls.Find("dgHeader", True).FirstOrDefault

            ' HeaderCellPaint draws the merged block captions. Both grids report key presses so
            ' the painter knows the last scroll direction.
            AddHandler dgHeader.CellPainting, New System.Windows.Forms.DataGridViewCellPaintingEventHandler(AddressOf HeaderCellPaint)
            AddHandler dgHeader.KeyDown, New KeyEventHandler(AddressOf DG_KeyDown)
            AddHandler FGrade.KeyDown, New KeyEventHandler(AddressOf DG_KeyDown)

            HGrade = Me.Controls.Find("HGrade", True).FirstOrDefault
            ' Saves the caption panel's design height so GetPesquisa can recompute the panel
            ' height from the same base on every search.
            OForm.XETag.SetAttribute(HGrade, "defaultvalue", HGrade.Parent.Height)
            ' Moves focus to the next tab stop after the Header panel, searching nested controls
            ' and wrapping around if needed.
            Me.SelectNextControl(Me.Controls("Header"), True, True, True, True)

        End If

    End Sub
    Private Function ShowBrowse(sender As Control) As Boolean
        ' The browse layout is the XML kept in the GridStyle label's Tag. ETLBrowse writes its
        ' outcome into the sender's own Tag, so the choice attribute of the Browse element is read
        ' after the dialog is disposed.
        Dim bX As New XElement(XElement.Parse(CType(Me.Controls("GridStyle"), Label).Tag))
        Dim pBrowse As New ETL.ETLBrowse
        pBrowse.ShowInTaskbar = False
        pBrowse.ShowBrowse(sender, bX, Nothing)
        pBrowse.Dispose()
        Dim sX As New XElement(XElement.Parse(sender.Tag.ToString))
        Return sX.Element("Browse").Attribute("choice").Value = "true"

    End Function

    Private Function BindBool(sender As Galdenix.Check) As Boolean
        OForm.Controls.BindPropBool(sender)
        Return True
    End Function

    Private Sub HeaderCellPaint(ByVal sender As Object, ByVal e As DataGridViewCellPaintingEventArgs)
        Dim oHeader As MeGrid.Grid = dgHeader
        ' Merged captions are drawn only when a block spans at least two columns, and only for
        ' columns to the right of the frozen fixedcol.
        If clsPesquisa.colspan < 2 Then
            Exit Sub
        End If
        If e.ColumnIndex > oHeader.Columns(clsPesquisa.fixedcol).Index Then
            ' Columns of one block share a base name padded with trailing underscores, such as
            ' Jan, Jan_, Jan__. Trimming the underscores finds the block's first column, whose
            ' header text and back colour are drawn across the whole block.
            Dim hColName As String = oHeader.Columns(e.ColumnIndex).Name.TrimEnd("_")
            Dim hIndex As Integer = oHeader.Columns(hColName).Index

            ' Any exception from scrolling or drawing is caught and ignored, so a failed paint
            ' leaves the cell as the grid drew it.
            Try
                'Fix Springbug DataGridView top of RowHeader
                Dim nFixGridView As Integer = oHeader.GetColumnDisplayRectangle(e.ColumnIndex, True).Width
                ' When the painted column is clipped, its visible width differs from its full
                ' width, and the offset moves back by the visible width. When the block's first
                ' column is off screen, the offset moves by that width in the direction of the
                ' last arrow key.
                If oHeader.GetColumnDisplayRectangle(e.ColumnIndex, False).Width <> oHeader.GetColumnDisplayRectangle(e.ColumnIndex, True).Width Then
                    oHeader.HorizontalScrollingOffset -= nFixGridView
                ElseIf oHeader.Columns(hColName).Displayed = False Then
                    If keyDirection = Keys.Right Then
                        oHeader.HorizontalScrollingOffset += nFixGridView
                    ElseIf keyDirection = Keys.Left Then
                        oHeader.HorizontalScrollingOffset -= nFixGridView
                    End If
                End If


                'Cria um Retangulo de tamanho total do bloco
                Dim hColHeaders As Rectangle = oHeader.GetCellDisplayRectangle(hIndex, -1, True) 'apresenta sempre na primeira Coluna
                Dim W As Integer = oHeader.GetCellDisplayRectangle(e.ColumnIndex, -1, True).Width 'mas largura depende da coluna inicial da pivot Spancolumns
                hColHeaders.X += 1
                hColHeaders.Y += 1
                hColHeaders.Height -= 2
                ' The block rectangle is the painted column's width times colspan, minus two
                ' pixels per column. For example, width 80 and colspan 3 give 80*3 - 3*2 = 234
                ' pixels, starting one pixel inside the first cell.
                hColHeaders.Width = (W * clsPesquisa.colspan) - clsPesquisa.colspan * 2
                'Pivota a altura a partir do ponto inicial
                Using brBack As New SolidBrush(oHeader.Columns(hIndex).HeaderCell.Style.BackColor)
                    e.Graphics.FillRectangle(brBack, hColHeaders)
                End Using
                Dim sf As StringFormat = New StringFormat()
                sf.Alignment = StringAlignment.Center
                sf.LineAlignment = StringAlignment.Center

                'Acerta Top
                hColHeaders.Y += 1
                TextRenderer.DrawText(e.Graphics, oHeader.Columns(hIndex).HeaderText,
                    oHeader.ColumnHeadersDefaultCellStyle.Font,
                    hColHeaders, oHeader.ColumnHeadersDefaultCellStyle.ForeColor)

            Catch ex As Exception
            End Try

        End If

    End Sub
    Private Sub DG_KeyDown(sender As Object, e As KeyEventArgs)
        ' Stores the full key data, so a modified arrow key matches neither Keys.Right nor
        ' Keys.Left in HeaderCellPaint.
        keyDirection = e.KeyData
    End Sub
    Private Sub CancelInput()
        MomentoCarga()
        ' After the reset, focus goes to the last visible, enabled tab-stop control of Header in
        ' collection order.
        Me.Controls("Header").Controls.OfType(Of Control).LastOrDefault(Function(c) c.Visible And c.Enabled And c.TabStop).Focus()

    End Sub

    Private Sub MomentoCarga()

        ' ControlsEntry picks the TextBox, Check and CheckedListBox entry controls using their fix
        ' attribute and "0". They are cleared, then each control's Visible and Enabled values are
        ' restored from the v and e attributes of its Tag XML. Every selected Tag must therefore
        ' contain both attributes.
        Dim entryCtrls As IEnumerable(Of Control) = OForm.XETag.ControlsEntry(Me.Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Check", "CheckedListBox"}, "fix", {"0"}, "[")
        ClearControls(entryCtrls)
        For Each ctr As Control In entryCtrls
            ctr.Visible = Convert.ToBoolean(XElement.Parse(ctr.Tag.ToString).Attribute("v").Value)
            ctr.Enabled = Convert.ToBoolean(XElement.Parse(ctr.Tag.ToString).Attribute("e").Value)
        Next

    End Sub

    Private Function MeClose(sender As Galdenix.Button) As Boolean
        ' Clears the shared FError collection before closing, so errors from this form do not
        ' remain there.
        ETL.Global.FError.Clear()
        Close()
        Return True
    End Function

    Private Sub Integracoes_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' The form's query entry is removed first, outside the Try. Errors from CheckExitForm are
        ' ignored, so the clipboard clear, menu reset, Dispose and ExitForm still run.
        OForm.Funcs.DelFormquery(Me.Name.ToString)
        Try

            CheckExitForm()

        Catch ex As Exception
        End Try
        Me.BackgroundImage = Nothing
        My.Computer.Clipboard.Clear()
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()

    End Sub
    Private Sub CheckExitForm()

        ' Only the focused control needs cleanup; with nothing focused there is nothing to detach
        ' or cancel.
        If ActiveControl Is Nothing Then
            Exit Sub
        End If

        Select Case ActiveControl.GetType()

            Case GetType(TextBox)
                ' Detaching the shared TextLeave, Validating and Validated handlers stops them
                ' from running for the focused text box while the form closes.
                RemoveHandler ActiveControl.Leave, AddressOf OForm.Funcs.TextLeave
                RemoveHandler ActiveControl.Validating, AddressOf OForm.Funcs.TextValidating
                RemoveHandler ActiveControl.Validated, AddressOf OForm.Funcs.TextValidated

            Case GetType(DataGridViewTextBoxEditingControl)
                Dim ctr As DataGridViewTextBoxEditingControl = ActiveControl
                ' CancelEdit drops the half-typed cell value, and EndEdit then leaves edit mode,
                ' so the closing grid commits nothing.
                ctr.EditingControlDataGridView.CancelEdit()
                ctr.EditingControlDataGridView.EndEdit()

        End Select

    End Sub

    Private Sub FGrade_RowEnter(sender As Object, e As DataGridViewCellEventArgs)

        Dim Refresh As Boolean = False
        Dim State As Boolean = True
        If e.RowIndex < 0 Then
            Return
        End If

        If dtPesquisa Is Nothing OrElse dtPesquisa.Rows.Count = 0 Then
            Exit Sub
        End If

    End Sub


    Private Function NumberQuery(Optional nAcao As Integer = 0) As String
        Dim nNumberQuery As String
        Dim Total As Double = 0
        Dim ControlsOut As String = ""
        ' Only Header and Dialog controls whose notify attribute is above zero count, taken in
        ' order of the parent's TabIndex and then the control's own TabIndex; that order fixes the
        ' name list returned when nAcao is not 0.
        Dim Grupos As IEnumerable(Of Control) = Me.Controls("Header").Controls.OfType(Of Control).Concat(Me.Controls("Dialog").Controls.OfType(Of Control)).Where(Function(Ctr) Val(OForm.XETag.Attribute(Ctr, "notify")) > 0).OrderBy(Function(c) c.Parent.TabIndex).ThenBy(Function(c) c.TabIndex)
        Dim AgruparNr As Decimal = 0
        ' An empty AgruparNr field counts as 0. Any other text is converted to Decimal.
        If Me.Controls("Dialog").Controls("AgruparNr").Text <> "" Then
            AgruparNr = Me.Controls("Dialog").Controls("AgruparNr").Text
        End If
        For Each Ctr As Control In Grupos
            Dim jDados As XElement = XElement.Parse(Ctr.Tag)
            Select Case True
                Case TypeOf Ctr Is TextBox
                    If Ctr.Text <> "" Then
                        Total += jDados.@notify
                        ' If a filled text box has the same notify value as AgruparNr, that value
                        ' is already in the total, so AgruparNr is set to zero and not added a
                        ' second time.
                        If AgruparNr = jDados.@notify Then
                            AgruparNr = 0
                        End If
                        ControlsOut &= Ctr.Name & ","
                    End If
                Case TypeOf Ctr Is Galdenix.Check
                    If DirectCast(Ctr, Galdenix.Check).Checked Then
                        Total += jDados.@notify
                        ControlsOut &= Ctr.Name & ","
                    End If
            End Select
        Next
        ' Example: text boxes with notify 1 and 4 are filled, a check with notify 16 is checked,
        ' and AgruparNr is 32, giving 53. If AgruparNr were 4, it would be zeroed and the total
        ' would be 21.
        Total += AgruparNr
        ' nAcao 0 returns the total as text, for the search key. Any other value returns the
        ' comma-terminated names of the contributing controls, which is used for logging.
        nNumberQuery = IIf(nAcao = 0, CStr(Total), ControlsOut)
        Return nNumberQuery

    End Function
    Private Function CreateListControl(Ctrs As String) As List(Of Control)
        ' Names not found anywhere on the form are skipped, so the returned list can be shorter
        ' than the name list.
        Dim sCtrls As String() = Ctrs.Split(",")
        Dim ctrs2 As New List(Of Control)
        For Each ctr2 As String In sCtrls
            Dim Ctr As Control = Me.Controls.Find(ctr2, True).FirstOrDefault
            If Ctr IsNot Nothing Then
                ctrs2.Add(Ctr)
            End If
        Next
        Return ctrs2

    End Function
    Private Function GetPesquisa(sender As Galdenix.Button) As Boolean
        SetUSer()
        ' The ES (Movimento) field is mandatory; without it the search stops and focus returns to
        ' that field.
        If Me.Controls("Dialog").Controls("ES").Text = "" Then
            MessageBox.Show("Necessário informar 'Movimento'", Text, MessageBoxButtons.OK)
            Me.Controls("Dialog").Controls("ES").Focus()
            Return False
        End If
        'Transferir codigos para Dialog
        Dim oBox As CheckedListBox = Me.Controls.Find("Operacao", True).FirstOrDefault
        ' SetColsFindNum returns two strings from the Operacao and Uso lists. Element 0 goes into
        ' the Nr field and element 1 into the H field of Dialog, before NumberQuery and the query
        ' parameters read those fields.
        Dim CtLists() As String = Aplicacao.SetColsFindNum(oBox)
        Me.Controls("Dialog").Controls("OperacaoNr").Text = CtLists(0)
        Me.Controls("Dialog").Controls("HOperacao").Text = CtLists(1)
        oBox = Me.Controls.Find("Uso", True).FirstOrDefault
        CtLists = Aplicacao.SetColsFindNum(oBox)
        Me.Controls("Dialog").Controls("UsoNr").Text = CtLists(0)
        Me.Controls("Dialog").Controls("HUso").Text = CtLists(1)

        Dim xquery As String = ""
        Dim nDayWeekMonth As Integer = 0
        nRowSelect = 0
        ' Example key: total 21, a first dtDoc row named mdfe, and agMes checked give "21mdfeM".
        ' Only the first checked option, in the order day, week, month, year, adds a letter.
        nPesquisa = NumberQuery()
        If dtDoc.Rows.Count > 0 Then
            If dtDoc.Rows(0).Item("NameField").ToString.ToLower = "mdfe" Then
                nPesquisa &= "mdfe"
            End If
        End If
        With Me.Controls("Dialog")
            Select Case True
                Case DirectCast(.Controls("agDia"), Galdenix.Check).Checked
                    nPesquisa &= "D"
                    ' nDayWeekMonth is 1 to 4 for day, week, month or year, or 0 with no grouping.
                    ' MountPTCols passes it on to build the period columns.
                    nDayWeekMonth = 1
                Case DirectCast(.Controls("agSemana"), Galdenix.Check).Checked
                    nPesquisa &= "W"
                    nDayWeekMonth = 2
                Case DirectCast(.Controls("agMes"), Galdenix.Check).Checked
                    nPesquisa &= "M"
                    nDayWeekMonth = 3
                Case DirectCast(.Controls("agAno"), Galdenix.Check).Checked
                    nPesquisa &= "A"
                    nDayWeekMonth = 4
            End Select
        End With
        ' Tools and every Botoeira button stay disabled while the search runs. Tools returns after
        ' a result, and buttons return only when named in clsPesquisa.botoeira.
        Me.Controls("Result").Controls("Tools").Enabled = False
        For Each btn As Galdenix.Button In Me.Controls("Result").Controls("Botoeira").Controls.OfType(Of Galdenix.Button)()
            btn.Enabled = False
        Next
        VisiblePanels(OForm.XETag.Attribute(sender, "notify"))
        Dim sBDName As String = "GestaoNF" & nPesquisa

        AGEDeclares.dtTeclado = New DataTable
        ' The query model's :Consulta: and :Numero: placeholders get "GestaoNF" and the key. The
        ' selected row holds the Query, Componentes and JSONParam columns used below.
        AGEDeclares.dtTeclado = DBSQL.Funcs.DTReturn(New List(Of SqlClient.SqlParameter), Replace(Replace(clsQuery.QueryModel, ":Consulta:", "GestaoNF"), ":Numero:", nPesquisa), Nothing)
        ' A missing or empty stored query hides the result panels and clears both grids. Unless
        ' UserNr is -1000, the miss is logged with the contributing control names and nPesquisa is
        ' reset.
        If AGEDeclares.dtTeclado.Rows.Count = 0 OrElse AGEDeclares.dtTeclado.Rows(0).Item("Query").ToString = "" Then
            MsgBox("Consulta não disponível.", MsgBoxStyle.Information, "Consulta " & nPesquisa)
            Me.Controls("Result").Controls("Header").Visible = False
            Me.Controls("Result").Controls("Dados").Visible = False
            HGrade.Text = Text
            dtPesquisa.Rows.Clear()
            dgHeader.Rows.Clear()

            If AGEDeclares.EPC.UserNr = -1000 Then
                Return False
            Else
                Dim cNumberQuery As String = NumberQuery(1)
                DGCodes.AGESaveLog(Name, "Consulta não localizada - " & nPesquisa, cNumberQuery)
                nPesquisa = ""
                Return False
            End If
        End If
        ' Queries that CheckNotSelect flags are refused, and the model table is cleared so its row
        ' is not reused.
        If DBSQL.Funcs.CheckNotSelect(AGEDeclares.dtTeclado.Rows(0).Item("Query").ToString) Then
            MessageBox.Show("Pesquisa não permite Inserção, Edição e Exclusão.", Text, MessageBoxButtons.OK)
            AGEDeclares.dtTeclado.Clear()
            Return False
        End If
        Dim sQuery As String = AGEDeclares.dtTeclado.Rows(0).Item("Query").ToString
        Dim Ctrls As List(Of Control) = New List(Of Control)()
        Ctrls = CreateListControl(AGEDeclares.dtTeclado.Rows(0).Item("Componentes").ToString)

        'Recebe Header+Componentes do SQL Client para Classe AGEClasse
        OForm.ext.ClassInit(clsPesquisa)

        ' NullValueHandling.Ignore makes JSON nulls leave the new object's default property values
        ' unchanged.
        clsPesquisa = Newtonsoft.Json.JsonConvert.DeserializeObject(Of AGEClass.AGEPGestaoNF)(AGEDeclares.dtTeclado.Rows(0).Item("JSONParam").ToString, New Newtonsoft.Json.JsonSerializerSettings With {.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore})
        AGEDeclares.dtTeclado.Clear()
        ' The tooltip shows layout and key together, for example "layoutName-21M".
        TTForm.SetToolTip(HGrade, clsPesquisa.layout & "-" & nPesquisa)
        'CHANGE HEADER RELATION

        For Each Tittle As String In {"Header", "Dialog"}
            For Each ctr As Control In Me.Controls(Tittle).Controls
                ' Placeholders written as [ControlName] in the header text are replaced with that
                ' Header or Dialog control's text. For example, "Emissão [EmissaoDe]" becomes the
                ' date typed there.
                clsPesquisa.header = Replace(clsPesquisa.header, "[" & ctr.Name & "]", ctr.Text)
            Next
        Next

        HGrade.Text = clsPesquisa.header

        ' A positive colspan means a pivot query: its period placeholders are filled before
        ' execution, and dgHeader switches to span mode.
        If clsPesquisa.colspan > 0 Then
            sQuery = MountPTCols(clsPesquisa.colspan, sQuery, nDayWeekMonth, clsPesquisa.comando)
            dgHeader.ColSpan = True
        Else
            dgHeader.ColSpan = False
        End If

        dsChart = New DataSet
        dtPesquisa = New DataTable

        Dim sParam As New List(Of SqlClient.SqlParameter)
        ' Parameters come from the controls named in the stored Componentes list, so only those
        ' fields reach the SQL.
        DBSQL.Funcs.CtrlsParameters(Ctrls, sParam, False)
        dtPesquisa = DBSQL.Funcs.DTReturn(sParam, sQuery, Nothing)

        ' A failed query returns Nothing. The entry controls are then reset and the result area is
        ' left as it was.
        If dtPesquisa Is Nothing Then
            MomentoCarga()
            Return False

        End If

        FGrade.Parent.Visible = True
        dgHeader.Parent.Visible = FGrade.Parent.Visible
        Me.Controls("Result").Controls("Tools").Enabled = True

        ' The columns are made writable because SpanColumns stores block totals back into
        ' dtPesquisa rows.
        For Each Rows As DataColumn In dtPesquisa.Columns
            Rows.ReadOnly = False
        Next

        FGrade.DataSource = Nothing
        FGrade.Rows.Clear()
        FGrade.Columns.Clear()
        ' EnterLeave is turned off on both grids while they are unbound and rebuilt, and turned
        ' back on as the last step of a successful search.
        FGrade.EnterLeave = False
        dgHeader.Rows.Clear()
        dgHeader.Columns.Clear()
        dgHeader.EnterLeave = False
        FGrade.DataSource = dtPesquisa

        Select Case clsPesquisa.callfunction
            Case "spancolumns"

                SpanColumns(FGrade, dgHeader)
            Case Else

                dgHeader.ScrollBars = ScrollBars.None
                Dim iCount As Integer = dtPesquisa.Columns.Count - 1
                Dim WRelace As Integer = FGrade.Columns(clsPesquisa.colresize).Width

                ' XERowColumns applies the named layout to FGrade's columns before dgHeader clones
                ' them, so the clones inherit widths and captions.
                OGrid.Funcs.XERowColumns(FGrade, clsPesquisa.layout, 0, 0)
                ' Cloning in DisplayIndex order keeps dgHeader's columns in the same visible order
                ' as FGrade.
                For Each Col In FGrade.Columns.OfType(Of DataGridViewColumn).OrderBy(Function(X) X.DisplayIndex)
                    dgHeader.Columns.Add(Col.Clone)
                    dgHeader.Columns(Col.Name).SortMode = DataGridViewColumnSortMode.NotSortable
                    dgHeader.Columns(Col.Name).ReadOnly = True
                    FGrade.Columns(Col.Name).ReadOnly = True
                Next
                ' Adds rowtotal empty rows; only the last one (index rowtotal - 1) receives the
                ' column totals.
                For nLoop = 1 To clsPesquisa.rowtotal
                    dgHeader.Rows.Add()
                Next

                If clsPesquisa.rowtotal > 0 Then
                    SumRowsCols(dgHeader, dtPesquisa, clsPesquisa.rowtotal - 1)
                End If
        End Select

        ' The base width is captured before ResizeCol subtracts the scrollbar width, so repeated
        ' resizes start from the same value. SpanColumns captures it itself, before its own ResizeCol.
        If clsPesquisa.callfunction <> "spancolumns" Then WColResize = FGrade.Columns(clsPesquisa.colresize).Width
        ' Freezing fixedcol in both grids keeps the leading columns aligned while the rest scroll.
        dgHeader.Columns(clsPesquisa.fixedcol).Frozen = True
        FGrade.Columns(clsPesquisa.fixedcol).Frozen = True

        'Change Columns Width
        If clsPesquisa.changecols IsNot Nothing Then
            If clsPesquisa.changecols.Count > 0 Then
                Dim nW = 0
                ' changecols holds name and width-delta pairs. For example, ["Valor", 20, "Nome",
                ' -10] widens Valor by 20 and narrows Nome by 10 in both grids.
                For lp As Integer = 0 To clsPesquisa.changecols.Count - 1 Step 2
                    nW = clsPesquisa.changecols.Item(lp + 1)
                    FGrade.Columns.Item(clsPesquisa.changecols.Item(lp)).Width += nW
                    dgHeader.Columns.Item(clsPesquisa.changecols.Item(lp)).Width += nW
                Next
            End If
        End If
        'Columns nonVisible
        If Not String.IsNullOrEmpty(clsPesquisa.novisible) Then
            Dim s As String()
            ' novisible is a comma-separated list of column names hidden in both grids.
            s = clsPesquisa.novisible.Split(",")
            Dim aCount As Integer = s.Count - 1
            For Lp = 0 To aCount
                FGrade.Columns(s(Lp)).Visible = False
                dgHeader.Columns(s(Lp)).Visible = False
            Next
        End If

        Me.Controls("Dialog").Controls("PesquisaNr").Text = nPesquisa

        'Ajustando altura do grupo Header da pesquisa
        Dim defHight As Integer = Convert.ToInt32(OForm.XETag.Attribute(HGrade, "defaultvalue"))

        Dim vBarHs As HScrollBar = FGrade.Controls.OfType(Of HScrollBar).SingleOrDefault
        ' Without a horizontal scrollbar, the last displayed row may be only partly visible. The
        ' caption panel shrinks by the hidden part: row height 22 with 15 pixels visible reduces
        ' defHight by 7.
        If vBarHs.Visible = False And FGrade.RowCount > 0 Then
            Dim iRow As Integer = MeGrid.Grid.LastDisplayedRowOf(FGrade)
            Dim rect As Rectangle = FGrade.GetRowDisplayRectangle(iRow, True)
            Dim cutoffPixels As Integer = rect.Height
            defHight = defHight - (FGrade.Rows(iRow).Height - cutoffPixels)
        End If

        HGrade.Parent.Height = defHight

        ' ResizeCol runs after the height change, once the vertical scrollbar's visibility for
        ' this result is settled.
        ResizeCol()

        ' Re-enables only the Botoeira buttons listed in clsPesquisa.botoeira. This runs after
        ' SpanColumns has disabled every button.
        If clsPesquisa.botoeira <> "" Then
            Dim ctrlBoto As String() = clsPesquisa.botoeira.Split(",")
            For Each ele As String In ctrlBoto
                Dim Ctr As Control = Me.Controls("Result").Controls("Botoeira").Controls.Find(ele, False).FirstOrDefault
                If Ctr IsNot Nothing Then
                    Ctr.Enabled = True
                End If
            Next

        End If
        For Each BTool In {"Recibo", "Cancelar", "CCe", "EMail", "Imprimir"}

            ' Among the enabled buttons, Recibo, Cancelar, CCe, EMail and Imprimir are disabled
            ' again while PVendaNr's text is red.
            If Me.Controls("Result").Controls("Botoeira").Controls(BTool).Enabled = True Then
                Me.Controls("Result").Controls("Botoeira").Controls(BTool).Enabled = (Me.Controls("Header").Controls("PVendaNr").ForeColor <> Color.Red)
            End If
        Next
        sQuery = ""
        dgHeader.EnterLeave = True
        FGrade.EnterLeave = True

        Return True

    End Function
    Private Sub SumRowsCols(obGrade As DataGridView, dt As DataTable, Row As Integer)

        ' Columns whose notify attribute is 1 get a Sum, 2 a count of non-null values, and 3 a
        ' count of distinct values, all written into the given row.
        Dim ColSumFields = OGrid.Funcs.SelectCols(obGrade, "notify", {"1"})
        For Each Ctr As DataGridViewColumn In ColSumFields
            Dim Total As Decimal = 0
            ' Compute returns DBNull for no rows or an all-null column; TryParse then fails and
            ' the cell shows 0.
            Decimal.TryParse(dt.Compute("Sum([" & Ctr.Name & "])", "").ToString, Total)
            obGrade.Rows(Row).Cells(Ctr.Name).Value = Total

        Next

        ColSumFields = OGrid.Funcs.SelectCols(obGrade, "notify", {"2"})
        For Each Ctr As DataGridViewColumn In ColSumFields
            Dim Total As Decimal = 0
            Decimal.TryParse(dt.Compute("Count([" & Ctr.Name & "])", "").ToString, Total)
            obGrade.Rows(Row).Cells(Ctr.Name).Value = Total
        Next

        ColSumFields = OGrid.Funcs.SelectCols(obGrade, "notify", {"3"})
        ' Without a RowFilter, distinct values come from all table rows. With a filter,
        ' ToTable(True, column) builds a table of distinct rows from the filtered view only.
        If dtPesquisa.DefaultView.RowFilter = "" Then
            For Each Ctr As DataGridViewColumn In ColSumFields
                Dim dCounting As IEnumerable(Of Object) = (From dr In dtPesquisa Select dr.Field(Of Object)(Ctr.Name)).Distinct
                obGrade.Rows(Row).Cells(Ctr.Name).Value = dCounting.Count
            Next
        Else
            For Each Ctr As DataGridViewColumn In ColSumFields
                Dim dCounting As IEnumerable(Of DataRow) = dtPesquisa.DefaultView.ToTable(True, {Ctr.Name}).AsEnumerable.Distinct
                obGrade.Rows(Row).Cells(Ctr.Name).Value = dCounting.Count
            Next
        End If

    End Sub
    Private Sub SpanColumns(dg As MeGrid.Grid, dgh As MeGrid.Grid)

        ' The XML layout file named by clsPesquisa.layout is read from PathXML. Its Corner, Data,
        ' HCorner and HData sections are required; HTotal and SpanColor with HSpanCol are
        ' optional.
        Dim xeLayout As XElement = OForm.Controls.OpenXElement(clsPesquisa.layout, ETL.Global.PathXML)
        Dim iCols As Integer = dtPesquisa.Columns.Count - 1
        Dim nCorner As XElement = xeLayout.Element("Corner")

        ' The number of Corner elements equals the number of leading fixed columns; pivot blocks
        ' start right after them.
        Dim icCorner As Integer = nCorner.Elements.Count

        'Corner
        For Each colCorner In nCorner.Elements
            Dim sName = colCorner.Attribute("Name").Value
            dg.Columns(sName).ReadOnly = True
            dg.Columns(sName).Visible = Convert.ToBoolean(colCorner.Attribute("Visible").Value)
            dg.Columns(sName).HeaderText = colCorner.Attribute("Text").Value
            dg.Columns(sName).Width = Convert.ToInt32(colCorner.Attribute("Width").Value)
            dg.Columns(sName).DefaultCellStyle.Alignment = Convert.ToInt32(colCorner.Attribute("Alignment").Value)
        Next


        ' The base resize width is captured after the Corner widths are applied and before any
        ' ResizeCol call.
        WColResize = dg.Columns(clsPesquisa.colresize).Width

        'Data
        Dim data As XElement = xeLayout.Element("Data")
        ' Each block gets one Data element per column. With 2 corner columns, colspan 3 and 3 Data
        ' elements, blocks start at 2, 5, 8, and so on.
        For iSpan = icCorner To iCols Step clsPesquisa.colspan
            Dim iSpa As Integer = iSpan
            'Fix Width SpanColumns
            For Each colData In data.Elements
                dg.Columns(iSpa).ReadOnly = True
                dg.Columns(iSpa).Width = Convert.ToInt32(colData.Attribute("Width").Value)
                dg.Columns(iSpa).DefaultCellStyle.Alignment = Convert.ToInt32(colData.Attribute("Alignment").Value)
                dg.Columns(iSpa).DefaultCellStyle.Format = colData.Attribute("Format").Value
                iSpa += 1

            Next
        Next
        For Each Rx As DataRow In dtPesquisa.Rows
            ' The last block holds totals: each of its columns sums the same-offset column of
            ' every earlier block. Example: corner 2, colspan 2, last index 7; column 6 sums
            ' columns 2 and 4, and column 7 sums 3 and 5. Nulls are skipped.
            Dim FixCol As Integer = iCols + 1 - clsPesquisa.colspan
            Dim lCol As Integer = 0

            For iSpan = FixCol To iCols
                Dim nSumSpans As Decimal = 0
                For iSpa = icCorner + lCol To iCols - clsPesquisa.colspan Step clsPesquisa.colspan
                    If Not Rx.Item(iSpa) Is DBNull.Value Then
                        nSumSpans += Convert.ToDecimal(Rx.Item(iSpa).ToString)
                    End If
                Next
                Rx.Item(iSpan) = nSumSpans
                lCol += 1
            Next
        Next

        dgh.ScrollBars = ScrollBars.None
        ' dgHeader receives a clone of every data column, so its column indices match FGrade one
        ' to one.
        For Each Col As DataGridViewColumn In dg.Columns
            dgh.Columns.Add(Col.Clone)
            dgh.Columns(Col.Name).SortMode = DataGridViewColumnSortMode.NotSortable
            dgh.Columns(Col.Name).ReadOnly = True
        Next

        'Corner Titles
        Dim htCorner As XElement = xeLayout.Element("HCorner")
        ' HCorner sets header captions and alignment for the corner columns. BackColor, when
        ' present, also sets the selection colour, and a ForeColor attribute must then exist.
        For Each ColC In htCorner.Elements
            Dim sName_ = ColC.Attribute("Name").Value
            dgh.Columns(sName_).HeaderText = ColC.Attribute("Text").Value
            dgh.Columns(sName_).HeaderCell.Style.Alignment = Convert.ToInt32(ColC.Attribute("Alignment").Value)
            dgh.Columns(sName_).DefaultCellStyle.Alignment = Convert.ToInt32(ColC.Attribute("Alignment").Value)
            If ColC.Attribute("BackColor") IsNot Nothing Then
                dgh.Columns(sName_).HeaderCell.Style.BackColor = ColorTranslator.FromHtml(ColC.Attribute("BackColor").Value)
                dgh.Columns(sName_).HeaderCell.Style.SelectionBackColor = ColorTranslator.FromHtml(ColC.Attribute("BackColor").Value)
                dgh.Columns(sName_).HeaderCell.Style.ForeColor = ColorTranslator.FromHtml(ColC.Attribute("ForeColor").Value)
            End If
        Next

        'Data Header Born
        Dim HData As XElement = xeLayout.Element("HData")

        ' sumpivot is read from HData as an integer; 1 marks the column after fixedcol as the sum
        ' start.
        Dim nSumPivot As Integer = 0
        If HData.Attribute("sumpivot") IsNot Nothing Then
            nSumPivot = HData.Attribute("sumpivot").Value
        End If

        ' The loop runs while a block start is below the last column index. Each HData element
        ' styles one column of the block, and its caption comes from the data column name without
        ' trailing underscores.
        Dim HS As Integer = icCorner
        Do Until HS > iCols - 1
            Dim iHs As Integer = HS
            'Fix Width SpanColumns
            For Each colHData In HData.Elements
                dgh.Columns(iHs).ReadOnly = True
                dgh.Columns(iHs).HeaderText = dtPesquisa.Columns(iHs).ColumnName.TrimEnd("_")

                dgh.Columns(iHs).HeaderCell.Style.Alignment = Convert.ToInt32(colHData.Attribute("HAlignment").Value)
                dgh.Columns(iHs).DefaultCellStyle.Alignment = Convert.ToInt32(colHData.Attribute("Alignment").Value)
                dgh.Columns(iHs).DefaultCellStyle.Format = colHData.Attribute("Format").Value
                iHs += 1
            Next
            HS += clsPesquisa.colspan
        Loop

        'HTotal
        If xeLayout.Element("HTotal") IsNot Nothing Then
            Dim Ht As XElement = xeLayout.Element("HTotal")
            ' HTotal adds one dgHeader row per child element. Its row attribute picks which of
            ' those rows receives the computed totals.
            Dim iRow As Integer = Convert.ToInt32(Ht.Attribute("row").Value)
            Dim iRowH As Integer = 0
            Dim iCols_ = Ht.Elements.Count
            dgh.Rows.Add(iCols_)
            For Each Row In Ht.Elements
                For Each Col In Row.Elements
                    Dim Name As String = Col.Attribute("Name").Value
                    dgh.Rows(iRowH).Cells(Name).Value = Col.Attribute("Text").Value
                    dgh.Rows(iRowH).Cells(Name).Style.Alignment = Convert.ToInt32(Col.Attribute("Alignment").Value)
                    Dim inCell As New DataGridViewCellStyle
                    inCell.BackColor = ColorTranslator.FromHtml(Col.Attribute("BackColor").Value)
                    inCell.ForeColor = ColorTranslator.FromHtml(Col.Attribute("ForeColor").Value)
                    inCell.SelectionBackColor = ColorTranslator.FromHtml(Col.Attribute("SelectionBackColor").Value)
                    inCell.SelectionForeColor = ColorTranslator.FromHtml(Col.Attribute("SelectionForeColor").Value)
                    dgh.Rows(iRowH).Cells(Name).Style = New DataGridViewCellStyle(inCell)

                Next
                iRowH += 1
            Next
            ' For keys starting with "4_", each column total sums rows whose ContaContabil has the
            ' same length as the first dot-separated part of FConta. For example, FConta "1.1.01"
            ' selects accounts one character long.
            If nPesquisa.Substring(0, 2) = "4_" Then
                For LP2 = icCorner To iCols
                    Dim Col As New With {
                    .Nome = dtPesquisa.Columns(LP2).ColumnName,
                    .Total = CDec(0),
                    .SubTotal = AGEDeclares.EPC.FConta.Split(".")
                }
                    Dim Sub1 = (From r As DataRow In dtPesquisa
                                Where (Not r.IsNull(Col.Nome)) AndAlso
                                   r.Item("ContaContabil").ToString.Length = Col.SubTotal(0).Length AndAlso
                                   Decimal.TryParse(r.Item(Col.Nome).ToString, Col.Total)
                                Select Col.Total).Sum
                    dgh.Rows(iRow).Cells(LP2).Value = Sub1

                Next
            Else

                For LP2 = icCorner To iCols
                    Dim Col As New With {
                    .Nome = dtPesquisa.Columns(LP2).ColumnName,
                    .Total = CDec(0)
                }
                    ' Otherwise each column total is the sum of accounts starting with "1" minus
                    ' those starting with "2". For example, 500 under "1.01" and 300 under "2.01"
                    ' give 200. Values that do not parse as Decimal are excluded.
                    Dim Sub1 = (From r As DataRow In dtPesquisa
                                Where (Not r.IsNull(Col.Nome)) AndAlso
                                r.Item("ContaContabil").ToString.Substring(0, 1) = "1" AndAlso
                                Decimal.TryParse(r.Item(Col.Nome).ToString, Col.Total)
                                Select Col.Total).Sum
                    dgh.Rows(iRow).Cells(LP2).Value = Sub1
                Next
                For LP2 = icCorner To iCols
                    Dim Col As New With {
                    .Nome = dtPesquisa.Columns(LP2).ColumnName,
                    .Total = CDec(0)
                }
                    Dim Sub2 = (From r As DataRow In dtPesquisa
                                Where (Not r.IsNull(Col.Nome)) AndAlso
                             r.Item("ContaContabil").ToString.Substring(0, 1) = "2" AndAlso
                             Decimal.TryParse(r.Item(Col.Nome).ToString, Col.Total)
                                Select Col.Total).Sum

                    DirectCast(dgh.Rows(iRow).Cells(LP2), DataGridViewCell).Value -= Sub2
                Next
            End If


        End If
        If clsPesquisa.callpopafter <> "" Then
            Dim splitter() As String = clsPesquisa.callpopafter.Split(",")
            For Each func As String In splitter
                Dim Meth As String = func.ToLower
            Next
        End If
        'COLOR
        Dim iSumTotal As Integer

        If nSumPivot = 1 Then
            iSumTotal = dtPesquisa.Columns.Item(clsPesquisa.fixedcol).Ordinal + 1

        End If
        If Not xeLayout.Element("SpanColor") Is Nothing Then
            Dim FixCol As Integer = 0
            Dim lCol As Integer = 0

            ' SpanColor styles whole blocks, alternating between its first two elements. Block
            ' headers and every cell of the block in all dgHeader rows get the colours.
            For iSpan As Integer = icCorner To iCols - 1 Step clsPesquisa.colspan
                Dim Color As XElement = xeLayout.Element("SpanColor").Elements.ToArray()(FixCol)
                For iSpa As Integer = iSpan To iSpan + clsPesquisa.colspan - 1
                    dgh.Columns.Item(iSpa).HeaderCell.Style.BackColor = ColorTranslator.FromHtml(Color.Attribute("BackColor").Value)
                    dgh.Columns.Item(iSpa).HeaderCell.Style.SelectionBackColor = dgh.Columns.Item(iSpa).HeaderCell.Style.BackColor
                    dgh.Columns.Item(iSpa).HeaderCell.Style.ForeColor = ColorTranslator.FromHtml(Color.Attribute("ForeColor").Value)
                    Dim dgvCellStyle As New DataGridViewCellStyle()
                    dgvCellStyle.BackColor = dgh.Columns.Item(iSpa).HeaderCell.Style.BackColor
                    dgvCellStyle.ForeColor = dgh.Columns.Item(iSpa).HeaderCell.Style.ForeColor
                    dgvCellStyle.SelectionBackColor = ColorTranslator.FromHtml(Color.Attribute("SelectionBackColor").Value)
                    dgvCellStyle.SelectionForeColor = ColorTranslator.FromHtml(Color.Attribute("SelectionForeColor").Value)
                    For Each _row As DataGridViewRow In dgh.Rows
                        _row.Cells.Item(iSpa).Style = dgvCellStyle

                    Next

                Next
                FixCol += 1
                If FixCol > 1 Then
                    FixCol = 0
                End If
            Next

            Dim HSpanCol As XElement = xeLayout.Element("HSpanCol")
            ' HSpanCol writes a caption and alignment into consecutive cells of each block on the
            ' given row, copying each cell's existing style so the SpanColor colours stay.
            Dim rIndex As Integer = CInt(HSpanCol.Attribute("row").Value)
            Dim iSpanCol As Integer = 0
            For iSpan As Integer = icCorner To iCols - 1 Step clsPesquisa.colspan
                iSpanCol = iSpan
                For Each Col In HSpanCol.Elements
                    Dim cStyle As New DataGridViewCellStyle(dgh.Rows.Item(rIndex).Cells.Item(iSpanCol).Style)
                    cStyle.Alignment = Convert.ToInt32(Col.Attribute("Alignment").Value)
                    dgh.Rows.Item(rIndex).Cells.Item(iSpanCol).Value = Col.Attribute("Text").Value
                    dgh.Rows.Item(rIndex).Cells.Item(iSpanCol).Style = New DataGridViewCellStyle(cStyle)
                    iSpanCol += 1
                Next

            Next
        End If

        'Fix Cell Border Line
        AjustedgHeader()
        Dim Botoeira As Panel = Me.Controls.Find("Botoeira", True).FirstOrDefault

        'Restricao de Opções em massa
        Dim bDis As New List(Of Galdenix.Button)
        ' Every Botoeira button is disabled here. cmdReport is enabled only when the layout's
        ' report value is "1", and GetPesquisa re-enables the buttons listed in botoeira later.
        bDis = Botoeira.Controls.OfType(Of Galdenix.Button).OrderBy(Function(B) B.TabIndex).ToList

        For Each BtnDis As Galdenix.Button In bDis
            BtnDis.Enabled = False
        Next
        Botoeira.Controls("cmdReport").Enabled = (clsPesquisa.report = "1")

    End Sub
    Private Sub AjustedgHeader()

        ' The header panel is made exactly as tall as the column headers plus all rows. For
        ' example, 30 plus two rows of 22 gives 74.
        Dim Height As Integer = dgHeader.ColumnHeadersHeight
        For Each Row As DataGridViewRow In dgHeader.Rows
            Height += Row.Height
        Next
        dgHeader.Parent.Height = Height
        If clsPesquisa.colresize <> "" Then
            ResizeCol()
        End If

    End Sub
    Private Sub VisiblePanels(notify As String)

        'Clear Containers
        Dim ctrs As IEnumerable(Of Control) = SelectCtrls(Me.Controls("Result").Controls.OfType(Of Panel), "relation", False, {notify})

        ' Result panels that SelectCtrls picks by their relation attribute for this notify value
        ' are cleared and hidden, but only if they are currently visible.
        For Each Ctr As Panel In ctrs.Where(Function(X) X.Visible)
            ClearControls(Ctr.Controls.OfType(Of Control))
            Ctr.Visible = False
        Next
    End Sub

    Private Sub ResizeCol()
        Dim vBarHs As VScrollBar = FGrade.Controls.OfType(Of VScrollBar).SingleOrDefault
        ' Convert.ToInt32(True) is 1, so the scrollbar width is subtracted only when it shows. For
        ' example, base 200 with a visible 17-pixel bar gives 183, and a hidden bar leaves 200.
        Dim gWidth As Integer = vBarHs.Width * Convert.ToInt32(vBarHs.Visible)
        FGrade.Columns(clsPesquisa.colresize).Width = WColResize - gWidth

        Dim lineBorderHeader As Control = Me.Controls.Find("BorderHeader", True).FirstOrDefault
        With dgHeader
            ' dgHeader copies FGrade's new width so both grids stay aligned. BorderHeader fills
            ' the gap above the scrollbar and is shown only while the scrollbar is visible.
            .Columns(clsPesquisa.colresize).Width = FGrade.Columns(clsPesquisa.colresize).Width
            If gWidth <> 0 Then
                lineBorderHeader.Width = Math.Abs(gWidth)
            End If
            lineBorderHeader.Visible = vBarHs.Visible
        End With

    End Sub

    Private Function MountPTCols(ColSpan As Integer, sql As String, nTempo As Integer, Optional Comando As String = "") As String

        Dim nUtilizacao As String = ""
        Dim ptCols() As String
        Dim InAux As String = ""
        If ColSpan <> 0 Then
            ' ptCols gets ColSpan + 2 slots. PTColSpan fills slot 0 for :ptCols: and slots 1 to
            ' ColSpan for :ptCols1:, :ptCols2:, and so on, from the EmissaoDe and EmissaoAte dates
            ' and the grouping level.
            ReDim ptCols(ColSpan + 1)

            'Replace DateColumn

            QueryPivot.PTColSpan(Me.Controls("EmissaoDe").Text, Me.Controls("EmissaoAte").Text, nTempo, ColSpan, ptCols, Comando)
            ' The replacements ignore case, so a placeholder written as :PTCOLS1: is also filled.
            ' With ColSpan 0 the SQL is returned unchanged.
            sql = Replace(sql, ":ptCols:", ptCols(0), , , vbTextCompare)
            For nCol = 1 To ColSpan
                sql = Replace(sql, ":ptCols" & nCol & ":", ptCols(nCol), , , vbTextCompare)
            Next
            InAux = ""
            ptCols = Nothing
        End If
        nUtilizacao = sql
        Return nUtilizacao

    End Function

    Private Function CalcTempo() As Integer
        'Verifica se Encerrado
        If FGrade.CurrentRow.Cells("ComprovanteDT").FormattedValue = "" Then
            Return 0
        End If

        ' Formatting to seconds and parsing back drops fractions of a second from the current
        ' time.
        Dim ToDT As Date = CDate(Now.ToString("yyyy-MM-ddTHH:mm:ss"))
        ' The emission time is zero-padded to four digits, gets "00" seconds and is masked. For
        ' example, 930 becomes "0930" plus "00", then "09:30:00", and is appended to the formatted
        ' date.
        Dim ComprovanteDT As Object = FGrade.CurrentRow.Cells("ComprovanteDT").FormattedValue & " " &
        FormatMask(String.Format("{0:0000}", FGrade.CurrentRow.Cells("ComprovanteHEmissao").Value) & "00",
                "##:##:##")
        Return DateDiff(DateInterval.Hour, CDate(ComprovanteDT), ToDT)

    End Function

    Private Sub SetUSer()

        For Each UserD As String In {"UsuarioNr", "UserCad", "UserAlt"}
            ' Stores the logged-in user number as the default value of the three user fields
            ' before the search reads the Dialog fields.
            OForm.XETag.SetAttribute(Me.Controls("Dialog").Controls(UserD), "defaultvalue", ETL.Global.keyUserNr.ToString)
        Next

        For Each Cad As String In {"Cadastrado", "Atualizado"}
            ' The timestamps include milliseconds, so two searches within the same second still
            ' get different values.
            Me.Controls("Dialog").Controls(Cad).Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Next

    End Sub
    Private Function SetComps() As Boolean
        Dim bRes = False
        ' CurDecimal(1) runs only after a successful connection check; otherwise the function
        ' returns False and the form closes.
        If DBSQL.Funcs.CheckConnect Then
            AUTIOSQL.CurDecimal(1)
            bRes = True
        End If
        Return bRes
    End Function


    'DataVar
    Private Sub GetTable(sender As Control, dt As DataTable, Rows As List(Of DataRow), Optional eGet As String = "Get")
        ' The target table is emptied first, so an empty query name leaves it with no rows.
        dt.Rows.Clear()
        Dim Get_ As XElement = XElement.Parse(sender.Tag).Element(eGet)
        ' The eGet element of the sender's Tag, "Get" by default, names the stored query and
        ' number. GetQuery returns the SQL text in element 0 and a comma-separated parameter list
        ' in element 1.
        Dim SQL() As String = DBSQL.Funcs.GetQuery(Name, Get_.@query, Get_.@number)
        If SQL(0) = "" Then
            Return
        End If

        Dim Params As List(Of SqlClient.SqlParameter) = StringDataRowParameters(SQL(1), Rows)

        ' The adapter uses the shared SQLConnect connection string and fills dt with the results.
        Using adp As New SqlClient.SqlDataAdapter(SQL(0), ETL.Global.SQLConnect)
            adp.SelectCommand.Parameters.AddRange(Params.ToArray)
            adp.Fill(dt)
        End Using

    End Sub

    Private Function StringDataRowParameters(Qry As String, Rows As List(Of DataRow)) As List(Of SqlClient.SqlParameter)
        ' Each name is resolved in order: first a column of the first row that has it, then a
        ' control anywhere on the form, then DBNull. Example: "ClienteNr,EmissaoDe,Obs" with
        ' ClienteNr in the row and an EmissaoDe text box gives @ClienteNr from the row, @EmissaoDe
        ' from the control and @Obs as DBNull.
        Dim Get_p() As String = Qry.Split(","c)
        Dim sP As New List(Of SqlClient.SqlParameter)
        'PARAMETROS
        For Each Row As DataRow In Rows
            For Each pr As String In Get_p
                If Row.Table.Columns.Contains(pr) Then
                    sP.Add(New SqlClient.SqlParameter("@" & pr, Row.Item(pr)))
                    ' The matched name is dropped from Get_p so later rows and the control and
                    ' null stages skip it. The running For Each keeps the array it started with.
                    Get_p = Get_p.Where(Function(w) w IsNot pr).ToArray
                End If
            Next
        Next
        'Controls
        Dim ctrs As New List(Of Control)
        For Each pr As String In Get_p
            Dim ctr As Control = Me.Controls.Find(pr, True).FirstOrDefault
            If ctr IsNot Nothing Then
                ctrs.Add(ctr)
                Get_p = Get_p.Where(Function(w) w IsNot pr).ToArray
            End If
        Next
        DBSQL.Funcs.CtrlsParameters(ctrs, sP, False)
        'Fill Null
        For Each pr As String In Get_p
            sP.Add(New SqlClient.SqlParameter("@" & pr, DBNull.Value))
        Next
        Return sP

    End Function
    Private Function PosSoftware(sender As TextBox, dt As DataTable) As Boolean
        ' Copies the Software column of the first row into the text box. The table must contain at
        ' least one row.
        sender.Text = dt.Rows(0).Item("Software")
        Return True
    End Function
End Class
