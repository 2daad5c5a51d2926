' Shows a dashboard form whose charts are described by an XML definition named in a Dashboard
' table row, with a date range derived from that row. Load checks the form, reads the row, fills
' the "de" and "ate" dates and calls IChart. IChart sets up each chart control, fills one
' DataTable per chart through GetTable and StringDataRowParameters, and keeps the tables in
' dsChart, where BindChartData later finds them by chart name. Validation helpers share one
' ErrorProvider, and closing undoes what Load and Activated set on the MDI parent.
Imports System.ComponentModel
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Xml.Linq
Imports Galdenix
Imports LandeDor.UserControls

Public Class Dashboard

#Region "Declarations"
    ''' <summary>
    ''' Holds the per-control error messages; ExistNoticia reads them, ShowNoticia sets them and
    ''' ClearNoticia and VDActiveControl clear them.
    ''' </summary>
    Private Noticia As New ErrorProvider
    Private TTipForm As System.Windows.Forms.ToolTip
    Private dtDados As New DataTable
    Private dgDados As MeGrid.Grid
    Private drAcesso As DataRow
    Private clsAcesso As New AGEClass.Acessocls
    ''' <summary>
    ''' Shared between IChart and BindChartData: each table is named after the chart control it
    ''' feeds, and a non-empty set makes IChart reuse the charts instead of rebuilding them.
    ''' </summary>
    Private dsChart As New DataSet
#End Region

#Region "Initialize"
    ''' <summary>
    ''' Only F11 does anything, and only with a debugger attached; the other function keys passed in
    ''' here are swallowed without effect.
    ''' </summary>
    Private Sub TeclasAcao(ByVal Tecla As System.Windows.Forms.Keys)
        Dim TPRogramador As ETL.Programador
        Select Case Tecla
            Case Keys.F11
                If System.Diagnostics.Debugger.IsAttached Then
                    TPRogramador = New ETL.Programador
                    TPRogramador.Controls("DDE").Text = Me.Name & "," & Me.Name & ","
                End If
        End Select
    End Sub
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Select Case True
            ' Keys with modifiers carry extra flag bits, so Shift+F5 falls outside this range and
            ' goes to the base handler.
            Case keyData >= Keys.F1 And keyData <= Keys.F11
                TeclasAcao(keyData)
                Return True
            Case keyData = (Keys.Alt Or Keys.F4)
                ' Routes Alt+F4 through MeClose so that TextBox validation handlers are detached
                ' before the form closes.
                Call MeClose(Me.Controls("MeClose"))
                Return True
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
#End Region

#Region "Form"
    Private Sub Dashboard_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Publishes this form's window handle to the MDI parent and resets its menu buttons each
        ' time the form is activated.
        AGEMDI.DDE.Text = CInt(Me.Handle)
        MenuBotoes(0, 0, 0, 0, 0, 0)
    End Sub
    Private Sub Dashboard_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        DelFormquery(Me.Name.ToString)
        Noticia.Clear()
        Me.BackgroundImage = Nothing
        clsAcesso = Nothing
        dtDados.Rows.Clear()
        dtDados.Dispose()
        MenuBotoes(0, 0, 0, 0, 0, 0)
        ' Re-enables the header button that Load disabled, so that another dashboard can be
        ' opened.
        AGEMDI.Controls("Header").Controls("cmdDashboard").Enabled = True
        Me.Dispose()
        OForm.Funcs.ExitForm()
    End Sub

    Private Sub Dashboard_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim dt As DataTable
        ' XESeletor returning False closes the form before any query runs.
        If XESeletor(Me.Controls, Me.Name) = False Then
            Me.Close()
        Else
            Dim Qry As String = "select Dashboard,dPassado,dFuturo from Dashboard where DashboardNr=" & EPC.DashboardNr
            dt = DTReturn(Nothing, Qry, Nothing)
            ' A non-zero row count converts to True; with no matching row the form stays open with
            ' nothing loaded.
            If dt.Rows.Count Then
                AGEMDI.Controls("Header").Controls("cmdDashboard").Enabled = False
                SetUSer()
                ' dPassado is negated to go back in time, e.g. dPassado 30 and dFuturo 7 give a
                ' range from 30 days ago to 7 days ahead.
                Me.Controls("de").Text = Today.AddDays(dt.Rows(0)("dPassado") * -1)
                Me.Controls("ate").Text = Today.AddDays(dt.Rows(0)("dFuturo"))
                IChart(dt.Rows(0)("Dashboard"))
                Me.Controls("lsaldo").Text = "0,00"
            Else

            End If
        End If
    End Sub
#End Region

    Private Sub SetUSer()
        Dim CtrUser() As String = {"UsuarioNr"}
        For Each TpCtrl As String In CtrUser
            ' Stores the user number both as the tag's default value and as the visible text.
            XETag.SetAttribute(Me.Controls(TpCtrl), "defaultvalue", keyUserNr.ToString)
            Me.Controls(TpCtrl).Text = keyUserNr
        Next
    End Sub
    'FUNCS
    Private Function CheckExitForm() As Windows.Forms.Control
        If Me.ActiveControl Is Nothing Then Return Nothing
        Select Case Me.ActiveControl.GetType
            Case GetType(TextBox)
                ' Detaches validation from the focused TextBox so that closing the form does not
                ' fire its Validating and Validated handlers.
                RemoveHandler Me.ActiveControl.Validating, AddressOf TextValidating
                RemoveHandler Me.ActiveControl.Validated, AddressOf TextValidated
                Return Me.ActiveControl
            Case Else
                Return Nothing
        End Select
    End Function
