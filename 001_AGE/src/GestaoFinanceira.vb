' Windows Forms screen for financial management that lets the form open only when the user has
' access and the control layout and parameters load, then wires its two grids, looks up balances
' and recalculates derived values. The grids and header label are found by name in Load, and
' CancelInput, InfoDet and ResetPesquisa use them, so those routines need Load to have finished.
' F1 to F11 are intercepted and sent to TeclasAcao. Browse dialogs and chart panels take their
' settings from XML kept in control Tag properties and report back through those properties.
' NumberQuery turns the filled search inputs into a summed code or a list of names, which
' ResetPesquisa records when a search finds nothing.
Imports MeGrid
Imports AGEClass
Imports OForm

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class GestaoFinanceira
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Window handle of the cmdChart control, taken in Load; reading Handle there creates the
    ''' handle if it does not exist yet.
    ''' </summary>
    Dim hwChart As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' Cleared by CancelInput; nothing else in this class reads or sets it.
    ''' </summary>
    Private chartActive As String = ""

    Private lastScrollValue As Integer = 0
    Private keyDirection As Keys = Keys.Right
    Private ListParsPesquisa As New List(Of System.Data.SqlClient.SqlParameter)
    Private WhereModelo As String = ""
    Private WColResize As Integer = 0
    Private HGrade As Label
    Private curVisao As Galdenix.Button
    ''' <summary>
    ''' These three come from personal parameters 4060, 4061 and 4062 in GetParametros.
    ''' </summary>
    Private nPrazoPM As Integer = 0
    Private nDIniTI As Integer = 0
    Private nDMaxTI As Integer = 0
    Private nPesquisa As String = ""
    Private dtPesquisa As New System.Data.DataTable
    Private dtSaldos As New System.Data.DataTable
    Private drAcesso As DataRow
    Private drPersonal As DataRow
    Private clsAcesso As New Acessocls
    Private TTForm As ToolTip
    Private clsPesquisa = New AGEPCobranca
    Private clsQuery As New AGEQuery
    Private FGrade As Grid
    Private dgHeader As Grid
    Private xeExcel As XElement
    ''' <summary>
    ''' ChartClose replaces this with an empty DataSet each time a chart is closed.
    ''' </summary>
    Private dsChart As New DataSet

    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'GestaoFinanceira
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.White
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(276, 141)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.ForeColor = System.Drawing.Color.Black
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "GestaoFinanceira"
        Me.Text = "Gestão Financeira"
        Me.ResumeLayout(False)

    End Sub

    Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
        Get
            Dim cp = MyBase.CreateParams
            ' Adds extended style 0x2000000 (WS_EX_COMPOSITED in Win32), which double-buffers the
            ' whole window with its child controls to reduce flicker.
            cp.ExStyle = cp.ExStyle Or &H2000000
            Return cp
        End Get
    End Property

    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        ' Select Case True runs the first Case whose condition is True.
        Select Case True
            ' Only F1 to F11 with no modifier land here, since Shift, Ctrl or Alt push the value
            ' above this range. All eleven keys are consumed here even when TeclasAcao does nothing
            ' with them, so they never reach the controls.
            Case keyData >= Keys.F1 And keyData <= Keys.F11
                TeclasAcao(keyData)
                Return True
            Case keyData = Keys.Back
                Return MyBase.ProcessCmdKey(msg, keyData)
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function

    Private Sub TeclasAcao(Tecla As Keys)
        ' Only F3 and F11 do anything here; F11 acts only while a debugger is attached.
        Select Case Tecla
            Case Keys.F3 ' CANCELA PEDIDO ATUAL
                CancelInput()
            Case Keys.F11 ' DEBUG
                If Debugger.IsAttached Then
                    Dim X As New ETL.Programador
                    X.Controls("DDE").Text = Me.Name & "," & Me.Name & ","
                End If
        End Select
    End Sub

    Private Sub FGrade_ColumnAdded(sender As Object, e As DataGridViewColumnEventArgs)
        ' DataGridView limits the total FillWeight of a grid, and the default is 100 per column,
        ' so weight 1 lets very wide generated layouts be added without hitting that limit.
        e.Column.FillWeight = 1
    End Sub

    Private Sub dgHeader_ColumnAdded(sender As Object, e As DataGridViewColumnEventArgs)
        e.Column.FillWeight = 1
    End Sub

    Private Sub dgHeader_LostFocus(sender As Object, e As EventArgs)
        dgHeader.ClearSelection()
    End Sub

    Private Sub CancelInput()
        ' Focus moves to the order-number box before the grids are emptied, so neither grid keeps
        ' focus while its rows are cleared.
        Controls("Header").Controls("PVendaNr").Focus()
        FGrade.EnterLeave = False
        dgHeader.EnterLeave = False
        OForm.ext.LoadMoment(Me, True)
        dtPesquisa.DefaultView.RowFilter = ""

        dtPesquisa.Clear()
        ' The binding is removed first because Rows.Clear throws on a data-bound DataGridView.
        FGrade.DataSource = Nothing
        FGrade.Rows.Clear()
        dgHeader.Rows.Clear()

        HGrade.Text = "Gestão Financeira"
        ' After the reset, balances and the PM and TI values are computed again, in that order, as
        ' in Load and SetComps.
        BuscaSaldo()
        CalcPM()
        CalcTI()

        With Controls("Dialog")
            CType(.Controls("cbCaixa"), Galdenix.Check).Checked = True
        End With

        chartActive = ""
    End Sub

    Private Function ShowBrowse(sender As Control) As Boolean
        ' The GridStyle label's Tag holds the XML settings for the browse window. The answer is
        ' read back from the sender's Tag after the dialog closes, and only the exact text "true"
        ' in Browse/@choice counts as a selection.
        Dim xNode As New XElement(XElement.Parse(CType(Controls("GridStyle"), Label).Tag))
        Dim ETLBrowse As New ETL.ETLBrowse
        ETLBrowse.ShowInTaskbar = False
        ETLBrowse.ShowBrowse(sender, xNode, Nothing)
        ETLBrowse.Dispose()

        Dim xeBrowse As New XElement(XElement.Parse(sender.Tag.ToString))
        Return xeBrowse.Element("Browse").Attribute("choice").Value = "true"
    End Function

    Private Function ShowSaldo(Sender As Galdenix.Button) As Boolean
        Dim xNode As New XElement(XElement.Parse(CType(Controls("GridStyle"), Label).Tag))
        Dim ETLBrowse As New ETL.ETLBrowse
        ETLBrowse.ShowInTaskbar = False
        ' Same flow as ShowBrowse, except that the dialog gets dtSaldos as its data.
        ETLBrowse.ShowBrowse(Sender, xNode, dtSaldos)
        ETLBrowse.Dispose()

        Dim xeBrowse As New XElement(XElement.Parse(Sender.Tag.ToString))
        Return xeBrowse.Element("Browse").Attribute("choice").Value = "true"
    End Function

    Private Sub InfoSaldo(dgv As Grid)

        For Each Col As DataGridViewColumn In dgv.Columns
            Col.SortMode = DataGridViewColumnSortMode.NotSortable
        Next

        ' Needs at least one row, since Rows(0) throws on an empty grid.
        dgv.Rows(0).Frozen = True

        Dim Titulo As String = "Saldo Banco(s) e Conta(s) Bancária"

        HeaderBrowse(dgv.FindForm,
                     Titulo,
                         dgv.GridColor)
    End Sub

    Private Sub InfoDet(dgv As Grid)
        Dim dtavulso As (String, String) = ("", "")

        ' DefineInicioFim gives a start and end text. With ("A", "B") the title is "A á B"; with
        ' an empty end it is just "A".
        dtavulso = DefineInicioFim()

        Dim Titulo As String = dtavulso.Item1
        If dtavulso.Item2 <> "" Then
            Titulo &= $" á {dtavulso.Item2}"
        End If

        ' The description comes from FGrade's current row, not from the grid passed in, so FGrade
        ' must have a current row.
        Dim TituloHistorico As String = $"{FGrade.CurrentRow.Cells("Descricao").FormattedValue} - Movimentação Financeira {Titulo}"

        HeaderBrowse(dgv.FindForm,
                     TituloHistorico,
                         dgv.GridColor)
    End Sub

    Private Function ChartClose(sender As Galdenix.Button) As Boolean

        Dim xeChart As New XElement(XElement.Parse(sender.Tag))

        ' Example Tag: <x active="P1"><Deactive P2="" P3=""/></x> shows P1 and hides P2 and P3,
        ' because each attribute name under Deactive is a control name.
        Controls(xeChart.@active).Visible = True

        For Each Element As XAttribute In xeChart.Elements("Deactive").Attributes
            Controls(Element.Name.ToString).Visible = False
        Next

        dsChart.Tables.Clear()

        dsChart = New DataSet

        Return True
    End Function

    Private Function MeClose(sender As Galdenix.Button) As Boolean
        Me.Close()
        Return True
    End Function

    Private Sub GestaoFinanceira_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        ' Writes this form's window handle into the main window's DDE text.
        AGEMDI.DDE.Text = CInt(Me.Handle)
        MenuBotoes(0, 0, 1, 0, 0, 0)
        CurDecimal(1)
    End Sub

    Private Sub ResetForm()

    End Sub

    Private Sub GestaoFinanceira_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' Removes this form's saved query and drops references before disposing. ResetPesquisa
        ' checks dtPesquisa for Nothing because it is cleared here.
        DelFormquery(Me.Name.ToString())
        TTForm = Nothing
        dtPesquisa = Nothing
        Me.BackgroundImage = Nothing
        MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub

    Private Function FormAcessos() As Boolean
        Dim QUsuarios As New AGE.QSQL.UserApl

        ' GetAcesso returns Nothing when there is no access row, and Load then closes the form.
        drAcesso = QUsuarios.GetAcesso(APLcls.APLNr, Me.Name, EPC.UserNr, clsAcesso)

        Return drAcesso IsNot Nothing
    End Function

    Private Sub GestaoFinanceira_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Each gate, which are access, XESeletor and SetComps, closes the form on failure, so the
        ' grid wiring below runs only when all three succeed.
        If Not FormAcessos() Then Me.Close() : Exit Sub

        If XESeletor(Me.Controls, Me.Name.ToString) Then

            If SetComps() Then

                OForm.ext.ClassInit(clsPesquisa)

                ' Controls.Find searches nested containers. If a name is missing, FirstOrDefault
                ' yields Nothing and the AddHandler that follows throws.
                FGrade = CType(Me.Controls.Find("FGrade", True).FirstOrDefault, Grid)

                dgHeader = CType(Me.Controls.Find("dgHeader", True).FirstOrDefault, Grid)
                AddHandler dgHeader.KeyDown, AddressOf DG_KeyDown
                AddHandler dgHeader.LostFocus, AddressOf DG_LostFocus
                AddHandler dgHeader.ColumnAdded, AddressOf dgHeader_ColumnAdded
                GridHelper.GetSetGridSyncDown(Me.Controls("Result"))

                AddHandler FGrade.KeyDown, AddressOf DG_KeyDown
                AddHandler FGrade.Scroll, AddressOf FGrade_Scroll
                AddHandler FGrade.ColumnAdded, AddressOf FGrade_ColumnAdded
                BuscaSaldo()
                HGrade = CType(Me.Controls.Find("HGrade", True).FirstOrDefault, Label)
                ' Stores the header panel's starting height as the label's defaultvalue.
                XETag.SetAttribute(HGrade, "defaultvalue", HGrade.Parent.Height)

                hwChart = Me.Controls.Find("cmdChart", True).FirstOrDefault.Handle

            Else
                Me.Close()
            End If
        Else
            Me.Close()
        End If

    End Sub

    Private Function SetComps() As Boolean
        Dim Y As Boolean = True
        CurDecimal(1)
        TTForm = New ToolTip With {
            .AutoPopDelay = 5000,
            .InitialDelay = 1000,
            .ReshowDelay = 500,
            .ShowAlways = True,
            .IsBalloon = True
        }

        Me.Controls("UsuarioNr").Text = EPC.UserNr

        Dim xNode As New XElement(XElement.Parse(Me.Controls("InStatus").Tag))
        ' The status filter's default is written back into the InStatus Tag XML, so later readers
        ' of that tag see it.
        xNode.@defaultvalue = StatusFatVendas()
        Me.Controls("InStatus").Tag = xNode.ToString

        ' setar o default value com StatusVenda

        Y = GetParametros()
        ' CalcPM and CalcTI run even when GetParametros fails, and only its result decides the
        ' return value.
        CalcPM()
        CalcTI()
        Return Y
    End Function

    Private Function GetParametros() As Boolean
        Dim QPers As New QSQL.Personal
        ' The returned row has one column per requested code. CInt throws if 4060, 4061 or 4062 is
        ' null or not numeric.
        drPersonal = QPers.NPersonal("2000,2002,2010,4100,4060,4061,4062")

        If drPersonal IsNot Nothing Then
            EPC.FCDC = drPersonal("2000").ToString
            EPC.FConta = drPersonal("2002").ToString

            nPrazoPM = CInt(drPersonal("4060"))
            nDIniTI = CInt(drPersonal("4061"))
            nDMaxTI = CInt(drPersonal("4062"))

            Return True
        End If


        Return False
    End Function

    Private Function NumberQuery(Optional nAcao As Integer = 0) As String
        Dim Y As String
        Dim brDouble As Double = 0.0

        Dim Inputs As String = ""

        ' Val reads the leading number of qnumber, so a missing or non-numeric value gives 0 and
        ' leaves the control out. Order is by container tab index, then by the control's own tab
        ' index.
        Dim Ctrs As IOrderedEnumerable(Of Control) =
            Me.Controls("Header").Controls.OfType(Of Control).Concat(
            Me.Controls("Dialog").Controls.OfType(Of Control)) _
            .Where(Function(Ctr) Val(XETag.Attribute(Ctr, "qnumber")) > 0) _
            .OrderBy(Function(Ctr) Ctr.Parent.TabIndex) _
            .ThenBy(Function(Ctr) Ctr.TabIndex)

        For Each C As Control In Ctrs

            Dim xeTag As XElement = XElement.Parse(C.Tag)

            Select Case True
                Case TypeOf C Is TextBox
                    If C.Text <> "" Then
                        brDouble += Val(xeTag.@qnumber)
                        Inputs &= $"{C.Name},"
                    End If
                Case TypeOf C Is Galdenix.Check
                    If CType(C, Galdenix.Check).Checked Then
                        brDouble += Val(xeTag.@qnumber)
                        Inputs &= $"{C.Name},"
                    End If
            End Select
        Next

        ' Example: a filled TextBox with qnumber 1 and a checked box with qnumber 4 give "5" when
        ' nAcao is 0, otherwise "Name1,Name2," with a trailing comma.
        Y = IIf(nAcao = 0, CStr(brDouble), Inputs)
        Return Y
    End Function

    Private Function CreateListControl(Ctrs As String) As List(Of Control)
        Dim Y As New List(Of Control)
        Dim Ctrl As Control
        Dim Cmps = Ctrs.Split(",")

        For Each Item In Cmps
            ' Names with no matching control are skipped, and the list keeps the order of the
            ' string.
            Ctrl = Controls.Find(Item, True).FirstOrDefault
            If Ctrl IsNot Nothing Then
                Y.Add(Ctrl)
            End If
        Next
        Return Y
    End Function

    Private Sub ResetPesquisa()
        OForm.ext.LoadMoment(Me, False)

        HGrade.Text = Me.Text
        If dtPesquisa IsNot Nothing Then
            dtPesquisa.Rows.Clear()
        End If
        dgHeader.Rows.Clear()

        ' User -1000 clears the search without saving it.
        If EPC.UserNr = -1000 Then Exit Sub

        ' Saves the names of the filled inputs with the not-found message; nPesquisa is then
        ' emptied for the next search.
        Dim nInputs As String = NumberQuery(1)
        AGESavePesquisas(Me.Name, "Consulta não localizada - " & nPesquisa, nInputs)
        nPesquisa = ""
    End Sub

    Private Sub VisiblePanels(notify As String)
        ' Of the Result panels chosen by SelectCtrls for the relation notify, only the visible
        ' ones have their controls cleared before being hidden.
        Dim pnls = SelectCtrls(Me.Controls("Result").Controls.OfType(Of Panel), "relation", False, notify)

        For Each pnl In pnls.Where(Function(X) X.Visible)
            ClearControls(CType(pnl, Panel).Controls.OfType(Of Control))

            pnl.Visible = False
        Next

    End Sub

End Class
