' Finds the receivables on which commission is owed for a period and for one manager, seller or
' promoter, and shows them in a result grid. A second header grid above it holds cloned columns
' and total rows. Load checks access and wires the grid events. GetPesquisa checks the inputs,
' loads a stored query definition and its JSON display settings, runs the query into dtPesquisa
' and lays out both grids. The Pos* and CalcBCComissao routines recompute a row and the commission
' total. ShowPagar opens Pagar with this form's PopularPagar, GerarComissao and RefazPesquisa
' named in the Tag, and GerarComissao stamps the payable number on every listed receivable. Many
' private members are reached only by name, through reflection or tag attributes.
Imports System.Data.SqlClient
Imports System.Reflection
Imports AGEClass
Imports ETL
Imports Newtonsoft.Json
Imports OForm

Public Class ApuraComissao

    ''' <summary>
    ''' Last horizontal scroll offset of FGrade; FGrade_Scroll compares each new offset with it to
    ''' decide keyDirection.
    ''' </summary>
    Private lastScrollValue As Integer = 0
    ''' <summary>
    ''' Last navigation direction, written by DG_KeyDown from key presses and by FGrade_Scroll from
    ''' horizontal scrolling.
    ''' </summary>
    Private keyDirection As Keys = Keys.Right
    ''' <summary>
    ''' Handle of the panel that ShowPanelForm made visible in the latest successful search; it
    ''' stays IntPtr.Zero until then.
    ''' </summary>
    Private PanelShow As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' Original width of the clsPesquisa.colresize column, captured once per search because
    ''' GetPesquisa resets it to 0. ResizeCol always subtracts from this base rather than from an
    ''' already narrowed width: with a base of 200 and a visible 17-pixel scrollbar, every call
    ''' yields 183.
    ''' </summary>
    Private WColResize As Integer = 0
    ''' <summary>
    ''' Caption label above the grids; Load stores its parent's starting height in the tag as
    ''' defaultvalue.
    ''' </summary>
    Private HGrade As Label
    ''' <summary>
    ''' Button that ran the last successful search; ExportExcel takes the worksheet name from its
    ''' wks attribute.
    ''' </summary>
    Private curVisao As Galdenix.Button
    Private nRowSelect As Integer = 0
    ''' <summary>
    ''' Export folder, read from personal parameter "4100" by GetParametros and passed as the folder
    ''' attribute in ExportExcel.
    ''' </summary>
    Private pathExcel As String = ""
    Private nTempo As Integer
    Private xeExcel, xeSpan As XElement
    ''' <summary>
    ''' Query key built in GetPesquisa as "&lt;Apurar text&gt;_&lt;NumberQuery sum&gt;"; it also
    ''' labels messages and the tooltip.
    ''' </summary>
    Private nPesquisa As String = ""
    ''' <summary>
    ''' Result table bound to FGrade. The edit routines write into its rows, SumComissao totals it,
    ''' and GerarComissao updates one receivable per row.
    ''' </summary>
    Private dtPesquisa As New DataTable
    ''' <summary>
    ''' Access row from FormAcessos; any column named like a toolbar button decides whether
    ''' ActiveBotoeira enables that button.
    ''' </summary>
    Private drAcesso As DataRow
    Private drPersonal As DataRow
    Private dtEtiqueta As New DataTable
    Private clsAcesso As New Acessocls
    Private TTForm As ToolTip
    ''' <summary>
    ''' Declared without a type, so it is an Object and members such as layout or rowtotal are
    ''' resolved at run time. GetPesquisa replaces it with the deserialized settings of each search.
    ''' </summary>
    Private clsPesquisa = New AGEPesquisa
    ''' <summary>
    ''' Supplies QueryModel, the SQL text whose :Consulta: and :Numero: placeholders GetPesquisa
    ''' replaces with the form name and nPesquisa.
    ''' </summary>
    Private clsQuery As New AGEQuery

    ''' <summary>
    ''' FGrade is the result grid "dgDados" and dgHeader the grid above it; Load finds both by name
    ''' anywhere in the control tree.
    ''' </summary>
    Private FGrade, dgHeader As MeGrid.Grid

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            ' ORs one extra bit into the base extended style, so the bits the base class already
            ' set are kept for the form's window.
            Dim CP As CreateParams = MyBase.CreateParams
            CP.ExStyle = CP.ExStyle Or &H2000000
            Return CP
        End Get
    End Property

    ''' <summary>
    ''' keyData carries modifier flags, so only unmodified F1 through F11 fall in the first range
    ''' (F1 is 112, F11 is 122, Shift adds 65536). Those keys go to TeclasAcao and are reported as
    ''' handled. F2 to F10 are therefore swallowed without any action, while Shift+F5 and F12 reach
    ''' the base class.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Select Case True
            Case keyData >= Keys.F1 And keyData <= Keys.F11
                TeclasAcao(keyData)
                Return True
            Case keyData = Keys.Back
                Return MyBase.ProcessCmdKey(msg, keyData)
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select

    End Function

    ''' <summary>
    ''' F1 opens a support search for the form title with spaces turned into '+'. F11 acts only
    ''' while a debugger is attached.
    ''' </summary>
    Private Sub TeclasAcao(Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                Process.Start("https://suporte.example/support/search/solutions?sortBy=relevance&term=" & Replace(Me.Text, " ", "+"))
            Case Keys.F11
                If System.Diagnostics.Debugger.IsAttached Then
                    Dim objProgramador As New ETL.Programador
                    objProgramador.Controls("DDE").Text = Me.Name & "," & Me.Name & ","
                End If
        End Select

    End Sub


    ''' <summary>
    ''' Runs on every activation: it writes this form's handle into the MDI DDE control and sets the
    ''' menu buttons and the decimal mode.
    ''' </summary>
    Private Sub ApuraComissao_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        AGEMDI.DDE.Text = CInt(Me.Handle)
        MenuBotoes(0, 0, 1, 0, 0, 0)
        CurDecimal(1)
    End Sub

    ''' <summary>
    ''' Removes this form's query entry. If a Pagar form is open, its SetRelationCaller is called
    ''' through FormsMetodo with a zero handle and empty strings. References are then released, the
    ''' menu buttons are reset and the form is disposed.
    ''' </summary>
    Private Sub ApuraComissao_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        OForm.Funcs.DelFormquery(Me.Name.ToString())
        Dim FRelation = (From x As Form In System.Windows.Forms.Application.OpenForms
                         Where x.Name = Pagar.Name).FirstOrDefault
        If FRelation IsNot Nothing Then
            FormsMetodo("SetRelationCaller", FRelation, {IntPtr.Zero, "", ""})
        End If
        TTForm = Nothing
        dtPesquisa = Nothing
        Me.BackgroundImage = Nothing
        MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub

    ''' <summary>
    ''' Three gates run in order, and the first failure closes the form. The grids are looked up and
    ''' their handlers wired only when all three pass.
    ''' </summary>
    Private Sub ApuraComissao_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not FormAcessos() Then
            Me.Close()
            Exit Sub
        End If

        If Not OForm.Funcs.XESeletor(Me.Controls, Name.ToString) Then
            Me.Close()
            Exit Sub
        End If

        If Not SetComps() Then
            Me.Close()
            Exit Sub
        End If

        ' Initializes the default settings object, so clsPesquisa members hold values before any
        ' search replaces it.
        OForm.ext.ClassInit(clsPesquisa)

        ' Find searches nested controls. FirstOrDefault gives Nothing for a missing name, and the
        ' AddHandler casts below would then fail.
        FGrade = CType(Me.Controls.Find("dgDados", True).FirstOrDefault, MeGrid.Grid)
        dgHeader = CType(Me.Controls.Find("dgHeader", True).FirstOrDefault, MeGrid.Grid)
        AddHandler CType(dgHeader, Control).KeyDown, AddressOf DG_KeyDown
        AddHandler CType(dgHeader, Control).LostFocus, AddressOf DG_LostFocus
        ' ColumnAdded sets FillWeight to 1 on each new column. DataGridView rejects a total fill
        ' weight above 65535, which the default of 100 per column reaches at about 655 columns.
        AddHandler CType(dgHeader, DataGridView).ColumnAdded, AddressOf dgHeader_ColumnAdded
        CType(dgHeader, Control).Parent.Controls("BorderHeader").BackColor = Control.DefaultBackColor

        AddHandler CType(FGrade, Control).KeyDown, AddressOf DG_KeyDown
        AddHandler CType(FGrade, DataGridView).Scroll, AddressOf FGrade_Scroll
        AddHandler CType(FGrade, DataGridView).ColumnAdded, AddressOf FGrade_ColumnAdded
        AddHandler CType(FGrade, DataGridView).DataBindingComplete, AddressOf FGrade_DataBindingComplete


        HGrade = CType(Me.Controls.Find("HGrade", True).FirstOrDefault, Label)
        ' Records the starting height of HGrade's container as the defaultvalue tag attribute.
        XETag.SetAttribute(HGrade, "defaultvalue", HGrade.Parent.Height)
    End Sub

    Private Function ShowBrowse(sender As Control) As Boolean
        Dim xeSpan As New XElement(XElement.Parse(CType(Me.Controls("GridStyle"), Label).Tag))
        Dim pesquisa As New ETL.ETLBrowse
        CType(pesquisa, Form).ShowInTaskbar = False
        pesquisa.ShowBrowse(sender, xeSpan, Nothing)
        pesquisa.Dispose()
        Dim xeButton = New XElement(XElement.Parse(sender.Tag.ToString))
        Return xeButton.Element("Browse").Attribute("choice").Value = "true"
    End Function

    ''' <summary>
    ''' Clears the search results. EnterLeave is turned off on both grids, as GetPesquisa also does
    ''' before rebinding. DataSource is cleared before Rows.Clear because DataGridView refuses to
    ''' clear rows of a bound grid. The caption returns to its tag text and focus goes to PVendaNr.
    ''' </summary>
    Private Sub CancelInput()
        FGrade.EnterLeave = False
        dgHeader.EnterLeave = False
        OForm.ext.LoadMoment(Me, True)
        dtPesquisa.DefaultView.RowFilter = ""
        dtPesquisa.Clear()
        CType(FGrade, DataGridView).DataSource = Nothing
        CType(FGrade, DataGridView).Rows.Clear()
        CType(dgHeader, DataGridView).Rows.Clear()
        HGrade.Text = XETag.Caption(HGrade)
        Me.Controls("Header").Controls("PVendaNr").Focus()
    End Sub

    ''' <summary>
    ''' A fill weight of 1 per column keeps many query columns under the grid's total weight limit.
    ''' </summary>
    Private Sub FGrade_ColumnAdded(sender As Object, e As DataGridViewColumnEventArgs)
        e.Column.FillWeight = 1
    End Sub

    Private Sub dgHeader_ColumnAdded(sender As Object, e As DataGridViewColumnEventArgs)
        e.Column.FillWeight = 1
    End Sub

    ''' <summary>
    ''' Same effect as DG_LostFocus, but bound to dgHeader directly.
    ''' </summary>
    Private Sub dgHeader_LostFocus(sender As Object, e As EventArgs)
        CType(dgHeader, DataGridView).ClearSelection()
    End Sub

    ''' <summary>
    ''' Returns True in every path. It sets decimal mode 1, fills the user fields and creates the
    ''' balloon tooltip that GetPesquisa uses.
    ''' </summary>
    Private Function SetComps() As Boolean
        SetComps = True
        CurDecimal(1)

        SetUSer()
        TTForm = New ToolTip With {
            .AutoPopDelay = 5000,
            .InitialDelay = 1000,
            .ReshowDelay = 500,
            .ShowAlways = True,
            .IsBalloon = True
        }
    End Function

    ''' <summary>
    ''' Reads personal parameters "4100" and "5700" in one call: the first becomes pathExcel and the
    ''' second becomes the FormaRateio text. Returns False and changes nothing when no row comes
    ''' back.
    ''' </summary>
    Private Function GetParametros() As Boolean
        Dim qPersonal As New QSQL.Personal()
        Dim Personal As DataRow = qPersonal.NPersonal("4100,5700")

        If Personal IsNot Nothing Then
            pathExcel = Personal("4100").ToString
            Me.Controls("FormaRateio").Text = Personal("5700").ToString()
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Sums the qnumber attribute of each filled text box or label and each checked check control,
    ''' among those ControlsEntry picks by qnumber. For example, a filled box with qnumber 1 and a
    ''' checked box with qnumber 4 give "5". With nAcao non-zero it returns the names instead, as
    ''' "Name1,Name4," with a trailing comma. Val turns a non-numeric qnumber into 0.
    ''' </summary>
    Private Function NumberQuery(Optional nAcao As Integer = 0) As String
        Dim nPed As Double = 0
        Dim cCtrls As String = ""

        Dim cNumber As IEnumerable(Of Control) = XETag.ControlsEntry(Me.Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Label", "Check"}, "qnumber", {""}, "<>")
        For Each ctr As Control In cNumber
            Dim ctrX As XElement = XElement.Parse(ctr.Tag)
            Select Case True
                Case TypeOf ctr Is TextBox
                    If ctr.Text <> "" Then
                        nPed += Val(ctrX.@qnumber)
                        cCtrls &= ctr.Name & ","
                    End If
                Case TypeOf ctr Is Label
                    If ctr.Text <> "" Then
                        nPed += Val(ctrX.@qnumber)
                        cCtrls &= ctr.Name & ","
                    End If
                Case TypeOf ctr Is Galdenix.Check
                    If CType(ctr, Galdenix.Check).Checked Then
                        nPed += Val(ctrX.@qnumber)
                        cCtrls &= ctr.Name & ","
                    End If
            End Select
        Next

        ' IIf evaluates both branches before choosing one.
        Return IIf(nAcao = 0, nPed.ToString(), cCtrls)
    End Function


    ''' <summary>
    ''' Only horizontal scrolls count. An unchanged offset keeps the previous direction, but the
    ''' stored offset is always updated.
    ''' </summary>
    Private Sub FGrade_Scroll(sender As Object, e As ScrollEventArgs)
        If e.ScrollOrientation = ScrollOrientation.HorizontalScroll Then
            ' Determina a direção com base no deslocamento
            If e.NewValue > lastScrollValue Then
                keyDirection = Keys.Right
            ElseIf e.NewValue < lastScrollValue Then
                keyDirection = Keys.Left
            End If
            ' Atualiza o último valor de deslocamento
            lastScrollValue = e.NewValue
        End If
    End Sub

    Private Sub DG_LostFocus(sender As Object, e As EventArgs)
        CType(CType(sender, MeGrid.Grid), DataGridView).ClearSelection()
    End Sub

    ''' <summary>
    ''' Stores the full KeyData including modifiers, so Shift+Tab is recorded differently from Tab.
    ''' </summary>
    Private Sub DG_KeyDown(sender As Object, e As KeyEventArgs)
        keyDirection = e.KeyData
    End Sub

    ''' <summary>
    ''' The Suspend/Resume pair forces the grid to redo its layout once binding has finished.
    ''' </summary>
    Private Sub FGrade_DataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs)
        CType(FGrade, Control).SuspendLayout()
        CType(FGrade, Control).ResumeLayout()
    End Sub

    ''' <summary>
    ''' The Show element holds a comma list such as "Main,Other1". The first named control is shown
    ''' and cast to Panel, the rest are hidden, and the first one's handle is returned.
    ''' </summary>
    Private Function ShowPanelForm(sender As Control) As IntPtr
        Dim xeSpan As New XElement(XElement.Parse(sender.Tag.ToString))

        Dim PanelNames() As String = xeSpan.Element("Show").Value.Split(",")
        Dim Panel As Panel = Me.Controls(PanelNames(0))
        Panel.Visible = True
        For c As Integer = 1 To PanelNames.Count - 1
            Me.Controls(PanelNames(c)).Visible = False
        Next
        Return Panel.Handle
    End Function

    ''' <summary>
    ''' Hides every panel in the Show list, the first one included, after a failed search.
    ''' </summary>
    Private Sub ResetPanels(sender As Control)
        Dim xeSpan As New XElement(XElement.Parse(sender.Tag.ToString))
        Dim PanelNames() As String = xeSpan.Element("Show").Value.Split(",")
        For c As Integer = 0 To PanelNames.Count - 1
            Me.Controls(PanelNames(c)).Visible = False
        Next
    End Sub

    ''' <summary>
    ''' Formats each fixed status as three digits and joins them into "100,150" in Dialog's
    ''' InStatus. Trim removes the trailing comma.
    ''' </summary>
    Private Sub MountInStatus()
        Dim InStatus() As Integer = {}
        InStatus = {100, 150}
        Dim t As String = ""
        For Each nStatus As Integer In InStatus
            t &= String.Format("{0},", String.Format("{0:000}", nStatus))
        Next
        Me.Controls("Dialog").Controls("InStatus").Text = t.Trim(",")
    End Sub

    Private Function GetPesquisa(sender As Galdenix.Button) As Boolean
        ' Moves focus off the input fields before the checks below read them.
        Me.Controls("Header").Controls("Caption").Focus()

        ' Select Case True stops at the first true case, so the checks run in this order:
        ' connection, required fields, group, dates. A failed connection returns False with no
        ' message here.
        Select Case True
            Case Not DBSQL.Funcs.CheckConnect()
                Return False
            Case ExistNullValue()
                Return False
            Case GrupoRequerido()
                Return False
            Case Not ValidaDatas()
                Return False

        End Select
        Dim Panel As Panel = CType(Me.Controls("Dialog"), Panel)

        MountInStatus()

        ' NumberQuery returns the sum of the filled controls. The Apurar text is then placed in
        ' front, so Apurar "2" and a sum of 5 give the key "2_5".
        nPesquisa = NumberQuery()
        Dim Caption As String = String.Format("{0} - {1}", Me.Name, nPesquisa)
        With Me.Controls("Dialog")
            nPesquisa = String.Format("{0}_{1}", .Controls("Apurar").Text, nPesquisa)
        End With
        WColResize = 0 'Limpando o Ajuste da largura das colunas

        Dim dtX As New DataTable
        ' The form name and key are placed into the template to fetch one definition row with
        ' Query, Componentes and JSONParam.
        Using SDA As New SqlDataAdapter(Replace(Replace(clsQuery.QueryModel, ":Consulta:", Me.Name), ":Numero:", nPesquisa), SQLConnect)
            SDA.Fill(dtX)
        End Using
        ' A missing or empty definition returns before the grids are touched, so earlier results
        ' remain on screen.
        If dtX.Rows.Count = 0 OrElse dtX.Rows(0).Item("Query").ToString = "" Then
            MsgBox("Consulta não disponível.", MsgBoxStyle.Information, "Consulta " & nPesquisa)
            Return False
        End If
        If DBSQL.Funcs.CheckNotSelect(dtX.Rows(0).Item("Query").ToString) Then
            MessageBox.Show("Pesquisa não permite Inserção, Edição e Exclusão.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            dtX.Clear()
            Return False
        End If

        Dim QueryS As String = DBSQL.Funcs.DoisPontosToParameters(dtX.Rows(0).Item("Query").ToString)

        Dim CtrlP As New List(Of Control)
        ' Ctr holds only Dialog's WhereX, used to fill bracketed tokens in the query text. CtrlP
        ' holds the controls named in Componentes, used to build SQL parameters.
        Dim Ctr As New List(Of Control) From {Panel.Controls("WhereX")}
        CtrlP = CreateListControl(dtX.Rows(0).Item("Componentes").ToString())

        ' Null JSON values are ignored, so those properties keep the values the class sets.
        ' ClassInit then runs on the new object.
        clsPesquisa = JsonConvert.DeserializeObject(Of AGEPesquisa)(dtX.Rows(0).Item("JSONParam").ToString, New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore})
        OForm.ext.ClassInit(clsPesquisa)

        dtX.Clear()

        ' For user number -1000 the caption tooltip shows the layout name and the query key.
        If EPC.UserNr = -1000 Then
            TTForm.SetToolTip(HGrade, clsPesquisa.layout & "-" & nPesquisa)
        End If

        ' Cps holds the text boxes and labels whose nullvalue attribute matches "0" or "1".
        ' Bracketed names in the header text are matched by the pattern and filled from them
        ' before HGrade shows clsPesquisa.header.
        Dim Cps As IEnumerable(Of Control) = XETag.ControlsEntry(Me.Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Label"}, "nullvalue", {"0", "1"}, "[")
        AGEControls.ReplaceQueryPartWithControlValue(clsPesquisa.header, "\[([^]]+)\]", Cps)

        HGrade.Text = clsPesquisa.header

        Dim Params As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(CtrlP, Params, False)

        ' Columns are cleared too, because each definition may bring a different layout.
        ' EnterLeave stays off until the grids are rebuilt, and an early return from here on
        ' leaves it off.
        FGrade.EnterLeave = False
        dgHeader.EnterLeave = False
        CType(FGrade, DataGridView).DataSource = Nothing
        CType(FGrade, DataGridView).Rows.Clear()
        CType(FGrade, DataGridView).Columns.Clear()
        CType(dgHeader, DataGridView).Rows.Clear()
        CType(dgHeader, DataGridView).Columns.Clear()
        dgHeader.ColSpan = False

        ' A new empty table replaces the old one. A callfunction method must therefore set
        ' dtPesquisa itself, because its return value is not used.
        dtPesquisa = New DataTable
        AGEControls.ReplaceQueryPartWithControlValue(QueryS, "\[([^]]+)\]", Ctr)

        ' callfunction names a non-public instance method of this form, matched without regard to
        ' case and called with (QueryS, Params). Any exception hides the panels and ends the
        ' search.
        If Not clsPesquisa.callfunction = "" Then
            Try
                Me.GetType.InvokeMember(clsPesquisa.callfunction, BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.InvokeMethod,
                                    Nothing, Me, New Object() {QueryS, Params})
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Chamadas de Funções", MessageBoxButtons.OK, MessageBoxIcon.None)
                ResetPanels(sender)
                Return False
            End Try
        Else
            dtPesquisa = DBSQL.Funcs.DTReturn(Params, QueryS, Nothing)
        End If

        ' A Nothing result hides the panels, shows a message and logs the query text.
        If IsNothing(dtPesquisa) Then
            ResetPanels(sender)
            MessageBox.Show(String.Format("Consulta falhou{0}Favor contatar Suporte Técnico", Chr(13)), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            AGESaveLog(String.Format("{0}-GetPesquisa", Me.Name.ToString), "Query falhou", QueryS)
            Return False
        End If

        ' The panel named first in the sender's Show list becomes visible. All its toolbar buttons
        ' are disabled, and ActiveBotoeira re-enables them only when rows came back.
        PanelShow = ShowPanelForm(sender)
        Dim PesquisaShow As Panel = CType(Control.FromHandle(PanelShow), Panel)
        For Each Tool As Galdenix.Button In PesquisaShow.Controls("Botoeira").Controls.OfType(Of Galdenix.Button)
            Tool.Enabled = False
        Next

        CType(FGrade, DataGridView).DataSource = dtPesquisa

        ' Every column is made writable so the edit routines can assign any field of a bound row.
        For Each dgc As DataColumn In dtPesquisa.Columns
            dgc.ReadOnly = False
        Next

        OGrid.Funcs.XERowColumns(CType(FGrade, DataGridView), clsPesquisa.layout, 0, 0)

        ' Clones are added in DisplayIndex order, so the header grid lists the columns in their
        ' visible order. Header columns cannot be sorted or edited.
        For Each dgc As DataGridViewColumn In CType(FGrade, DataGridView).Columns.OfType(Of DataGridViewColumn).OrderBy(Function(X) X.DisplayIndex)
            CType(dgHeader, DataGridView).Columns.Add(dgc.Clone)
            CType(dgHeader, DataGridView).Columns(dgc.Name).SortMode = DataGridViewColumnSortMode.NotSortable
            CType(dgHeader, DataGridView).Columns(dgc.Name).ReadOnly = True
        Next

        ' rowtotal empty total rows are added, and SumRowsCols fills the last one. With rowtotal
        ' 2, rows 0 and 1 exist and row 1 receives the sums. With 0 no row is added and no sum
        ' runs.
        For c = 1 To clsPesquisa.rowtotal
            CType(dgHeader, DataGridView).Rows.Add()
        Next

        ' The callpopafter methods run in place of the default summing. The first one that throws
        ' ends the loop with a message, and the remaining ones are skipped.
        If Not clsPesquisa.callpopafter = "" Then
            ' A comma list of method names, each called with no arguments.
            Dim Chamadas() As String = clsPesquisa.callpopafter.Split(",")
            Try
                For Each cr As String In Chamadas
                    Me.GetType.InvokeMember(cr, BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.InvokeMethod,
                              Nothing, Me, New Object() {})
                Next
            Catch ex As Exception
                MessageBox.Show(If(ex.InnerException, ex).Message, "Chamadas de Funções", MessageBoxButtons.OK, MessageBoxIcon.None)
            End Try
        Else
            If clsPesquisa.rowtotal > 0 Then OGrid.Funcs.SumRowsCols(CType(dgHeader, DataGridView), dtPesquisa, clsPesquisa.rowtotal - 1)

        End If

        dgHeader.EnterLeave = True
        FGrade.EnterLeave = True

        ' changecols is read in pairs of name and width change, so ["Cliente", 40] widens Cliente
        ' by 40 pixels on both grids.
        If clsPesquisa.changecols IsNot Nothing Then
            If clsPesquisa.changecols.Count > 0 Then
                Dim wItens As Integer = 0
                For c = 0 To clsPesquisa.changecols.Count - 1 Step 2
                    wItens = clsPesquisa.changecols(c + 1)
                    CType(FGrade, DataGridView).Columns(clsPesquisa.changecols(c)).Width += wItens
                    CType(dgHeader, DataGridView).Columns(clsPesquisa.changecols(c)).Width += wItens
                Next
            End If
        End If

        ' Columns named in the novisible comma list are hidden on both grids, so the two stay
        ' aligned.
        If Not String.IsNullOrEmpty(clsPesquisa.novisible) Then
            Dim novisible_Cols() As String
            novisible_Cols = clsPesquisa.novisible.Split(",")
            For c As Integer = 0 To novisible_Cols.Count - 1

                CType(FGrade, DataGridView).Columns(novisible_Cols(c)).Visible = False
                CType(dgHeader, DataGridView).Columns(novisible_Cols(c)).Visible = False
            Next
        End If


        ' Freezing a DataGridView column also freezes those to its left, on both grids alike.
        CType(dgHeader, DataGridView).Columns(clsPesquisa.fixedcol).Frozen = True
        CType(FGrade, DataGridView).Columns(clsPesquisa.fixedcol).Frozen = True

        ' With rows, the current cell goes to row 0 of the first displayed column, header
        ' selection is cleared, the result grid gets focus and the buttons are enabled. Without
        ' rows, the header grid gets the current cell and focus.
        Dim hasrows As Boolean = dtPesquisa.Rows.Count > 0

        PesquisaShow.Controls("Tools").Enabled = hasrows
        If hasrows Then
            CType(FGrade, DataGridView).CurrentCell = CType(FGrade, DataGridView)(FGrade.FirstDisplayedCell.ColumnIndex, 0)
            DG_LostFocus(dgHeader, EventArgs.Empty)
            sender.GoFocus = CType(FGrade, Control).Handle.ToString
            Me.ActiveBotoeira(PesquisaShow.Controls("Botoeira"))
        Else
            CType(dgHeader, DataGridView).CurrentCell = CType(dgHeader, DataGridView)(dgHeader.FirstDisplayedCell.ColumnIndex, 0)
            dgHeader.LeaveCell = True
            sender.GoFocus = CType(dgHeader, Control).Handle.ToString
        End If

        ' curVisao and the header height are updated only after a successful search.
        curVisao = sender
        AjustedgHeader()


        Return True
    End Function

    ''' <summary>
    ''' Sizes the header grid's container to the column header plus every total row, plus 1 for the
    ''' border. For example, 23 + 22 + 22 + 1 = 68. When colresize is set, the base width is
    ''' captured on the first call after a search.
    ''' </summary>
    Private Sub AjustedgHeader()
        Dim WTamHeader As Integer = CType(dgHeader, DataGridView).ColumnHeadersHeight
        For Each r As DataGridViewRow In CType(dgHeader, DataGridView).Rows
            WTamHeader += r.Height
        Next
        CType(dgHeader, Control).Parent.Height = WTamHeader + 1 'Borda do Header
        If Not clsPesquisa.colresize = "" Then
            If WColResize = 0 Then
                WColResize = CType(FGrade, DataGridView).Columns(clsPesquisa.colresize).Width
            End If
            ResizeCol()
        End If
    End Sub

    ''' <summary>
    ''' Convert.ToInt32 turns the scrollbar's Visible flag into 1 or 0, so the width is reduced only
    ''' while the vertical scrollbar shows. The header column copies the new width. BorderHeader
    ''' takes the scrollbar's width and shows only while it is visible, and the side lines show only
    ''' while it is hidden. SingleOrDefault throws if the grid has more than one VScrollBar.
    ''' </summary>
    Private Sub ResizeCol()
        Dim WHSeletor As VScrollBar = CType(FGrade, Control).Controls.OfType(Of VScrollBar).SingleOrDefault
        Dim WSeletor As Integer = WHSeletor.Width * Convert.ToInt32(WHSeletor.Visible)
        CType(FGrade, DataGridView).Columns(clsPesquisa.colresize).Width = WColResize - WSeletor
        Dim dgVar As Control = CType(Me.Controls.Find("BorderHeader", True).FirstOrDefault, Control)
        CType(dgHeader, DataGridView).Columns(clsPesquisa.colresize).Width = CType(FGrade, DataGridView).Columns(clsPesquisa.colresize).Width
        If WSeletor <> 0 Then
            dgVar.Width = Math.Abs(WSeletor)
        End If

        dgVar.Visible = WHSeletor.Visible
        CType(dgHeader, Control).Parent.Controls("LineLeft").Visible = Not WHSeletor.Visible
        CType(dgHeader, Control).Parent.Controls("LineRight").Visible = Not WHSeletor.Visible
    End Sub

    ''' <summary>
    ''' Leading commas are trimmed and written back into clsPesquisa.botoeira. Each listed name is
    ''' looked up among the panel's direct children, and unknown names are skipped. A button with a
    ''' matching column in drAcesso takes that value converted to Boolean. Any other listed button
    ''' is enabled.
    ''' </summary>
    Private Sub ActiveBotoeira(Botoeira As Panel)
        If Not clsPesquisa.botoeira = "" Then
            clsPesquisa.botoeira = clsPesquisa.botoeira.TrimStart(",")
            Dim BCtrls() As String = clsPesquisa.botoeira.Split(",")
            For Each t As String In BCtrls
                Dim chCtrl = CType(Botoeira.Controls.Find(t, False), Control()).FirstOrDefault
                If chCtrl IsNot Nothing Then
                    If drAcesso.Table.Columns.Contains(chCtrl.Name) Then
                        chCtrl.Enabled = drAcesso.Item(chCtrl.Name)
                    Else
                        chCtrl.Enabled = True
                    End If
                End If
            Next
        End If
    End Sub


    ''' <summary>
    ''' Splits the comma list and keeps the controls found anywhere on the form, silently dropping
    ''' unknown names. Find rejects an empty name, so the list cannot have empty entries.
    ''' </summary>
    Private Function CreateListControl(Ctrs As String) As List(Of Control)
        Dim wctr() As String = Ctrs.Split(",")
        Dim cCtrls As New List(Of Control)
        For Each ct As String In wctr
            Dim chCtrl = CType(Me.Controls.Find(ct, True), Control()).FirstOrDefault
            If chCtrl IsNot Nothing Then
                cCtrls.Add(chCtrl)
            End If
        Next
        Return cCtrls
    End Function

    ''' <summary>
    ''' Cancelling every row validation stops the current row from being left while this handler is
    ''' attached.
    ''' </summary>
    Private Sub DG_RowValidating(sender As Object, e As DataGridViewCellCancelEventArgs)
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' Always returns False.
    ''' </summary>
    Private Function ReleaseEnter(sender As DataGridViewRow) As Boolean
        ReleaseEnter = False
    End Function

    ''' <summary>
    ''' Compute returns DBNull for an empty table. Its text then fails TryParse, so the total
    ''' becomes 0. Needs the VLComissao column and at least one header row.
    ''' </summary>
    Private Sub SumComissao()
        Dim VComis As Decimal = 0
        Decimal.TryParse(dtPesquisa.Compute("Sum([VLComissao])", "").ToString, VComis)
        CType(dgHeader, DataGridView).Rows(0).Cells("VLComissao").Value = VComis
    End Sub

    ''' <summary>
    ''' The typed rate drives the value. Rate 5 on base 1234.50 gives 61.725, which becomes 61.73 at
    ''' two curDec.Total decimals with AwayFromZero. AcceptChanges leaves the row unmarked as
    ''' modified, and the header total is recomputed.
    ''' </summary>
    Private Function PosComissao(sender As Control, dgr As DataGridViewRow) As Boolean
        PosComissao = True
        Dim AComissao As Decimal = sender.Text
        Dim BComissao As Decimal = CType(dgr.Cells("BCComissao").FormattedValue, Decimal)
        Dim VComissao As Decimal = Decimal.Round(AComissao * BComissao / 100, curDec.Total, MidpointRounding.AwayFromZero)

        Dim drBind As DataRow = CType(dgr.DataBoundItem, DataRowView).Row

        drBind("AComissao") = AComissao
        drBind("VLComissao") = VComissao
        drBind.AcceptChanges()
        SumComissao()
    End Function
    ''' <summary>
    ''' Works the other way: the value drives the rate. Value 61.73 on base 1234.50 gives
    ''' 5.00040..., rounded to curDec.Comissao decimals. A zero base throws DivideByZeroException.
    ''' </summary>
    Private Function PosVComissao(sender As Control, dgr As DataGridViewRow) As Boolean
        PosVComissao = True
        Dim VComissao As Decimal = sender.Text
        Dim BComissao As Decimal = CType(dgr.Cells("BCComissao").FormattedValue, Decimal)
        Dim AComissao As Decimal = Decimal.Round(VComissao * 100 / BComissao, curDec.Comissao, MidpointRounding.AwayFromZero)

        Dim drBind As DataRow = CType(dgr.DataBoundItem, DataRowView).Row

        drBind("VLComissao") = VComissao
        drBind("AComissao") = AComissao
        drBind.AcceptChanges()
        SumComissao()
    End Function

    ''' <summary>
    ''' Base = Valor - vDesconto + vMulta + vJuroDia, so 1000 - 50 + 20 + 5 = 975, and a rate of 3
    ''' gives a value of 29.25. The three adjustments use EditedFormattedValue so a value still
    ''' being typed counts. The sender's text is stored in the column that shares its name.
    ''' </summary>
    Private Function CalcBCComissao(sender As Control, dgr As DataGridViewRow) As Boolean
        CalcBCComissao = True
        Dim Valor As Decimal = CType(dgr.Cells("Valor").FormattedValue, Decimal)
        Dim vDesconto As Decimal = CType(dgr.Cells("vDesconto").EditedFormattedValue, Decimal)
        Dim vMulta As Decimal = CType(dgr.Cells("vMulta").EditedFormattedValue, Decimal)
        Dim vJuroDia As Decimal = CType(dgr.Cells("vJuroDia").EditedFormattedValue, Decimal)
        Dim AComissao As Decimal = CType(dgr.Cells("AComissao").FormattedValue, Decimal)
        Dim BCComissao As Decimal = Decimal.Round(Valor - vDesconto + vMulta + vJuroDia, SDec.Total, MidpointRounding.AwayFromZero)
        Dim VLComissao As Decimal = Decimal.Round(AComissao * BCComissao / 100, SDec.Total, MidpointRounding.AwayFromZero)

        Dim drBind As DataRow = CType(dgr.DataBoundItem, DataRowView).Row
        drBind(sender.Name) = sender.Text
        drBind("BCComissao") = BCComissao
        drBind("VLComissao") = VLComissao
        drBind.AcceptChanges()

        SumComissao()
    End Function

    ''' <summary>
    ''' Finds the first empty text box whose nullvalue attribute is "0". It shows a message titled
    ''' with that box's caption and moves focus there.
    ''' </summary>
    Private Function ExistNullValue() As Boolean
        ExistNullValue = False

        Dim Ctrls As IEnumerable(Of Control) = XETag.ControlsEntry(Me.Controls.OfType(Of Control), New List(Of Control), {"TextBox"}, "nullvalue", {"0"}, "[")
        Dim FNull As TextBox = Ctrls.Where(Function(X) X.Text = "").FirstOrDefault
        ExistNullValue = (FNull IsNot Nothing)
        If ExistNullValue Then
            MessageBox.Show("Necessário informar.", XETag.Caption(FNull), MessageBoxButtons.OK, MessageBoxIcon.None)
            SetFocusFound(FNull)
        End If
    End Function

    ''' <summary>
    ''' Equal dates pass. CDate throws on text that is not a date, before any message can show.
    ''' </summary>
    Private Function ValidaDatas() As Boolean
        ValidaDatas = False
        Dim Panel As Control = Me.Controls("Dialog")
        If CDate(Panel.Controls("De").Text) > CDate(Panel.Controls("Ate").Text) Then
            MessageBox.Show("Período 'de' não deve maior que Período 'até'", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            Panel.Controls("De").Focus()
        Else
            ValidaDatas = True
        End If
    End Function

    ''' <summary>
    ''' Clears every other Dialog text box whose relation contains ".co.". Only the manager, seller
    ''' or promoter field just entered stays filled.
    ''' </summary>
    Private Function PosGrupo(sender As Control) As Boolean
        Dim Panel As Control = Me.Controls("Dialog")
        Dim RelationList = (From T As TextBox In Panel.Controls.OfType(Of TextBox) Where XETag.Attribute(T, "relation").Contains(".co.") And XETag.Attribute(T, "relation") <> XETag.Attribute(sender, "relation"))

        For Each T As TextBox In RelationList
            T.Text = ""
        Next

        Return True
    End Function

    ''' <summary>
    ''' True, with a message, when every ".co." relation box is empty. All also returns True when no
    ''' such box exists.
    ''' </summary>
    Private Function GrupoRequerido() As Boolean
        Dim gRelations = XETag.ControlsEntry(Me.Controls.OfType(Of Control), New List(Of Control), {"TextBox"}, "relation", {".co."}, "[")
        GrupoRequerido = gRelations.All(Function(X) X.Text = "")
        If (GrupoRequerido) Then
            MessageBox.Show(String.Format("Necessário informar{0}{1}Gerente{2}ou Vendedor{3}ou Promotor", Chr(13), Chr(13), Chr(13), Chr(13)), "Apuração Comissão", MessageBoxButtons.OK, MessageBoxIcon.None)
        End If

    End Function
    ''' <summary>
    ''' Returns False when GetAcesso gives no row, which makes Load close the form.
    ''' </summary>
    Private Function FormAcessos() As Boolean
        Dim qAcesso As New QSQL.UserApl

        drAcesso = qAcesso.GetAcesso(APLcls.APLNr, Me.Name, CInt(EPC.UserNr), clsAcesso)
        Return drAcesso IsNot Nothing

    End Function

    ''' <summary>
    ''' Puts keyUserNr into the three user fields and their defaultvalue, and stamps both date
    ''' fields with the current time down to milliseconds.
    ''' </summary>
    Private Sub SetUSer()
        Dim Panel As Control = Me.Controls("Dialog")
        For Each ctrl As String In {"UsuarioNr", "UserCad", "UserAlt"}
            XETag.SetAttribute(Panel.Controls(ctrl), "defaultvalue", keyUserNr.ToString)
            Panel.Controls(ctrl).Text = keyUserNr.ToString
        Next

        For Each ctrl As String In {"Cadastrado", "Atualizado"}
            Panel.Controls(ctrl).Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Next
    End Sub

    ''' <summary>
    ''' Does nothing when the header has no VLComissao column or its total is zero. An open Pagar is
    ''' closed first, so only one exists. The Tag names this form's callback, afterload and
    ''' afterupdate methods before Pagar is shown modally.
    ''' </summary>
    Private Function ShowPagar(sender As Galdenix.Button) As Boolean

        If Me.dgHeader.Columns("VLComissao") Is Nothing OrElse CDec(Me.dgHeader.Rows(0).Cells("VLComissao").FormattedValue) = 0 Then
            Return False
        End If

        Dim FRelation = (From x As Form In System.Windows.Forms.Application.OpenForms
                         Where x.Name = Pagar.Name).FirstOrDefault
        If FRelation IsNot Nothing Then
            FRelation.Close()
        End If
        Me.Tag = "<row callback='RefazPesquisa' subject='Comissão' afterload='PopularPagar' afterupdate='GerarComissao' />"
        Dim FPagar As New Pagar
        FPagar.ShowDialog(Me)
        FPagar.Dispose()


        Return True
    End Function

    ''' <summary>
    ''' Returns the first filled ".co." relation box whose kbtype is Decimal, or Nothing when none
    ''' is filled.
    ''' </summary>
    Private Function ObterComissaoDeQuem() As TextBox
        Dim Panel As Control = Me.Controls("Dialog")
        Dim GerenteF = (From T As TextBox In Panel.Controls.OfType(Of TextBox)
                        Where XETag.Attribute(T, "relation").Contains(".co.") And T.Text <> "" And XETag.Attribute(T, "kbtype") = "Decimal").FirstOrDefault


        Return GerenteF
    End Function

    ''' <summary>
    ''' Copies the order number, the colaborador, the tipopagar attribute and the header total into
    ''' the Pagar form found by handle. Remove drops the name's last two characters, so "GerenteNr"
    ''' gives "Comissão Gerente - Pedidos &lt;De&gt; à &lt;Ate&gt;".
    ''' </summary>
    Private Function PopularPagar(Hwnd As IntPtr) As Boolean
        Dim FControls As New AGEForms.FormControls

        Dim FMain As New AGEForms.AGEForm

        Dim FPagar As Form = CType(Control.FromHandle(Hwnd), Form)
        FPagar.Controls("PVendaNr").Text = Me.Controls("Header").Controls("PVendaNr").Text

        Dim Panel As Control = Me.Controls("Dialog")
        Dim GerenteF = ObterComissaoDeQuem()

        FPagar.Controls("ColaboradorNr").Text = GerenteF.Text
        FPagar.Controls("TComissao").Text = XETag.Attribute(GerenteF, "tipopagar")
        FPagar.Controls("Referencia").Text = String.Format("Comissão {0} - Pedidos {1} à {2}", GerenteF.Name.Remove(GerenteF.Name.Length - 2), Panel.Controls("De").Text, Panel.Controls("Ate").Text)

        FControls.TextGetCodigo(FPagar.Controls("PVendaNr"), XElement.Parse(FPagar.Controls("PVendaNr").Tag))
        FControls.TextGetCodigo(FPagar.Controls("ColaboradorNr"), XElement.Parse(FPagar.Controls("ColaboradorNr").Tag))

        ' The date defaults to today, and its relation attribute is blanked in the tag.
        FPagar.Controls("ComprovanteDT").Text = CType(Now, Date).ToShortDateString
        XETag.SetAttribute(FPagar.Controls("ComprovanteDT"), "relation", "")
        FPagar.Controls("ComprovanteVl").Text = CType(Me.dgHeader.Rows(0).Cells("VLComissao").FormattedValue, String)

        'Atribuindo Pagar
        Dim ComprovanteNr As XElement = XElement.Parse(FPagar.Controls("ComprovanteNr").Tag)

        ' Points ComprovanteNr's lookup at this form and its PosComissao method by rewriting the
        ' control's tag.
        ComprovanteNr.@get = "ApuraComissao"
        ComprovanteNr.@getcodigo = "ComprovanteNr"
        ComprovanteNr.@callfunction = "PosComissao"
        ComprovanteNr.@callfunctionx = ""
        FPagar.Controls("ComprovanteNr").Tag = ComprovanteNr.ToString


        ' Disables the Pagar controls whose notify attribute matches "M+".
        FControls.EnabledControls(FMain.SelectCtrls(FPagar.Controls, "notify", {"M+"}), False)

        Return True
    End Function

    ''' <summary>
    ''' Chooses the receivable column from the role of the filled box; vendedornr keeps the default
    ''' name. The filter normally targets rows where that column is null or 0. When the results
    ''' include Parcela, the filter becomes a match on Parcela instead.
    ''' </summary>
    Private Function GerarComissao(Hwnd As IntPtr, Trans As SqlTransaction) As Boolean
        Dim FForm As Form = CType(Control.FromHandle(Hwnd), Form)
        Dim PagarNr As Control = FForm.Controls("PagarNr")

        Dim GerenteF As TextBox = ObterComissaoDeQuem()

        Dim FieldComiss As String = "ComissaoPagarNr"
        Select Case GerenteF.Name.ToLower
            Case "vendedornr"
                'Acima Faz o mesmo SQL para vendedornr
            Case "gerentenr"
                FieldComiss = "ComissaoPagarNrG"
            Case "promotornr"
                FieldComiss = "ComissaoPagarNrP"
        End Select

        Dim WhereComiss As String = String.Format(" And IsNull({0},0)=0", FieldComiss)

        Dim WhereParcela As Boolean = False
        If dtPesquisa.Columns.Contains("Parcela") Then
            WhereComiss = " And Parcela=@Parcela"
            WhereParcela = True
        End If

        Dim PagarValor As Decimal = CDec(PagarNr.Text)
        Dim SQLUpdate As String = String.Format("Update RCTitulos Set {0}=@PagarNr Where ReceberNr=@ReceberNr{1}", FieldComiss, WhereComiss)

        ' Each row's update must affect at least one record, or a DataException rolls back the
        ' whole transaction, which this method both commits and rolls back. An empty dtPesquisa
        ' commits with qty 0 and returns False without a message.
        Dim resultGerar = (qty:=0, msgAviso:="", msgErro:="")
        Try
            Using SQLC As New SqlCommand With {
                             .CommandText = SQLUpdate,
                             .Connection = SQLConnect,
                             .Transaction = Trans}

                For Each dtr As DataRow In dtPesquisa.Rows
                    ' Parameters are added before each execute and cleared after it, so each row
                    ' runs with only its own values.
                    SQLC.Parameters.AddWithValue("@PagarNr", PagarValor)
                    SQLC.Parameters.AddWithValue("@ReceberNr", dtr.Item("ReceberNr"))
                    If WhereParcela Then
                        SQLC.Parameters.AddWithValue("@Parcela", dtr.Item("Parcela"))
                    End If
                    resultGerar.qty = SQLC.ExecuteNonQuery
                    SQLC.Parameters.Clear()

                    If resultGerar.qty = 0 Then
                        Throw New AGEClass.DataException(String.Format("Não foi possível atualizar Pedido {0}", dtr.Item("PedidoNr")))
                    End If
                Next
            End Using
            Trans.Commit()
        Catch ex As AGEClass.DataException
            Trans.Rollback()
            resultGerar.qty = 0
            resultGerar.msgAviso = ex.Message
        Catch ex1 As Exception
            Trans.Rollback()
            resultGerar.qty = 0
            resultGerar.msgAviso = "Não foi possível atualizar Pedido(s)."
            resultGerar.msgErro = String.Format("{0}", ex1.Message)
        End Try


        ' Only unexpected exceptions are logged. Both kinds show the warning text.
        If resultGerar.msgErro <> "" Then AGESaveLog(String.Format("{0}-GerarComissao", Me.Name), resultGerar.msgAviso, resultGerar.msgErro)

        If resultGerar.msgAviso <> "" Then MessageBox.Show(resultGerar.msgAviso, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)

        Return (resultGerar.qty > 0)

    End Function

    ''' <summary>
    ''' Removes the bound DataRow, then re-totals into the last header row, at index rowtotal - 1.
    ''' </summary>
    Private Sub RemoveRow(dgr As DataGridViewRow)
        dgr.DataGridView.ClearSelection()

        Dim drBind As DataRow = CType(dgr.DataBoundItem, DataRowView).Row
        dtPesquisa.Rows.Remove(drBind)
        OGrid.Funcs.SumRowsCols(CType(dgHeader, DataGridView), dtPesquisa, clsPesquisa.rowtotal - 1)
    End Sub


    ''' <summary>
    ''' Builds the export settings from the curVisao worksheet name, pathExcel and fixed header
    ''' colors, then exports the header, the grid and the table. It always returns False.
    ''' </summary>
    Private Function ExportExcel(sender As Galdenix.Button) As Boolean
        Dim WSheet As String = XETag.Attribute(curVisao, "wks")
        Dim strColor As String = String.Format("<Excel workbook='ApuraComissao.xlsx' worksheet='{0}' folder='{1}' >" & vbCrLf & "<HeaderColor BackColor='#EBEDEF' ForeColor='#02735E' />" & vbCrLf & "</Excel>", WSheet, pathExcel)
        xeExcel = New XElement(XElement.Parse(strColor))

        If xeExcel IsNot Nothing Then
            Me.Cursor = Cursors.WaitCursor
            GridHeaderDetailExcell(dgHeader, FGrade, dtPesquisa, xeExcel, HGrade.Text)
            Me.Cursor = Cursors.Default
        End If

        Return False
    End Function

    ''' <summary>
    ''' Clears the results via CancelInput; Hwnd is not used.
    ''' </summary>
    Private Sub RefazPesquisa(Hwnd As IntPtr)
        CancelInput()
    End Sub

    ''' <summary>
    ''' Looks up only non-public instance methods, matched without regard to case. It returns True
    ''' when the method is missing or returns Nothing, otherwise the result converted to Boolean. On
    ''' an exception it returns False and shows the inner exception's message, since Invoke wraps
    ''' errors thrown by the target.
    ''' </summary>
    Private Function FormsMetodo(Metodo As String, F As Form, obj() As Object) As Boolean

        FormsMetodo = True

        Try
            Dim MI As MethodInfo = F.GetType.GetMethod(Metodo, BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.InvokeMethod)
            If MI IsNot Nothing Then
                Dim cIvk As Object = MI.Invoke(F, obj)
                If cIvk IsNot Nothing Then
                    Return Convert.ToBoolean(cIvk)
                End If
            End If
        Catch ex As Exception
            FormsMetodo = False
            MessageBox.Show(If(ex.InnerException, ex).Message, Metodo, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Function

    ''' <summary>
    ''' Closes the form and reports success.
    ''' </summary>
    Private Function MeClose(sender As Galdenix.Button) As Boolean
        Me.Close()
        Return True
    End Function

End Class