#Region "Botoes"

    Private Function PanelClose(sender As Button) As Boolean
        ' Clears every control in the button's container before hiding that container.
        Call ClearControls(sender.Parent.Controls.OfType(Of Windows.Forms.Control))
        sender.Parent.Visible = False
        Return True
    End Function
    Private Function MeClose(sender As Button) As Boolean
        Try
            ' Any failure while detaching handlers is ignored so that the close always goes ahead.
            CheckExitForm()
        Catch ex As Exception
        End Try
        Me.Close()
        Return True
    End Function

#End Region

#Region "Validations"
    Private Function VDActiveControl() As Boolean
        VDActiveControl = True
        ' With no active control, or one that is not a TextBox, the result stays True.
        Select Case True
            Case Me.ActiveControl Is Nothing
            Case Me.ActiveControl.GetType = GetType(TextBox)
                VDActiveControl = OForm.Funcs.VDActiveControl(Me.ActiveControl)
                If VDActiveControl Then
                    Noticia.SetError(Me.ActiveControl, "")
                Else
                    ' On failure the text is put back to the value kept in the control's "tag"
                    ' attribute.
                    Me.ActiveControl.Text = XETag.Attribute(Me.ActiveControl, "tag")
                End If
            Case Else
        End Select
    End Function
    Private Function VDDataEntry() As Boolean
        VDDataEntry = False
        ' Cases are checked in order and stop at the first match, so the connection is checked
        ' first and pending errors last; only when all pass is True returned.
        Select Case True
            Case Not CheckConnect()
            Case Not VDActiveControl()
            Case ExistNoticia()
            Case Else
                Return True
        End Select
    End Function
    Private Shadows Sub FocusControl(sender As Control)
        Dim Txtb As Boolean = sender.GetType Is GetType(TextBox)
        Select Case True
            ' TextBoxes, and hidden or disabled controls, get focus through SetFocusFound; other
            ' controls are focused directly.
            Case Txtb, sender.Visible = False, sender.Enabled = False
                Call AGEControls.SetFocusFound(sender)
            Case Else
                sender.Focus()
        End Select
    End Sub
    Private Function ExistNoticia(Optional showmsg As Boolean = True) As Boolean
        Dim CtrErr As Control
        ExistNoticia = False
        ' Picks the first control from ControlsEntry that has a pending error message; with
        ' showmsg the message is shown and a TextBox gets focus.
        CtrErr = XETag.ControlsEntry(Me.Controls.OfType(Of Windows.Forms.Control),
                                     New List(Of Windows.Forms.Control),
                                     {"TextBox", "Label"},
                                     "nullvalue",
                                     {"0"},
                                     "[").Where(
                        Function(X) As Boolean
                            Return Noticia.GetError(X) <> ""
                        End Function).FirstOrDefault
        Select Case True
            Case CtrErr Is Nothing
            Case showmsg
                MessageBox.Show(Noticia.GetError(CtrErr), XETag.Caption(CtrErr), MessageBoxButtons.OK, MessageBoxIcon.Information)
                If TypeOf CtrErr Is TextBox Then FocusControl(CtrErr)
        End Select
        ExistNoticia = Not CtrErr Is Nothing
    End Function
    Private Sub ShowNoticia(sender As Object, msg As Object)
        Dim AlignError As String()
        ' The defaults are appended, so an empty "error" attribute gives ",3,2", trimmed to "3,2":
        ' alignment 3 (MiddleRight) and padding 2; an attribute of "1,5" gives alignment 1 and
        ' padding 5.
        Dim Align As String = XETag.Attribute(sender, "error") & ",3,2"
        AlignError = Align.TrimStart(",").Split(",")
        Noticia.SetIconAlignment(sender, Convert.ToInt32(AlignError(0)))
        Noticia.SetIconPadding(sender, Convert.ToInt32(AlignError(1)))
        Noticia.SetError(sender, msg)
    End Sub
    Private Function ClearNoticia(sender As Control) As Boolean
        Noticia.SetError(sender, "")
        Return True
    End Function
#End Region

