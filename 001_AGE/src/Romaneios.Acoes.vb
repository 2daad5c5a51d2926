Option Compare Binary
Option Explicit On
Option Infer Off
Imports System.Data.SqlClient
Imports System.Windows.Forms.DataVisualization.Charting
Imports LandeDor.ERP
Imports System.ServiceModel.Channels
Imports System.Net.Http
Imports Newtonsoft.Json

Partial Public Class Romaneios
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Colours PrevisaoEntrega red and adds a tooltip with the days elapsed when the date is before
    ''' today. It is skipped when the bound data has no such column, and layout is suspended while
    ''' the rows are scanned.
    ''' </summary>
    Private Sub FGrade_DataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs)
        'Rotina que marca em vermelho as previsões de entrega em atraso
        If Not FGrade.Columns.Contains("PrevisaoEntrega") Then Return
        FGrade.SuspendLayout()
        For Each dgr As DataGridViewRow In FGrade.Rows
            Dim cell As DataGridViewCell = dgr.Cells("PrevisaoEntrega")
            If cell.Value Is Nothing OrElse IsDBNull(cell.Value) Then Continue For
            Dim days As Integer = DateDiff(DateInterval.Day, CDate(dgr.Cells("PrevisaoEntrega").Value), Now)
            If cell.Value < Now.ToShortDateString Then
                cell.Style.ForeColor = Color.Red
                cell.ToolTipText = $"{days}, dias de atraso"
            End If
        Next
        FGrade.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Returns False only when the connection check fails. After that it sets the user fields and
    ''' parameters, fills the Operacao and Uso lists from codes actually used in PedidoVenda, and
    ''' fills InStatus.
    ''' </summary>
    Private Function SetComps() As Boolean
        'verificando a conexão
        If Not CheckConnect() Then Return False
        Dim Success As Boolean = True
        SetUSer()
        GetParametros()

        'Preenche Combo de Operação
        Dim CtlContainer As Control = Me.Controls("Dialog")
        ' Movement 3 is joined to the operations stored under movement 0 and labelled "Dev". The
        ' code is the two-digit movement plus the three-digit operation; for example movement 3,
        ' operation 15 gives "03015".
        Dim qry As String = "select case when PV.MovimentoNr=1 then OP.Operacao else 'Dev '+OP.Operacao end Operacao,Concat(Format(PV.MovimentoNr,'00'),Format(PV.OperacaoNr,'000')) OperacaoNr
 From PedidoVenda PV Inner Join Operacaocvp OP On OP.MovimentoNr=iif(PV.MovimentoNr=3,0,PV.MovimentoNr) And OP.OperacaoNr=PV.OperacaoNr
 Where PV.MovimentoNr In(1,3) group By PV.MovimentoNr,PV.OperacaoNr,Operacao Order By Operacao Desc"
        Dim chkVisoes As CheckedListBox = CType(CtlContainer.Controls.Find("Operacao", True).FirstOrDefault, CheckedListBox)
        Dim dt As New DataTable
        Using adapter As New SqlDataAdapter(qry, SQLConnect)
            adapter.Fill(dt)
        End Using
        chkVisoes.DataSource = dt
        chkVisoes.DisplayMember = "Operacao"
        chkVisoes.ValueMember = "OperacaoNr"
        chkVisoes.CheckOnClick = True
        chkVisoes.ClearSelected()

        ' Lists only usage codes that appear in PedidoVenda, with UsoNr padded to three digits.
        qry = "Select Uso,Format(UsoNr,'000') UsoNr From CFOPUso US Where EXISTS(select usonr from PedidoVenda PV where PV.UsoNr=US.USONr) Order By Uso"
        Dim chkUso As CheckedListBox = CType(CtlContainer.Controls.Find("Uso", True).FirstOrDefault, CheckedListBox)
        Dim dtUso As New DataTable
        Using adapterUso As New SqlDataAdapter(qry, SQLConnect)
            adapterUso.Fill(dtUso)
        End Using
        chkUso.DataSource = dtUso
        chkUso.DisplayMember = "Uso"
        chkUso.ValueMember = "UsoNr"
        chkUso.CheckOnClick = True
        chkUso.ClearSelected()

        CtlContainer.Controls("InStatus").Text = CreateInStatus()

        CtlContainer = Nothing
        'retorno da função
        Return Success
    End Function

    Private Sub InitGrade()
    End Sub

    ''' <summary>
    ''' Returns True at once when there are no orders. Otherwise it builds the Excel descriptor,
    ''' with the worksheet taken from the active view's wks attribute, and exports the header and
    ''' detail grids of the pedidos or produtos view.
    ''' </summary>
    Private Function ExportExcel(sender As Galdenix.Button) As Boolean
        If dtPedidos.Rows.Count = 0 Then Return True

        Dim wks As String = XETag.Attribute(curVisao, "wks")
        Dim xml As String = $"<Excel workbook='Romaneio.xlsx' worksheet='{wks}' folder='{pathExcel}' >
<HeaderColor BackColor='#EBEDEF' ForeColor='#02735E' />
</Excel>"

        xeExcel = New XElement(XElement.Parse(xml))
        If xeExcel Is Nothing Then Return False
        Me.Cursor = Cursors.WaitCursor
        Select Case curVisao.Name.ToLower
            Case "cmdpedidos"
                GridHeaderDetailExcell(dgHeader, FGrade, dtPedidos, xeExcel, HGrade.Text)
            Case "cmdprodutos"
                GridHeaderDetailExcell(HDGProduto, FGProduto, dtProdutos, xeExcel, HGrade.Text)
        End Select
        Me.Cursor = Cursors.Default
        Return False
    End Function

    ''' <summary>
    ''' The first matching case wins: data-entry validation (which shows its own messages), an empty
    ''' grid, then several companies. Only then is the load saved, inserting when Romaneio is blank
    ''' and editing otherwise. On success the editing panels are locked.
    ''' </summary>
    Private Function FecharCarga(sender As Galdenix.Button) As Boolean
        FecharCarga = False
        Select Case True
            Case VDDataEntry() = Not True
                Return False

            Case dtPedidos.Rows.Count = 0
                MessageBox.Show("Grade de Pedidos vazia", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)

            Case CheckEmpresa() = Not True
                MessageBox.Show("Grade de Pedidos possuí mais de uma Empresa", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)

            Case Else
                PreSerie(CType(Me.Controls("Header").Controls("RomaneioSerie"), TextBox))
                UpdPrevisao()
                Dim result As (Integer, String, String) = (0, "", "")
                If Me.Controls("Header").Controls("Romaneio").Text = "" Then
                    result = InserirForm()
                Else
                    result = EditarForm()
                End If
                FecharCarga = result.Item1 > 0
                If result.Item2 <> "" Then MessageBox.Show(result.Item2, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                If result.Item3 <> "" Then DGCodes.AGESaveLog($"{Me.Text} - FecharCarga", result.Item2, result.Item3)
                If FecharCarga Then
                    TrueRomaneio(CType(Me.Controls("Header").Controls("Romaneio"), TextBox))
                    Me.Controls("Dialog").Enabled = False
                    Me.Controls("PFooter").Enabled = False
                    Me.Controls("Result").Controls("ResPedidos").Controls("FooPedidos").Enabled = False
                End If
        End Select
    End Function

    ''' <summary>
    ''' Returns True when dgHeader has no PVendaNr column. Otherwise the PVendaNr cell in row
    ''' clsPesquisa.rowtotal − 1 must equal 1, and FecharCarga treats False as more than one
    ''' company.
    ''' </summary>
    Private Function CheckEmpresa() As Boolean
        CheckEmpresa = True
        If Not dgHeader.Columns.Contains("PVendaNr") Then Return CheckEmpresa
        CheckEmpresa = dgHeader.Rows(clsPesquisa.rowtotal - 1).Cells("PVendaNr").Value = 1
    End Function

    ''' <summary>
    ''' Only a TextBox is validated. When it fails, its text is restored from the control's "tag"
    ''' attribute.
    ''' </summary>
    Private Function VDActiveControl() As Boolean
        VDActiveControl = True
        Select Case True
            Case ActiveControl Is Nothing
            Case ActiveControl.GetType() = GetType(TextBox)
                VDActiveControl = OForm.Funcs.VDActiveControl(CType(ActiveControl, TextBox))
                If Not VDActiveControl Then ActiveControl.Text = XETag.Attribute(ActiveControl, "tag")
            Case Else
        End Select
    End Function

    ''' <summary>
    ''' Looks through the Header and PFooter text boxes selected by SelectCtrls for the first empty
    ''' one. It reports that box under its caption and moves focus to it.
    ''' </summary>
    Private Function ExistNullValue() As Boolean
        Dim Listcontrols As IEnumerable(Of Control) = SelectCtrls(Me.Controls("Header").Controls.OfType(Of TextBox).Concat(Me.Controls("PFooter").Controls.OfType(Of TextBox)), "nullvalue", True, New String() {"0"})
        Dim erro As TextBox = DirectCast(Listcontrols.Where(Function(X) X.Text = "").FirstOrDefault, TextBox)
        ExistNullValue = erro IsNot Nothing
        If ExistNullValue Then
            MessageBox.Show("Necessário informar.", XETag.Caption(erro), MessageBoxButtons.OK, MessageBoxIcon.None)
            SetFocusFound(erro)
        End If
        Return ExistNullValue
    End Function

    ''' <summary>
    ''' The connection is checked first, and the result stays False unless every check passes.
    ''' Previsao must be today or later; an earlier date shows a message and focuses the field.
    ''' </summary>
    Private Function VDDataEntry() As Boolean
        VDDataEntry = CheckConnect()
        If Not VDDataEntry Then Return VDDataEntry
        VDDataEntry = False

        Me.Controls("Header").Controls("lbCaption").Focus()
        SetUSer()
        Select Case True
            Case VDActiveControl() = Not True
                Return VDDataEntry
            Case ExistNullValue()
                Return VDDataEntry
            Case CDate(Me.Controls("PFooter").Controls("Previsao").Text) < CDate(Now.ToShortDateString)
                MessageBox.Show($"Previsão de Entrega deve maior igual a hoje({Now.ToShortDateString})", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                Me.Controls("PFooter").Controls("Previsao").Focus()
            Case Else
                VDDataEntry = True
        End Select
    End Function

    ''' <summary>
    ''' Joins the checked items into comma lists, with codes (column 1) in OperacaoNr/UsoNr and
    ''' labels (column 0) in HOperacao/HUso. Checking "03015" and "01002" gives "03015,01002"; no
    ''' checks give an empty string.
    ''' </summary>
    Private Sub AgrupaCheckListInString()
        With Me.Controls("Dialog")
            Dim wNrs, whs As String
            wNrs = "" : whs = ""
            Dim chkConjunto As CheckedListBox = CType(.Controls("Operacao"), CheckedListBox)
            For Each dr As DataRowView In chkConjunto.CheckedItems
                wNrs += $"{dr.Row(1)},"
                whs += $"{dr.Row(0)},"
            Next
            .Controls("OperacaoNr").Text = wNrs.TrimEnd(","c)
            .Controls("HOperacao").Text = whs.TrimEnd(","c)

            wNrs = "" : whs = ""
            Dim chkVisao As CheckedListBox = CType(.Controls("Uso"), CheckedListBox)
            For Each dr As DataRowView In chkVisao.CheckedItems
                wNrs += $"{dr.Row(1)},"
                whs += $"{dr.Row(0)},"
            Next
            .Controls("UsoNr").Text = wNrs.TrimEnd(","c)
            .Controls("HUso").Text = whs.TrimEnd(","c)
        End With
    End Sub

    ''' <summary>
    ''' The checked lists must be flattened before NumberQuery and GetPesquisa read them. FooPedidos
    ''' shows only for a positive query number. With data, columns become writable and only three
    ''' Botoeira buttons are re-enabled; the view is then switched to pedidos.
    ''' </summary>
    Private Function Pesquisar(sender As Galdenix.Button) As Boolean
        'monta parametros para consulta 
        AgrupaCheckListInString()
        nPesquisa = NumberQuery(0)

        'pesquisa os dados
        If Not GetPesquisa(nPesquisa) Then Return False

        'resolve a binding
        With Me.Controls("Result")

            .Controls("ResPedidos").Visible = True
            .Controls("ResPedidos").Controls("FooPedidos").Visible = nPesquisa > 0

            Dim HasData As Boolean = False
            If dtPedidos IsNot Nothing AndAlso dtPedidos.Rows.Count > 0 Then
                FGrade.CurrentCell = FGrade.FirstDisplayedCell
                sender.GoFocus = FGrade.Handle
                HasData = True
                'com resultados
                For Each Col As DataColumn In dtPedidos.Columns
                    Col.AllowDBNull = True
                    Col.ReadOnly = False
                Next
            Else
                'a pesquisa não achou nada 
                dgHeader.CurrentCell = dgHeader.FirstDisplayedCell
                sender.GoFocus = dgHeader.Handle
            End If

            'troca estado dos botões 
            For Each ctlbt As Control In .Controls("Botoeira").Controls
                ctlbt.Enabled = False
            Next
            With .Controls("Botoeira")
                .Controls("cmdPedidos").Enabled = HasData
                .Controls("OrdemEntrega").Enabled = HasData
                .Controls("cmdProdutos").Enabled = HasData
            End With
            SetbrVisoes(.Controls("Botoeira").Controls("cmdPedidos"))

        End With

        Return True
    End Function

    ''' <summary>
    ''' ETLBrowse records the user's decision in the choice attribute of sender.Tag, which is read
    ''' after the dialog closes.
    ''' </summary>
    Private Function ShowBrowse(sender As Control) As Boolean
        Dim style As New XElement(XElement.Parse(CType(Me.Controls("GridStyle"), Label).Tag))
        Dim dialog As New ETL.ETLBrowse
        dialog.ShowInTaskbar = False
        dialog.ShowBrowse(sender, style, Nothing)
        dialog.Dispose()

        Dim xe As New XElement(XElement.Parse(sender.Tag.ToString))
        Dim bvalue As String = xe.Element("Browse").Attribute("choice").Value
        Return bvalue = "true"
    End Function

    Private Function MeClose(sender As Galdenix.Button) As Boolean
        Me.Close()
        Return True
    End Function

    Private Sub SetUSer()
        With Me.Controls("Dialog")
            For Each nctrl As String In {"UsuarioNr", "UserCad", "UserAlt"}
                XETag.SetAttribute(.Controls(nctrl), "defaultvalue", keyUserNr.ToString)
                .Controls(nctrl).Text = keyUserNr.ToString
            Next
            For Each nctrl As String In {"Cadastrado", "Atualizado"}
                .Controls(nctrl).Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
            Next
        End With
    End Sub

    Private Function EscEtiqueta(sender As Control, dgr As DataGridViewRow) As Boolean
        Dim qrys As String() = dgr.Cells("Query").FormattedValue.ToString.Split(";"c)
        Dim qsql As String() = GetQuery(Me.Name, qrys(0), qrys(1))
        If qsql(0) = "" Then Return Not True
        qsql(0) = qsql(0).Replace("@EtiquetaNr", CStr(dgr.Cells("EtiquetaNr").Value))

        For Each xkey As String In qsql(1).Split(","c)
            qsql(0) = qsql(0).Replace($"@{xkey}", CStr(FGrade.SelectedRows(0).Cells(xkey).Value))
        Next
        dtEtiqueta = New DataTable()
        dtEtiqueta.Columns.Add("EtiquetaNr", GetType(String))
        dtEtiqueta.Columns.Add("Query", GetType(String))
        dtEtiqueta.Rows.Add(dgr.Cells("EtiquetaNr").FormattedValue, qsql(0))

        PrintETQ.ShowDialog(Me)
        Return True
    End Function

    ''' <summary>
    ''' Requires dtEtiqueta to have been filled by EscEtiqueta before PrintETQ opens.
    ''' </summary>
    Private Function CargaETQ(F As Form) As Boolean
        F.Controls("EtiquetaNr").Text = CStr(dtEtiqueta.Rows(0).Item("EtiquetaNr"))
        F.Controls("Query").Text = CStr(dtEtiqueta.Rows(0).Item("Query"))
        Return True
    End Function

    ''' <summary>
    ''' Requires exactly one selected row; a blank ETQVenda is sent as "%".
    ''' </summary>
    Private Function ShowEtiqueta(sender As Galdenix.Button) As Boolean
        'seleção múltipla
        If FGrade.SelectedRows.Count <> 1 Then
            Return False
        End If

        'monta parametros para consultar
        Me.Controls("ETQVenda").Text = CStr(FGrade.SelectedRows(0).Cells("ETQVenda").FormattedValue)
        If Me.Controls("ETQVenda").Text = "" Then Me.Controls("ETQVenda").Text = "%"
        Return ShowDTBrowse(sender)
    End Function

    ''' <summary>
    ''' Mula.argReport is set only for the MontarReport call and cleared afterwards, and FReport is
    ''' disposed once the report is built.
    ''' </summary>
    Private Function EscReport(sender As Control, dgr As DataGridViewRow) As Boolean
        Cursor.Current = Cursors.WaitCursor
        Mula.argReport = dgr.Cells("Report").FormattedValue & vbTab & dgr.Cells("Params").FormattedValue
        FReport.MontarReport(Me.Controls("Header").Controls, dgr, "", 1, "")
        Mula.argReport = ""
        FReport.Dispose()
        Cursor.Current = Cursors.Default
        Return True
    End Function

    ''' <summary>
    ''' The dialog opens only when the Browse query returns rows; the result then comes from the
    ''' choice attribute it writes. With no rows the result is False.
    ''' </summary>
    Private Function ShowDTBrowse(sender As Control) As Boolean
        'traz os dados 
        Dim dtview As New DataTable
        Dim xe As New XElement(XElement.Parse(sender.Tag.ToString).Element("Browse"))
        GetTable(xe, dtview)

        ShowDTBrowse = dtview.Rows.Count > 0
        If ShowDTBrowse Then
            Dim style As New XElement(XElement.Parse(CType(Me.Controls("GridStyle"), Label).Tag))
            Dim SelEQP As New ETL.ETLBrowse
            SelEQP.ShowInTaskbar = False
            SelEQP.ShowBrowse(sender, style, dtview)
            SelEQP.Dispose()
            Dim cxe As New XElement(XElement.Parse(sender.Tag.ToString))
            ShowDTBrowse = cxe.Element("Browse").Attribute("choice").Value = "true"
        End If

        dtview.Clear()
        dtview.Dispose()
    End Function

    ''' <summary>
    ''' qsel(1) lists the control names whose values become parameters. When it is exactly "Form",
    ''' :Form: is replaced with this form's name in quotes.
    ''' </summary>
    Private Sub GetTable(ByVal e As XElement, ByVal dt As DataTable)
        dt.Rows.Clear()
        Dim qsel As String() = GetQuery(Me.Name, e.@query, e.@number)
        If qsel(0) = "" Then Return

        Dim Prms As List(Of SqlParameter) = StringDataRowParameters(qsel(1))

        If qsel(1) = "Form" Then qsel(0) = qsel(0).Replace(":Form:", "'" & Me.Name & "'")

        Using adapter As New SqlDataAdapter(qsel(0), SQLConnect)
            adapter.SelectCommand.Parameters.AddRange(Prms.ToArray)
            adapter.Fill(dt)
        End Using

    End Sub

    ''' <summary>
    ''' Control names are searched through all nested controls; names with no match are skipped, so
    ''' they add no parameter.
    ''' </summary>
    Private Function StringDataRowParameters(ByVal Qry As String) As List(Of SqlParameter)
        Dim ctlsSearch As New List(Of Control)
        Dim xpK As String() = Qry.Split(","c)
        Dim ctl As Control
        For Each xKey As String In xpK
            ctl = Controls.Find(xKey, True).FirstOrDefault
            If ctl IsNot Nothing Then ctlsSearch.Add(ctl)
        Next

        'parameters
        Dim Prm As New List(Of SqlParameter)
        CtrlsParameters(ctlsSearch, Prm, False)
        Return Prm
    End Function

End Class
