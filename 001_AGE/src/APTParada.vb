Imports System.Xml.Linq

Public Partial Class APTParada
    ''' <summary>
    ''' Set by the caption's MouseDown and cleared on MouseUp; while it is True, MouseMove drags the
    ''' form.
    ''' </summary>
    Private isMouseDown As Boolean = False
    ''' <summary>
    ''' Negated click point inside the caption, added to the cursor's screen position so the grabbed
    ''' point stays under the cursor.
    ''' </summary>
    Private mouseOffset As Point
    ''' <summary>
    ''' First FGrade row that query results are copied into; nothing in this class changes it from
    ''' 0.
    ''' </summary>
    Private nRowItens As Integer = 0
    ''' <summary>
    ''' Apontamento series read from the counters table in SetComps; InsertForm converts it with Val
    ''' and writes it into APTSerie for each new record.
    ''' </summary>
    Private SerieAPT As String = ""
    Private drAcesso As DataRow
    Private clsForm As AGEForms.AGEForm = New AGEForms.AGEForm
    Private clsCtrls As AGEForms.FormControls = New AGEForms.FormControls
    Private clsKeyb As AGEForms.KeyBoard = New AGEForms.KeyBoard
    ''' <summary>
    ''' Not assigned anywhere else in this class, so Ler, Gravar and Excluir are read from whatever
    ''' GetAcesso leaves in it during FormAcessos.
    ''' </summary>
    Private clsAcesso As AGEClass.Acessocls
    Private clsRotina As QSQL.UserApl = New QSQL.UserApl
    Private clsGetTable As AGETables.GetTables = New AGETables.GetTables
    Private clsValue As AGEForms.AGEValue = New AGEForms.AGEValue
    Private TTipForm As ToolTip

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim myCp As CreateParams = MyBase.CreateParams
            myCp.ExStyle = myCp.ExStyle Or &H2000000
            Return myCp
        End Get
    End Property
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Dim xScan As Control

        ' Keys F1 to F9 are consecutive values, so this range takes every plain function key and
        ' swallows it even though only F1 and F3 act; a modifier such as Shift+F1 adds high bits,
        ' falls outside the range and goes on below.
        If keyData >= Keys.F1 And keyData <= Keys.F9 Then
            TeclasAcao(keyData)
            Return True

        ElseIf keyData = Keys.Back Then
            Return MyBase.ProcessCmdKey(msg, keyData)
        ElseIf keyData = Keys.Delete Then
            Return MyBase.ProcessCmdKey(msg, keyData)
        End If

        ' The exact-type comparisons below do not match controls derived from TextBox or CheckBox;
        ' those fall through to the base handler.
        xScan = Control.FromHandle(msg.HWnd)
        If xScan.[GetType]() Is GetType(TextBox) Then
            Dim xCell As TextBox = CType(xScan, TextBox)

            Select Case keyData
                Case Keys.Tab, Keys.Enter
                    ' Multiline boxes skip this branch and reach the base handler at the end, so
                    ' Enter still inserts a line break there.
                    If Not xCell.Multiline Then
                        ' Mula.key is shared with other handlers; Deactivate, for example, returns
                        ' early when it holds Enter.
                        Mula.key = Keys.Enter
                        xScan.Parent.SelectNextControl(xCell, True, True, False, True)
                        Return True
                    End If
                Case Keys.Down
                    ' Down opens the browse list only when Keyb.Num.Brw is set; otherwise the
                    ' TextBox gets normal arrow handling.
                    If Keyb.Num.Brw Then
                        clsCtrls.ClickBrowse(xCell, New EventArgs)
                        Return True
                    Else
                        Return MyBase.ProcessCmdKey(msg, keyData)
                    End If
                Case Else
                    ' When KeybTxtBox returns True the key goes on to the base handler; when it
                    ' returns False the key is treated as handled and discarded.
                    Return If(clsKeyb.KeybTxtBox(xCell, New KeyEventArgs(keyData)), MyBase.ProcessCmdKey(msg, keyData), True)
            End Select
        ElseIf xScan.GetType Is GetType(CheckBox) Then
            If keyData = Keys.Enter Then
                xScan.Parent.SelectNextControl(xScan, True, True, False, True)
                Return True
            End If
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)

    End Function
    Private Sub TeclasAcao(Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                ' Opens a help search in the default browser, with spaces in the form's caption
                ' turned into '+'; for example "Apontamento Parada" becomes "Apontamento+Parada".
                Process.Start("https://helpdesk.example/support/search/solutions?sortBy=relevance&term=" + Replace(Me.Text, " ", "+"))
            Case Keys.F3
                CancelInput()
        End Select
    End Sub
    Private Sub APTParada_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Writes this form's handle, as decimal text, into the window text of the window whose
        ' handle is stored in the first row of tbForms.
        AGEDeclares.SetWindowText(CType(tbForms.Rows(0).Item(0), IntPtr), CStr(CInt(Me.Handle)))
        Aplicacao.MenuBotoes(0, 0, 1, 0, 0, 0)
        ' The insert button is enabled only when the user's access record has Gravar equal to 1.
        cmdIns.Enabled = IIf(clsAcesso.Gravar = 1, True, False)
        AUTIOSQL.SetCurDecimal(1)

    End Sub
    Private Sub APTParada_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        If System.Diagnostics.Debugger.IsAttached Then
            Programador.DDE.Text = Me.Name + "," + Me.Name + ","
        End If

    End Sub

    ''' <summary>
    ''' Drops this form's cached query and releases its helpers before telling Aplicacao the form
    ''' has exited and disposing it; because clsCtrls becomes Nothing here, Deactivate checks it
    ''' first.
    ''' </summary>
    Private Sub APTParada_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        clsGetTable.DelFormQuery(Me.Name)
        TTipForm = Nothing
        fgBrowse.DataSource = Nothing
        Me.BackgroundImage = Nothing

        drAcesso = Nothing
        clsRotina = Nothing
        clsAcesso = Nothing
        clsForm = Nothing
        clsKeyb = Nothing
        clsCtrls = Nothing

        Aplicacao.ExitForm(Handle.ToInt32)
        MyBase.Dispose()
    End Sub

    Private Sub APTParada_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Registers the handle before any validation, so it is recorded even when the checks below
        ' close the form.
        tbForms.Rows.Add(Me.Handle)
        ' Setup runs first and access is checked second; if either fails the form closes before
        ' the grid is filled or the labels are built.
        If Not SetComps() Then
            Me.Close()
            Exit Sub
        End If

        If Not FormAcessos() Then
            Me.Close()
            Exit Sub
        End If

        FGrade.BringToFront()
        VisualFind.BringToFront()
        lbCaption.SendToBack()
        InitDefault()

        ' Each child of the BorderBlue XML becomes a new label named from its Name attribute,
        ' placed on top of the form, with its properties taken from that element.
        Dim OFields As XElement = OForm.Controls.OpenXElement("BorderBlue", ETL.Global.PathXML)

        For Each xChild In OFields.Elements
            Dim clsLabel As New Label
            Dim acTag As String = xChild.@Name
            With clsLabel
                .Name = acTag
                ' The fixed tag gives every generated label nullvalue '1' and an empty insert
                ' attribute, so they are not picked by selections that filter on nullvalue "0" or
                ' insert "AP".
                .Tag = "<row relation='' notify='' mcve='VE' nullvalue='1' insert=''/>"
                .Parent = Me
                .BringToFront()
                OForm.Funcs.XEControlsProp(clsLabel, xChild, True)
            End With
        Next

    End Sub
    Private Function FormAcessos() As Boolean
        Dim clsRotina As New QSQL.UserApl
        ' A new local UserApl is used here, not the clsRotina field; the access row is looked up
        ' by application number, form name and user number.
        drAcesso = clsRotina.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, EPC.UserNr, Me.clsAcesso)

        ' Opening the form needs both an access row and a Ler value above zero.
        Return drAcesso IsNot Nothing And clsAcesso.Ler > 0
    End Function

    Private Sub fgBrowse_DoubleClick(sender As Object, e As EventArgs) Handles fgBrowse.DoubleClick
        clsCtrls.DGVNavKeyDown(sender, New KeyEventArgs(Keys.Enter))
    End Sub

    Private Sub fgBrowse_GotFocus(sender As Object, e As EventArgs) Handles fgBrowse.GotFocus
        ' The fgBrowse Tag holds XML whose datafield attribute names the control the browse list
        ' serves.
        Dim xElem As XElement = XElement.Parse(sender.tag)
        If TypeOf Me.Controls(xElem.@datafield) Is TextBox Then
            ' Removing before adding leaves exactly one TxtLost handler attached; removing a
            ' handler that is not attached does nothing.
            RemoveHandler Me.Controls(xElem.@datafield).Leave, AddressOf clsCtrls.TxtLost
            AddHandler Me.Controls(xElem.@datafield).Leave, AddressOf clsCtrls.TxtLost
        End If

    End Sub

    Private Sub fgBrowse_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles fgBrowse.PreviewKeyDown
        Dim bTemp As Boolean = False
        Select Case e.KeyData
            Case Keys.Tab
                bTemp = True
            Case (Keys.Shift + Keys.Tab)
                bTemp = True
        End Select

        If bTemp Then
            ' Only Tab and Shift+Tab get here, and only when the browse list serves a
            ' DataGridView. The current cell's value is written into the editing control first.
            Dim xElem As XElement = XElement.Parse(fgBrowse.Tag)
            If TypeOf Me.Controls(xElem.@datafield) Is DataGridView Then
                Dim DGV As DataGridView = CType(Me.Controls(xElem.@datafield), DataGridView)
                DGV.EditingControl.Text = DGV.CurrentCell.Value
                Mula.key = Keys.Escape
                If e.KeyData = Keys.Tab Then
                    DGV.EditingControl.Focus()
                    ' With Tab, focus goes back to the editing control and Mula.key ends as the
                    ' negated Escape value; with Shift+Tab it stays Escape.
                    Mula.key = -Keys.Escape
                End If
            End If
        End If
    End Sub
    Private Function VDUPDate() As Boolean
        'funçao para atualizar a BD
        VDUPDate = True
        ' Refills the series default before the checks, so an empty APTSerie does not fail the
        ' required-field test.
        PreSerie(Me.Controls("APTSerie"), XElement.Parse(Me.Controls("APTSerie").Tag))

        With FGrade
            If Not AUTIOSQL.CheckBDConect Then
                VDUPDate = False
                Exit Function
            End If

            ' The result is False either when there is no connection or when a required field is
            ' empty.
            VDUPDate = VDNullValue()

        End With
    End Function

    Private Function VDNullValue() As Boolean
        VDNullValue = True
        ' Controls are selected by a nullvalue tag attribute of "0". TextNullValue returns the
        ' control to send the user back to, or Nothing when there is none.
        Dim SCtrls As IEnumerable(Of Control) = clsForm.SelectTexts(Me.Controls, "nullvalue", New String() {"0"})

        Dim xCtrl As Control = clsCtrls.TextNullValue(SCtrls)
        If xCtrl IsNot Nothing Then
            ' A hidden or disabled control cannot take focus, so focus goes to the control named
            ' in its focusfound attribute.
            If Not xCtrl.Visible Or Not xCtrl.Enabled Then
                Dim Elem As XElement = XElement.Parse(xCtrl.Tag)
                Me.Controls(Elem.@focusfound).Focus()
            Else
                xCtrl.Focus()
            End If
            VDNullValue = False
        End If

    End Function

    Private Sub CancelInput()
        ' Takes controls from index 1 to the end that match notify "s.", clears them and calls
        ' MCControls on them. It then rebuilds the grid and returns the cursor to Dia.
        Dim SCtrls As IEnumerable(Of Control) = clsForm.SelectControls(Me.Controls, 1, Me.Controls.Count - 1, "notify", "s.")
        clsCtrls.ClearCtrls(SCtrls)
        clsCtrls.MCControls(SCtrls)
        InitDefault()
        Me.Controls("Dia").Focus()
    End Sub
    Private Sub InitDefault()
        ' Always rebuilds 200 blank rows; InsertForm adds more as the last one fills up.
        InitGradeRows(200)
        ' Runs the grid's cell-leave logic on row nRowItens in the current column, so CurrentCell
        ' must exist after the rebuild.
        Aplicacao.GradeCellLeave(FGrade, New DataGridViewCellEventArgs(Me.FGrade.CurrentCell.ColumnIndex, nRowItens))
        PreSerie(Me.Controls("APTSerie"), XElement.Parse(Me.Controls("APTSerie").Tag))

    End Sub
    Private Function SetComps() As Boolean
        SetComps = False
        If Not AUTIOSQL.CheckBDConect Then
            MessageBox.Show("Conexão não estabelecida.", "Banco de Dados")
            Exit Function
        End If

        Dim xSize As New Size

        ' FormImage reports the image size through xSize; a width of 0 means no image, and
        ' SetComps then returns False.
        Me.BackgroundImage = clsForm.FormImage(Me.Name + ".png", xSize)
        If xSize.Width = 0 Then Exit Function
        ' Centres the form in the MDI area; for example, a width of 1000 and an image 600 wide
        ' give X = 200.
        Me.Location = New Point((mdiRect.Width - xSize.Width) / 2, (mdiRect.Height - xSize.Height) / 2)
        lbClose.Location = New Point(xSize.Width - lbClose.Width - 2, 2)
        lbCaption.Location = New Point(2, 2)
        ' The caption runs from x = 2 to two pixels short of the close label and matches its
        ' height, so the two never overlap.
        lbCaption.Size = New Point(lbClose.Left - 2, lbClose.Height)
        Me.Size = xSize

        AUTIOSQL.SetDecimais()

        ' Every later step depends on the XML controls loading, and this result becomes SetComps
        ' unless the series lookup below changes it.
        SetComps = clsCtrls.InitXmlCtrls(Me.Controls, Me.Name, New Size(16, 16), 1)

        If SetComps Then
            Aplicacao.GradeStyle(FGrade, "Blue")

            ' The shared DGVBlue font is swapped for this form's font only while fgBrowse is
            ' styled, then put back so other grids keep the shared font.
            Dim temp As Font = AGEClass.DGVBlue.Font
            AGEClass.DGVBlue.Font = Me.Font
            Aplicacao.GradeStyle(fgBrowse, "Blue")
            AGEClass.DGVBlue.Font = temp

            TTipForm = New ToolTip With {
                    .AutoPopDelay = 5000,
                    .InitialDelay = 1000,
                    .ReshowDelay = 500,
                    .ShowAlways = True,
                    .IsBalloon = True}

            TTipForm.SetToolTip(VisualFind, "Também F10")
            lbCaption.SendToBack()
            FGrade.BringToFront()

            Dim clsRotinas As New QSQL.Personal
            Dim drSerie As DataRow = clsRotinas.NSeries("APTParada")
            ' With no series configured, setup fails and the form closes; otherwise the series is
            ' kept for InsertForm and the grid columns are built.
            If IsDBNull(drSerie.Item("APTParada")) Then
                MessageBox.Show("Não encontrado Série Apontamento", "Menu Tabela/Contadores")
                SetComps = False
            Else
                SerieAPT = drSerie.Item("APTParada")
                SetComps = InitGrade()
            End If

            ' Date and user are filled whenever the controls loaded, even when the series lookup
            ' has failed.
            Me.Controls("Dia").Text = Now.ToShortDateString()
            Me.Controls("UsuarioNr").Text = AGEDeclares.EPC.UserNr
        End If

    End Function

    Private Function VDRegras() As Boolean
        'disparada pelo botão novo/inserir/alterar 
        VDRegras = VDNullValue()

        With Me.Controls
            If Not VDRegras Then Exit Function
            ' Times are compared as text; this orders correctly only for fixed-width values, e.g.
            ' "08:30" < "09:00".
            If .Item("hTermino").Text < .Item("hInicio").Text Then
                MessageBox.Show("Horário término deve ser maior ou igual a horário início.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                .Item("hTermino").Focus()
                VDRegras = False
            End If
        End With

    End Function

    Private Function PreDia(sender As TextBox, elem As XElement) As Boolean
        PreDia = True
        ' Clears the element's tag attribute and always lets input go on.
        elem.@tag = ""

    End Function

    Private Function PosTurno(sender As TextBox, elem As XElement) As Boolean
        PosTurno = True
        ' Clears FGrade cells via ClearDGV, bounded by the PVendaNr column index, before new
        ' results are loaded.
        DGCodes.ClearDGV(FGrade, 0, 0, FGrade.Columns("PVendaNr").Index, -1, -1)
        Dim xFGrade As XElement = XElement.Parse(Me.Controls("FGrade").Tag)
        ' The query comes from this form's stored queries using the get and getcodigo attributes
        ' of FGrade's tag; an empty text means there is nothing to run, and the function returns
        ' True.
        Dim xTable As String() = clsGetTable.GetFormQuery(Me.Name, (xFGrade.@get), xFGrade.@getcodigo)
        If xTable(0) = "" Then Exit Function

        ' Fills the query text with values from the form's controls before it runs.
        Dim xSql As String = clsValue.ReplaceCtrlString(Me.Controls, xTable(0), xTable(1), 1, ":")

        ' PosTurno is passed by reference, so after this call it shows whether the query
        ' succeeded.
        Dim DTReturn As DataTable = clsGetTable.DTReturn(xSql, Nothing, ETL.Global.SQLConnect, False, False, PosTurno)
        If PosTurno Then
            Dim nRow As Integer = nRowItens
            For Each xRow As DataRow In DTReturn.Rows
                ' Copies each result row into the grid, one row per record, starting at nRowItens.
                Aplicacao.dtrowTodgrow(xRow, FGrade.Rows(nRow))
                nRow += 1
            Next
        Else
            ' When the query fails, the controls after the shift field with notify "s." are
            ' cleared and the series default is restored. Input still goes on.
            Dim SCtrls As IEnumerable(Of Control) = clsForm.SelectControls(Me.Controls, sender.TabIndex + 1, Me.Controls.Count - 1, "notify", "s.")
            clsCtrls.ClearCtrls(SCtrls)
            PreSerie(Me.Controls("APTSerie"), XElement.Parse(Me.Controls("APTSerie").Tag))
            Return True
        End If
    End Function
    ''' <summary>
    ''' Same clearing steps as PosDia and PosXDia: empty the grid and the later "s." controls, then
    ''' restore the series; the result is always True.
    ''' </summary>
    Private Function PosXTurno(sender As TextBox, elem As XElement) As Boolean
        PosXTurno = True
        DGCodes.ClearDGV(FGrade, 0, 0, FGrade.Columns("PVendaNr").Index, -1, -1)
        Dim SCtrls As IEnumerable(Of Control) = clsForm.SelectControls(Me.Controls, sender.TabIndex + 1, Me.Controls.Count - 1, "notify", "s.")
        clsCtrls.ClearCtrls(SCtrls)
        PreSerie(Me.Controls("APTSerie"), XElement.Parse(Me.Controls("APTSerie").Tag))
    End Function
    Private Function PosDia(sender As TextBox, elem As XElement) As Boolean
        PosDia = True
        DGCodes.ClearDGV(FGrade, 0, 0, FGrade.Columns("PVendaNr").Index, -1, -1)
        Dim SCtrls As IEnumerable(Of Control) = clsForm.SelectControls(Me.Controls, sender.TabIndex + 1, Me.Controls.Count - 1, "notify", "s.")
        clsCtrls.ClearCtrls(SCtrls)
        PreSerie(Me.Controls("APTSerie"), XElement.Parse(Me.Controls("APTSerie").Tag))
    End Function

    Private Function PosXDia(sender As TextBox, elem As XElement) As Boolean
        PosXDia = True
        DGCodes.ClearDGV(FGrade, 0, 0, FGrade.Columns("PVendaNr").Index, -1, -1)
        Dim SCtrls As IEnumerable(Of Control) = clsForm.SelectControls(Me.Controls, sender.TabIndex + 1, Me.Controls.Count - 1, "notify", "s.")
        clsCtrls.ClearCtrls(SCtrls)
        PreSerie(Me.Controls("APTSerie"), XElement.Parse(Me.Controls("APTSerie").Tag))
    End Function
    Private Function InsertForm() As Integer
        InsertForm = 0

        ' Picks the first grid row with a blank APTNr to receive the new record.
        Dim FRow As DataGridViewRow = FGrade.Rows.Cast(Of Object) _
            .Select(Function(r As DataGridViewRow) r) _
            .Where(Function(r) r.Cells("APTNr").FormattedValue = "") _
            .FirstOrDefault
        'Pegar Controles do inserte do formulário
        Dim SCtrls As IEnumerable(Of Control) = clsForm.SelectCtrls(Me.Controls, "insert", New String() {"AP"})
        Using tn As SqlClient.SqlTransaction = ETL.Global.SQLConnect.BeginTransaction
            Dim fNresult As Double = 0
            Dim acResult As String
            Dim acTable As String = "APTParada"
            Dim nSerie As Integer = Val(SerieAPT)
            ' The counter is advanced inside the same transaction, so a rollback also drops the
            ' number. A numeric result is the new number; any other text is an error message.
            acResult = AUTIOSQL.Contadores(fNresult, acTable, nSerie, 1, tn)

            If IsNumeric(acResult) Then
                ' Goes through Decimal so numeric text is normalised; for example "000125" is
                ' shown as "125".
                Me.Controls("APTNr").Text = CType(acResult, Decimal)
                Me.Controls("APTSerie").Text = SerieAPT
                Dim retrn As String() = clsForm.ControlsInsert(SCtrls, 1)
                ' ControlsInsert returns the column list in item 0 and the matching value list in
                ' item 1.
                Dim comm As String = "Insert Into APTParada(" + retrn(0).ToString + ") Values(" + retrn(1).ToString + ")"

                InsertForm = DGCodes.moInsertSql(comm, tn, Nothing)
                ' Keeps any message already in Mula.var; a generic one is set only when none was
                ' given.
                If InsertForm <= 0 And Mula.var = "" Then
                    Mula.var = "Não foi possível gravar Apontamento."
                End If

            Else
                Mula.var = "Contador Apontamento" + vbCr + acResult
            End If
            ' Mula.var serves as the error channel: empty means every step succeeded, and it is
            ' reset after being shown so the next attempt starts clean.
            If Mula.var = "" Then
                tn.Commit()
                Dim GRCtrls As IEnumerable(Of Control) = clsForm.SelectCtrls(Me.Controls, "notify", New String() {"GR"})
                For Each xCtrl As Control In GRCtrls
                    ' Each "GR" control's text goes into the grid cell of the same name, so the
                    ' column names must match those control names.
                    FRow.Cells.Item(xCtrl.Name).Value = xCtrl.Text
                Next
                clsCtrls.ClearCtrls(clsForm.SelectCtrls(Me.Controls, "notify", New String() {"GR"}))
                PreSerie(Me.Controls("APTSerie"), XElement.Parse(Me.Controls("APTSerie").Tag))

                ' Filling the last row adds a new one, so a blank row for the next insert always
                ' exists.
                If FRow.Index = FGrade.Rows.Count - 1 Then
                    FGrade.Rows.Add()
                End If
                Me.Controls("PVendaNr").Focus()
            Else
                tn.Rollback()
                MessageBox.Show(Mula.var, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                Mula.var = ""
            End If
        End Using

    End Function

    ''' <summary>
    ''' Fills APTSerie only when it is empty, reading the control directly rather than sender; it
    ''' always returns True.
    ''' </summary>
    Private Function PreSerie(sender As TextBox, Elem As XElement) As Boolean
        PreSerie = True
        If Me.Controls("APTSerie").Text = "" Then
            Me.Controls("APTSerie").Text = Elem.@defaultvalue
        End If
    End Function

    Private Sub cmdIns_Click(sender As Object, e As EventArgs) Handles cmdIns.Click
        If VDRegras() Then
            InsertForm()
        End If
    End Sub

    Private Sub FGrade_KeyDown(sender As Object, e As KeyEventArgs) Handles FGrade.KeyDown

        Dim Func As Keys = e.KeyData
        Const MainKey = Keys.Delete
        Select Case Func

            Case MainKey And clsAcesso.Excluir = 1
                Dim FRow As DataGridViewRow = FGrade.CurrentRow
                Dim SCtrls As IEnumerable(Of Control) = clsForm.SelectCtrls(Me.Controls, "notify", New String() {"GR"})
                ' The current row is loaded into the "GR" controls before the confirmation, so the
                ' user sees the record that would be deleted.
                For Each xCtrl As Control In SCtrls
                    xCtrl.Text = FRow.Cells.Item(xCtrl.Name).FormattedValue
                Next
                ' The transaction opens before the question; when the answer is No, leaving the
                ' Using block disposes it without a commit, which rolls it back.
                Using tn As SqlClient.SqlTransaction = ETL.Global.SQLConnect.BeginTransaction
                    If MessageBox.Show("Confirma a exclusão do apontamento?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                        ' Single quotes in the series are doubled so the value stays inside its
                        ' SQL string literal.
                        Dim comm As String = "Delete From APTParada Where APTSerie='" & Replace(CStr(FRow.Cells("APTSerie").FormattedValue), "'", "''") &
                                                        "' And APTNr=" & Aplicacao.DBNumber(FRow.Cells("APTNr").FormattedValue)
                        Dim Retorno As Integer = DGCodes.moInsertSql(comm, tn, Nothing)
                        If Retorno > 0 Then
                            tn.Commit()
                            FGrade.Rows.Remove(FGrade.Rows.Item(FRow.Index))
                            ' A blank row replaces each deleted one, so the grid keeps the same
                            ' number of rows.
                            FGrade.Rows.Add()
                        Else
                            tn.Rollback()
                            MessageBox.Show(IIf(Mula.var = "", "Não foi possível excluir apontamento.", Mula.var), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                        End If
                    End If
                End Using
                clsCtrls.ClearCtrls(SCtrls)
                FRow = Nothing
                FGrade.Focus()

            Case Else
        End Select

    End Sub

    Private Function InitGrade() As Boolean
        InitGrade = True
        With FGrade
            ' Columns are built from the "GR" controls; rows are read-only and cannot be sorted,
            ' and the function always returns True.
            .Rows.Clear()
            .RowTemplate.ReadOnly = True
            Dim DTable As New AGEGrid.DGV
            DTable.CtrlsDGV(FGrade, clsForm.SelectCtrls(Me.Controls, "notify", New String() {"GR"}), DataGridViewColumnSortMode.NotSortable, 1)
        End With

    End Function

    Private Sub InitGradeRows(nRows As Integer)
        With FGrade
            ' The grid is hidden during the rebuild so it does not repaint once per row.
            .Visible = False
            .Rows.Clear()
            .Rows.Add(nRows)
            .ClearSelection()
            .Visible = True
        End With

    End Sub

    Private Sub lbCaption_DoubleClick(sender As Object, e As EventArgs) Handles lbCaption.DoubleClick
        ' Recentres the form in the MDI area from its current size.
        Me.Location = New Point((mdiRect.Width - Me.Width) / 2, (mdiRect.Height - Me.Height) / 2)
    End Sub

    Private Sub lbCaption_MouseDown(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseDown

        ' Example: a click at (30,10) with the cursor at screen point (500,300) places the form at
        ' (470,290) on the next move.
        mouseOffset = New Point(-e.X, -e.Y)
        isMouseDown = True
    End Sub

    Private Sub lbCaption_MouseMove(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseMove

        If isMouseDown Then
            Dim mousePos As Point = Control.MousePosition
            mousePos.Offset(mouseOffset.X, mouseOffset.Y)
            Location = mousePos
        End If

    End Sub

    Private Sub lbCaption_MouseUp(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseUp
        isMouseDown = False

    End Sub

    Private Sub lbClose_Click(sender As Object, e As EventArgs) Handles lbClose.Click
        'remover função da textbox
        Dim myTp = Me.ActiveControl.GetType()
        Dim Atype As Type = myTp
        Dim isText As Boolean = (Atype Is GetType(TextBox))
        If isText Then
            RemoveHandler Me.ActiveControl.Leave, AddressOf clsCtrls.TxtLost
            RemoveHandler Me.ActiveControl.Validating, AddressOf clsCtrls.TextValidating
        End If

        Me.Close()
    End Sub

Private Sub APTParada_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
    ' Skipped when the last key was F5 or Enter, when no control is active, or once FormClosed has
    ' set clsCtrls to Nothing.
    If Mula.key = Keys.F5 Or Mula.key = Keys.Enter Then Exit Sub
    If Me.ActiveControl Is Nothing Then Exit Sub
    If clsCtrls Is Nothing Then
        Exit Sub
    End If

    clsCtrls.VDActiveCtrl(Me.ActiveControl)

End Sub
Private Sub XBrowse()
    ' Reloads the form's XML-defined controls with the same settings as SetComps, ignoring the
    ' result.
    clsCtrls.InitXmlCtrls(Me.Controls, Me.Name, New Size(16, 16), 1)
End Sub

End Class
