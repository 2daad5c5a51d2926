' Windows Forms screen for stock queries. A view button builds a query key from the filled
' criteria, loads the matching SQL, layout and JSON settings from the database, and shows the
' result in the data grid dgDados. Above it sits a second grid, dgHeader, that copies its columns
' and holds total rows. The settings object in clsPesquisa, replaced on every query, decides
' column widths, hidden and frozen columns, merged header painting, which toolbar buttons are
' enabled, and which private methods are called by name through reflection. The result table
' dtPesquisa is shared by the grid, the filter and sort toggles, lot and operation row expansion,
' the recalculation commands, charts and Excel export. Access rights are read at load before any
' control is wired, and SetComps must run before any query so the grid fields are set.
Imports AGEClass
Imports ETL
Imports Galdenix
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Xml
Public Class GestaoEstoque

    ''' <summary>
    ''' Name of the chart XML last built by IChart. Reopening the same chart only shows the panel
    ''' again, and GetPesquisa clears this value so a new result rebuilds the charts.
    ''' </summary>
    Private chartActive As String = ""
    ''' <summary>
    ''' Set by GetPesquisa to 1, 3 or 4, depending on which of agDia, agMes or agAno is checked.
    ''' </summary>
    Private nTempo As Integer
    ''' <summary>
    ''' Key of the current query: prefix, view name and the NumberQuery sum, optionally preceded by
    ''' AgrupaNr and followed by the period check's prefix. ShowReport also uses it to look up
    ''' reports.
    ''' </summary>
    Private nPesquisa As String = ""
    ''' <summary>
    ''' Grid row that was current when FilterTable set a filter, so clearing the filter can return
    ''' to it.
    ''' </summary>
    Private nRowSelect As Integer = 0
    Private lastScrollValue As Integer = 0
    ''' <summary>
    ''' Last horizontal direction, set by FGrade_Scroll or by the last key pressed in either grid.
    ''' HeaderCellPaint reads it to decide which way to shift the header scroll offset.
    ''' </summary>
    Private keyDirection As Keys = Keys.Right
    ''' <summary>
    ''' Parameters and WHERE text reused by GetTableChart for every chart query. The parameters are
    ''' detached from each command after use so the same objects can be added again.
    ''' </summary>
    Private ListParsPesquisa As New List(Of SqlParameter)
    Private WhereModelo As String = ""
    Private gbLastCol As Integer = 0
    Private RowTotal As Integer = 0
    Private pathExcel As String = ""
    ''' <summary>
    ''' Current result table, bound to dgDados and read by filtering, sorting, lot expansion,
    ''' totals, charts and export.
    ''' </summary>
    Private dtPesquisa As New DataTable
    Private xeExcel As XElement
    ''' <summary>
    ''' Copy of the layout's span element, saved by SinglePivot. TotalPivotRows reads its after and
    ''' before attributes, so SinglePivot must have run first.
    ''' </summary>
    Private xeSpan As XElement
    Private xmlGrade As XmlNodeList
    Private TTForm As New ToolTip With {.IsBalloon = True}
    Private clsQuery As New AGEClass.AGEQuery
    Private clsRotina As New AGE.QSQL.UserApl
    Private clsAcesso As Acessocls
    Private drAcesso As DataRow
    ''' <summary>
    ''' Declared As Object, so members such as layout, rowtotal or callfunction are resolved
    ''' late-bound at run time. GetPesquisa replaces it with the AGEPesquisa read from each query's
    ''' JSON.
    ''' </summary>
    Private clsPesquisa As Object = New AGEClass.AGEPesquisa
    ''' <summary>
    ''' FGrade is the data grid and dgHeader the grid above it that repeats its columns and shows
    ''' total rows. Both are found by name in SetComps and are Nothing before it runs.
    ''' </summary>
    Private FGrade As MeGrid.Grid
    Private dgHeader As MeGrid.Grid
    ''' <summary>
    ''' Caption that shows the query header, with the filter description added while a filter is
    ''' active.
    ''' </summary>
    Private HGrade As System.Windows.Forms.Label
    ''' <summary>
    ''' View button of the last query that succeeded. The recalculation commands pass it back to
    ''' GetPesquisa to reload the result.
    ''' </summary>
    Private curVisao As Galdenix.Button
    Private lbCaption As Galdenix.Label
    Private lineFocus As System.Windows.Forms.Label
    Private brVisoes As System.Windows.Forms.Label
    Private dsChart As New DataSet
    Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
        Get
            Dim pParam As CreateParams = MyBase.CreateParams
            ' Adds WS_EX_COMPOSITED to the window's extended style, so Windows paints the form and
            ' its child controls double-buffered and the two grids flicker less while they redraw
            ' together.
            pParam.ExStyle = pParam.ExStyle Or &H2000000
            Return pParam
        End Get
    End Property

    ''' <summary>
    ''' Handles function keys at form level before the focused control sees them. Because keyData
    ''' carries modifier bits, Alt+F4 is F4 plus the Alt flag and lies above F11, so it skips the
    ''' first case and reaches the close case. F1 to F11 without modifiers are always consumed, even
    ''' the ones TeclasAcao ignores.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        Select Case True
            Case (keyData >= Keys.F1 And keyData <= Keys.F11)
                TeclasAcao(keyData)
                Return True
            Case keyData = Keys.Back
                Return MyBase.ProcessCmdKey(msg, keyData)
            Case keyData = (Keys.F4 Or Keys.Alt)
                MeClose(CType(Controls("MeClose"), Galdenix.Button))
                Return True
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function
    ''' <summary>
    ''' F1 opens a help search in the default browser with the window caption as the search term,
    ''' spaces turned into plus signs. F3 clears the current result, and F11 acts only when a
    ''' debugger is attached.
    ''' </summary>
    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                Process.Start($"https://help.example/support/search/solutions?sortBy=relevance&term={Replace(Me.Text, " ", "+")}")
            Case Keys.F3
                CancelInput()
            Case Keys.F11
                If System.Diagnostics.Debugger.IsAttached Then
                    Dim slx As New ETL.Programador
                    With slx
                        .Controls("DDE").Text = Me.Name & "," & Me.Name & ","
                    End With
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Resets the screen to an empty result: grid input flags off, filter and rows cleared, both
    ''' grids emptied, the caption restored from HGrade's tag, and focus moved to PVendaNr in the
    ''' header.
    ''' </summary>
    Private Sub CancelInput()
        lbCaption.Focus()
        ' EnterLeave is switched off before the grids are emptied and is switched back on only by
        ' GetPesquisa after a new result has loaded.
        FGrade.EnterLeave = False
        dgHeader.EnterLeave = False
        OForm.ext.LoadMoment(Me, True)
        With dtPesquisa
            .DefaultView.RowFilter = ""
            .Clear()
        End With
        FGrade.DataSource = Nothing
        FGrade.Rows.Clear()
        dgHeader.Rows.Clear()
        HGrade.Text = OForm.XETag.Caption(HGrade)
        Controls("Header").Controls("PVendaNr").Focus()
    End Sub
    Private Sub GestaoEstoque_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Handle form being activated
        AGEMDI.DDE.Text = CInt(Me.Handle)
        Aplicacao.MenuBotoes(0, 0, 1, 0, 0, 0)
        AUTIOSQL.CurDecimal(0)
    End Sub
    Private Sub GestaoEstoque_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Handle form being closed
        OForm.Funcs.DelFormquery(Name.ToString)
        TTForm = Nothing
        dtPesquisa.Dispose()
        BackgroundImage = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub
    ''' <summary>
    ''' Reads the user's access row for this form into drAcesso and clsAcesso. The form opens only
    ''' when a row exists and the read permission Ler is above zero. ActiveBotoeira later uses
    ''' drAcesso to enable buttons.
    ''' </summary>
    Private Function FormAcessos() As Boolean
        Dim clsRotina As New QSQL.UserApl
        drAcesso = clsRotina.GetAcesso(APLcls.APLNr, Name, CInt(EPC.UserNr), clsAcesso)
        Return (drAcesso IsNot Nothing And clsAcesso.Ler > 0)
    End Function
    ''' <summary>
    ''' Load runs three checks in order, and any failure closes the form: the access check, building
    ''' the controls from the XML selector, then SetComps, which wires up the grids.
    ''' </summary>
    Private Sub GestaoEstoque_Load(sender As Object, e As EventArgs) Handles Me.Load

        If Not FormAcessos() Then
            Me.Close()
            Exit Sub
        End If
        If OForm.Funcs.XESeletor(Me.Controls, Name.ToString) Then
            If Not SetComps() Then Me.Close()
        Else
            Me.Close()
        End If
    End Sub
    ''' <summary>
    ''' Opens the browse dialog with the grid style stored in GridStyle's tag. The outcome is read
    ''' back from the form's Tag XML, where choice equal to "true" means a row was picked.
    ''' </summary>
    Private Function ShowBrowse(sender As Control) As Boolean
        Dim xeBrw As New XElement(XElement.Parse(CStr(CType(Controls("GridStyle"), System.Windows.Forms.Label).Tag)))
        Using Browse As New ETL.ETLBrowse With {.ShowInTaskbar = False}
            Browse.ShowBrowse(sender, xeBrw, Nothing)
        End Using
        Dim xeForm As New XElement(XElement.Parse(Me.Tag.ToString))
        Return (xeForm.Attribute("choice").Value = "true")
    End Function
    ''' <summary>
    ''' Makes the checks in one panel act as a group. Checking one unchecks every other check in the
    ''' same panel whose relation attribute contains this check's relation value. Unchecking leaves
    ''' the others alone.
    ''' </summary>
    Private Sub CheckRelations(sender As Galdenix.Check)

        Dim pnl As Panel = CType(sender.Parent, Panel)
        If sender.Checked Then
            Dim relto = OForm.XETag.Attribute(sender, "relation")
            Dim lisChk = pnl.Controls.OfType(Of Galdenix.Check).Where(Function(C) (C.Name <> sender.Name) And OForm.XETag.Attribute(C, "relation").Contains(relto)).ToList()
            For Each ch In lisChk
                With DirectCast(ch, Galdenix.Check)
                    .Checked = False
                End With
            Next
        End If
    End Sub
    ''' <summary>
    ''' Fills the UsuarioNr control with the number of the logged-in user.
    ''' </summary>
    Private Sub SetUSer()
        Dim arrCtrl() As String = {"UsuarioNr"}
        For Each sk In arrCtrl
            Controls(sk).Text = ETL.[Global].keyUserNr
        Next
    End Sub
    ''' <summary>
    ''' Validates the lot edit form, then writes the lot's manufacturing date, expiry date and cost
    ''' to Estoque for the grid's current row. Returns True only when a database row changed.
    ''' </summary>
    Private Function UpdateLote(sender As Galdenix.Button) As Boolean
        Dim F As Form = sender.ParentForm
        Dim Result = (nRow:=0, Msg:="", MsgLog:="")
        Select Case True
            ' The checks run in order and the first failure stops the update. For example, a
            ' manufacturing date after the expiry date is rejected before the cost is checked.
            Case AGEControls.ComparaData(F.Controls("dFab").Text, F.Controls("dVal").Text, ">")
                Result.Msg = "Data de Fabricação deve menor igual a data de validade"
            Case CDec(F.Controls("PrecoCusto").Text) = 0
                Result.Msg = "Preço de Custo deve ser maior que Zero"
            Case Else
                Dim dgr As DataGridViewRow = FGrade.CurrentRow
                ' The key values come from the bound DataRow of the current grid row, not from the
                ' edit form, so the form can change only the three edited fields.
                Dim row As DataRow = CType(dgr.DataBoundItem, DataRowView).Row
                Dim Qy As String =
                            "Update Estoque Set dFab=@dFab,dVal=@dVal,PrecoCusto=@PrecoCusto Where PVendaNr=@PVendaNr And Ano=@Ano
 And ProdutoNr=@ProdutoNr And nLote=@nLote"
                Try
                    Dim Pars As New List(Of SqlParameter)
                    Pars.Add(New SqlParameter("@PVendaNr", row("PVendaNr")))
                    Pars.Add(New SqlParameter("@Ano", row("Ano")))
                    Pars.Add(New SqlParameter("@ProdutoNr", row("ProdutoNr")))
                    Pars.Add(New SqlParameter("@nLote", row("nLote")))
                    Pars.Add(New SqlParameter("@dFab", CDate(F.Controls("dFab").Text)))
                    Pars.Add(New SqlParameter("@dVal", CDate(F.Controls("dVal").Text)))
                    Pars.Add(New SqlParameter("@PrecoCusto", CDec(F.Controls("PrecoCusto").Text)))
                    Using Cmd As New SqlCommand
                        With Cmd
                            .CommandText = Qy
                            .Connection = SQLConnect
                            .Parameters.AddRange(Pars.ToArray)
                            Result.nRow = .ExecuteNonQuery
                            ' An update that matches no row is raised as a DataException, so the
                            ' user sees the lot number instead of the generic message.
                            If Result.nRow = 0 Then
                                Throw New AGEClass.DataException($"Não foi possível editar Lote {row("nLote")}")
                            End If
                        End With
                    End Using
                    ' On success, the edited texts are copied into the bound row so the grid shows
                    ' the new values without running the query again.
                    For Each FC In {"dFab", "dVal", "PrecoCusto"}
                        row(FC) = F.Controls(FC).Text
                    Next
                Catch ax As AGEClass.DataException
                    Result.nRow = 0
                    Result.Msg = ax.Message
                Catch ex As Exception
                    Result.nRow = 0
                    Result.Msg = "Não foi possível editar lote"
                    Result.MsgLog = $"{ex.Message}{vbCr}{Qy}"
                End Try
        End Select
        If Result.Msg <> "" Then MessageBox.Show(Result.Msg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        If Not Result.MsgLog = "" Then
            AGESaveLog($"{Name}-UpdateLote", Result.Msg, Result.MsgLog)
        End If
        Return Result.nRow > 0
    End Function
    ''' <summary>
    ''' Counts purchase order items on received orders that need entry inspection and have not been
    ''' inspected yet, and warns the user when the count is above zero. SetComps calls it once when
    ''' the form opens.
    ''' </summary>
    Private Sub GetSemInspecao()
        Dim Result = (nRow:=0, Msg:="", MsgLog:="")
        Dim Qy As String = "select count(PCI.Item) Itens
                from PedidoCItem PCI Inner Join PedidoCompra PC on PCI.Serie=PC.Serie and PCI.PedidoNr=PC.PedidoNr
                Inner Join Produto PD on PD.ProdutoNr=PCI.ProdutoNr
                where not PC.DTRecebimento is null and PCI.Inspecao=1 and isnull(PCI.Inspecionado,0)=0"
        Try
            Using Cmd As New SqlCommand
                Cmd.CommandText = Qy
                Cmd.Connection = SQLConnect
                Using rd As SqlDataReader = Cmd.ExecuteReader
                    ' count() returns a single row, so the loop reads one value.
                    While rd.Read
                        Result.nRow = rd(0)
                    End While
                End Using
            End Using
            If Result.nRow > 0 Then
                Result.Msg = $"Existe(m) {Result.nRow} item(s) pendente(s) de Inspeção de Entrada"
            End If
        Catch ex As Exception
            Result.nRow = 0
            Result.Msg = "Não foi possível ler pendêcnia de Inspeção"
            Result.MsgLog = $"{ex.Message}{vbCr}{Qy}"
        End Try

        If Not Result.Msg = "" Then MessageBox.Show(Result.Msg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        If Not Result.MsgLog = "" Then AGESaveLog($"{Name}-GetSemInspecao", Result.Msg, Result.MsgLog)

    End Sub
    ''' <summary>
    ''' Sums the qnumber attribute of each TextBox or Label that has text and each checked Check
    ''' that carries one. With nAcao = 0 it returns the sum, e.g. filled controls tagged 1 and 4
    ''' give "5". Any other nAcao returns the names of those controls, each followed by a comma.
    ''' </summary>
    Private Function NumberQuery(Optional nAcao As Integer = 0) As String
        Dim SomaNumber As Double = 0
        Dim ConcatNme As String = ""

        For Each C As Control In OForm.XETag.ControlsEntry(Me.Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Label", "Check"}, "qnumber")
            Dim xe As XElement = XElement.Parse(CType(C.Tag, String))
            Select Case True
                Case TypeOf C Is System.Windows.Forms.TextBox
                    If C.Text <> "" Then
                        SomaNumber += Val(xe.@qnumber)
                        ConcatNme += C.Name & ","

                    End If
                Case TypeOf C Is System.Windows.Forms.Label
                    If C.Text <> "" Then
                        SomaNumber += Val(xe.@qnumber)
                        ConcatNme += C.Name & ","
                    End If
                Case TypeOf C Is Galdenix.Check
                    If CType(C, Galdenix.Check).Checked Then
                        SomaNumber += Val(xe.@qnumber)
                        ConcatNme += C.Name & ","
                    End If
            End Select
        Next
        ' Both IIf branches are strings, so the result is always text.
        Return CStr(IIf(nAcao = 0, CStr(SomaNumber), ConcatNme))
    End Function
    ''' <summary>
    ''' Runs the query for the view button sender and loads it into both grids. The returned tuple
    ''' carries a success flag, a message for the user and a log text, which ShowEstoque shows and
    ''' saves.
    ''' </summary>
    Private Function GetPesquisa(sender As Galdenix.Button) As (Sucesso As Boolean, Msg As String, MsgLog As String)

        ' Stops without a message when there is no database connection, leaving both texts empty.
        If Not DBSQL.Funcs.CheckConnect() Then Return (Sucesso:=False, Msg:="", MsgLog:="")
        lbCaption.Focus()
        Dim Result = (Sucesso:=False, Msg:="", MsgLog:="")
        Dim P As Panel = CType(Controls("Dialog"), Panel)
        Dim DescrVisao As String = OForm.XETag.Attribute(sender, "visao")
        Dim PrefixVisao = OForm.XETag.Attribute(sender, "prefixo")
        nPesquisa = NumberQuery(0)
        nRowSelect = 0

        Dim NameVisao As String = $"{Name} - {DescrVisao}_{nPesquisa}"

        ' Example: prefix "PX", view "Lote" and sum "5" give "PX_Lote_5". With AgrupaNr "2" and
        ' the month check set, the key becomes "2_PX_Lote_5" followed by agMes's prefix attribute.
        nPesquisa = $"{PrefixVisao}_{DescrVisao}_{nPesquisa}"
        With Controls("Dialog").Controls("Pesquisas")
            If Not .Controls("AgrupaNr").Text = "" Then
                nPesquisa = $"{ .Controls("AgrupaNr").Text}_{nPesquisa}"
            End If
            ' Select Case True takes the first checked box, so only one period prefix is added
            ' even if several boxes are checked.
            Select Case True
                Case CType(.Controls("agDia"), Galdenix.Check).Checked
                    nPesquisa &= OForm.XETag.Attribute(.Controls("agDia"), "prefixo")
                    nTempo = 1
                Case CType(.Controls("agMes"), Galdenix.Check).Checked
                    nPesquisa &= OForm.XETag.Attribute(.Controls("agMes"), "prefixo")
                    nTempo = 3
                Case CType(.Controls("agAno"), Galdenix.Check).Checked
                    nPesquisa &= OForm.XETag.Attribute(.Controls("agAno"), "prefixo")
                    nTempo = 4
            End Select
        End With
        Dim dt As New DataTable
        ' QueryModel is a lookup query with placeholders: :Consulta: becomes the form name and
        ' :Numero: the key. The returned row supplies the Query, Componentes and JSONParam columns
        ' used below.
        Using da As New SqlDataAdapter(Replace(Replace(clsQuery.QueryModel, ":Consulta:", Me.Name), ":Numero:", nPesquisa), SQLConnect)
            da.Fill(dt)
        End Using
        If dt.Rows.Count = 0 OrElse dt.Rows(0)("Query").ToString = "" Then
            Result.Msg = $"Consulta {nPesquisa}, não disponível."
            ' For the user number tested here, the missing key is also copied to the clipboard.
            If EPC.UserNr = -1000 Then
                Clipboard.Clear()
                Clipboard.SetText(nPesquisa)
            End If
            Return Result
        ElseIf DBSQL.Funcs.CheckNotSelect(dt.Rows(0)("Query").ToString) Then
            Result.Msg = "Pesquisa não permite Inserção, Edição e Exclusão."
            dt.Clear()
            Return Result
        End If
        Dim nQuery As String = dt.Rows(0)("Query").ToString
        ' abre Controles
        Dim lisControl As New List(Of Control)
        ' Componentes is a comma list of control names whose values become the SQL parameters in
        ' lisParams.
        lisControl = CreateListControl(dt.Rows(0)("Componentes").ToString)
        ' NullValueHandling.Ignore skips null values in the JSON, so the matching properties keep
        ' the value the new object was built with. ClassInit is then applied to the result.
        clsPesquisa = JsonConvert.DeserializeObject(Of AGEPesquisa)(dt.Rows(0)("JSONParam").ToString,
            New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore})
        OForm.ext.ClassInit(clsPesquisa)
        dt.Clear()
        If EPC.UserNr = -1000 Then
            TTForm.SetToolTip(HGrade, CType(clsPesquisa.layout & "-" & nPesquisa, String))
        End If
        Dim Ctrls = OForm.XETag.ControlsEntry(Me.Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Label"}, "nullvalue", {"0", "1"}, "[")
        ' Bracketed names in the header text, matched by the pattern \[([^]]+)\], are replaced
        ' with control values before the header is shown in HGrade. The query text goes through
        ' the same replacement below, using the controls that carry qnumber.
        AGEControls.ReplaceQueryPartWithControlValue(clsPesquisa.header, "\[([^]]+)\]", Ctrls)
        HGrade.Text = CType(clsPesquisa.header, String)
        Dim lisParams As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(lisControl, lisParams, False)
        ' The painting handler is removed here and added again only when colspan is above 1, so
        ' repeated queries never attach it twice.
        RemoveHandler dgHeader.CellPainting, AddressOf HeaderCellPaint
        FGrade.EnterLeave = False
        dgHeader.EnterLeave = False

        ' Unbinding first lets the rows and columns of both grids be cleared for the new layout.
        FGrade.DataSource = Nothing
        With FGrade
            .Rows.Clear()
            .Columns.Clear()
        End With
        With dgHeader
            .Rows.Clear()
            .Columns.Clear()
            .ColSpan = False
        End With
        '   Tratamento alter Relatório

        Dim nCodigo = From ctrl In Ctrls Where OForm.XETag.Attribute(ctrl, "qnumber") <> "" Select ctrl
        ' Fim
        AGEControls.ReplacePartWithControlSqlValue(nQuery, "\[([^]]+)\]", nCodigo)
        ' The chart data and chart cache are reset so charts are rebuilt from the new result.
        dsChart = New DataSet
        chartActive = ""
        dtPesquisa = New DataTable
        ' callfunction names a private method of this form that receives the prepared SQL and
        ' parameter list and must fill dtPesquisa itself, as SinglePivot does. Name matching
        ' ignores case. Without a callfunction, the query runs through DTReturn.
        If Not clsPesquisa.callfunction = "" Then
            Try
                GetType(GestaoEstoque).InvokeMember(CStr(clsPesquisa.callfunction), BindingFlags.IgnoreCase Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.InvokeMethod, Nothing, Me, {nQuery, lisParams})
            Catch ex As Exception
                Result.Msg = ex.Message
                Return Result
            End Try
        Else
            dtPesquisa = DBSQL.Funcs.DTReturn(lisParams, nQuery, Nothing)
        End If
        ' A Nothing table means the query failed. The user sees the key, the SQL is logged, and
        ' dtPesquisa is replaced by an empty table so later handlers still find one.
        If dtPesquisa Is Nothing Then
            Result.Msg = $"Consulta falhou{vbCr}Favor contatar Suporte Técnico.{vbCr}{vbCr}{nPesquisa}"
            Result.MsgLog = nQuery
            dtPesquisa = New DataTable
            Return Result
        End If
        ' When the result has an Expandir column, that column is made writable and every column
        ' nullable, so lot and operation child rows, which fill only some columns, can be
        ' inserted.
        If dtPesquisa.Columns.Contains("Expandir") Then
            dtPesquisa.Columns("Expandir").ReadOnly = False
            For Each dc As DataColumn In dtPesquisa.Columns
                dc.AllowDBNull = True
            Next
        End If

        ' Shows the result panel named in the button's tag and hides the others. Every toolbar
        ' button is disabled here, and ActiveBotoeira re-enables the allowed ones only when rows
        ' came back.
        Dim Botoeira As Panel = ShowPanelForm(sender)
        For Each BtX As Galdenix.Button In Botoeira.Controls("Botoeira").Controls.OfType(Of Galdenix.Button)
            BtX.Enabled = False
        Next
        FGrade.DataSource = dtPesquisa
        OGrid.Funcs.XERowColumns(FGrade, clsPesquisa.layout, 0, 0)
        ' Populando Header
        For Each col As DataGridViewColumn In FGrade.Columns.OfType(Of DataGridViewColumn).OrderBy(Function(gc) gc.DisplayIndex)
            ' Header columns are cloned from the data grid in display order so both grids line up.
            ' They are read-only and unsortable because they only show totals.
            dgHeader.Columns.Add(col.Clone())
            dgHeader.Columns(col.Name).SortMode = DataGridViewColumnSortMode.NotSortable
            dgHeader.Columns(col.Name).ReadOnly = True
        Next
        ' Adds rowtotal empty rows to the header grid. The totals call passes rowtotal - 1 as the
        ' last row index, e.g. rowtotal 2 covers rows 0 and 1.
        For i = 1 To clsPesquisa.rowtotal
            dgHeader.Rows.Add()
        Next
        ' callpopafter is a comma list of private methods called with no arguments. An exception
        ' from them is shown. When it is set, the static totals below are skipped, so such a
        ' method must fill the header rows itself (LiberaCols does).
        If Not clsPesquisa.callpopafter = "" Then
            ' The first method that fails stops the rest of the list. Reflection wraps the thrown
            ' exception, so its inner message is the one shown.
            Dim arrF() As String = clsPesquisa.callpopafter.Split(",")
            Try
                For Each sk As String In arrF
                    GetType(GestaoEstoque).InvokeMember(sk, BindingFlags.IgnoreCase Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.InvokeMethod, Nothing, Me, {})
                Next
            Catch ex As Exception
                MessageBox.Show(If(ex.InnerException, ex).Message, "Chamadas de Funções", MessageBoxButtons.OK, MessageBoxIcon.None)
            End Try
        Else
            ' Cabeçalho estático
            If clsPesquisa.rowtotal > 0 Then
                OGrid.Funcs.SumRowsCols(dgHeader, dtPesquisa, clsPesquisa.rowtotal - 1)
            End If
        End If
        dgHeader.EnterLeave = True
        FGrade.EnterLeave = True
        If clsPesquisa.changecols IsNot Nothing Then
            ' Colunas com largura alterada
            If clsPesquisa.changecols.Count > 0 Then
                Dim nLargura As Integer = 0
                ' changecols is a flat list of name and width pairs. For example, {"Produto", 40,
                ' "Qtde", -10} widens Produto by 40 and narrows Qtde by 10 in both grids.
                For dgv = 0 To clsPesquisa.changecols.Count - 1 Step 2
                    nLargura = clsPesquisa.changecols(dgv + 1)
                    FGrade.Columns(clsPesquisa.changecols(dgv)).Width += nLargura
                    dgHeader.Columns(clsPesquisa.changecols(dgv)).Width += nLargura
                Next
            End If
        End If

        If Not String.IsNullOrEmpty(clsPesquisa.novisible) Then
            ' novisible is a comma list of columns to hide in both grids; each name must exist in
            ' the layout.
            Dim lisNovisible() As String = clsPesquisa.novisible.Split(",")
            Dim nTots As Integer = lisNovisible.Count - 1
            For nRow As Integer = 0 To nTots
                FGrade.Columns(lisNovisible(nRow)).Visible = False
                dgHeader.Columns(lisNovisible(nRow)).Visible = False
            Next
        End If
        Controls("ChartGroup").Text = clsPesquisa.chart
        ' fixedcol is frozen in both grids so it stays in view. It is also the column after which
        ' HeaderCellPaint starts merging headers.
        dgHeader.Columns(clsPesquisa.fixedcol).Frozen = True
        FGrade.Columns(clsPesquisa.fixedcol).Frozen = True
        ' X tells whether the result has rows. It enables the Tools panel and decides where focus
        ' lands: on the first data row, or on the header grid when the result is empty.
        Dim X As Boolean = dtPesquisa.Rows.Count > 0
        Botoeira.Controls("Tools").Enabled = X
        If clsPesquisa.colspan > 1 Then
            AddHandler dgHeader.CellPainting, AddressOf HeaderCellPaint
        End If
        If X Then
            FGrade.CurrentCell = FGrade(FGrade.FirstDisplayedCell.ColumnIndex, 0)
            DG_LostFocus(dgHeader, EventArgs.Empty)
            ' GoFocus receives the handle, as text, of the grid that should take focus after the
            ' button action.
            sender.GoFocus = FGrade.Handle.ToString
            ActiveBotoeira(CType(Botoeira.Controls("Botoeira"), Panel))
        Else
            dgHeader.CurrentCell = dgHeader.Item(dgHeader.FirstDisplayedCell.ColumnIndex, 0)
            dgHeader.LeaveCell = True
            sender.GoFocus = dgHeader.Handle.ToString
        End If
        ' The starting width of colresize is stored so dgDadosColResize can later shrink it by the
        ' scrollbar width and widen it back when the bar hides.
        clsPesquisa.wcolresize = FGrade.Columns(clsPesquisa.colresize).Width
        AjustedgHeader()
        curVisao = sender
        Result.Sucesso = True
        Return Result
    End Function
    ''' <summary>
    ''' Finds each comma-separated name anywhere in the form's control tree. Names with no control
    ''' are skipped, and an empty string gives an empty list.
    ''' </summary>
    Private Function CreateListControl(ByVal Ctrs As String) As List(Of Control)
        Dim lisCtrl As New List(Of Control)
        If Not Ctrs = "" Then
            Dim arrCtr As String() = Ctrs.Split(CChar(","))
            For Each sk As String In arrCtr
                Dim curCtr As Control = Me.Controls.Find(sk, True).FirstOrDefault
                If curCtr IsNot Nothing Then lisCtrl.Add(curCtr)
            Next
        End If
        Return lisCtrl
    End Function
    Private Function ShowPanelForm(sender As Control) As Panel
        ' The sender's tag XML names the panel to show in its active attribute and lists the
        ' panels to hide as attribute names of its Deactive child. For example, <x
        ' active="Result"><Deactive Dialog="" /></x> shows Result and hides Dialog.
        Dim xe As New XElement(XElement.Parse(sender.Tag.ToString))
        Dim Active As Panel = CType(Controls(CType(xe.@active, String)), Panel)
        Active.Visible = True
        Dim xeDeact As New XElement(xe.Element("Deactive"))
        For Each sk In xeDeact.Attributes
            Controls(sk.Name.ToString).Visible = False
        Next
        Return Active
    End Function
    Private Sub ResetPanels(sender As Control)
        ' Reads the same tag layout as ShowPanelForm, but hides the active panel as well.
        Dim xe As New XElement(XElement.Parse(sender.Tag.ToString))
        Dim Active As Panel = CType(Controls(CType(xe.@active, String)), Panel)
        Active.Visible = False
        Dim xeDeact As New XElement(xe.Element("Deactive"))
        For Each sk In xeDeact.Attributes
            Controls(sk.Name.ToString).Visible = False
        Next
    End Sub
    Private Sub ActiveBotoeira(Botoeira As Panel)
        ' botoeira is a comma list of toolbar button names; leading commas are trimmed before the
        ' split. A button is enabled from the access row column of the same name when that column
        ' exists, and is enabled anyway when it does not. Names with no matching button are
        ' ignored.
        If Not clsPesquisa.botoeira = "" Then
            clsPesquisa.botoeira = clsPesquisa.botoeira.TrimStart(",")
            Dim arrButtons() As String = clsPesquisa.botoeira.Split(",")
            For Each sk As String In arrButtons
                Dim cBot As Control = Botoeira.Controls.Find(sk, False).FirstOrDefault
                If cBot IsNot Nothing Then
                    If drAcesso.Table.Columns.Contains(cBot.Name) Then
                        cBot.Enabled = CType(drAcesso(cBot.Name), Boolean)
                    Else
                        cBot.Enabled = True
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
    ''' Toggles a filter on the current cell. With no filter set, it keeps the rows whose column
    ''' compares to the cell value using the operator typed in Operador. With a filter active, it
    ''' clears the filter and returns to the row that was current when the filter was set.
    ''' </summary>
    Private Function FilterTable(sender As Galdenix.Button) As Boolean
        If FGrade.CurrentCell Is Nothing Then Return False
        Dim qFilter As String = Controls("Operador").Text
        With FGrade
            .EnterLeave = False
            Dim Expression As String = ""
            Dim nRow As Integer = 0
            Dim pSearch As String = ""
            Dim dgr As DataGridViewRow = .Rows(.CurrentCell.RowIndex)
            Dim nCol As Integer = .CurrentCell.ColumnIndex
            If dtPesquisa.DefaultView.RowFilter = "" Then
                pSearch = $"{ .Columns(nCol).HeaderText.Replace(vbCr, "")}{qFilter}{dgr.Cells(nCol).FormattedValue}"
                ' Empty cells: text columns accept only = and <>, where = also matches empty
                ' strings, while other types filter on Is Null or Not Is Null. Any other operator
                ' on a text column returns False.
                If IsDBNull(dgr.Cells(nCol).Value) Then
                    Select Case .Columns(nCol).ValueType
                        Case GetType(String)
                            If qFilter = "=" Or qFilter = "<>" Then
                                Expression = If(qFilter = "=", .CurrentCell.OwningColumn.Name & "='' or " & .CurrentCell.OwningColumn.Name & " Is Null", .CurrentCell.OwningColumn.Name & "<>''")
                                pSearch &= " - Vazio"
                            Else
                                Return False
                            End If
                        Case Else
                            pSearch = .Columns(nCol).HeaderText.Replace(vbCr, "") & qFilter & "Vazio"
                            If qFilter = "<>" Then
                                Expression = "Not " & .CurrentCell.OwningColumn.Name & " Is Null"
                            Else
                                Expression = .CurrentCell.OwningColumn.Name & " Is Null"
                            End If
                    End Select
                Else
                    Select Case .Columns(nCol).ValueType
                        Case GetType(Decimal), GetType(Double), GetType(Integer)
                            ' Numeric columns are compared as System.Decimal on both sides, with
                            ' the displayed value passed through DBNumber first. For example,
                            ' operator ">" on Qtde gives
                            ' Convert(Qtde,System.Decimal)>Convert(value,System.Decimal).
                            Expression = "Convert(" & .CurrentCell.OwningColumn.Name & ",System.Decimal)" & qFilter & "Convert(" & Aplicacao.DBNumber(.CurrentCell.FormattedValue) & ",System.Decimal)"
                        Case GetType(String)
                            If qFilter = "=" Or qFilter = "<>" Then
                                ' Single quotes in the value are doubled, so a value like D'Agua
                                ' stays one literal in the filter expression.
                                Expression = .CurrentCell.OwningColumn.Name & qFilter & "'" & .CurrentCell.Value.ToString.Replace("'", "''") & "'"
                            Else
                                Return False
                            End If
                        Case Else
                            Expression = .CurrentCell.OwningColumn.Name & qFilter & "'" & .CurrentCell.Value.ToString.Replace("'", "''") & "'"
                    End Select
                    Expression = Expression
                End If
                ' The caption shows the header plus the filter text, with True and False shown as
                ' Sim and Não for boolean columns.
                HGrade.Text = CType(clsPesquisa.header, String) & " - " & pSearch.Replace("True", "Sim").Replace("False", "Não")
                nRowSelect = .CurrentRow.Index
                dtPesquisa.DefaultView.RowFilter = Expression
            Else
                dtPesquisa.DefaultView.RowFilter = ""
                HGrade.Text = CType(clsPesquisa.header, String)
                ' When the filter is cleared, the remembered row is used. When a filter is set,
                ' nRow stays 0, the first matching row.
                nRow = nRowSelect
            End If
            If .Rows.Count > 0 Then
                ' The colresize width is refreshed because the vertical scrollbar can appear or
                ' disappear when the row count changes.
                If Not String.IsNullOrEmpty(CType(clsPesquisa.colresize, String)) Then
                    ChangedgHeaderBorder()
                    dgDadosColResize()

                End If
                .CurrentCell = FGrade(nCol, nRow)
                .CurrentCell.Selected = True
                .Focus()
                .LeaveCell = True
            Else
                .Focus()
            End If
        End With
        ' While a filter is active, totals are recomputed from the visible rows only, through
        ' ToTable on the filtered view.
        If clsPesquisa.rowtotal > 0 Then
            If dtPesquisa.DefaultView.RowFilter = "" Then
                OGrid.Funcs.SumRowsCols(dgHeader, dtPesquisa, clsPesquisa.rowtotal - 1)
            Else
                OGrid.Funcs.SumRowsCols(dgHeader, dtPesquisa.DefaultView.ToTable, clsPesquisa.rowtotal - 1)
            End If
        End If
        Return True
    End Function
    Private Function OrderTable(sender As Galdenix.Button) As Boolean

        ' The button tag gives the direction text in defaultvalue and names its partner sort
        ' button in friend. The partner's tooltip is cleared, so only the last button used shows
        ' the sort.
        Dim Direcao = OForm.XETag.Attribute(sender, "defaultvalue")
        Dim F = OForm.XETag.Attribute(sender, "friend")
        Dim S As String = SortTable(Direcao)
        TTForm.SetToolTip(sender, S)
        TTForm.SetToolTip(sender.Parent.Controls(F), "")
        Return True
    End Function
    ''' <summary>
    ''' Sorts the view on the current column, followed by xorder as a tie-breaker; xorder is
    ''' expected to start with a comma. For example, column Produto, direction " DESC" and xorder
    ''' ",nLote" give "Produto DESC,nLote". Returns the tooltip text, which leaves out xorder when
    ''' the sorted column is xorder's own column.
    ''' </summary>
    Private Function SortTable(Direcao As String) As String
        Dim pSort As String = ""
        With FGrade
            .EnterLeave = False
            Dim nRow As Integer = CType(.CurrentCell.RowIndex, Integer)
            Dim nCol As Integer = .CurrentCell.ColumnIndex
            dtPesquisa.DefaultView.Sort = .Columns(nCol).Name & Direcao & clsPesquisa.xorder.ToString
            If "," & .Columns(nCol).Name.ToLower = clsPesquisa.xorder.ToString.ToLower Then
                pSort = .Columns(nCol).HeaderText.Replace(vbCr, "")
            Else
                pSort = .Columns(nCol).HeaderText.Replace(vbCr, "") & clsPesquisa.xorder.ToString
            End If

            ' The current cell is set again after sorting so focus stays at the same row position
            ' and column.
            .CurrentCell = FGrade(nCol, nRow)
            .Focus()
            .LeaveCell = True
        End With
        Return pSort
    End Function
    Private Function ShowAgrupar(sender As Control) As Boolean
        ' Lists the controls that ControlsEntry selects for the notify attribute and this sender's
        ' relation value, as caption and anumber pairs for the browse. They are ordered by their
        ' container's tab index, then their own; controls with no parent sort last. Returns
        ' whether a row was chosen.
        Dim svTags As String = OForm.XETag.Attribute(sender, "relation")
        Dim lisCt As IEnumerable(Of Control) = OForm.XETag.ControlsEntry(Me.Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Label"}, "notify", {svTags}, "[")
        Dim DTagrupar As New DataTable
        With DTagrupar
            .Columns.Add("Agrupa", GetType(String))
            .Columns.Add("AgrupaNr", GetType(String))
        End With
        Dim listTables As List(Of Control) = lisCt.OrderBy(Function(ctrl) If(ctrl.Parent IsNot Nothing, ctrl.Parent.TabIndex, Integer.MaxValue)).ThenBy(Function(ctrl) ctrl.TabIndex).ToList()
        For Each lkp As Control In listTables
            DTagrupar.Rows.Add({OForm.XETag.Caption(lkp), OForm.XETag.Attribute(lkp, "anumber")})
        Next
        Dim xeBrw As New XElement(XElement.Parse(CStr(CType(Controls("GridStyle"), System.Windows.Forms.Label).Tag)))
        Using Browse As New ETL.ETLBrowse With {.ShowInTaskbar = False}
            Browse.ShowBrowse(sender, xeBrw, DTagrupar)
        End Using
        DTagrupar.Clear()
        DTagrupar.Dispose()
        Dim xeForm As New XElement(XElement.Parse(Me.Tag.ToString))
        Return (xeForm.Attribute("choice").Value = "true")

    End Function
    Private Function ShowReport(sender As Galdenix.Button) As Boolean
        ' Lists the reports registered for this form and the current query key in a browse.
        ' Returns False without opening it when there are none.
        Dim QReport As String = "Select Descricao Relatorio,Report,Params From Relatorio Where Form=@Form And Path=@Path Order By Descricao"
        Dim dtRep As New DataTable
        Using dar As New SqlDataAdapter(QReport, SQLConnect)
            dar.SelectCommand.Parameters.AddWithValue("@Form", Name)
            dar.SelectCommand.Parameters.AddWithValue("@Path", nPesquisa)
            dar.Fill(dtRep)
        End Using
        If dtRep.Rows.Count = 0 Then Return False
        Dim xeBrw As New XElement(XElement.Parse(CStr(CType(Controls("GridStyle"), System.Windows.Forms.Label).Tag)))
        Using Browse As New ETL.ETLBrowse With {.ShowInTaskbar = False}
            Browse.ShowBrowse(sender, xeBrw, dtRep)
        End Using
        Dim xeForm As New XElement(XElement.Parse(Me.Tag.ToString))
        Return (xeForm.Attribute("choice").Value = "true")
    End Function
    Private Function EscReport(sender As Control, dgr As DataGridViewRow) As Boolean
        ' Passes the chosen report, its parameters and the grid caption to the report builder as
        ' one tab-separated string in argReport, then builds the report for the current grid row.
        Cursor = Cursors.WaitCursor
        AGEDeclares.Mula.argReport = $"{dgr.Cells("Report").FormattedValue}{vbTab}{dgr.Cells("Params").FormattedValue}{vbTab}{Me.Controls("Result").Controls("Tools").Controls("HGrade").Text}"
        FReport.MontarReport(Me.Controls, FGrade.CurrentRow, "", 1, "")
        FReport.Dispose()
        Cursor = Cursors.Default
        Return True
    End Function
    ''' <summary>
    ''' Entry point of a view button. The period is checked first, then GetPesquisa runs under a
    ''' wait cursor, and its message is shown and its log text, if any, saved.
    ''' </summary>
    Private Function ShowEstoque(sender As Galdenix.Button) As Boolean
        lbCaption.Focus()
        If Not VDIntervalos(sender) Then Return False
        Cursor = Cursors.WaitCursor
        Dim rtPesq = GetPesquisa(sender)
        Cursor = Cursors.Default
        If rtPesq.Msg <> "" Then MessageBox.Show(rtPesq.Msg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        If Not rtPesq.MsgLog = "" Then AGESaveLog($"{Name}-ShowEstoque", rtPesq.Msg, rtPesq.MsgLog)
        Return rtPesq.Sucesso
    End Function
    Private Function ShowDTBrowse(sender As Control) As Boolean
        ' The sender's Browse tag element holds the query name and number. The browse opens only
        ' when the query returns rows, and the choice is read back from that Browse element.
        Dim dtBrw As New DataTable
        Dim xeSQL As New XElement(XElement.Parse(sender.Tag.ToString).Element("Browse"))
        Me.GetTable(xeSQL, dtBrw)
        Dim Escolha As Boolean = dtBrw.Rows.Count > 0
        If Escolha Then
            Dim xeBrw As New XElement(XElement.Parse(CStr(CType(Controls("GridStyle"), System.Windows.Forms.Label).Tag)))
            Using Browse As New ETL.ETLBrowse With {.ShowInTaskbar = False}
                Browse.ShowBrowse(sender, xeBrw, dtBrw)
            End Using
            Dim xeForm As New XElement(XElement.Parse(sender.Tag.ToString))
            Escolha = (xeForm.Element("Browse").Attribute("choice").Value = "true")
        End If
        dtBrw.Clear()
        dtBrw.Dispose()
        Return Escolha
    End Function
    Private Function EscChart(sender As Control, dgr As DataGridViewRow) As Boolean
        ' Builds the chart whose XML name is in the selected row's XMLChart column, using the
        ' cmdChart button's tag to choose which panels to show and hide.
        Cursor = Cursors.WaitCursor
        IChart(CType(Controls("Result").Controls("Botoeira").Controls("cmdChart"), Galdenix.Button), CType(dgr.Cells("XMLChart").FormattedValue, String))
        Cursor = Cursors.Default
        Return True
    End Function
    ''' <summary>
    ''' Shows the chart dialog and builds its charts from the XML named XMLChart. Each child element
    ''' names a Chart control, which is cleared, given the element's properties and, when the
    ''' element has a Get child, a data table. Its Title, Legend, ChartAreas and Series elements are
    ''' then passed to the AGEControls methods of the same names prefixed with Chart.
    ''' </summary>
    Private Function IChart(sender As Galdenix.Button, XMLChart As String) As Boolean
        Dim xe As New XElement(XElement.Parse(CStr(sender.Tag)))
        Dim Dialog As Panel = CType(Controls(CType(xe.@active, String)), Panel)
        Dialog.Visible = True
        Dialog.Controls("Header").Controls("HChart").Text = HGrade.Text
        Dim xeActivate = xe.Elements("Deactive")
        For Each sk As XAttribute In xeActivate.Attributes
            Controls(sk.Name.ToString).Visible = False
        Next
        ' A given chart XML is built only once per result; the panel switching above still runs
        ' every time.
        If chartActive = XMLChart Then Return True
        Dim xeDialog As XElement = OForm.Controls.OpenXElement(XMLChart, PathXML)
        If xeDialog Is Nothing Then
            Return False
        Else
            dsChart = New DataSet
            ' Holds up to four tables, one for each chart element that has a Get child.
            Dim dtChart(3) As DataTable

            Dim i As Integer = 0
            Dim im As New AGEControls
            Dim m = im.GetType
            For Each xmSerie As XElement In xeDialog.Elements
                Dim Chart As New Chart
                Chart = CType(Dialog.Controls("Charts").Controls(xmSerie.Attribute("Name").Value), Chart)
                Chart.Legends.Clear()
                Chart.Titles.Clear()
                Chart.Series.Clear()
                Chart.ChartAreas.Clear()
                OForm.Funcs.XEControlsProp(Chart, xmSerie)
                If xmSerie.Element("Get") IsNot Nothing Then
                    dtChart(i) = New DataTable
                    GetTableChart(CType(xmSerie.Element("Get"), XElement), dtChart(i))
                    ' Each table is named after its chart so the binding methods can find it in
                    ' dsChart.
                    dtChart(i).TableName = Chart.Name
                    dsChart.Tables.Add(dtChart(i))
                    i += 1
                End If

                For Each curInner As String In ({"Title", "Legend", "ChartAreas", "Series"})
                    If Not xmSerie.Element(curInner) Is Nothing Then
                        Dim xeTitle As XElement = CType(xmSerie.Element(curInner), XElement)
                        ' For example, a Legend element calls AGEControls.ChartLegend with the
                        ' element and the chart.
                        Dim xeMethod As MethodInfo = CType(m.GetMethod($"Chart{CStr(curInner)}"), MethodInfo)

                        xeMethod.Invoke(im, {xeTitle, Chart})
                    End If
                Next
                Chart.Visible = True
            Next
            chartActive = XMLChart
            Return True
        End If
    End Function
    ''' <summary>
    ''' BindChart(0) holds the X and Y column names as "X,Y", and BindChart(1) names the dsChart
    ''' table. Errors are shown with the series name and return False.
    ''' </summary>
    Private Function BindChartData(BindChart As String(), ChartSerie As Series) As Boolean
        Try
            Dim SQX As String() = BindChart(0).Split(CChar(","))
            ChartSerie.Points.DataBind(dsChart.Tables(BindChart(1)).DefaultView, SQX(0), SQX(1), Nothing)
            Return True
        Catch ax As Exception
            MessageBox.Show(ax.Message, ChartSerie.Name, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Here the table name is the last item of BindChart(0): "Mes,Total,Vendas" binds X to Mes and
    ''' Y to Total from table Vendas.
    ''' </summary>
    Private Function BindChartTable(BindChart As String(), ChartSerie As Series) As Boolean
        Try
            Dim SQX As String() = BindChart(0).Split(CChar(","))
            Dim cTable As Integer = SQX.Count - 1
            ChartSerie.Points.DataBind(dsChart.Tables(SQX(cTable)).DefaultView, SQX(0), SQX(1), Nothing)
            Return True
        Catch ex As Exception
            MessageBox.Show(ex.Message, ChartSerie.Name, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Groups a table by the SerieXY columns and adds one point to the series for each grouped
    ''' pair. When Agrupa is missing or "Soma" the Y values are summed; any other value counts them.
    ''' Order defaults to "Agrupa.ASC", and without a Table attribute the source is dtPesquisa.
    ''' </summary>
    Private Function BindChartGroupList(xe As XElement, ChartSerie As Series) As Boolean
        Try
            Dim SQX As String() = xe.Attribute("SerieXY").Value.Split(CChar(","))
            Dim gridCols As New List(Of (x As String, y As String)) From {(SQX(0), SQX(1))}
            Dim lfGroup As New List(Of (nFld As String, Valor As Object))
            Dim orderBy As String = If(xe.Attribute("Order") Is Nothing, "Agrupa.ASC", xe.@Order)
            Dim dictionaryData As List(Of (Object, List(Of (Object, Decimal))))
            If xe.Attribute("Table") Is Nothing Then
                Select Case True
                    Case xe.Attribute("Agrupa") Is Nothing
                        ' Soma
                        dictionaryData = AGE.AGETables.PopTables.SomaGrupoColunasDistintas(dtPesquisa, gridCols, lfGroup, orderBy)
                    Case xe.Attribute("Agrupa").Value = "Soma"
                        ' Soma
                        dictionaryData = AGE.AGETables.PopTables.SomaGrupoColunasDistintas(dtPesquisa, gridCols, lfGroup, orderBy)
                    Case Else
                        'Conta
                        dictionaryData = AGE.AGETables.PopTables.ContaGrupoColunasDistintas(dtPesquisa, gridCols, lfGroup, orderBy)
                End Select
            Else
                ' Table separada
                Dim dtPV As New DataTable
                ' Table has the form Method or Method.Argument and names a private method of this
                ' form that returns a DataTable. For example, "CopyRowsTable.9" calls
                ' CopyRowsTable("9") and groups the first ten rows.
                Dim DPTables = CType(xe.@Table, String).Split(CChar("."))
                Dim xeMethod As MethodInfo = CType(GetType(GestaoEstoque).GetMethod(DPTables(0), BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.IgnoreCase), MethodInfo)
                If DPTables.Count = 1 Then
                    dtPV = CType(xeMethod.Invoke(Me, CType(Nothing, Object())), DataTable)
                Else
                    dtPV = CType(xeMethod.Invoke(Me, {DPTables(1)}), DataTable)
                End If
                Select Case True
                    Case xe.Attribute("Agrupa") Is Nothing
                        ' Soma
                        dictionaryData = AGE.AGETables.PopTables.SomaGrupoColunasDistintas(dtPV, gridCols, lfGroup, orderBy)
                    Case xe.Attribute("Agrupa").Value = "Soma"
                        ' Soma
                        dictionaryData = AGE.AGETables.PopTables.SomaGrupoColunasDistintas(dtPV, gridCols, lfGroup, orderBy)
                    Case Else
                        'Conta
                        dictionaryData = AGE.AGETables.PopTables.ContaGrupoColunasDistintas(dtPV, gridCols, lfGroup, orderBy)
                End Select
                dtPV.Rows.Clear()
            End If
            For Each grupo In dictionaryData
                For Each row In grupo.Item2
                    ChartSerie.Points.AddXY(row.Item1, {row.Item2})
                Next
            Next

            Return True
        Catch ax As Exception
            MessageBox.Show(ax.Message, ChartSerie.Name, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Groups the same way as BindChartGroupList, reading from the Bindings element, but each
    ''' grouped pair becomes its own series named after its X value and styled from xeSerie.
    ''' Indexing by nSerie requires the chart to have no series before the call.
    ''' </summary>
    Private Function BindSeriesRowsGroupList(xeSerie As XElement, ChartSerie As Chart) As Boolean
        Try
            Dim xeBind As XElement = xeSerie.Element("Bindings")
            Dim SQX As String() = xeBind.Attribute("SerieXY").Value.Split(CChar(","))
            Dim gridCols As New List(Of (x As String, y As String)) From {(SQX(0), SQX(1))}
            Dim lfGroup As New List(Of (nFld As String, Valor As Object))
            Dim orderBy As String = If(xeBind.Attribute("Order") Is Nothing, "Agrupa.ASC", xeBind.@Order)
            Dim dictionaryData As List(Of (Object, List(Of (Object, Decimal))))
            If xeBind.Attribute("Table") Is Nothing Then
                Select Case True
                    Case xeBind.Attribute("Agrupa") Is Nothing
                        ' Soma
                        dictionaryData = AGE.AGETables.PopTables.SomaGrupoColunasDistintas(dtPesquisa, gridCols, lfGroup, orderBy)
                    Case xeBind.Attribute("Agrupa").Value = "Soma"
                        ' Soma
                        dictionaryData = AGE.AGETables.PopTables.SomaGrupoColunasDistintas(dtPesquisa, gridCols, lfGroup, orderBy)
                    Case Else
                        'Conta
                        dictionaryData = AGE.AGETables.PopTables.ContaGrupoColunasDistintas(dtPesquisa, gridCols, lfGroup, orderBy)
                End Select
            Else
                ' Table separada
                Dim dtPV As New DataTable
                Dim DPTables = CType(xeBind.@Table, String).Split(CChar("."))
                Dim xeMethod As MethodInfo = CType(GetType(GestaoEstoque).GetMethod(DPTables(0), BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.IgnoreCase), MethodInfo)
                If DPTables.Count = 1 Then
                    xeMethod.Invoke(Me, CType(Nothing, Object()))
                Else
                    dtPV = CType(xeMethod.Invoke(Me, {DPTables(1)}), DataTable)
                End If
                Select Case True
                    Case xeBind.Attribute("Agrupa") Is Nothing
                        ' Soma
                        dictionaryData = AGE.AGETables.PopTables.SomaGrupoColunasDistintas(dtPV, gridCols, lfGroup, orderBy)
                    Case xeBind.Attribute("Agrupa").Value = "Soma"
                        ' Soma
                        dictionaryData = AGE.AGETables.PopTables.SomaGrupoColunasDistintas(dtPV, gridCols, lfGroup, orderBy)
                    Case Else
                        'Conta
                        dictionaryData = AGE.AGETables.PopTables.ContaGrupoColunasDistintas(dtPV, gridCols, lfGroup, orderBy)
                End Select
                dtPV.Rows.Clear()
            End If
            Dim nSerie As Integer = 0
            For Each grupo In dictionaryData
                For Each row In grupo.Item2
                    ChartSerie.Series.Add(row.Item1)
                    AGEControls.XESetSerie(xeSerie, ChartSerie.Series(nSerie))
                    ChartSerie.Series(nSerie).Points.AddXY(row.Item1, {row.Item2})
                    nSerie += 1
                Next
            Next

            Return True
        Catch ax As Exception
            MessageBox.Show(ax.Message, ChartSerie.Name, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads the chart data for a Get element through GetQuery, by query name and number. :Wherex:
    ''' is replaced with WhereModelo and the shared ListParsPesquisa values are bound. An empty
    ''' query leaves the table empty.
    ''' </summary>
    Private Sub GetTableChart(e As XElement, dt As DataTable)
        dt.Rows.Clear()
        Dim qSource As String() = DBSQL.Funcs.GetQuery(Name, CType(e.@query, String), CType(e.@number, Integer))
        If qSource(0) = "" Then Exit Sub
        qSource(0) = qSource(0).Replace(":Wherex:", WhereModelo)
        Using da As New SqlDataAdapter(qSource(0), SQLConnect)
            da.SelectCommand.Parameters.AddRange(ListParsPesquisa.ToArray)
            Try
                da.Fill(dt)
            Finally
                ' Parameters are detached in Finally, even when Fill fails, because a SqlParameter
                ' cannot belong to two commands and the same objects are reused for the next
                ' chart.
                da.SelectCommand.Parameters.Clear()
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' Copies the first rows+1 rows of dtPesquisa into a table with the same schema. rows is
    ''' clamped to the last index, so rows 5 on a three-row table imports rows 0 to 2, and an empty
    ''' table imports none.
    ''' </summary>
    Private Function CopyRowsTable(rows As Object) As DataTable
        Dim dt As New DataTable
        dt = dtPesquisa.Clone
        If CInt(rows) >= dtPesquisa.Rows.Count Then rows = dtPesquisa.Rows.Count - 1
        For nx As Integer = 0 To rows
            dt.ImportRow(dtPesquisa.Rows(nx))
        Next
        Return dt
    End Function
    ''' <summary>
    ''' Runs a named query whose parameter names come from qSource(1). No data rows are passed, so
    ''' each parameter takes a control's value or DBNull.
    ''' </summary>
    Private Sub GetTable(e As XElement, dt As DataTable)
        dt.Rows.Clear()
        Dim qSource As String() = DBSQL.Funcs.GetQuery(Name, CType(e.@query, String), CType(e.@number, Integer))
        If qSource(0) = "" Then Exit Sub
        Dim ListPars = StringDataRowParameters(qSource(1), New List(Of DataRow))
        Using da As New SqlDataAdapter(qSource(0), SQLConnect)
            da.SelectCommand.Parameters.AddRange(ListPars.ToArray)
            da.Fill(dt)
            da.SelectCommand.Parameters.Clear()
        End Using
    End Sub
    Private Function StringDataRowParameters(Qry As String, Rows As List(Of DataRow)) As List(Of SqlParameter)
        Dim lisFormCtrs As New List(Of Control)
        Dim cColumns = Qry.Split(CChar(","))
        For Each cCol As String In cColumns
            Dim curControl As Control = Me.Controls.Find(cCol, True).FirstOrDefault
            If curControl IsNot Nothing Then
                lisFormCtrs.Add(curControl)
                ' Matched names are removed so the later passes do not add them a second time.
                cColumns = cColumns.Where(Function(w) w IsNot cCol).ToArray()
            End If
        Next
        Dim Pars As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(lisFormCtrs, Pars, False)
        For Each row As DataRow In Rows
            For Each cCol As String In cColumns
                If row.Table.Columns.Contains(cCol) Then
                    Pars.Add(New SqlParameter("@" & cCol, row(cCol)))
                    cColumns = cColumns.Where(Function(w) w IsNot cCol).ToArray()
                End If
            Next
        Next
        For Each cCol As String In cColumns
            Pars.Add(New SqlParameter("@" & cCol, DBNull.Value))
        Next
        Return Pars
    End Function
    ''' <summary>
    ''' Stores the named controls, attaches key, focus, scroll, column and binding handlers to both
    ''' grids, and runs the inspection warning. It must run before any query, since the grid fields
    ''' are Nothing until here.
    ''' </summary>
    Private Function SetComps() As Boolean
        SetUSer()
        lbCaption = CType(Controls("Header").Controls("Caption"), Galdenix.Label)
        brVisoes = CType(Controls("brVisoes"), System.Windows.Forms.Label)
        lineFocus = CType(Controls("LineFocus"), System.Windows.Forms.Label)
        OForm.ext.ClassInit(clsPesquisa)
        FGrade = CType(Controls.Find("dgDados", True).FirstOrDefault, MeGrid.Grid)
        dgHeader = CType(Controls.Find("dgHeader", True).FirstOrDefault, MeGrid.Grid)
        AddHandler CType(dgHeader, Control).KeyDown, AddressOf DG_KeyDown
        AddHandler CType(dgHeader, Control).LostFocus, AddressOf DG_LostFocus
        AddHandler dgHeader.ColumnAdded, AddressOf dgHeader_ColumnAdded
        Dim BarHeader As Control = CType(dgHeader, Control).Parent.Controls("BarHeader")
        BarHeader.BackColor = CType(DefaultBackColor, Color)
        Dim vscroll = CType(CType(FGrade, Control).Controls.OfType(Of VScrollBar).FirstOrDefault, VScrollBar)
        ' BarHeader is given the width of the data grid's vertical scrollbar so the header grid
        ' ends where the data columns end.
        BarHeader.Width = vscroll.Width
        BarHeader = Nothing

        GridHelper.GetSetGridSyncDown(Controls("Result"))
        AddHandler CType(FGrade, Control).KeyDown, AddressOf DG_KeyDown
        AddHandler FGrade.Scroll, AddressOf FGrade_Scroll
        AddHandler FGrade.ColumnAdded, AddressOf FGrade_ColumnAdded
        AddHandler FGrade.DataBindingComplete, AddressOf FGrade_DataBindingComplete

        HGrade = CType(Controls.Find("HGrade", True).FirstOrDefault, System.Windows.Forms.Label)
        ' HGrade's container height is saved in its defaultvalue attribute.
        OForm.XETag.SetAttribute(HGrade, "defaultvalue", CStr(HGrade.Parent.Height))
        GetSemInspecao()
        Return True

    End Function
    ''' <summary>
    ''' Remembers whether the last horizontal scroll moved right or left, for HeaderCellPaint;
    ''' vertical scrolls are ignored.
    ''' </summary>
    Private Sub FGrade_Scroll(sender As Object, e As ScrollEventArgs)
        If e.ScrollOrientation = ScrollOrientation.HorizontalScroll Then
            If e.NewValue > lastScrollValue Then
                keyDirection = Keys.Right
            ElseIf e.NewValue < lastScrollValue Then
                keyDirection = Keys.Left
            End If
            lastScrollValue = e.NewValue
        End If

    End Sub
    ''' <summary>
    ''' Clears the selection highlight when a grid loses focus. GetPesquisa also calls it directly
    ''' on the header grid after loading.
    ''' </summary>
    Private Sub DG_LostFocus(sender As Object, e As EventArgs)
        Dim dg As MeGrid.Grid = CType(sender, MeGrid.Grid)
        dg.ClearSelection()
    End Sub
    ''' <summary>
    ''' Any key pressed in either grid becomes keyDirection; only Right and Left change what
    ''' HeaderCellPaint does.
    ''' </summary>
    Private Sub DG_KeyDown(sender As Object, e As KeyEventArgs)
        keyDirection = e.KeyData
    End Sub

    Private Sub HeaderCellPaint(sender As Object, e As DataGridViewCellPaintingEventArgs)
        ' Verifica se a coluna está dentro do número de colunas com cabeçalho mesclado
        If clsPesquisa.colspan < 2 Then Exit Sub
        If e.ColumnIndex > dgHeader.Columns(clsPesquisa.fixedcol).Index Then
            ' Obtém o nome baseado na coluna atual
            Dim colName As String = dgHeader.Columns(e.ColumnIndex).Name.TrimEnd("_"c)
            Dim j As Integer = dgHeader.Columns(colName).Index
            Try
                Dim nWidth As Integer = dgHeader.GetColumnDisplayRectangle(e.ColumnIndex, True).Width
                ' When the column is only partly visible, the header grid is scrolled so the
                ' merged caption is not cut off. When the base column has scrolled out of view,
                ' the offset moves one column width in the last direction.
                If dgHeader.GetColumnDisplayRectangle(e.ColumnIndex, False).Width <> nWidth Then
                    dgHeader.HorizontalScrollingOffset -= nWidth
                Else
                    If Not dgHeader.Columns(colName).Displayed Then
                        If keyDirection = Keys.Right Then
                            dgHeader.HorizontalScrollingOffset += nWidth
                        ElseIf keyDirection = Keys.Left Then
                            dgHeader.HorizontalScrollingOffset -= nWidth
                        End If
                    End If
                End If

                Dim rect As Rectangle = dgHeader.GetCellDisplayRectangle(j, -1, True)

                Dim myColWidth As Integer = dgHeader.GetCellDisplayRectangle(e.ColumnIndex, -1, True).Width
                ' Ajusta a altura
                rect.X += 0
                rect.Y += 1
                rect.Height -= 2
                ' The width is colspan times the current column width minus one, e.g. 3 × 60 − 1 =
                ' 179 pixels.
                rect.Width = (myColWidth * clsPesquisa.colspan) - 1
                ' Calcula os retângulos de preenchimento e borda

                Dim fillRect As New Rectangle(rect.X, rect.Top, rect.Width + 1, rect.Height)

                ' Preenche o fundo e borda
                Using gridBrush As New SolidBrush(dgHeader.GridColor), backBrush As New SolidBrush(dgHeader.Columns(j).HeaderCell.Style.BackColor)
                    ' The grid colour is painted one pixel wider than the back colour, leaving a
                    ' one-pixel separator line on the right.
                    e.Graphics.FillRectangle(gridBrush, fillRect)
                    e.Graphics.FillRectangle(backBrush, rect)
                End Using
                ' Desenha o Texto
                rect.Y += 1
                Dim flg As TextFormatFlags = TextFormatFlags.WordBreak Or TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter
                TextRenderer.DrawText(e.Graphics, dgHeader.Columns(j).HeaderText, dgHeader.ColumnHeadersDefaultCellStyle.Font, rect, dgHeader.Columns(e.ColumnIndex).HeaderCell.Style.ForeColor, flg)
            Catch ex As Exception
                ' Trata as exceções de forma apropriada (se necessário)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' When the data grid shows a vertical scrollbar, BarHeader covers the header above it.
    ''' Otherwise BorderRight is shown instead, at the header's height.
    ''' </summary>
    Private Sub ChangedgHeaderBorder()
        Dim Vs As VScrollBar = CType(CType(FGrade, Control).Controls.OfType(Of VScrollBar).FirstOrDefault, VScrollBar)
        Dim barraVisible As Boolean = Vs.Visible
        With CType(dgHeader, Control).Parent
            .Controls("BarHeader").Visible = barraVisible
            .Parent.Controls("BorderRight").Height = .Height
            .Parent.Controls("BorderRight").Visible = Not barraVisible
        End With
    End Sub
    Private Sub AjustedgHeader()
        ' Sizes the header grid's container to its column header plus all its rows plus one pixel,
        ' e.g. 24 + 2 × 22 + 1 = 69 for two total rows, then refits the resizable column.
        Dim rowsH As Integer = dgHeader.ColumnHeadersHeight
        For Each row As DataGridViewRow In dgHeader.Rows
            rowsH += row.Height
        Next
        CType(dgHeader, Control).Parent.Height = rowsH + 1
        dgDadosColResize()
    End Sub
    Private Sub dgDadosColResize()
        ' Sets both grids' colresize column to its stored width, minus the scrollbar width when
        ' the bar is visible, e.g. 300 − 17 = 283, so the two grids keep the same total width
        ' whether or not the bar shows.
        Dim Vs As VScrollBar = CType(CType(FGrade, Control).Controls.OfType(Of VScrollBar).FirstOrDefault, VScrollBar)
        Dim nVisible As Integer = CInt(IIf(Vs.Visible, 1, 0))
        Dim nWidth As Integer = CInt(Vs.Width)
        FGrade.Columns(clsPesquisa.colresize).Width = clsPesquisa.wcolresize - (nVisible * nWidth)
        dgHeader.Columns(clsPesquisa.colresize).Width = FGrade.Columns(clsPesquisa.colresize).Width
    End Sub
    Private Sub FGrade_DataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs)
        ' After each binding the scrollbar may have appeared or hidden, so the header border
        ' pieces are updated with layout suspended.
        FGrade.SuspendLayout()
        ChangedgHeaderBorder()
        FGrade.ResumeLayout()
    End Sub
    Private Sub FGrade_ColumnAdded(sender As Object, e As DataGridViewColumnEventArgs)
        ' DataGridView limits the sum of all FillWeight values to 65535. At the default of 100 per
        ' column that limit is passed at 656 columns, so a weight of 1 lets wide pivot results
        ' bind.
        e.Column.FillWeight = 1
    End Sub
    Private Sub dgHeader_ColumnAdded(sender As Object, e As DataGridViewColumnEventArgs)
        e.Column.FillWeight = 1
    End Sub
    Private Sub dgHeader_LostFocus(sender As Object, e As EventArgs)
        dgHeader.ClearSelection()
    End Sub
    ' Rotinas de Lote
    Private Function VDIntervalos(sender As Galdenix.Button) As Boolean
        ' Returns True when the query may run. With no period check marked, the dates are not
        ' checked at all. Otherwise De and Ate are required and must be in order; day grouping
        ' allows at most 180 days and month grouping at most 60 months, counted by month
        ' boundaries, so 31 Jan to 1 Feb is one. Focus goes to the date field at fault, or to the
        ' data grid when all is valid.
        With Controls("Dialog").Controls("Pesquisas")
            Dim listAgrupa As New List(Of Galdenix.Check) From {CType(.Controls("agDia"), Galdenix.Check), CType(.Controls("agMes"), Galdenix.Check), CType(.Controls("agAno"), Galdenix.Check)}
            Dim nOK As Boolean = listAgrupa.All(Function(x) Not x.Checked)
            ' Check Wrong
            Dim chkWrong As Boolean = False
            Dim hCtrl = FGrade.Handle
            Select Case True
                Case nOK  ' Nenhum marcado
                    chkWrong = True
                Case .Controls("De").Text = ""
                    MessageBox.Show("Necessário informar período inicial", Me.Text, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
                    hCtrl = .Controls("De").Handle
                Case .Controls("Ate").Text = ""
                    MessageBox.Show("Necessário informar período final", Me.Text, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
                    hCtrl = .Controls("Ate").Handle
                Case DateDiff("d", CDate(.Controls("De").Text), CDate(.Controls("Ate").Text)) < 0 'Inicial maior Final
                    MessageBox.Show("Data Final dever maior ou igual a inicial.", Me.Text, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
                    hCtrl = .Controls("De").Handle
                Case CType(.Controls("agDia"), Galdenix.Check).Checked
                    If DateDiff("d", CDate(.Controls("De").Text), CDate(.Controls("Ate").Text)) > 180 Then
                        MessageBox.Show("Limite de dias = 180", Me.Text, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
                        hCtrl = .Controls("De").Handle
                    Else
                        chkWrong = True
                    End If
                Case CType(.Controls("agMes"), Galdenix.Check).Checked
                    If DateDiff("m", CDate(.Controls("De").Text), CDate(.Controls("ate").Text)) > 60 Then
                        MessageBox.Show("Limite de meses = 60", Me.Text, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
                        hCtrl = .Controls("De").Handle
                    Else
                        chkWrong = True
                    End If
                Case Else
                    chkWrong = True
            End Select
            Control.FromHandle(hCtrl).Focus()
            Return chkWrong
        End With
    End Function
    ''' <summary>
    ''' Expands or collapses lot rows under a product row, depending on whether the clicked cell
    ''' shows "+" or "-". Nothing happens while a sort or filter is active, since BoomAddRows and
    ''' RemoveLote use the grid row index as the table position, which only matches on the unsorted,
    ''' unfiltered view. Tools stays disabled while rows are expanded.
    ''' </summary>
    Private Sub IBoomLote(curCell As DataGridViewCell)
        If dtPesquisa.Rows.Count = 0 Then Exit Sub
        If dtPesquisa.DefaultView.Sort <> "" Or dtPesquisa.DefaultView.RowFilter <> "" Then Exit Sub
        Select Case True
            Case curCell.FormattedValue = "+"
                Me.Controls("Result").Controls("Tools").Enabled = False
                BoomLote(curCell)
            Case curCell.FormattedValue = "-"
                Me.Controls("Result").Controls("Tools").Enabled = True
                RemoveLote(curCell, "ProdutoNr")
        End Select
    End Sub
    Private Sub IBoomLoteF(curCell As DataGridViewCell)
        If dtPesquisa.Rows.Count = 0 Then Exit Sub
        If dtPesquisa.DefaultView.Sort <> "" Or dtPesquisa.DefaultView.RowFilter <> "" Then Exit Sub
        ' Expansion is refused while the first column is read-only; LiberaCols clears read-only on
        ' every column.
        If dtPesquisa.Columns(0).ReadOnly Then Exit Sub
        Select Case True
            Case curCell.FormattedValue = "+"
                Me.Controls("Result").Controls("Tools").Enabled = False
                BoomLoteF(curCell)
            Case curCell.FormattedValue = "-"
                Me.Controls("Result").Controls("Tools").Enabled = True
        End Select
    End Sub
    Private Sub IBoomOP(curCell As DataGridViewCell)
        If dtPesquisa.Rows.Count = 0 Then Exit Sub
        If dtPesquisa.DefaultView.Sort <> "" Or dtPesquisa.DefaultView.RowFilter <> "" Then Exit Sub
        If dtPesquisa.Columns(0).ReadOnly Then Exit Sub
        Select Case True
            Case curCell.FormattedValue = "+"
                Me.Controls("Result").Controls("Tools").Enabled = False
                BoomOP(curCell)
            Case curCell.FormattedValue = "-"
                Me.Controls("Result").Controls("Tools").Enabled = True
                RemoveLote(curCell, "Operacao")
        End Select
    End Sub
    ''' <summary>
    ''' Runs the child query and inserts each returned row into dtPesquisa after the clicked row,
    ''' copying only the columns both tables share. The current row is tinted with the header colour
    ''' and the clicked cell set to "-". Nothing changes when the query returns no rows.
    ''' </summary>
    Private Sub BoomAddRows(curCell As DataGridViewCell, query As String, Optional Pars As List(Of SqlParameter) = Nothing)
        Dim dtAdd As New DataTable
        Using da As New SqlDataAdapter(query, SQLConnect)
            If Pars IsNot Nothing Then da.SelectCommand.Parameters.AddRange(Pars.ToArray)
            da.Fill(dtAdd)
        End Using
        If dtAdd.Rows.Count = 0 Then Exit Sub
        Dim nRow As Integer = curCell.RowIndex
        curCell.DataGridView.CurrentRow.DefaultCellStyle.BackColor = curCell.DataGridView.ColumnHeadersDefaultCellStyle.BackColor
        curCell.Value = "-"
        ' Every child is inserted at this same index, so each new row pushes the previous one down
        ' and the children end up in reverse query order. For example, lots read as C, B, A appear
        ' as A, B, C.
        nRow += 1
        For Each rw As DataRow In dtAdd.Rows
            Dim nRows As DataRow = dtPesquisa.NewRow
            For Each dc As DataColumn In dtAdd.Columns
                If dtPesquisa.Columns.Contains(dc.ColumnName) Then
                    nRows(dc.ColumnName) = rw(dc.ColumnName)
                End If
            Next
            dtPesquisa.Rows.InsertAt(nRows, nRow)
        Next
        ChangedgHeaderBorder()
        dgDadosColResize()
    End Sub
    Private Sub BoomLote(curCell As DataGridViewCell)
        ' Child rows are the lots of the clicked product with Ano 0, optionally limited to the
        ' header's PVendaNr and LocalNr. ProdutoNr is returned as NULL, so RemoveLote can tell
        ' where the children end.
        Dim strCodProdOP As String = ""
        With Controls("Header")
            If .Controls("PVendaNr").Text <> "" Then strCodProdOP &= " and PVendaNr=" & Aplicacao.DBNumber(.Controls("PVendaNr").Text)
            If .Controls("LocalNr").Text <> "" Then strCodProdOP &= " and LocalNr=" & Aplicacao.DBNumber(.Controls("LocalNr").Text)
        End With
        Dim Query As String = $"Select NULL ProdutoNr,nLote,iif(nlote='',NULL,max(precocusto)) precocusto,Sum(EstoqueFisico) EstoqueFisico 
From Estoque Where Ano=0 And ProdutoNr=@ProdutoNr{strCodProdOP} group by ProdutoNr,nLote Order By nLote Desc"
        Dim Pars As New List(Of SqlParameter)
        Pars.Add(New SqlParameter("@ProdutoNr", curCell.DataGridView.CurrentRow.Cells("ProdutoNr").Value))
        BoomAddRows(curCell, Query, Pars)
    End Sub
    Private Sub BoomLoteF(curCell As DataGridViewCell)
    End Sub
    Private Sub BoomOP(curCell As DataGridViewCell)
        ' Lists the sales documents for the row's shipment series and number and for the product
        ' typed in the Produtos dialog. When the row has a lot, quantities come from PedidoLote
        ' for that lot; otherwise they come from the order items.
        Dim strCodProdOP As String = ""
        Dim ProdutoNr As Decimal
        Dim qRecurso As String = ""

        With Controls("Dialog").Controls("Produtos")
            ProdutoNr = CDec(.Controls("ProdutoNr").Text)
        End With

        qRecurso = "group by PV.ComprovanteTP, PV.ComprovanteSerie, PV.ComprovanteNr, PVI.ProdutoNr, PVI.nLote
 Order by PV.ComprovanteTP, PV.ComprovanteSerie, PV.ComprovanteNr Desc"
        Dim dgrx As DataGridViewRow = FGrade.CurrentRow
        Dim nQuery As String
        Dim Pars As New List(Of SqlParameter)
        Pars.Add(New SqlParameter("@ComprovanteSerie", dgrx.Cells("ComprovanteSerie").FormattedValue))
        Pars.Add(New SqlParameter("@ProdutoNr", ProdutoNr))
        If dgrx.Cells("nLote").FormattedValue = "" Then
            nQuery = $"select max(CP.Comprovante) Comprovante,PV.ComprovanteSerie,PV.ComprovanteNr,Sum(PVI.Qtde) Qtde,
Sum(PVI.Qtde*PVI.PrecoVendido) Valor, 'P.V. ' + max(PV.Serie) + '  ' + convert(varchar(10),max(PV.PedidoNr)) Referencia
 From PedidoVItem PVI inner Join PedidoVenda PV on PVI.Serie=PV.Serie And PVI.PedidoNr=PV.PedidoNr
 Inner Join Comprovantes CP on CP.ComprovanteTP=PV.ComprovanteTP
 where PV.SerieOEmbarque=@ComprovanteSerie And PV.OEmbarque={Aplicacao.DBNumber(dgrx.Cells("ComprovanteNr").FormattedValue)}
 And PVI.ProdutoNr =@ProdutoNr {qRecurso}"
        Else
            nQuery = $"select max(CP.Comprovante) Comprovante,PV.ComprovanteSerie,PV.ComprovanteNr,Sum(PL.Qtde) Qtde,
Sum(PL.Qtde*PVI.PrecoVendido) Valor, 'P.V. ' + max(PV.Serie) + '  ' + convert(varchar(10),max(PV.PedidoNr)) Referencia
From PedidoVItem PVI inner Join PedidoVenda PV on PVI.Serie=PV.Serie And PVI.PedidoNr=PV.PedidoNr
Inner Join Comprovantes CP on CP.ComprovanteTP=PV.ComprovanteTP
Inner Join PedidoLote PL on PL.PvendaNr=PV.PVendaNr and PL.MovimentoNr=PV.MovimentoNr and PL.Serie=PV.Serie and PL.PedidoNr=PV.PedidoNr and PL.nLote=@nLote
where PV.SerieOEmbarque=@ComprovanteSerie And PV.OEmbarque={Aplicacao.DBNumber(dgrx.Cells("ComprovanteNr").FormattedValue)} And
PVI.ProdutoNr=@ProdutoNr {qRecurso}"
            Pars.Add(New SqlParameter("@nLote", dgrx.Cells("nLote").FormattedValue))
        End If
        BoomAddRows(curCell, nQuery, Pars)
    End Sub
    Private Sub RemoveLote(curCell As DataGridViewCell, col As String)
        ' Collapses an expansion. The row below is removed again and again while its col cell is
        ' empty, stopping at the next row with a value in col, and the clicked cell goes back to
        ' "+". Child rows added by BoomLote have no ProdutoNr, which marks where they end.
        Dim nRow As Integer = curCell.RowIndex + 1
        Dim nStart As Integer = nRow
        curCell.Value = "+"
        FGrade.CurrentRow.DefaultCellStyle.BackColor = FGrade.RowsDefaultCellStyle.BackColor
        ' The loop bound is read once at the start, and each removal shifts the next row into
        ' position nStart, so the index never advances.
        For x As Integer = nRow To FGrade.RowCount - 1
            If Not FGrade.Rows(nStart).Cells(col).FormattedValue = "" Then
                Exit For
            End If
            Dim dr As DataRow = CType(CType(FGrade.Rows(nStart).DataBoundItem, DataRowView).Row, DataRow)
            dtPesquisa.Rows.Remove(dr)
        Next
        ChangedgHeaderBorder()
        dgDadosColResize()
    End Sub
    Private Sub LiberaCols()
        ' Makes every result column writable and nullable, which the expansion entry points check
        ' on the first column, then fills the header totals from the full table.
        For Each dc As DataColumn In dtPesquisa.Columns
            dc.ReadOnly = False
            dc.AllowDBNull = True
        Next
        If clsPesquisa.rowtotal > 0 Then
            OGrid.Funcs.SumRowsCols(dgHeader, dtPesquisa, clsPesquisa.rowtotal - 1)
        End If
    End Sub
    ''' <summary>
    ''' Copies the current row's product, lot, dates and cost, as formatted text, into the fields of
    ''' the same names on form F. Any error, such as a missing column, returns False.
    ''' </summary>
    Private Function InfoLote(F As Form) As Boolean
        Dim Result As Boolean = True
        Try
            Dim R As DataGridViewRow = FGrade.CurrentRow
            F.Controls("Produto").Text = CType(R.Cells("Produto").FormattedValue, String)
            F.Controls("Lote").Text = CType(R.Cells("nLote").FormattedValue, String)
            F.Controls("dVal").Text = CType(R.Cells("dVal").FormattedValue, String)
            F.Controls("dFab").Text = CType(R.Cells("dFab").FormattedValue, String)
            F.Controls("PrecoCusto").Text = CType(R.Cells("PrecoCusto").FormattedValue, String)
            R = Nothing
        Catch ex As Exception
            Result = False
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Recomputes physical stock for each grid row from the sum of its movement quantities, or 0
    ''' when there are none, keyed by PVendaNr, LocalNr, ProdutoNr and nLote, then reloads the
    ''' current view. Each row is selected and scrolled into view while this runs.
    ''' </summary>
    Private Function RecalculaEstoque(sender As Galdenix.Button) As Boolean
        Dim listColumns() As String = {"PVendaNr", "ProdutoNr", "LocalNr", "nLote"}
        If Not listColumns.All(Function(X) dtPesquisa.Columns.Contains(X)) Then
            MessageBox.Show("Grade não possui todas as colunas necessárias para recálculo.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            Return False
        End If
        Dim qString As String = "update estoque set estoquefisico=isnull((select sum(qtde) from mvestoqueitem
 where ProdutoNr=estoque.ProdutoNr and PVendaNr=estoque.PVendaNr and LocalNr=estoque.LocalNr and nlote=estoque.nlote),0) 
 where PVendaNr=@PVendaNr and LocalNr=@LocalNr and ProdutoNr=@ProdutoNr and nLote=@nLote"
        Dim Result = (nRow:=0, Msg:="", MsgLog:="")
        Dim nAffect = 0
        Try
            Using Cmd As New SqlCommand
                Cmd.CommandText = qString
                Cmd.Connection = SQLConnect
                ' Rows are taken from the grid, so only the rows the current filter shows are
                ' recalculated.
                For Each r As DataGridViewRow In FGrade.Rows
                    Dim DR As DataRow = CType(r.DataBoundItem, DataRowView).Row
                    r.Selected = True
                    FGrade.FirstDisplayedScrollingRowIndex = r.Index
                    For Each cK As String In listColumns
                        Cmd.Parameters.AddWithValue($"@{cK}", DR(cK))
                    Next
                    Result.nRow = Cmd.ExecuteNonQuery()
                    ' A row that matches nothing stops the loop with a message naming its Codigo
                    ' and lot; rows already updated keep their new values.
                    If Result.nRow = 0 Then
                        Throw New AGEClass.DataException($"Não foi possível recalcular {DR("Codigo")} Lote {DR("nLote")}")
                    End If
                    ' Parameters are cleared after each row so AddWithValue does not add a second
                    ' set with the same names.
                    Cmd.Parameters.Clear()
                    nAffect += 1
                Next
            End Using
            Result.Msg = $"{nAffect} item(ns) recalculado(s) no estoque."
            GetPesquisa(curVisao)
        Catch ax As AGEClass.DataException
            Result.nRow = 0
            Result.Msg = ax.Message
        Catch ex As Exception
            Result.nRow = 0
            Result.Msg = "Não foi possível recalcular produto/lote"
            Result.MsgLog = $"{ex.Message}{vbCr}{qString}"
        End Try
        If Result.Msg <> "" Then MessageBox.Show(Result.Msg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        If Not Result.MsgLog = "" Then
            AGESaveLog($"{Name}-RecalculaEstoque", Result.Msg, Result.MsgLog)
        End If
        Return Result.nRow > 0
    End Function
    ''' <summary>
    ''' Recomputes the cost of manufactured products, for grid rows with Estrutura set and no lot.
    ''' The cost is component quantity times component cost plus resource quantity times resource
    ''' value, for the product's current version, rounded to 4 places. Only the ProdutoEmpresa row
    ''' with FabricadoPor=1 is updated.
    ''' </summary>
    Private Function RecalculaCusto(sender As Galdenix.Button) As Boolean
        If Not dtPesquisa.Columns.Contains("Estrutura") Then
            MessageBox.Show("Coluna Indicação de Estrutura não localizada.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            Return False
        End If
        ' For example, components 2 × 1.50 and 1 × 4.00 plus a resource of 0.5 × 10.00 give 3 + 4
        ' + 5 = 12.0000.
        Dim qString As String = "Update ProdutoEmpresa set PrecoCusto=(select round(sum(isnull(Estrutura,0.00)+isnull(Recurso,0.00)),4)
 from (select sum(PE.Qtde*(PEP.PrecoCusto)) Estrutura,0.0 Recurso 
 from produtoestru PE Inner Join Produto IT on IT.ProdutoNr=PE.ProdutoNre
 Inner Join ProdutoEmpresa PEP on PEP.ProdutoNr=IT.ProdutoNr and PEP.PVendaNr=(select PvendaNr from ProdutoEmpresa
 where ProdutoNr=@ProdutoNr and FabricadoPor=1)
 Inner join Produto PD on PD.ProdutoNr=PE.ProdutoNr
 where PE.ProdutoNr=@ProdutoNr and PE.VersaoNr=PD.VersaoNr
 Union
 select 0.0 Estrutura,sum(PC.Qtde*RC.Valor) Recurso 
 from ProdutoCusto PC Inner Join Recursos RC on RC.RecursoNr=PC.RecursoNr 
 Inner Join Produto PO on PO.ProdutoNr=PC.ProdutoNr
 where PC.ProdutoNr=@ProdutoNr and PC.VersaoNr=PO.VersaoNr) X) where ProdutoNr=@ProdutoNr and FabricadoPor=1"
        Dim listColumns() As String = {"ProdutoNr"}
        Dim Result = (nRow:=0, Msg:="", MsgLog:="")
        Dim nAffect = 0
        Try
            Using Cmd As New SqlCommand
                Cmd.CommandText = qString
                Cmd.Connection = SQLConnect
                For Each r As DataGridViewRow In FGrade.Rows
                    If Not IsDBNull(r.Cells("Estrutura").Value) AndAlso CBool(r.Cells("Estrutura").Value) AndAlso r.Cells("nLote").FormattedValue = "" Then
                        Dim DR As DataRow = CType(r.DataBoundItem, DataRowView).Row
                        r.Selected = True
                        FGrade.FirstDisplayedScrollingRowIndex = r.Index
                        For Each cK As String In listColumns
                            Cmd.Parameters.AddWithValue($"@{cK}", DR(cK))
                        Next
                        Result.nRow = Cmd.ExecuteNonQuery()
                        If Result.nRow = 0 Then
                            Throw New AGEClass.DataException($"Não foi possível recalcular custo produto {DR("Codigo")}")
                        End If
                        Cmd.Parameters.Clear()
                        nAffect += 1
                    End If
                Next
            End Using
            Result.Msg = $"{nAffect} produto(s) recalculado(s) custo"
            GetPesquisa(curVisao)
        Catch ax As AGEClass.DataException
            Result.nRow = 0
            Result.Msg = ax.Message
        Catch ex As Exception
            Result.nRow = 0
            Result.Msg = "Não foi possível recalcular custo produto"
            Result.MsgLog = $"{ex.Message}{vbCr}{qString}"
        End Try
        If Result.Msg <> "" Then MessageBox.Show(Result.Msg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        If Not Result.MsgLog = "" Then
            AGESaveLog($"{Name}-RecalculaCusto", Result.Msg, Result.MsgLog)
        End If
        Return Result.nRow > 0
    End Function
    Private Function ShowEditLote(sender As Galdenix.Button) As Boolean
        ' Opens the lot editor only when there is a current row with a non-empty nLote. After a
        ' save, the row's CustoEstoque is recomputed, e.g. 12 units at 2.50 give 30.
        Select Case True
            Case FGrade.CurrentRow Is Nothing
                Return False
            Case Not FGrade.Columns.Contains("nLote")
                Return False
            Case FGrade.CurrentRow.Cells("nLote").FormattedValue = ""
                Return False
        End Select
        Dim Edit As Boolean = ShowEditControl(sender)
        If Edit Then
            With FGrade.CurrentRow
                .Cells("CustoEstoque").Value = .Cells("EstoqueFisico").Value * .Cells("PrecoCusto").Value
            End With
        End If
        Return Edit
    End Function
    Private Function ShowEditControl(sender As Galdenix.Button) As Boolean
        ' The editor reports the outcome by setting the sender's return attribute to "true".
        Using EdiLote As New EditControl With {.ShowInTaskbar = False}
            EdiLote.ShowForm(sender, "")
        End Using
        Return (OForm.XETag.Attribute(sender, "return") = "true")
    End Function
    ''' <summary>
    ''' Fills dtPesquisa from a query whose columns after the layout span's "after" column vary,
    ''' then adds one layout column for each of them. Each is cloned from the span's first child,
    ''' with Name and Text set to the column name and HeaderAlign taken from the span's TextAlign.
    ''' Any failure sets dtPesquisa to Nothing, which GetPesquisa reports as a failed query.
    ''' </summary>
    Private Sub SinglePivot(Qry As String, Pars As List(Of SqlParameter))
        Try
            Using da As New SqlDataAdapter(Qry, SQLConnect)
                da.SelectCommand.Parameters.AddRange(Pars.ToArray)
                da.Fill(dtPesquisa)
                da.SelectCommand.Parameters.Clear()
            End Using
            Dim xeLayout As XElement = OForm.Controls.OpenXElement(CType(clsPesquisa.layout, String), PathXML)
            If xeLayout Is Nothing Then
                Throw New Exception("")
            End If
            xeSpan = New XElement(xeLayout.Element("span"))
            xeLayout.Element("span").Remove()
            Dim cSpan As Integer = dtPesquisa.Columns(CType(xeSpan.@after, String)).Ordinal + 1
            For sc As Integer = cSpan To dtPesquisa.Columns.Count - 1
                Dim xeEL As New XElement(CType(xeSpan.FirstNode, XElement))
                xeEL.SetAttributeValue("Name", $"{dtPesquisa.Columns(sc).ColumnName}")
                xeEL.SetAttributeValue("Text", $"{dtPesquisa.Columns(sc).ColumnName}")
                xeEL.SetAttributeValue("HeaderAlign", xeSpan.@TextAlign)
                xeLayout.Add(xeEL)
            Next
            ' The rebuilt layout replaces clsPesquisa.layout, so XERowColumns uses the generated
            ' columns.
            clsPesquisa.layout = xeLayout.ToString
        Catch ex As Exception
            dtPesquisa = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Writes into each row's before column the sum of the columns between after and before,
    ''' skipping nulls; e.g. Jan 5, Fev null and Mar 7 give 12. Uses the xeSpan that SinglePivot
    ''' saved.
    ''' </summary>
    Private Sub TotalPivotRows()
        Dim colS As Integer = dtPesquisa.Columns(xeSpan.Attribute("after").Value).Ordinal + 1
        Dim colF As Integer = dtPesquisa.Columns.Count - 1
        Dim colB As Integer = dtPesquisa.Columns(xeSpan.Attribute("before").Value).Ordinal - 1
        Dim colT As String = CType(xeSpan.@before, String)
        For Each row As DataRow In dtPesquisa.Rows
            Dim nCol As Integer = 0
            Dim Soma As Decimal : Soma = 0
            For nC = colS To colB
                Dim curCol As String = dtPesquisa.Columns(nC + nCol).ColumnName
                If Not row(curCol) Is DBNull.Value Then
                    Soma += row(curCol)
                End If
            Next
            row(colT) = Soma
            nCol += 1
        Next
    End Sub
    Private Function ExportExcel(sender As Galdenix.Button) As Boolean
        ' Exports both grids and the caption to the worksheet named by the current view's wks
        ' attribute; the method returns False in every case.
        Dim svWksht As String = OForm.XETag.Attribute(curVisao, "wks")
        Dim xElement As String =
            $"<Excel workbook='GestaoEstoque.xlsx' worksheet='{svWksht}' folder='{pathExcel}' >
<HeaderColor BackColor='#EBEDEF' ForeColor='#02735E' />
</Excel>"
        xeExcel = New XElement(Xml.Linq.XElement.Parse(xElement))
        If xeExcel IsNot Nothing Then
            Cursor = Cursors.WaitCursor
            AGEControls.GridHeaderDetailExcell(dgHeader, FGrade, dtPesquisa, xeExcel, HGrade.Text)
            Cursor = Cursors.Default
        End If
        Return False
    End Function
    ''' <summary>
    ''' Also reached through Alt+F4 in ProcessCmdKey.
    ''' </summary>
    Private Function MeClose(sender As Galdenix.Button) As Boolean
        Me.Close()
        Return True
    End Function
End Class