#Region "GRID"
    Private Sub GetTable(e As XElement, dt As DataTable)
        dt.Rows.Clear()
        ' GetQuery returns the SQL text in slot 0 and a comma-separated list of parameter names in
        ' slot 1; empty SQL leaves the table cleared and unfilled.
        Dim Arr() As String = GetQuery(Me.Name, e.@query, e.@number)
        If Arr(0) = "" Then Exit Sub
        Dim Where As List(Of SqlClient.SqlParameter)
        Dim da As New SqlClient.SqlDataAdapter(Arr(0), SQLConnect)
        ' No rows are passed, so parameters come only from form controls, or from DBNull.
        Where = StringDataRowParameters(Arr(1), New List(Of DataRow))
        da.SelectCommand.Parameters.AddRange(Where.ToArray)
        da.Fill(dt)
        da.Dispose()
    End Sub
    Private Function StringDataRowParameters(Qry As String, Rows As List(Of DataRow)) As List(Of SqlClient.SqlParameter)
        Dim lCtrls As New List(Of Windows.Forms.Control)
        ' Each name is matched first to a form control, then to a column of the given rows, and
        ' any name left over becomes a DBNull parameter; e.g. "de,ate,Conta" with controls de and
        ' ate gives @Conta = DBNull.
        Dim Params() As String = Qry.Split(",")
        Dim ctrl As Windows.Forms.Control
        For Each param As String In Params
            ctrl = Me.Controls.Find(param, True).FirstOrDefault
            If ctrl Is Nothing = False Then
                lCtrls.Add(ctrl)
                ' Params is reassigned while the loop goes on over the original array; IsNot
                ' compares string references, so only this element of the split is removed.
                Params = Params.Where(Function(w) w IsNot param).ToArray
            End If
        Next
        StringDataRowParameters = New List(Of SqlClient.SqlParameter)
        ' Parameters for the matched controls are built by CtrlsParameters.
        CtrlsParameters(lCtrls, StringDataRowParameters, False)
        If Rows.Count Then
            For Each row As DataRow In Rows
                For Each param As String In Params
                    If row.Table.Columns.Contains(param) = True Then
                        ' Only the first row that has the column supplies the value, because the
                        ' name is then removed from Params.
                        StringDataRowParameters.Add(New SqlClient.SqlParameter("@" & param, row.Item(param)))
                        Params = Params.Where(Function(w) w IsNot param).ToArray
                    End If
                Next
            Next
        End If
        For Each param As String In Params
            StringDataRowParameters.Add(New SqlClient.SqlParameter("@" & param, DBNull.Value))
        Next
        Return StringDataRowParameters
    End Function
    Private Function IChart(XMLChart As String) As Boolean
        Dim PChart As Panel = Me.Controls.Find("PChart", True).FirstOrDefault
        ' Charts already built: the result panels are hidden and the chart panel is shown again
        ' with the grid header's text, without requerying.
        If dsChart.Tables.Count > 0 Then
            Me.Controls("Result").Controls("HResult").Visible = False
            Me.Controls("Result").Controls("DTResult").Visible = False
            Me.Controls("PChart").Controls("HChart").Text = Me.Controls("Result").Controls("HGrade").Text
            PChart.Visible = True
            Return True
        End If
        Dim XEChart As XElement = OForm.Controls.OpenXElement(XMLChart, ETL.Global.PathXML)
        If XEChart Is Nothing Then Return False
        dsChart = New DataSet
        Dim dtChart(3) As DataTable
        Dim NxTable As Integer = 0
        Dim cC As New AGEControls
        Dim vtype As Type = cC.GetType
        Dim Mtd As System.Reflection.MethodInfo
        ' Each child element names an existing Chart control inside PChart; that control is
        ' cleared of legends, titles, series and areas before the XML properties are applied.
        For Each Chart As XElement In XEChart.Elements
            Dim CControl As New Chart
            CControl = PChart.Controls(Chart.Attribute("Name").Value)
            CControl.Legends.Clear()
            CControl.Titles.Clear()
            CControl.Series.Clear()
            CControl.ChartAreas.Clear()
            XEControlsProp(CControl, Chart, True)
            'Extrair Demonstrativo entrada / saida / saldo e outros atributos em definição futura
            If Chart.Element("Get") Is Nothing = False Then
                dtChart(NxTable) = New DataTable
                GetTable(Chart.Element("Get"), dtChart(NxTable))
                dtChart(NxTable).TableName = CControl.Name
                dsChart.Tables.Add(dtChart(NxTable))
                NxTable += 1
            End If
            For Each elm As String In {"Title", "Legend", "ChartAreas", "Series"}
                If Chart.Element(elm) Is Nothing = False Then
                    Dim elmento As XElement = Chart.Element(elm)
                    ' Calls the AGEControls method named "Chart" plus the element name, e.g.
                    ' ChartSeries, passing the element and the chart.
                    Mtd = vtype.GetMethod(String.Format("Chart{0}", elm))
                    Call Mtd.Invoke(cC, {elmento, CControl})
                End If
            Next
            CControl.Visible = True
        Next
        PChart.BringToFront()
        PChart.Visible = True
        Return True
    End Function

    Private Function BindChartData(BindChart() As String, ChartSerie As System.Windows.Forms.DataVisualization.Charting.Series) As Boolean
        ' BindChart(0) holds "xField,yField" and BindChart(1) the dsChart table name; the points
        ' are bound to that table's default view.
        Dim Fields() As String = BindChart(0).Split(",")
        ChartSerie.Points.DataBind(dsChart.Tables(BindChart(1)).DefaultView, Fields(0), Fields(1), Nothing)
        Return True
    End Function
#End Region

End Class
